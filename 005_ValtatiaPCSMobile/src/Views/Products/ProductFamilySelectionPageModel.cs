/*
 * Builds the list of products that share a family with a scanned EAN and hands it back to the
 * calling page. Init takes the EAN from initData, stores it in ProductEAN and calls Populate.
 * Populate reads the product and its family members from App.Database and publishes them through
 * Family. When the view appears, FocusAndEditCell selects the first child and opens a cell in the
 * SfDataGrid that the page supplies. Accept pops back with Family; Cancel pops back with false.
 */
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Databases.Models;
using System.Threading.Tasks;
using Syncfusion.SfDataGrid.XForms;
using Valtatia.PCS.Mobile.Controls;

namespace Valtatia.PCS.Mobile.Views.Products
{
    public class ProductFamilySelectionPageModel : BasePageModel, IBarcodeListener
    {
        #region Initialize

        public ProductFamilySelectionPageModel()
        {
            AcceptCommand = new Command(Accept);
            CancelCommand = new Command(Cancel);
        }

        string m_strProductEAN = string.Empty;
        SfDataGrid m_sdDataGrid;
        ProductFamily m_pfFamily;
        ProductFamily.ProductChild m_pcSelectedChild;

        #endregion

        #region Events
        public void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            
        }

        #endregion

        #region OverrideMethod

        protected override void ViewIsAppearing(object sender, global::System.EventArgs e)
        {
            base.ViewIsAppearing(sender, e);
            FocusAndEditCell();
        }

        /// <summary>
        /// async void, so callers cannot await it. The loading screen is shown before the try
        /// block, and the finally block closes it whether or not Populate throws.
        /// </summary>
        public override async void Init(object initData)
        {
            await base.ScreenLoading("Loading...");
            base.Init(initData);

            try
            {
                // A null initData leaves Family null, and FocusAndEditCell then does nothing.
                if (initData != null)
                {
                    ProductEAN = initData.ToString();
                    Populate();
                }
            }
            catch (Exception e)
            {
                await base.ManageExceptions(e, "An error has occured during initial load!", true);
            }
            finally
            {
                base.ScreenFinished();
            }
        }
        #endregion

        #region Properties 

        public SfDataGrid DataGrid
        {
            get
            {
                return m_sdDataGrid;
            }
            set
            {
                m_sdDataGrid = value;
                RaisePropertyChanged("DataGrid");
            }
        }

        public string ProductEAN
        {
            get
            {
                return m_strProductEAN;
            }
            set
            {
                m_strProductEAN = value;
                RaisePropertyChanged("ProductEAN");
            }
        }

        public ProductFamily Family
        {
            get
            {
                return m_pfFamily;
            }
            set
            {
                m_pfFamily = value;
                RaisePropertyChanged("Family");
            }
        }

        public ProductFamily.ProductChild SelectedChild
        {
            get
            {
                return m_pcSelectedChild;
            }
            set
            {
                m_pcSelectedChild = value;
                RaisePropertyChanged("SelectedChild");
            }
        }

        #endregion

        #region Commands

        public Command AcceptCommand { get; }
        /// <summary>
        /// Returns the whole Family to the previous page model, not just SelectedChild.
        /// </summary>
        private async void Accept()
        {
            await CoreMethods.PopPageModel(Family);
        }

        public Command CancelCommand { get; }
        private async void Cancel()
        {
            // The value false tells the caller this was a cancel rather than Accept's
            // ProductFamily result, so the receiver has to check the type.
            await CoreMethods.PopPageModel(false);
        }

        #endregion

        #region Private Methods

        private void Populate()
        {
            ProductFamily objFamily = new ProductFamily();

            Databases.Models.Product objProduct = App.Database.GetProduct(ProductEAN, true);
            // Family members are looked up by the stored product's ProductEANBarcode, not by the
            // raw ProductEAN passed in.
            List<Databases.Models.Product> lstProductInFamily = App.Database.GetProductsByFamily(objProduct.ProductEANBarcode);

            // When the product has no family members, the scanned product is added on its own, so
            // the grid still shows one row.
            if (lstProductInFamily.Count > 0)
            {
                //Display the PLU in the Family
                foreach (Databases.Models.Product objItem in lstProductInFamily)
                {
                    //Populate the Grid
                    objFamily.Add(objItem.ProductCode, objItem.ProductDescription, 0);
                }
            }
            else
            {
                //Display Non Family
                objFamily.Add(objProduct.ProductCode, objProduct.ProductDescription, 0);
            }

            // Family is assigned only once the list is complete, so bindings receive a single
            // change for the finished family.
            Family = objFamily;  
        }

        #endregion

        #region Public Methods

        public void FocusAndEditCell()
        {
            // This guard skips selection when Populate has not run or found no rows.
            if (Family != null && Family.Children.Count > 0 )
            {
                SelectedChild = Family.Children[0];

                // The edit is posted to the UI thread and waits 50 ms, so the grid's current cell
                // is read after the code above has set SelectedChild.
                Device.BeginInvokeOnMainThread(async () =>
                {
                    await Task.Delay(50);
                    // Editing starts at whatever row and column the grid reports as current, not
                    // at an index taken from SelectedChild.
                    Syncfusion.GridCommon.ScrollAxis.RowColumnIndex rIndex = DataGrid.CurrentCellManager.RowColumnIndex;
                    DataGrid.BeginEdit(rIndex.RowIndex, rIndex.ColumnIndex);
                });
            }
        }

        #endregion
    }
}
