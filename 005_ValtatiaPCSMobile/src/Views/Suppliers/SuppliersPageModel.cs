/*
 * Backs a supplier picker screen. The search command asks the app database for suppliers matching
 * the typed text, then publishes the list, its count and a has-records flag for binding. The
 * select command closes the page and hands the chosen item back to the page model beneath it.
 * Errors from either command go to the base class's ManageExceptions.
 */
namespace Valtatia.PCS.Mobile.Views.Suppliers
{
    // Libraries
    using global::System;
    using global::System.Collections.Generic;
    using global::Xamarin.Forms;
    // Databases
    using Valtatia.PCS.Mobile.Databases.Models;
    // ViewModels
    using Valtatia.PCS.Mobile.ViewModels;

    public class SuppliersPageModel : BasePageModel
    {
        #region Public Properties

        private int m_intTotalSuppliers = 0;
        public int TotalSuppliers
        {
            get => m_intTotalSuppliers;
            set
            {
                m_intTotalSuppliers = value;
                RaisePropertyChanged("TotalSuppliers");
            }
        }

        private List<Supplier> m_lstSupplierList = new List<Supplier>();
        public List<Supplier> SupplierList
        {
            get => m_lstSupplierList;
            set
            {
                m_lstSupplierList = value;
                RaisePropertyChanged("SupplierList");
            }
        }

        /// <summary>
        /// Starts true, before any search has run.
        /// </summary>
        private bool m_blnHasRecords = true;
        public bool HasRecords
        {
            get => m_blnHasRecords;
            set
            {
                m_blnHasRecords = value;
                RaisePropertyChanged("HasRecords");
            }
        }

        #endregion

        #region Public Commands

        public Command<string> SearchCommand { get; }
        private async void Search(string strText)
        {
            try
            {
                // TotalSuppliers and HasRecords are derived from the new list, so they are set
                // after it. For example, three matches give TotalSuppliers 3 and HasRecords true.
                SupplierList = App.Database.GetSuppliers(strText);
                TotalSuppliers = SupplierList.Count;
                HasRecords = TotalSuppliers > 0;
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "", true);
            }
        }

        public Command<object> SelectItemCommand { get; }
        private async void SelectItem(object oObject)
        {
            try
            {
                // The selected object is passed as data to the previous page model.
                await CoreMethods.PopPageModel(oObject, false, true);
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "", true);
            }
        }

        #endregion

        /// <summary>
        /// Both commands are created once here, since their properties have no setter.
        /// </summary>
        public SuppliersPageModel()
        {
            SearchCommand = new Command<string>(Search);
            SelectItemCommand = new Command<object>(SelectItem);
        }
    }
}
