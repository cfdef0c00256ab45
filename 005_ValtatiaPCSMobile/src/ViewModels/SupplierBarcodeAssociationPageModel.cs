/*
 * Links a scanned or typed barcode to a product and a supplier, and saves that link. Barcodes come
 * in through BarcodeScanned or through the FullBarcode passed to Init, and ProcessBarcode turns
 * each into the Barcode property. A product search fills ProductList. Tapping a product loads its
 * stored barcodes and a supplier search text, and Add saves the association and then leaves
 * through Back. Suppliers are loaded once in Init and narrowed by FilterSuppliers, while IsPopup,
 * the scanner-busy flag and the static camera-scan flag are shared between these paths.
 */
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class SupplierBarcodeAssociationPageModel : BasePageModel, IBarcodeListener
    {
        #region Variables
        bool m_blnIsShowSupplier = true;
        int m_intItemIndex = -1;
        string m_strSearchSupplier = "";
        string m_barcode = "";
        /// <summary>
        /// Static, so it is shared by every instance of this page model. CameraScan sets it before
        /// the camera scanner opens, and ProcessBarcode reads it and clears it to reopen the popup
        /// once the scan result arrives.
        /// </summary>
        static public bool m_blnCameraScanCommand;
        /// <summary>
        /// Drops scans while one is still being processed or while the view is hidden.
        /// ViewIsDisappearing sets it to true and ViewIsAppearing clears it.
        /// </summary>
        bool m_blnScannerBusy;
        List<Supplier> m_suppliers = new List<Supplier>();
        ObservableRangeCollection<Supplier> m_lstFilteredSuppliers = new ObservableRangeCollection<Supplier>();

        /// <summary>
        /// The FullBarcode given to Init, or null. When set, SetSupplier can take a supplier code
        /// from it, and Back passes it along when popping the page.
        /// </summary>
        FullBarcode m_flBarcode;
        bool m_blnIsDeleteProductBarcode;

        string m_strSupplierProductCode = "";
        string m_strProductCodeText = "";

        bool m_IsPopup;

        ObservableRangeCollection<Product> m_productList;
        Product m_selectedProduct;
        string m_seachProduct;
        List<ProductBarcode> m_productBarcodeList;
        string m_productDescription;

        private Supplier m_sSupplier;

        #endregion

        #region Scanner
        /// <summary>
        /// A scan that arrives while the previous one is still running is dropped, not queued. The
        /// finally block clears the busy flag even if processing fails, so later scans are not
        /// blocked for good.
        /// </summary>
        async public void BarcodeScanned(string strBarcode, string strSymbologyName)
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
                    m_blnScannerBusy = false;
                }
            }
        }
        #endregion

        #region Properties
        public bool IsShowSupplier
        {
            set { m_blnIsShowSupplier = value; RaisePropertyChanged("IsShowSupplier"); }
            get { return m_blnIsShowSupplier; }
        }

        /// <summary>
        /// Both read the same setting, so exactly one of the pair is true at any time; this lets
        /// the view bind either form.
        /// </summary>
        public bool IsCameraScanEnabled => AppSettings.Instance.ShowCameraScanner;
        public bool IsCameraScanDisabled => !AppSettings.Instance.ShowCameraScanner;

        public int ItemIndex
        {
            set { m_intItemIndex = value; RaisePropertyChanged("ItemIndex"); }
            get { return m_intItemIndex; }
        }

        public bool IsDeleteProductBarcode
        {
            set { m_blnIsDeleteProductBarcode = value; RaisePropertyChanged("IsDeleteProductBarcode"); }
            get { return m_blnIsDeleteProductBarcode; }
        }

        public string SearchSupplier
        {
            set { m_strSearchSupplier = value; RaisePropertyChanged("SearchSupplier"); }
            get { return m_strSearchSupplier; }
        }
        public bool IsPopup
        {
            set { m_IsPopup = value; RaisePropertyChanged("IsPopup"); }
            get { return m_IsPopup; }
        }
        public ObservableRangeCollection<Product> ProductList
        {
            set { m_productList = value; RaisePropertyChanged("ProductList"); }
            get { return m_productList; }
        }
        public Product SelectedProduct
        {
            set { m_selectedProduct = value; RaisePropertyChanged("SelectedProduct"); }
            get { return m_selectedProduct; }
        }
        public string SeachProduct
        {
            set { m_seachProduct = value; RaisePropertyChanged("SeachProduct"); }
            get { return m_seachProduct; }
        }
        public List<ProductBarcode> ProductBarcodeList
        {
            set { m_productBarcodeList = value; RaisePropertyChanged("ProductBarcodeList"); }
            get { return m_productBarcodeList; }
        }
        public string ProductDescription
        {
            set { m_productDescription = value; RaisePropertyChanged("ProductDescription"); }
            get { return m_productDescription; }
        }
        public string Barcode
        {
            set { m_barcode = value; RaisePropertyChanged("Barcode"); }
            get { return m_barcode; }
        }
        public Supplier Supplier
        {
            set { m_sSupplier = value; RaisePropertyChanged("Supplier"); }
            get { return m_sSupplier; }
        }
        public List<Supplier> Suppliers
        {
            set { m_suppliers = value; RaisePropertyChanged("Suppliers"); }
            get { return m_suppliers; }
        }
        public ObservableRangeCollection<Supplier> FilteredSuppliers
        {
            set { m_lstFilteredSuppliers = value; RaisePropertyChanged("FilteredSuppliers"); }
            get { return m_lstFilteredSuppliers; }
        }
        public string SupplierProductCode
        {
            set { m_strSupplierProductCode = value; RaisePropertyChanged("SupplierProductCode"); }
            get { return m_strSupplierProductCode; }
        }
        public string ProductCodeText
        {
            set { m_strProductCodeText = value; RaisePropertyChanged("ProductCodeText"); }
            get { return m_strProductCodeText; }
        }
        #endregion

        #region Events

        /// <summary>
        /// A new Command is built each time this property is read. The text is trimmed before its
        /// length is checked, so " 12 " counts as 2 characters and shows the alert instead of
        /// querying the local database.
        /// </summary>
        public Command SearchCommand => new Command<string>(async (strText) =>
        {
            try
            {
                await ScreenLoading("Please wait...");

                if (strText.Trim().Length >= 3)
                {
                    ProductList = new ObservableRangeCollection<Product>(App.Database.SearchProducts(strText));
                }
                else
                {
                    await Alert("Information", "Please enter at least 3 digits", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured searching product!");
            }
            finally
            {
                ScreenFinished();
            }
        });
        public Command AddProductBarcode { get; }
        /// <summary>
        /// The checks run in order: product, then barcode, then supplier. The first missing value
        /// raises an AlertException, which ManageExceptions handles. After a successful save, the
        /// barcode and supplier product code fields are cleared and the selected product's barcode
        /// list is reloaded.
        /// </summary>
        private async void Add()
        {
            try
            {
                if (SelectedProduct == null)
                {
                    throw new AlertException("No Product has been Selected!");
                }
                if (Barcode == null || Barcode == "")
                {
                    throw new AlertException("Product Barcode is invalid or null!");
                }
                if (Supplier == null)
                {
                    throw new AlertException("Supplier Name has not been entered!");
                }
                await AssociateBarcode(Barcode, SelectedProduct.ProductCode, Supplier.SupplierName, Supplier.SupplierCode, SupplierProductCode);

                Barcode = "";
                SupplierProductCode = "";

                ProductBarcodeList = DBSQLProductBarcode.GetProductBarcodes(MyDeclaration.SQLConnectionString, SelectedProduct.ProductCode);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured add product barcode!");
            }
            finally
            {
                // Back runs in the finally block, so the popup closes whether the save succeeded
                // or a validation alert was shown. If the page was opened with a FullBarcode, the
                // page is also popped in both cases.
                ScreenFinished();
                Back();
            }
        }
        public Command DeleteCommand { get; }
        /// <summary>
        /// An ItemIndex of -1, its starting value, means no row is selected, so only the loading
        /// screen is shown. The barcode text is read before the row is deleted so the confirmation
        /// message can name it. SetProductBarcodes then replaces the list with a fresh query.
        /// </summary>
        private async void Delete()
        {
            await ScreenLoading("Loading...");
            try
            {
                if (ItemIndex > -1)
                {
                    if (await Alert("Product Barcode", "Are you sure you wish to remove?", "Yes", "No"))
                    {
                        var strBarcode = ProductBarcodeList[ItemIndex].ProductAltEANBarcode;
                        await DBSQLProductBarcode.DeleteProductBarcode(MyDeclaration.SQLConnectionString, ProductBarcodeList[ItemIndex]);
                        await Alert("Product Barcode", $"Product Barcode ({strBarcode}) Removed!", "Ok");
                        SetProductBarcodes();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command ItemTappedCommand { get; }
        /// <summary>
        /// Only a Product argument changes the selection; the popup opens for any tapped object.
        /// SelectedProduct must be set before SetProductBarcodes and SetSupplier run, because both
        /// read its ProductCode.
        /// </summary>
        private async void ItemTapped(object itemData)
        {
            await ScreenLoading("Loading...");
            try
            {
                if (itemData is Product)
                {
                    SelectedProduct = itemData as Product;
                    ProductDescription = SelectedProduct.ProductDescription;
                    SetProductBarcodes();
                    SetSupplier();
                }
                IsPopup = true;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }
        public Command CameraScanCommand { get; }
        /// <summary>
        /// Records whether the popup was open, and camera scanning allowed, at the moment the
        /// camera is launched. ProcessBarcode can then reopen the popup when the camera scan
        /// returns.
        /// </summary>
        private async void CameraScan()
        {
            await ScreenLoading("Loading...");
            try
            {
                m_blnCameraScanCommand = IsPopup && IsCameraScanEnabled;
                CameraScannerCommand.Execute(null);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }
        public Command FilterSuppliersCommand { get; }
        #endregion

        /// <summary>
        /// Splits by trimmed length. Codes of 14 characters or fewer go through EAN13Parser, and
        /// longer ones go through EAN-128 parsing. For example, a 13-digit retail code takes the
        /// first branch, and a 20-character string starting with "00" takes the second and is
        /// rejected as a pallet code.
        /// </summary>
        async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                // The length comes from the trimmed text, but the parsers and the "00" prefix
                // check get the untrimmed strBarcode.
                int barLen = strBarcode.Trim().Length;

                if (barLen <= 14)
                {

                    EAN13Parser eAN13Parser = new EAN13Parser(strBarcode, MyDeclaration.PriceEmbeddedBarcodeFormat, strSymbolName);
                    String strProductCode = eAN13Parser.ProductCode;

                    // Price-embedded codes are rejected outright, and the message tells the user
                    // how to map them another way.
                    if (eAN13Parser.IsEAN13RetailEmbeddedBarcode)
                    {
                        throw new AlertException("Invalid Barcode, Barcode is a Price Embedded and cannot be associated. Please append the barcodes customer code to the Cust Code field for the intended product and Download Data afterwards!");
                    }
                    else
                    {
                        // A result of -1 from ConvertToLong is treated as a non-numeric product
                        // code and rejected. EmitSuccess is called only on this EAN-13 success
                        // path, not for EAN-128 codes.
                        if (Converters.ConvertToLong(strProductCode) != -1)
                        {
                            Barcode = strProductCode;
                            EmitSuccess();
                        }
                        else
                        {
                            throw new AlertException("Invalid Barcode, EAN13 Barcode is invalid!");
                        }
                    }
                }
                else
                {
                    // Only strings of 19 or 20 characters that start with "00" are refused. Other
                    // long codes starting with "00" go on to EAN-128 parsing.
                    if (strBarcode.StartsWith("00"))
                    {
                        if (barLen == 19 || barLen == 20)
                        {
                            throw new AlertException("Invalid Barcode, this is a Pallet Barcode!");
                        }
                    }


                    Barcoding.Parsing.EAN128 eancode = BarcodeHelper.GetEAN128(strBarcode);
                    String strProductGTIN = eancode.ValueBarcodeWOCheckDigit;
                    // A missing value becomes an empty string, so the GTIN branch below never
                    // assigns null to Barcode.
                    strProductGTIN = strProductGTIN == null ? "" : strProductGTIN;

                    // With a GTIN, Barcode holds the GTIN without its check digit. Without one,
                    // the raw scanned string is kept unchanged.
                    if (eancode.HasGTIN)
                    {
                        Barcode = strProductGTIN;
                    }
                    else
                    {
                        Barcode = strBarcode;
                    }
                }

                // This line is reached only when no exception was thrown. After a rejected scan,
                // the camera flag stays set until a later scan succeeds.
                if (m_blnCameraScanCommand)
                {
                    IsPopup = true;
                    m_blnCameraScanCommand = false;
                }

            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Does nothing when the supplier picker is hidden. A supplier code carried in the
        /// FullBarcode wins; otherwise the product's stored supplier code is read from the local
        /// database, which requires SelectedProduct to be set. Only the search text changes here;
        /// Supplier itself changes only when FilterSuppliers runs.
        /// </summary>
        public async void SetSupplier()
        {
            try
            {
                if (IsShowSupplier)
                {
                    if (m_flBarcode != null)
                    {
                        if (m_flBarcode.HasSupplier)
                        {
                            SearchSupplier = m_flBarcode.SupplierCode;
                        }
                        else
                        {
                            SearchSupplier = App.Database.GetProductSupplierCode(SelectedProduct.ProductCode);
                        }
                    }
                    else
                    {
                        SearchSupplier = App.Database.GetProductSupplierCode(SelectedProduct.ProductCode);
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting product barcodes!");
            }
        }

        /// <summary>
        /// Reads through the SQL Server connection string, not App.Database. A failure is reported
        /// through ManageExceptions, and the existing list is left in place.
        /// </summary>
        public async void SetProductBarcodes()
        {
            try
            {
                ProductBarcodeList = DBSQLProductBarcode.GetProductBarcodes(MyDeclaration.SQLConnectionString, SelectedProduct.ProductCode);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting product barcodes!");
            }
        }

        /// <summary>
        /// Matches the search text case-insensitively as a substring of either the supplier code or
        /// the name, and sorts the matches by name. Blank or whitespace-only text lists every
        /// supplier. For example, "ab" matches code "AB01" and name "Cabot". The selection is then
        /// reset to the first match, or to null when nothing matches.
        /// </summary>
        public async void FilterSuppliers()
        {
            try
            {
                if (Suppliers != null)
                {
                    // Clearing and refilling the same collection keeps the instance the view is
                    // bound to, so the view sees the change.
                    FilteredSuppliers.Clear();
                    List<Supplier> tempPickUpDepotList = new List<Supplier>();

                    if (!string.IsNullOrWhiteSpace(SearchSupplier))
                    {
                        tempPickUpDepotList = Suppliers.Where(s => s.SupplierCode.ToLower().Contains(SearchSupplier.ToLower()) || s.SupplierName.ToLower().Contains(SearchSupplier.ToLower())).OrderBy(c => c.SupplierName).ToList();
                    }
                    else
                    {
                        tempPickUpDepotList = Suppliers.OrderBy(c => c.SupplierName).ToList();
                    }

                    if (tempPickUpDepotList.Count > 0)
                    {
                        FilteredSuppliers.AddRange(tempPickUpDepotList, System.Collections.Specialized.NotifyCollectionChangedAction.Add);
                    }

                    if (FilteredSuppliers.Count > 0)
                    {
                        Supplier = FilteredSuppliers[0];
                    }
                    else
                    {
                        Supplier = null;
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting suppliers!");
            }
        }

        /// <summary>
        /// Always closes the popup. The page is popped only when it was opened with a FullBarcode,
        /// and that object is passed back.
        /// </summary>
        async public void Back()
        {
            IsPopup = false;

            if (m_flBarcode != null)
            {
                await CoreMethods.PopPageModel(m_flBarcode, false, true);
            }
        }

        /// <summary>
        /// These commands are created once here, unlike SearchCommand, which is rebuilt on each
        /// read.
        /// </summary>
        public SupplierBarcodeAssociationPageModel()
        {
            AddProductBarcode = new Command(Add);
            DeleteCommand = new Command(Delete);
            ItemTappedCommand = new Command<object>((itemData) => { ItemTapped(itemData); });
            CameraScanCommand = new Command(CameraScan);
            FilterSuppliersCommand = new Command(FilterSuppliers);
        }

        /// <summary>
        /// Suppliers are loaded and an initial supplier chosen before the incoming barcode is
        /// processed. Any failure along the way is reported through ManageExceptions, and the later
        /// steps are skipped.
        /// </summary>
        async public override void Init(object initData)
        {
            base.Init(initData);
            try
            {
                Suppliers = App.Database.GetSuppliers();

                FilteredSuppliers = new ObservableRangeCollection<Supplier>(Suppliers.OrderBy(c => c.SupplierName));

                // In CyreBex mode the supplier picker is hidden and the supplier with code "0" is
                // used. That supplier may be null if no such row exists.
                if (IsCyreBex)
                {
                    IsShowSupplier = false;
                    Supplier = FilteredSuppliers.FirstOrDefault(s => s.SupplierCode == "0");
                }
                else
                {
                    IsShowSupplier = true;
                    // Outside CyreBex mode, the default is the first supplier in name order, and
                    // it stays null when the list is empty.
                    if (FilteredSuppliers.Count > 0)
                    {
                        Supplier = FilteredSuppliers[0];
                    }
                }

                // The label for the product code field changes for DrasaLor.
                ProductCodeText = IsDrasaLor ? "Supplier Code" : "Product Code";

                // If initData is not a FullBarcode, no barcode is prefilled, and Back will only
                // close the popup.
                var flBarcode = initData as FullBarcode;

                if (flBarcode != null)
                {
                    m_flBarcode = flBarcode;
                    await ProcessBarcode(m_flBarcode.Barcode, m_flBarcode.SymbolName);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured initial load!");
            }
        }

        /// <summary>
        /// Re-enables the scan gate in BarcodeScanned when the page becomes visible again.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }

        /// <summary>
        /// Closes the scan gate so scans made while another page is showing are ignored here.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = true;
        }
    }
}
