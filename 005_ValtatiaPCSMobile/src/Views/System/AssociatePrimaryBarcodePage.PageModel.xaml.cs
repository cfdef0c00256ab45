/*
 * Backs a page that ties a scanned primary EAN barcode to a product picked from a search. Scans
 * reach BarcodeScanned, which lets only one run at a time through a busy flag, and ProcessBarcode
 * stores a trimmed 12- or 13-character value in ProductEANBarcode. SearchCommand fills ProductList
 * from the local database. SaveCommand checks the barcode on SQL Server, writes it there and then
 * locally, and clears IsPopup unless an error occurred. View appearing and disappearing toggle the
 * busy flag, so scans are ignored while the page is hidden.
 */
using System;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.System
{
    public class AssociatePrimaryBarcodePageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Set while a scan is being handled and also while the view is hidden, so BarcodeScanned
        /// drops any input arriving then.
        /// </summary>
        private bool m_blnScannerBusy = false;
        private bool m_blnIsPopup = false;

        private ObservableCollection<Product> m_lstProductList = null;
        private Product m_pSelectedProduct = null;
        private string m_strProductEANBarcode;

        /// <summary>
        /// A scan that arrives while ProcessBarcode is still awaiting is discarded, not queued.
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
                finally
                {
                    // Cleared in finally so a failed scan does not leave the scanner blocked for
                    // good.
                    m_blnScannerBusy = false;
                }
            }
        }

        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged();
            }
        }

        public ObservableCollection<Product> ProductList
        {
            get { return m_lstProductList; }
            set
            {
                m_lstProductList = value;
                RaisePropertyChanged();
                // TotalProducts is computed from the list, so its change is raised together with
                // the list's.
                RaisePropertyChanged(nameof(TotalProducts));
            }
        }

        /// <summary>
        /// The number of products the search found (the page shows it as the total).
        /// </summary>
        public int TotalProducts => ProductList?.Count ?? 0;

        public Product SelectedProduct
        {
            get { return m_pSelectedProduct; }
            set
            {
                m_pSelectedProduct = value;
                RaisePropertyChanged();
            }
        }

        public string ProductEANBarcode
        {
            get { return m_strProductEANBarcode; }
            set
            {
                m_strProductEANBarcode = value;
                RaisePropertyChanged();
            }
        }

        async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            await ScreenLoading("Please wait");

            try
            {
                // Length is taken after trimming, so a 13-digit code with surrounding spaces
                // counts as 13, and the trimmed value is what gets stored.
                int intLen = strBarcode.Trim().Length;

                if(intLen == 12 || intLen == 13)
                {
                    ProductEANBarcode = strBarcode.Trim();
                    EmitSuccess();
                }
                else
                {
                    await Alert("Alert", "Barcode is invalid!", "OK");
                }
            }
            catch(Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        async Task Search(string strText)
        {
            await ScreenLoading("Please wait...");

            try
            {
                // Text shorter than three characters after trimming is rejected before any query.
                // For example, "ab " trims to 2 and only shows the alert.
                if (strText.Trim().Length >= 3)
                {
                    // Assigning a new collection rather than adding items makes the setter raise
                    // both ProductList and TotalProducts.
                    ProductList = new ObservableRangeCollection<Product>(App.Database.SearchProducts(strText));
                }
                else
                {
                    await Alert("Information", "Please enter at least 3 digits", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured searching products!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        async Task Save()
        {
            await ScreenLoading("Please wait...");

            // Stays false unless the barcode is already taken or an exception is handled; only
            // then does the popup remain open.
            bool blnIsError = false;
            try
            {
                // Applies the same 12-to-13 length rule as ProcessBarcode, but without trimming,
                // so a value set other than by scanning is checked exactly as given.
                if (ProductEANBarcode == null || ProductEANBarcode.Length > 13 || ProductEANBarcode.Length < 12)
                {
                    // Goes through the catch below, so ManageExceptions shows it and blnIsError
                    // keeps the popup open.
                    throw new AlertException("EAN Barcode is invalid!");
                }

                string strProductCode = DBSQLProduct.CheckEANBarcode(MyDeclaration.SQLConnectionString, ProductEANBarcode);

                // The barcode is assigned only when the server lookup returns no product code.
                // Otherwise the else branch names the product already holding it.
                if(strProductCode == string.Empty)
                {
                    int intRowsUpdated = DBSQLProduct.UpdateProductEAN(MyDeclaration.SQLConnectionString, SelectedProduct.ProductCode, ProductEANBarcode);

                    // The local copy and local database change only after the server reports at
                    // least one updated row. With zero rows nothing is shown, and the popup still
                    // closes because blnIsError stays false.
                    if (intRowsUpdated > 0)
                    {
                        SelectedProduct.ProductEANBarcode = ProductEANBarcode;
                        await App.Database.UpdateProduct(SelectedProduct);
                        await Alert(SelectedProduct.ProductCode, "Product: "+ SelectedProduct.ProductCode + " updated!", "OK");
                    }
                }
                else
                {
                    await Alert("Alert", "Primary Barcode: " + ProductEANBarcode + " is already associated with product: " + strProductCode + "!", "OK");
                    blnIsError = true;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured inserting records!", true);
                blnIsError = true;
            }
            finally
            {
                ScreenFinished();

                // Runs after ScreenFinished, so the loading screen is dismissed before the popup
                // closes.
                if (!blnIsError)
                {
                    IsPopup = false;
                }
            }
        }

        public Command SearchCommand { get; }

        public Command SaveCommand { get; }

        /// <summary>
        /// Re-enables scanning each time the page becomes visible.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = true;
        }

        public AssociatePrimaryBarcodePageModel() : base()
        {
            // The search text arrives as the command parameter from the view.
            SearchCommand= new Command<string>(async (strText) => {
                await Search(strText);
            });

            SaveCommand= new Command(async () => {
                await Save();
            });
        }

        public override async void Init(object initData)
        {
            base.Init(initData);

            try
            {
                
            }
            finally
            {
                // Makes sure the loading screen is dismissed once base initialization has run.
                ScreenFinished();
            }
        }
    }
}
