/*
 * Backs a product lookup page where products are found by typed text or by a scanned barcode and
 * listed in ProductList. From that list a product can be returned to the previous page, or a stock
 * label can be printed for it. Both the search command and the barcode listener go through Search,
 * which rebuilds ProductList from App.Database and derives TotalProducts and HasRecords from its
 * count. A barcode that yields exactly one product returns it at once, while a typed search leaves
 * the choice to SelectedProductCommand, which Init can disable through AllowRecordSelection.
 * Errors in the commands, the listener and printing are passed to ManageExceptions instead of
 * being rethrown.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Threading.Tasks;
using Syncfusion.ListView.XForms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class ProductPageModel : BasePageModel, IBarcodeListener
    {
        #region <---- Global Variables ---->

        /// <summary>
        /// Set while one scan is being processed, so that scans arriving in the meantime are
        /// dropped rather than queued.
        /// </summary>
        private bool m_blnScannerBusy = false;
        /// <summary>
        /// Starts true and is recomputed by each Search as TotalProducts &gt; 0.
        /// </summary>
        private bool m_blnHasRecords = true;
        /// <summary>
        /// Defaults to true; only Init can change it, and only when it is given a Boolean.
        /// </summary>
        private bool m_blnAllowRecordSelection = true;
        private bool m_blnIsPopupCountInfo = false;

        #endregion

        #region // --- Fields --- //

        private int m_intTotalProducts = 0;
        private ObservableRangeCollection<Product> m_ProductList;
        /// <summary>
        /// Row that PrintLabelCommand prints; it must be a valid index into ProductList when that
        /// command runs, or the indexer throws and the error goes to ManageExceptions.
        /// </summary>
        private int m_intItemIndex;

        #endregion

        #region // --- Listener --- //

        /// <summary>
        /// Runs as async void, so it is the finally block that clears the busy flag, after success
        /// and failure alike; exceptions never reach the scanner that raised the event.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;

                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                catch (Exception exc)
                {
                    await ManageExceptions(exc, "An error has occured processing barcode!");
                }
                finally
                {
                    m_blnScannerBusy = false;
                }
            }
        }

        #endregion

        #region // --- Properties --- //

        public ObservableRangeCollection<Product> ProductList
        {
            get { return m_ProductList; }
            set { m_ProductList = value; RaisePropertyChanged(nameof(ProductList)); }
        }

        public int ItemIndex
        {
            get { return m_intItemIndex; }
            set { m_intItemIndex = value; RaisePropertyChanged(nameof(ItemIndex)); }
        }

        public int TotalProducts
        {
            get { return m_intTotalProducts; }
            set { m_intTotalProducts = value; RaisePropertyChanged(nameof(TotalProducts)); }
        }

        public bool IsPopupCountInfo
        {
            get { return m_blnIsPopupCountInfo; }
            set { m_blnIsPopupCountInfo = value; RaisePropertyChanged(nameof(IsPopupCountInfo)); }
        }

        public bool HasRecords
        {
            get { return m_blnHasRecords; }
            set { m_blnHasRecords = value; RaisePropertyChanged(nameof(HasRecords)); }
        }

        public bool AllowRecordSelection
        {
            get { return m_blnAllowRecordSelection; }
            set { m_blnAllowRecordSelection = value; RaisePropertyChanged(nameof(AllowRecordSelection)); }
        }


        #endregion

        #region // --- Commands --- //

        /// <summary>
        /// Each read of this property builds a new Command; its parameter is the search text.
        /// </summary>
        public Command SearchCommand
        {
            get
            {
                return new Command<string>(async (strText) =>
                {
                    try
                    {
                        await ScreenLoading("Please wait...");

                        // A null or whitespace-only parameter never reaches the query: it gets
                        // the alert.
                        if ((strText ?? string.Empty).Trim().Length >= 1)
                        {
                            Search(strText);
                        }
                        else
                        {
                            await Alert("Information", "Please enter at least 1 digit", "OK");
                        }
                    }
                    catch (Exception exc)
                    {
                        await ManageExceptions(exc, "An error has occured searching products!");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }


        /// <summary>
        /// When AllowRecordSelection is false a tap does nothing; otherwise the product is passed
        /// back through PopPageModel and IsPopupCountInfo is set afterwards.
        /// </summary>
        public Command<Product> SelectedProductCommand
        {
            get
            {
                return new Command<Product>(async (objProduct) =>
                {
                    try
                    {
                        if (AllowRecordSelection)
                        {
                            await CoreMethods.PopPageModel(objProduct, false, true);
                            IsPopupCountInfo = true;
                        }
                    }
                    catch (Exception exc)
                    {
                        await ManageExceptions(exc, "An error has occured during selecting product!");
                    }
                });
            }
        }

        public Command<object> PrintLabelCommand
        {
            get
            {
                // The parameter is expected to be the SfListView; anything else makes the
                // ResetSwipe call throw before anything is printed.
                return new Command<object>(async (obj) =>
                {
                    try
                    {
                        (obj as SfListView).ResetSwipe(false);

                        // The swipe is reset before this lookup, so it is reset even when
                        // ItemIndex falls outside ProductList and the indexer throws.
                        var item = ProductList[ItemIndex];

                        await PrintStockLabel(item.ProductCode, "StockLabel");
                    }
                    catch (Exception exc)
                    {
                        await ManageExceptions(exc, "An error has occured during selecting product!");
                    }
                });
            }
        }
        #endregion


        #region // --- Methods --- //

        /// <summary>
        /// A null barcode throws on Trim and is caught in BarcodeScanned. Exactly one match returns
        /// that product to the previous page at once, while zero or several matches keep the page
        /// open and call EmitSuccess; for example, a code that matches three products lists all
        /// three.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            if (strBarcode.Trim().Length >= 1)
            {
                ProductBarcodeEntity objEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);

                if (objEntity != null)
                {
                    Search(objEntity.ProductCode);

                    if (ProductList.Count == 1)
                    {
                        await CoreMethods.PopPageModel(ProductList[0], false, true);
                    }
                    else
                    {
                        EmitSuccess();
                    }
                }
                else
                {
                    await Alert("Information", "Barcode is invalid!", "OK");
                }
            }
            else
            {
                await Alert("Information", "Please scan a barcode with at least 1 digit", "OK");
            }
        }

        /// <summary>
        /// Replaces ProductList with a new collection instead of clearing it, so PropertyChanged
        /// for ProductList fires before the rows are added, and the range add then raises one
        /// collection-changed notification.
        /// </summary>
        private void Search(string strText)
        {
            ProductList = new ObservableRangeCollection<Product>();

            List<Product> lstProducts = App.Database.QueryProducts(strText);

            if (lstProducts.Count > 0)
            {
                ProductList.AddRange(lstProducts, NotifyCollectionChangedAction.Add);
            }

            // For example, an empty query result gives TotalProducts 0 and HasRecords false.
            TotalProducts = ProductList.Count;

            HasRecords = TotalProducts > 0;
        }

        /// <summary>
        /// Does nothing when MobilePrintingAvailable is false. Failures, including a return value
        /// below 1, are caught here and sent to ManageExceptions, so callers never see them.
        /// </summary>
        private async Task PrintStockLabel(string strID, string strLabelName, int intPrintQty = 1)
        {
            try
            {
                if (AppSettings.Instance.MobilePrintingAvailable)
                {
                    int intRetVal = DBSQLMobileLabelPrinter.PrintLabel(
                        MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileStockLabelPrinterID,
                        strID, strLabelName, intPrintQty);

                    if (intRetVal < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured printing a label!");
            }
        }

        #endregion

        #region // --- Constructor --- //

        public ProductPageModel()
        {
            ProductList = new ObservableRangeCollection<Product>();
        }

        /// <summary>
        /// Any initData that is not a Boolean, including null, leaves AllowRecordSelection at its
        /// current value.
        /// </summary>
        public override void Init(object initData)
        {
            base.Init(initData);

            if (initData is Boolean)
            {
                AllowRecordSelection = (Boolean)initData;
            }
        }
        #endregion
    }
}
