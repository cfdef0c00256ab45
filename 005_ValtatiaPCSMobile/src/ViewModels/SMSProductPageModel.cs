/*
 * Backs a simpler product list page: a search command loads products into ProductList and sets
 * TotalProducts, and a selection command returns the tapped item to the previous page. Failures in
 * either command are shown through Error with the exception's message.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using System;
using Valtatia.PCS.Mobile.Helpers;
using System.Collections.Generic;
using System.Collections.Specialized;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class SMSProductPageModel : BasePageModel
    {
        #region // --- Global Fields --- //
        private ObservableRangeCollection<Product> m_ProductList;

        #endregion

        #region // --- Commands --- //

        public Command SearchCommand
        {
            get
            {
                // The text only decides whether the query runs: it needs at least 3 characters
                // after trimming, and the list comes from App.Database.GetProducts, which takes no
                // argument. A null parameter throws on Trim and ends in the Error alert.
                return new Command<string>(async (strText) =>
                {
                    try
                    {
                        await ScreenLoading("Please wait...");

                        if (strText.Trim().Length >= 3)
                        {
                            ProductList = new ObservableRangeCollection<Product>();
                            List<Product> lstProducts = App.Database.GetProducts();

                            if (lstProducts.Count > 0)
                            {
                                ProductList.AddRange(lstProducts, NotifyCollectionChangedAction.Add);
                            }

                            // The count is updated only when the query runs, so input that is too
                            // short leaves the previous list and count in place.
                            this.TotalProducts = ProductList.Count;
                        }
                        else
                        {
                            await Alert("Information", "Please enter at least 3 digits", "OK");
                        }

                           
                    }
                    catch (Exception exc)
                    {
                        await Error("Error", exc.Message, "OK");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Passes the tapped item back through PopPageModel and then sets IsPopupCountInfo; nothing
        /// here can disable selection.
        /// </summary>
        public Command<SMSProduct> SelectedProductCommand
        {
            get
            {
                return new Command<SMSProduct>(async (objProduct) =>
                {
                    try
                    {
                        await CoreMethods.PopPageModel(objProduct, false, true);
                        this.IsPopupCountInfo = true;
                    }
                    catch (Exception exc)
                    {
                        await Error("Error", exc.Message, "OK");
                    }
                });
            }
        }
        #endregion


        #region // --- Fields --- //

        public ObservableRangeCollection<Product> ProductList
        {
            get { return m_ProductList; }
            set { m_ProductList = value; RaisePropertyChanged(nameof(ProductList)); }
        }

        private int m_intTotalProducts = 0;
        public int TotalProducts
        {
            get { return m_intTotalProducts; }
            set { m_intTotalProducts = value; RaisePropertyChanged(nameof(TotalProducts)); }
        }

        private bool m_blnIsPopupCountInfo = false;
        public bool IsPopupCountInfo
        {
            get { return m_blnIsPopupCountInfo; }
            set { m_blnIsPopupCountInfo = value; RaisePropertyChanged(nameof(IsPopupCountInfo)); }
        }

        #endregion

        #region // --- Constructor --- //

        /// <summary>
        /// Starts with an empty list so that bindings do not see null before the first search.
        /// </summary>
        public SMSProductPageModel()
        {
            ProductList = new ObservableRangeCollection<Product>();
        }

        #endregion

    }
}
