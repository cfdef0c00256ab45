/*
 * Lets the user link a supplier product barcode to a product barcode. Setup creates three services
 * that share one SqlConnection, loads the barcode combination setup, picks the combination whose
 * transaction type is "P", and hands the page controls to SupplierBarcodeAssociationService, which
 * holds most of the state (supplier selection, BarcodeResult, SupplierSetupDefault and the camera
 * flags). Typed or scanned text is checked against the identifier prefix and the expected length,
 * then looked up and added through the service. Tapping a list row or matching a supplier search
 * writes the part numbers back to the previous page and pops. Most handlers read the setup fields,
 * so they depend on setup having completed.
 */
using Valtatia.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class SupplierBarcodeAssociationPage : BaseScannerPage
    {
        /// <summary>
        /// Single connection handed to every service built in InitialSetup, so they all work
        /// against the same database session object.
        /// </summary>
        private SqlConnection _sqlConnection = null;
        private AuthenticationService _authenticationService = null;
        private SupplierBarcodeAssociationService _supplierBarcodeAssociationService = null;
        private ProductBarcodeService _productBarcodeService = null;
        /// <summary>
        /// Loaded by GetCombinationSetup; supplies Separator, IdentifierLength, TotalLength and the
        /// Combinations list used by the length and split checks below.
        /// </summary>
        private barcodeCombinationDTO _barcodeCombinationSetup = null;
        /// <summary>
        /// First combination whose TransactionType upper-cases to "P"; it supplies Identifier,
        /// IdentifierOrder, Length, PartNum and PartNumSupplier.
        /// </summary>
        private productCombinationSetupDTO _productCombinationSetup = null;
        /// <summary>
        /// Set only by the list constructor and passed to every SearchProductBarcode call; it stays
        /// null for the default constructor.
        /// </summary>
        private List<productBarcodeDTO> _productBarcodeDTO = null;
        public SupplierBarcodeAssociationPage()
        {
            InitializeComponent();
            // InitialSetup runs asynchronously, and the constructor continues once the first await
            // inside it yields. The setup DTO fields stay null until GetCombinationSetup returns.
            InitialSetup();
            this.SetFocus(txtBarcodeCamera);
            // The scanner service is optional; the ScanReceived subscription is made only when
            // DependencyService resolves an instance.
            scanningService = DependencyService.Get<ScannerService>();
            if (null != scanningService)
            {
                scanningService.ScanReceived += this.ScanReceived;
            }
        }

        private void ScanReceived(string scanResult)
        {
        }

        /// <summary>
        /// Builds the services, loads and validates the combination setup, then binds controls
        /// through SetUp. Missing setup shows an alert and pops the page.
        /// </summary>
        private async global::System.Threading.Tasks.Task InitialSetup()
        {
            searchBar.SearchCommand = new Command<string>(async (text) =>
            {
                await SearchInformation(text);
            });

            // Assigns the search bar's text as it is at this moment, not a live binding, so the
            // command gets this string rather than text typed later.
            searchBar.SearchCommandParameter = searchBar.Text;
            this._sqlConnection = new SqlConnection();
            this._authenticationService = new AuthenticationService(this._sqlConnection);
            this._supplierBarcodeAssociationService = new SupplierBarcodeAssociationService(this._sqlConnection);
            this._productBarcodeService = new ProductBarcodeService(this._sqlConnection);
            this._barcodeCombinationSetup = await this._supplierBarcodeAssociationService.GetCombinationSetup();
            // A null Separator counts as missing because of the ?? "", and a whitespace-only
            // separator such as " " trims to "" and also counts as missing.
            if (_barcodeCombinationSetup == null || (_barcodeCombinationSetup.Separator ?? "").Trim() == "")
            {
                await Page.DisplayAlert("Alert", $"Supplier product barcode setup is not available.", "OK");
                await PopAsync();
                return;
            }
            // ToUpper makes "p" match as well, and a null TransactionType becomes "" so it never
            // matches. FirstOrDefault yields null when nothing matches.
            _productCombinationSetup = _barcodeCombinationSetup.Combinations.Where(x => (x.TransactionType ?? "").ToUpper() == "P").FirstOrDefault();
            // Runs before the null check, so the service receives null when no "P" combination
            // exists, and the page then pops.
            _supplierBarcodeAssociationService.SetProductBarcode(_productCombinationSetup);
            if (_productCombinationSetup == null)
            {
                await Page.DisplayAlert("Alert", $"Supplier product barcode setup is not available.", "OK");
                await PopAsync();
                return;
            }
            SetUp();
            butCancel.TextColor = Color.White;
            butCancel.FontSize = 20;
            txtBarcodeCamera.Focus();
        }

        private async global::System.Threading.Tasks.Task SetUp()
        {
            _supplierBarcodeAssociationService.SetupControls(productBarcodeList, txtBarcode, eSearchSupplier, txtBarcodeCamera, btnAddBarcode, eSearchSupplierCamera);
        }

        /// <summary>
        /// Takes a single DTO; the InitialSetup called here is not the parameterless variant, so no
        /// focus or scanner subscription happens in this constructor.
        /// </summary>
        public SupplierBarcodeAssociationPage(productBarcodeDTO productBarcodeDTO)
        {
            InitializeComponent();
            InitialSetup(productBarcodeDTO);
        }

        public SupplierBarcodeAssociationPage(List<productBarcodeDTO> productBarcodeDTO)
        {
            InitializeComponent();
            InitialSetup(productBarcodeDTO);
        }

        /// <summary>
        /// Same setup sequence as the parameterless InitialSetup, but first stores the list so that
        /// searches filter it, and ends with an initial search instead of focusing the camera
        /// field.
        /// </summary>
        private async global::System.Threading.Tasks.Task InitialSetup(List<productBarcodeDTO> productBarcodeDTO)
        {
            this._productBarcodeDTO = productBarcodeDTO;
            searchBar.SearchCommand = new Command<string>(async (text) =>
            {
                await SearchInformation(text);
            });

            searchBar.SearchCommandParameter = searchBar.Text;
            this._sqlConnection = new SqlConnection();
            this._authenticationService = new AuthenticationService(this._sqlConnection);
            this._supplierBarcodeAssociationService = new SupplierBarcodeAssociationService(this._sqlConnection);
            this._productBarcodeService = new ProductBarcodeService(this._sqlConnection);
            this._barcodeCombinationSetup = await this._supplierBarcodeAssociationService.GetCombinationSetup();
            if (_barcodeCombinationSetup == null || (_barcodeCombinationSetup.Separator ?? "").Trim() == "")
            {
                await Page.DisplayAlert("Alert", $"Supplier product barcode setup is not available.", "OK");
                await PopAsync();
                return;
            }
            _productCombinationSetup = _barcodeCombinationSetup.Combinations.Where(x => (x.TransactionType ?? "").ToUpper() == "P").FirstOrDefault();
            _supplierBarcodeAssociationService.SetProductBarcode(_productCombinationSetup);
            if (_productCombinationSetup == null)
            {
                await Page.DisplayAlert("Alert", $"Supplier product barcode setup is not available.", "OK");
                await PopAsync();
                return;
            }
            SetUp();
            butCancel.TextColor = Color.White;
            butCancel.FontSize = 20;
            // A null search text asks the service to list entries from the stored list with no
            // filter text applied by this page.
            await SearchInformation(null);
        }

        /// <summary>
        /// Forwards to the service with the stored list; the body contains no await, so it
        /// completes synchronously.
        /// </summary>
        private async global::System.Threading.Tasks.Task SearchInformation(string text)
        {
            _supplierBarcodeAssociationService.SearchProductBarcode(text, _productBarcodeDTO);
        }

        /// <summary>
        /// A tapped row takes one of three paths. A barcode without the configured identifier, and
        /// not equal to the supplier default, replaces the detail and selects at once. A related
        /// barcode is first checked with FindBarcode.
        /// </summary>
        private void LvItems_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            var productBarcode = e.ItemData as productBarcodeDTO;
            if (productBarcode != null)
            {
                if (!HasRelatedBarcode(productBarcode.Barcode))
                {
                    if (!IsDefault(productBarcode.Barcode))
                    {
                        _supplierBarcodeAssociationService.ClearProductBarcodeDetail();
                        _supplierBarcodeAssociationService.SetProductBarcodeDetail(productBarcode);
                        SelectBarcode();
                    }
                }
                else
                {
                    //search the supplier
                    var supplierProductCode = _supplierBarcodeAssociationService.FindBarcode(productBarcode.Barcode, out string message);
                    if (string.IsNullOrWhiteSpace(supplierProductCode))
                    {
                        // FindBarcode gave no code but gave a message: the message is logged, and
                        // selection goes ahead only when quote handheld mode is off.
                        if (message.Trim() != "")
                        {
                            Debug($"{message}");

                            if (!SettingUtils.GetEnableQuoteHandheld())
                                SelectBarcode();
                        }
                        else
                        {
                            // No code and a blank message: the detail is set without clearing the
                            // old one and without selecting, so the page stays open.
                            _supplierBarcodeAssociationService.SetProductBarcodeDetail(productBarcode);
                        }
                    }
                    else
                    {
                        // FindBarcode returned a supplier product code, so the detail is replaced
                        // and the page closes through SelectBarcode.
                        _supplierBarcodeAssociationService.ClearProductBarcodeDetail();
                        _supplierBarcodeAssociationService.SetProductBarcodeDetail(productBarcode);
                        SelectBarcode();
                    }
                }
            }
        }

        /// <summary>
        /// Only when the service reports a valid supplier product does it write txtBarcode under
        /// PartNum and the camera text under PartNumSupplier, then pop and refresh the previous
        /// page. Otherwise it toasts and stays.
        /// </summary>
        private async void SelectBarcode()
        {
            if (_supplierBarcodeAssociationService.IsSupplierProductValid())
            {
                _supplierBarcodeAssociationService.SetProductBarcodeInCurrentPageValue(_productCombinationSetup.PartNum, txtBarcode.Text);
                _supplierBarcodeAssociationService.SetProductBarcodeInCurrentPageValue(_productCombinationSetup.PartNumSupplier, txtBarcodeCamera.Text);
                await PopAsyncAndRefreshContent(this);
            }
            else
            {
                Toast("Supplier product barcode is not valid");
            }
        }

        private async void ButCancel_Clicked(object sender, EventArgs e)
        {
            await PopAsync();
        }

        /// <summary>
        /// The page closes only when the validator reports a valid value; invalid changes are
        /// ignored.
        /// </summary>
        private async void NullableValueValidator_ValidValueChanged(object sender, Validator.ValidValueChangedEventArgs e)
        {
            if (e.IsValid)
                await PopAsync();
        }

        private void ClearBarcodeStateValue()
        {
        }
        private async void PurchaseItemEditClosed(object sender, FreshMvvm.CoreNavEventArgs e)
        {
            // Reloads this page's content when the navigated edit page closes.
            await RefreshContent(this);
        }

        /// <summary>
        /// Setting IsCameraScanned makes the non-default branch of TxtBarcodeCamera_TextChanged and
        /// all of ButCameraAdd_Clicked return early. The null check covers the case where the
        /// service has not been created yet.
        /// </summary>
        protected override void OnAppearing()
        {
            if (_supplierBarcodeAssociationService != null)
                this._supplierBarcodeAssociationService.IsCameraScanned = true;
            base.OnAppearing();
            SetFocus(txtBarcodeCamera);
        }
        /// <summary>
        /// Returns false when no "P" combination exists. With UseIdentifier, the first
        /// IdentifierLength characters are compared to Identifier: with length 3, "ABC123" gives
        /// "ABC", and "AB" is too short so the result is false. Without UseIdentifier the whole
        /// barcode must equal Identifier.
        /// </summary>
        private bool HasRelatedBarcode(string fullBarcode)
        {
            int barcodeStartPos = 0;
            string identifier = fullBarcode;
            if (_productCombinationSetup != null)
            {
                if (_productCombinationSetup.UseIdentifier)
                {
                    if (fullBarcode == null || fullBarcode.Length < _barcodeCombinationSetup.IdentifierLength)
                        return false;
                    barcodeStartPos = _barcodeCombinationSetup.IdentifierLength;
                    identifier = fullBarcode.Substring(0, _barcodeCombinationSetup.IdentifierLength);
                }
            }
            else
                return false;
            return identifier == _productCombinationSetup.Identifier;
        }

        /// <summary>
        /// Exact, case-sensitive match against the supplier default from the service.
        /// </summary>
        private bool IsDefault(string barcode)
        {
            return barcode == _supplierBarcodeAssociationService.SupplierSetupDefault;
        }

        /// <summary>
        /// Acts only when a supplier default is configured. It auto-adds once the text carries the
        /// identifier and its length equals the combination Length minus IdentifierLength; for
        /// example Length 12 and IdentifierLength 3 fire at 9 characters.
        /// </summary>
        private void TxtBarcode_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (sender is Entry txtBarcode)
            {
                if (!string.IsNullOrWhiteSpace(_supplierBarcodeAssociationService.SupplierSetupDefault))
                {
                    Debug($"SetupDefault:{_supplierBarcodeAssociationService.SupplierSetupDefault}");
                    if (!HasRelatedBarcode(txtBarcode.Text))
                    {
                        return;
                    }
                    else if (txtBarcode.Text.Length == _productCombinationSetup.Length - _barcodeCombinationSetup.IdentifierLength)
                    {
                        DoAddProductBarcode();
                    }
                }
            }
        }

        /// <summary>
        /// The service resolves the supplier from the typed text. If the result is valid and equals
        /// the default, the page selects when FindBarcode finds no existing code. Otherwise it
        /// selects only when exactly one product is listed, that barcode carries the identifier,
        /// and FindBarcode finds no code.
        /// </summary>
        private async void ESearchSupplier_TextChanged(object sender, TextChangedEventArgs e)
        {
            _supplierBarcodeAssociationService.GetSupplier(eSearchSupplier.Text);
            if (_supplierBarcodeAssociationService.IsSupplierProductValid())
            {
                if (IsDefault(_supplierBarcodeAssociationService.BarcodeResult))
                {
                    string supplierProductCode = _supplierBarcodeAssociationService.FindBarcode(_supplierBarcodeAssociationService.BarcodeResult, out string message);
                    if (string.IsNullOrWhiteSpace(supplierProductCode))
                    {
                        SelectBarcode();
                    }
                }
                else
                {
                    if (_supplierBarcodeAssociationService.TotalProducts == 1)
                    {
                        string barCode = _supplierBarcodeAssociationService.ProductBarcodes.ProductBarcode[0].Barcode;
                        if (HasRelatedBarcode(barCode))
                        {
                            string supplierProductCode = _supplierBarcodeAssociationService.FindBarcode(barCode, out string message);
                            if (string.IsNullOrWhiteSpace(supplierProductCode))
                            {
                                SelectBarcode();
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Add product barcode if the product lookup finds no existing code.
        /// </summary>
        public bool AddProductBarcode(string addBarcode, out string message)
        {
            // When the lookup finds a code, the method returns false with the lookup's message,
            // which callers show. When nothing is found, the message is replaced by the add call's
            // message.
            string code = _supplierBarcodeAssociationService.LookUpProduct(addBarcode, out message);
            if (string.IsNullOrWhiteSpace(code))
            {
                return _supplierBarcodeAssociationService.AddProductBarcode(addBarcode, out message);
            }
            return false;
        }

        /// <summary>
        /// With a supplier default, this follows the same rule as TxtBarcode_TextChanged and then
        /// returns. Without one, it is skipped while IsCameraScanned is set. When the identifier
        /// and length match, it marks a camera scan before adding.
        /// </summary>
        private async void TxtBarcodeCamera_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (sender is Entry txtBarcode)
            {
                {
                    if (!string.IsNullOrWhiteSpace(_supplierBarcodeAssociationService.SupplierSetupDefault))
                    {
                        Debug($"SetupDefault:{_supplierBarcodeAssociationService.SupplierSetupDefault}");
                        if (!HasRelatedBarcode(txtBarcode.Text))
                        {
                            return;
                        }
                        else if (txtBarcode.Text.Length == _productCombinationSetup.Length - _barcodeCombinationSetup.IdentifierLength)
                        {
                            DoAddProductBarcode();
                        }
                        return;
                    }
                    if (_supplierBarcodeAssociationService.IsCameraScanned)
                    {
                        return;
                    }

                    if (!HasRelatedBarcode(txtBarcode.Text))
                    {
                        return;
                    }
                    else if (txtBarcode.Text.Length == _productCombinationSetup.Length - _barcodeCombinationSetup.IdentifierLength)
                    {
                        _supplierBarcodeAssociationService.SetCameraScan(true);
                        DoAddProductBarcode();
                    }
                }
            }
        }

        /// <summary>
        /// The full-length check reads txtBarcode, while the duplicate check and the added value
        /// come from txtBarcodeCamera. In default-supplier mode the stored BarcodeResult is added
        /// instead of the camera text.
        /// </summary>
        private void DoAddProductBarcode()
        {
            if (!IsFullProductBarcode())
            {
                Toast($"Full barcode must be {_barcodeCombinationSetup.TotalLength.ToString()}");
                return;
            }
            if (_supplierBarcodeAssociationService.IsDuplicateBarcode(txtBarcodeCamera.Text))
            {
                Toast("Barcode already exists.");
                SetFocus(txtBarcodeCamera);
            }
            else
            {
                string newBarcode = txtBarcodeCamera.Text;
                if (!string.IsNullOrWhiteSpace(_supplierBarcodeAssociationService.SupplierSetupDefault))
                {
                    // The supplier default is passed as inputBarcode; string.Format("{0}", ...)
                    // turns it into a non-null string, so IsSelected takes its split-and-compare
                    // branch.
                    if (!IsSelected(eSearchSupplierCamera.Text, string.Format("{0}", _supplierBarcodeAssociationService.SupplierSetupDefault)))
                        return;
                    if (!HasRelatedBarcode(txtBarcodeCamera.Text))
                    {
                        return;
                    }
                    else
                        newBarcode = _supplierBarcodeAssociationService.BarcodeResult;
                }
                else
                {
                    // Passing no arguments sends IsSelected down its null/null path, which shows a
                    // prompt toast.
                    if (!IsSelected())
                        return;
                }
                string message;
                var addNewBarcode = AddProductBarcode(newBarcode, out message);
                if (addNewBarcode)
                {
                    txtBarcode.Text = _supplierBarcodeAssociationService.GetBarcode();
                }
                else
                {
                    if (!string.IsNullOrWhiteSpace(message))
                    {
                        ToastLong($"{message}");
                    }
                }
                // The camera field is always cleared after an attempt. Supplier text and the
                // service selection are reset only without a default, so default mode keeps the
                // supplier for the next scan.
                txtBarcodeCamera.Text = "";
                if (string.IsNullOrWhiteSpace(_supplierBarcodeAssociationService.SupplierSetupDefault))
                {
                    eSearchSupplierCamera.Text = "";
                    _supplierBarcodeAssociationService.SetFinalBarcode("");
                    _supplierBarcodeAssociationService.SetSelectedSupplierProduct("");
                }
            }
        }

        /// <summary>
        /// Nothing happens while IsCameraScanned is set. Both branches also need IsCameraScan to be
        /// false.
        /// </summary>
        private void ButCameraAdd_Clicked(object sender, EventArgs e)
        {
            if (_supplierBarcodeAssociationService.IsCameraScanned)
            {
                return;
            }

            if (!string.IsNullOrWhiteSpace(_supplierBarcodeAssociationService.SupplierSetupDefault))
            {
                if (!this._supplierBarcodeAssociationService.IsCameraScan)
                {
                    // The flag is set before validation, so a failed check still leaves it set and
                    // later clicks in this branch do nothing until the service resets it.
                    _supplierBarcodeAssociationService.SetCameraScan(true);
                    if (!IsFullProductBarcode())
                    {
                        Toast($"Full barcode must be {_barcodeCombinationSetup.TotalLength.ToString()}");
                        return;
                    }
                    string newBarcode = txtBarcodeCamera.Text;
                    if (!IsSelected(eSearchSupplierCamera.Text, string.Format("{0}", _supplierBarcodeAssociationService.SupplierSetupDefault)))
                        return;
                    if (!HasRelatedBarcode(txtBarcodeCamera.Text))
                    {
                        return;
                    }
                    else
                        newBarcode = _supplierBarcodeAssociationService.BarcodeResult;
                    string message;
                    // Checks the resolved BarcodeResult for the identifier prefix as well, not
                    // only the scanned text.
                    if (!HasRelatedBarcode(newBarcode))
                    {
                        ToastLong($"Barcode prefix is not match with setup.");
                        return;
                    }
                    var addNewBarcode = AddProductBarcode(newBarcode, out message);
                    if (addNewBarcode)
                    {
                        txtBarcode.Text = _supplierBarcodeAssociationService.GetBarcode();
                    }
                    else
                    {
                        if (!string.IsNullOrWhiteSpace(message))
                        {
                            ToastLong($"{message}");
                        }
                    }
                    txtBarcodeCamera.Text = "";
                }
            }
            else
            {
                // Without a default, the camera text is added as scanned and IsCameraScan is not
                // set here. Failures show an alert instead of a toast, and the supplier state is
                // cleared afterwards.
                if (!this._supplierBarcodeAssociationService.IsCameraScan)
                {
                    if (!IsFullProductBarcode())
                    {
                        Toast($"Full barcode must be {_barcodeCombinationSetup.TotalLength.ToString()}");
                        return;
                    }
                    string newBarcode = txtBarcodeCamera.Text;
                    if (!HasRelatedBarcode(newBarcode))
                    {
                        ToastLong($"Barcode prefix is not match with setup.");
                        return;
                    }
                    string message;
                    var addNewBarcode = AddProductBarcode(newBarcode, out message);
                    if (addNewBarcode)
                    {
                        txtBarcode.Text = _supplierBarcodeAssociationService.GetBarcode();
                    }
                    else
                    {
                        if (!string.IsNullOrWhiteSpace(message))
                        {
                            DisplayAlert(Constant.APP_NAME, message, Constant.MESSAGE_CLOSE);
                        }
                    }
                    txtBarcodeCamera.Text = "";
                    eSearchSupplierCamera.Text = "";
                    _supplierBarcodeAssociationService.SetFinalBarcode("");
                    _supplierBarcodeAssociationService.SetSelectedSupplierProduct("");
                }
            }
        }

        /// <summary>
        /// Checks the supplier against the barcode parts. inputBarcode is split on Separator, the
        /// part count must equal Combinations.Count - 1, and the part at IdentifierOrder must equal
        /// searchSupplier. For example, with separator "|" and 3 combinations, "S1|X9" has 2 parts,
        /// and with IdentifierOrder 0 "S1" must match. A match clears txtBarcode.
        /// </summary>
        private bool IsSelected(String searchSupplier = null, String inputBarcode = null)
        {
            //supplier vs barcode
            if (_supplierBarcodeAssociationService.IsSupplierProductValid())
            {
                if (inputBarcode == null)
                {
                    if (searchSupplier == null)
                    {
                        ToastLong($"Please scan {_supplierBarcodeAssociationService.ProductCodeText}.");
                        SetFocus(txtBarcode);
                        return false;
                    }
                    else
                    {
                        // With only a supplier given, the service's BarcodeResult is split
                        // instead. A mismatch here falls through to the "Please select" prompt
                        // below.
                        var _barCode = _supplierBarcodeAssociationService.BarcodeResult;
                        var _barCodes = _barCode.Split(new[] { _barcodeCombinationSetup.Separator }, StringSplitOptions.None);
                        int count = _barCodes.Count();
                        if (count == _barcodeCombinationSetup.Combinations.Count - 1)
                        {
                            if (searchSupplier == _barCodes[_productCombinationSetup.IdentifierOrder])
                            {
                                txtBarcode.Text = "";
                                return true;
                            }
                        }
                    }
                }
                else
                {
                    var _barCode = inputBarcode;
                    var _barCodes = _barCode.Split(new[] { _barcodeCombinationSetup.Separator }, StringSplitOptions.None);
                    int count = _barCodes.Count();
                    if (count == _barcodeCombinationSetup.Combinations.Count - 1)
                    {
                        if (searchSupplier == _barCodes[_productCombinationSetup.IdentifierOrder])
                        {
                            txtBarcode.Text = "";
                            return true;
                        }
                    }
                    Toast("You have selected wrong barcode.");
                    return false;
                }
            }
            // Reached when the supplier product is invalid, or when the supplier-only comparison
            // fails; focus moves to the supplier search.
            ToastLong($"Please select {_supplierBarcodeAssociationService.ProductCodeText}.");
            SetFocus(eSearchSupplier);
            return false;
        }

        /// <summary>
        /// A blank separator means false. A trimmed txtBarcode whose length equals TotalLength
        /// means true; with TotalLength 20, a 20-character entry passes. Any other non-blank text
        /// is false, and blank or whitespace text is true.
        /// </summary>
        private bool IsFullProductBarcode()
        {
            if (_barcodeCombinationSetup.Separator.Trim() == "")
                return false;
            var length = _barcodeCombinationSetup.TotalLength;
            if (txtBarcode.Text.Trim().Length == length)
            {
                return true;
            }
            var viewCellValue = txtBarcode.Text;
            if (!string.IsNullOrWhiteSpace(viewCellValue))
            {
                //split the barcode base on configuration delimiter
                var barcodes = Barcoding.Symbologies.CodeLib.ParseBarcode(
                    _barcodeCombinationSetup.Barcode
                    , _barcodeCombinationSetup.Separator
                    , false
                    , _barcodeCombinationSetup.Identifier, _barcodeCombinationSetup.IdentifierOrder, _barcodeCombinationSetup.IdentifierLength
                    );
                return false;
            }
            return true;
        }

        private void ButSearch_Clicked(object sender, EventArgs e)
        {
        }

        void productBarcodeList_SwipeEnded(object sender, Syncfusion.ListView.XForms.SwipeEndedEventArgs e)
        {
            // Only right swipes load the swiped row through the service; other directions are
            // ignored.
            if (e.Direction == Syncfusion.ListView.XForms.SwipeDirection.Right)
            {
                _supplierBarcodeAssociationService.GetItem(e.ItemIndex);
            }
        }

        void menuDelete_Clicked(object sender, global::System.EventArgs e)
        {
            // Copies the item's CommandParameter text to the clipboard without awaiting the write,
            // then toasts the copied value.
            Clipboard.SetTextAsync(((MenuItem)sender).CommandParameter.ToString());
            this.Toast("Copied barcode - " + ((MenuItem)sender).CommandParameter.ToString());
        }
    }
}
