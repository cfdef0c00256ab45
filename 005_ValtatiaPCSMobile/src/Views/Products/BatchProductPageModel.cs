/*
 * Loads batch product templates that match a barcode into a bindable list, with a product count
 * and a has-records flag. A barcode reaches ProcessBarcode either from the scanner callback or
 * from the search command, which also shows a loading screen around it. The scanner path uses a
 * busy flag so that only one scan is processed at a time. Select closes the page and passes the
 * chosen template back.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Views.Products
{
    public class BatchProductPageModel : BasePageModel, IBarcodeListener
    {
        #region Properties
        /// <summary>
        /// Set while a scanned barcode is being processed, so scan events that arrive meanwhile are
        /// dropped rather than queued.
        /// </summary>
        private bool m_blnScannerBusy;              //3870


        /// <summary>
        /// Being async void, this returns to the scanner at the first await. Because the reset is
        /// in finally, the flag is cleared even if ProcessBarcode throws, so later scans are not
        /// blocked for good.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {

            //3870 - prevent multiple event firing when scanner is managing bundle
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;
                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    m_blnScannerBusy = false;
                }
            }
        }




        /// <summary>
        /// Barcode Processing
        /// </summary>
        /// <param name="strBarcode"></param>
        /// <param name="strSymbolName"></param>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                // The list is emptied first, so a null or whitespace barcode leaves no products,
                // TotalProducts becomes 0 and HasRecords becomes false.
                ProductList = new ObservableRangeCollection<BatchProductTemplate>();
                if (string.IsNullOrWhiteSpace(strBarcode) == false)
                {
                    // The barcode is passed as both of the first two filter arguments.
                    var x = await BatchProductTemplate.GetProducts(AppSettings.Instance.SQLConnectionString,strBarcode,strBarcode, true);
                    ProductList = new ObservableRangeCollection<BatchProductTemplate>(x);
                    EmitSuccess();
                }
                // The count is set only when no exception occurs.
                TotalProducts = ProductList.Count;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                // This runs after an exception too, so the flag always follows TotalProducts: for
                // example, 3 matches give true and 0 give false.
                HasRecords = (TotalProducts > 0);
            }

        }

      

        private ObservableRangeCollection<BatchProductTemplate> m_ProductList;
        public ObservableRangeCollection<BatchProductTemplate> ProductList
        {
            get
            {
                return m_ProductList;
            }
            set
            {
                m_ProductList = value;
                RaisePropertyChanged("ProductList");
            }
        }

        private int m_intItemIndex;
        public int ItemIndex
        {
            get
            {
                return m_intItemIndex;
            }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }


        private int m_intTotalProducts;
        public int TotalProducts
        {
            get
            {
                return m_intTotalProducts;
            }
            set
            {
                m_intTotalProducts = value;
                RaisePropertyChanged("TotalProducts");
            }
        }

        private bool m_blnIsPopupCountInfo;
        public bool IsPopupCountInfo
        {
            get
            {
                return m_blnIsPopupCountInfo;
            }
            set
            {
                m_blnIsPopupCountInfo = value;
                RaisePropertyChanged("IsPopupCountInfo");
            }
        }

        /// <summary>
        /// Starts as true until the first search sets it.
        /// </summary>
        private bool m_blnHasRecords = true;
        public bool HasRecords
        {
            get
            {
                return m_blnHasRecords;
            }
            set
            {
                m_blnHasRecords = value;
                RaisePropertyChanged("HasRecords");
            }
        }

        private bool m_blnAllowRecordSelection = true;
        public bool AllowRecordSelection
        {
            get
            {
                return m_blnAllowRecordSelection;
            }
            set
            {
                m_blnAllowRecordSelection = value;
                RaisePropertyChanged("AllowRecordSelection");
            }
        }


        #endregion

        
        #region Commands

        public Command<string> SearchCommand { get; }
        /// <summary>
        /// ProcessBarcode already handles its own exceptions, so this catch sees only errors raised
        /// outside it, such as from ScreenLoading. An empty symbology name is passed because typed
        /// text has none.
        /// </summary>
        private async void Search(string strText)
        {
            try
            {
                await ScreenLoading("Please wait...");
                await ProcessBarcode(strText, "");


            }

            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured searching products!", true);
                return;
            }
            finally
            {
                // This runs on every path, including the early return from the catch, so the
                // loading screen is always closed.
                ScreenFinished();
            }
        }

        public BatchProductPageModel()
        {
            SearchCommand = new Command<string>(Search);
        }

        /// <summary>
        /// The selected template is passed back as the result when this page model is popped.
        /// </summary>
        public async void Select(BatchProductTemplate bitTemp)
        {
            await CoreMethods.PopPageModel(bitTemp, false, true);
        }
        #endregion
    }
}
