/*
 * Drives a Xamarin.Forms page, through FreshMvvm, that reverses sub-operations. A scanned or typed
 * barcode, serial number or pallet number is parsed, and the matching sub-op records are recalled
 * against the SQL database inside a SQL transaction. Pallets go to ProcessPalletLog or
 * ProcessPalletBarcode depending on a config flag, and traceable cartons go to
 * ProcessBarcodeWithSerialNo. Non-traceable products go to NonTraceableSubOp, either directly or
 * through a quantity popup. The recall paths set the Product* properties before recording, because
 * the RemoveRecord methods copy those values into each displayed entry and into the stock-level
 * update. Init must run SetConfigs before scans so that the two config-driven flags hold their
 * loaded values.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using System.Linq;
using FreshMvvm;
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Helpers.Barcode;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Receives hardware scans through IBarcodeListener.BarcodeScanned and typed input through
    /// BarcodeEnteredCommand and ProcessEnteredSerial. ScreenLoading, ScreenFinished,
    /// ManageExceptions, Alert, YesNoError and EmitSuccess come from BasePageModel. The recall
    /// paths use them for the busy overlay, error reports, confirmations and success feedback.
    /// </summary>
    public class RecallSubOpPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Gate for hardware scans. While it is true, BarcodeScanned drops incoming scans instead
        /// of queueing them, so one scan is processed at a time. It is also held true while the
        /// page is hidden.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// ViewIsDisappearing sets this and ViewIsAppearing clears it. When a scan finishes,
        /// BarcodeScanned copies it into m_blnScannerBusy. A scan that completes after the page was
        /// hidden therefore leaves scanning blocked until the page shows again.
        /// </summary>
        private bool m_blnViewHidden = false;
        /// <summary>
        /// Loaded from the PCSMobileRecallSubOpCheckPallet config in SetConfigs and false until
        /// then. When true, a confirmed pallet scan goes to ProcessPalletLog, which asks about
        /// cartons without a sub-op. Otherwise it goes to ProcessPalletBarcode.
        /// </summary>
        private bool m_blnRecallSubOpCheckPallet;
        /// <summary>
        /// Copied from the last parsed barcode in ProcessBarcode. The RemoveRecord methods combine
        /// it with m_blnNonTraceableSubOpCheckStockQty to decide whether an entry is buffered for
        /// grouping or inserted into the list at once.
        /// </summary>
        private bool m_blnProductTraceable = false;
        /// <summary>
        /// Backs the NonTraceableCommand CanExecute delegate and also acts as an in-progress flag.
        /// NonTraceableSubOp clears it for its whole run, and ProcessBarcode refuses new scans
        /// while it is false.
        /// </summary>
        private bool m_blnNonTraceableCommandCanExecute = true;
        /// <summary>
        /// Loaded from the NonTraceableSubOpCheckStockQty config and true until SetConfigs runs. It
        /// selects the stock-check path in NonTraceableSubOp and affects entry routing in the
        /// RemoveRecord methods.
        /// </summary>
        private bool m_blnNonTraceableSubOpCheckStockQty = true;
        /// <summary>
        /// Per-operation buffer of recalled entries. Each recall path replaces it with a new list
        /// before starting, and RemoveRecordAsync, RemoveRecord or RemoveRecordWithoutID may add to
        /// it. GroupAndSumSubOps then turns it into summary rows for SubOperationList.
        /// </summary>
        private List<SubOperationEntity> m_lstProccessedSubOp = new List<SubOperationEntity>();
        private string m_strEnteredProductCode = "";
        //Scanned - Start
        private string m_strScannedBarcode = "";
        /// <summary>
        /// These scanned-product fields are working values, not only display state. The
        /// RemoveRecord methods and RemoveSubOps copy them into each entry they create, and add
        /// ProductQty and ProductWeight to the product's stock levels. Callers therefore set them
        /// before every call.
        /// </summary>
        private string m_strScannedProductCode = "";
        private string m_strScannedProductDesc = "";
        private string m_strScannedProductSerialNo = "";
        /// <summary>
        /// Starts at 1. The pallet and oldest-carton paths set it back to 1 per carton before
        /// recording.
        /// </summary>
        private int m_intScannedProductQty = 1;
        private decimal m_decScannedProductWeight = 0;
        //Scanned - End
        private int m_intTotalScannedProduct = 0;
        /// <summary>
        /// Controls the location picker's visibility. Init hides it when SubOpNonTraceableOnlyQty
        /// is set, because the location then comes from the configured default.
        /// </summary>
        private bool m_blnShowLocation = true;
        private List<PalletLocation> m_lstPalletLocations = new List<PalletLocation>();
        /// <summary>
        /// Stock location used by NonTraceableSubOp for the stock check and the oldest-carton
        /// queries. Null means none was chosen, and that method then stops with an alert.
        /// </summary>
        private PalletLocation m_plPreviousLocation = null;
        /// <summary>
        /// Bound quantity text for the non-traceable popup. NonTraceableSubOp converts it to an
        /// integer, rejects zero or less, and resets it to "1" after a successful run.
        /// </summary>
        private string m_strNonTraceableQty = "1";
        private bool m_blnIsPopupNonTraceable;
        private ProductBarcodeEntity m_pbeCurrentBarcode;
        /// <summary>
        /// Entry control handed in from the view. ProcessEnteredSerial unfocuses it after handling
        /// typed input.
        /// </summary>
        private global::Xamarin.Forms.Entry m_eSelectedEntry;
        private bool m_blnIsPopup;
        private string m_strPopupTitle = "";
        /// <summary>
        /// Initial value only; ShowPopup sets 200 or 250 depending on the popup kind and settings.
        /// </summary>
        private int m_intPopupHeight = 450;
        private bool m_blnIsPopupSerialNo;
        private string m_strSerialNo = "";
        private bool m_blnEnterPalletID;
        /// <summary>
        /// Rows shown to the user, newest first, because every insert in this class uses index 0.
        /// TotalScannedProduct is reset to its count after inserts.
        /// </summary>
        private ObservableRangeCollection<SubOperationEntity> m_lstSubOperation;
        public RecallSubOpPageModel()
        {
            m_blnScannerBusy = false;
            m_lstSubOperation = new ObservableRangeCollection<SubOperationEntity>();
            SerialCommand = new global::Xamarin.Forms.Command(OpenSerialPopup);
            // The CanExecute delegate reads m_blnNonTraceableCommandCanExecute each time it is
            // queried. After changing that flag, the code calls
            // NonTraceableCommand.ChangeCanExecute so bound controls re-query it.
            NonTraceableCommand = new global::Xamarin.Forms.Command(NonTraceableSubOp, () => { return m_blnNonTraceableCommandCanExecute; });
        }

        #region Public Methods

        /// <summary>
        /// An async void override, so callers do not wait for it. The overlay from ScreenLoading
        /// stays up until the finally block runs, after config loading and the SQL resource step.
        /// </summary>
        public async override void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);
            try
            {
                // Pallet locations come from App.Database. They back the location picker and the
                // default-location lookups here and in ProcessBarcode.
                m_lstPalletLocations = App.Database.GetPalletLocations();
                if (AppSettings.Instance.SubOpNonTraceableOnlyQty)
                {
                    ShowLocation = false;
                    // FirstOrDefault yields null when no location has the configured ID. A later
                    // non-traceable recall then stops with "No Stock location selected".
                    PreviousLocation = m_lstPalletLocations.FirstOrDefault(p => p.PalletLocationID == AppSettings.Instance.SubOpNonTraceableDefaultLocationID);
                }
                else
                {
                    ShowLocation = true;
                }
                // An insert failure in SetConfigs throws. The catch below reports it, and the SQL
                // resource step is skipped.
                await SetConfigs();
                // Runs the SQL resource named "SubOperationDeletedTable" on the declared
                // connection string. It runs only after both configs loaded without an exception.
                await DBSQLGeneral.RunSQLResourceAsync(MyDeclaration.SQLConnectionString, "SubOperationDeletedTable");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured initial loading!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion Public Methods

        #region Interface Members

        /// <summary>
        /// Scans that arrive while another is in progress, or while the page is hidden, are
        /// discarded. ProcessBarcode reports its own errors, so the finally here only restores the
        /// gate.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                // Set before the await so that a second scan fired during processing finds the
                // gate closed.
                m_blnScannerBusy = true;
                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    // Restores the gate to the page's visibility rather than to false. If
                    // ViewIsDisappearing ran during processing, the gate stays closed until
                    // ViewIsAppearing reopens it.
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }

        #endregion Interface Members

        #region Commands

        /// <summary>
        /// Each read of this property builds a new command instance. Unlike BarcodeScanned, it does
        /// not check m_blnScannerBusy first. It sets the flag while running and clears it to false
        /// afterwards, whatever the page visibility.
        /// </summary>
        public global::Xamarin.Forms.Command<string> BarcodeEnteredCommand
        {
            get
            {
                return new global::Xamarin.Forms.Command<string>(async (strBarcode) =>
                {
                    try
                    {
                        m_blnScannerBusy = true;
                        // Blank or whitespace-only input becomes an alert. A null value makes Trim
                        // throw, and the same catch reports that.
                        if (strBarcode.Trim() == "")
                        {
                            throw new AlertException("Please enter Barcode or Product Code!");
                        }
                        // Typed codes carry no symbology name, so ProcessBarcode passes "" to
                        // BarcodeHelper.ParseBarcode.
                        await ProcessBarcode(strBarcode);
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured processing barcode!");
                    }
                    finally
                    {
                        m_blnScannerBusy = false;
                    }
                });
            }
        }

        /// <summary>
        /// SerialCommand opens the serial or pallet number popup through ShowPopup(0).
        /// NonTraceableCommand runs NonTraceableSubOp and reports itself disabled while that method
        /// runs.
        /// </summary>
        public global::Xamarin.Forms.Command SerialCommand { get; }
        public global::Xamarin.Forms.Command NonTraceableCommand { get; }

        #endregion Commands

        #region Properties

        public bool ShowLocation
        {
            get
            {
                return m_blnShowLocation;
            }

            set
            {
                m_blnShowLocation = value;
                RaisePropertyChanged(nameof(ShowLocation));
            }
        }

        public List<PalletLocation> PalletLocations
        {
            get
            {
                return m_lstPalletLocations;
            }

            set
            {
                m_lstPalletLocations = value;
                RaisePropertyChanged(nameof(PalletLocations));
            }
        }

        public PalletLocation PreviousLocation
        {
            get
            {
                return m_plPreviousLocation;
            }

            set
            {
                m_plPreviousLocation = value;
                RaisePropertyChanged(nameof(PreviousLocation));
            }
        }

        public string NonTraceableQty
        {
            get
            {
                return m_strNonTraceableQty;
            }

            set
            {
                m_strNonTraceableQty = value;
                RaisePropertyChanged(nameof(NonTraceableQty));
            }
        }

        public bool IsPopupNonTraceable
        {
            get
            {
                return m_blnIsPopupNonTraceable;
            }

            set
            {
                m_blnIsPopupNonTraceable = value;
                RaisePropertyChanged(nameof(IsPopupNonTraceable));
            }
        }

        /// <summary>
        /// ProcessBarcode and ProcessEnteredSerial set this. NonTraceableSubOp reads it and writes
        /// the entered quantity back into its ProductQty, and ShowPopup reads its product code for
        /// the popup title.
        /// </summary>
        public ProductBarcodeEntity CurrentBarcode
        {
            get
            {
                return m_pbeCurrentBarcode;
            }

            set
            {
                m_pbeCurrentBarcode = value;
                RaisePropertyChanged(nameof(CurrentBarcode));
            }
        }

        public global::Xamarin.Forms.Entry SelectedEntry
        {
            get
            {
                return m_eSelectedEntry;
            }

            set
            {
                m_eSelectedEntry = value;
                RaisePropertyChanged(nameof(SelectedEntry));
            }
        }

        public bool IsPopup
        {
            get
            {
                return m_blnIsPopup;
            }

            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged(nameof(IsPopup));
            }
        }

        public string PopupTitle
        {
            get
            {
                return m_strPopupTitle;
            }

            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged(nameof(PopupTitle));
            }
        }

        public int PopupHeight
        {
            get
            {
                return m_intPopupHeight;
            }

            set
            {
                m_intPopupHeight = value;
                RaisePropertyChanged(nameof(PopupHeight));
            }
        }

        public bool IsPopupSerialNo
        {
            get
            {
                return m_blnIsPopupSerialNo;
            }

            set
            {
                m_blnIsPopupSerialNo = value;
                RaisePropertyChanged(nameof(IsPopupSerialNo));
            }
        }

        public string SerialNo
        {
            get
            {
                return m_strSerialNo;
            }

            set
            {
                m_strSerialNo = value;
                RaisePropertyChanged(nameof(SerialNo));
            }
        }

        public bool EnterPalletID
        {
            get
            {
                return m_blnEnterPalletID;
            }

            set
            {
                // Switches the serial popup between pallet-number and serial-number entry. For
                // example, with the serial popup open, setting true changes the title to "Enter
                // Pallet No". With the non-traceable popup open, the title is left unchanged.
                m_blnEnterPalletID = value;
                if (m_blnIsPopupSerialNo)
                {
                    if (m_blnEnterPalletID)
                    {
                        PopupTitle = "Enter Pallet No";
                    }
                    else
                    {
                        PopupTitle = "Enter Internal Serial No";
                    }
                }
                RaisePropertyChanged(nameof(EnterPalletID));
            }
        }

        public ObservableRangeCollection<SubOperationEntity> SubOperationList
        {
            get
            {
                return m_lstSubOperation;
            }

            set
            {
                // Replacing the collection raises a change notification for SubOperationList. The
                // recall methods never replace it; they insert into the current instance.
                m_lstSubOperation = value;
                RaisePropertyChanged(nameof(SubOperationList));
            }
        }

        public string EnteredProductCode
        {
            get
            {
                return m_strEnteredProductCode;
            }

            set
            {
                m_strEnteredProductCode = value;
                RaisePropertyChanged(nameof(EnteredProductCode));
            }
        }

        //Scanned - Start
        public string ProductCode
        {
            get
            {
                return m_strScannedProductCode;
            }

            set
            {
                m_strScannedProductCode = value;
                RaisePropertyChanged(nameof(ProductCode));
            }
        }

        public string ProductBarcode
        {
            get
            {
                return m_strScannedBarcode;
            }

            set
            {
                m_strScannedBarcode = value;
                RaisePropertyChanged(nameof(ProductBarcode));
            }
        }

        public string ProductDesc
        {
            get
            {
                return m_strScannedProductDesc;
            }

            set
            {
                m_strScannedProductDesc = value;
                RaisePropertyChanged(nameof(ProductDesc));
            }
        }

        public int ProductQty
        {
            get
            {
                return m_intScannedProductQty;
            }

            set
            {
                m_intScannedProductQty = value;
                RaisePropertyChanged(nameof(ProductQty));
            }
        }

        public decimal ProductWeight
        {
            get
            {
                return m_decScannedProductWeight;
            }

            set
            {
                m_decScannedProductWeight = value;
                RaisePropertyChanged(nameof(ProductWeight));
            }
        }

        public string ProductSerialNo
        {
            get
            {
                return m_strScannedProductSerialNo;
            }

            set
            {
                m_strScannedProductSerialNo = value;
                RaisePropertyChanged(nameof(ProductSerialNo));
            }
        }

        public int TotalScannedProduct
        {
            get
            {
                return m_intTotalScannedProduct;
            }

            set
            {
                // Mirrors SubOperationList.Count. It is reassigned after inserts, not counted
                // incrementally, so moving an existing row leaves it unchanged.
                m_intTotalScannedProduct = value;
                RaisePropertyChanged(nameof(TotalScannedProduct));
            }
        }

        //Scanned - End

        #endregion Properties

        #region Overridden Methods

        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Reopens the scan gate when the page shows again, including after returning from a
            // pushed page such as the barcode association page.
            m_blnViewHidden = false;
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Closes the gate while the page is hidden, so scans are ignored. Setting
            // m_blnViewHidden also stops a scan that finishes after this point from reopening the
            // gate.
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }

        #endregion Overridden Methods

        #region Local Methods

        #region Events

        /// <summary>
        /// An async void method, so callers, including ProcessBarcode on default scans, do not wait
        /// for it. It recalls a typed quantity of a non-traceable product from PreviousLocation
        /// inside one transaction. It chooses between bulk sub-op clearing and oldest-carton
        /// recall, and reports every failure itself.
        /// </summary>
        async private void NonTraceableSubOp()
        {
            try
            {
                // Disabling first makes ProcessBarcode reject new scans and turns off the command.
                // The finally block re-enables both on every exit, including the early returns.
                m_blnNonTraceableCommandCanExecute = false;
                NonTraceableCommand.ChangeCanExecute();
                bool blnOverSubOp = false;
                // These reads sit outside the inner try, so if CurrentBarcode is null the
                // resulting exception reaches the outer catch.
                string strFullBarcode = CurrentBarcode.FullBarcode;
                int intQty = Converters.ConvertToInteger(NonTraceableQty);
                try
                {
                    if (PreviousLocation == null)
                    {
                        throw new AlertException("No Stock location selected");
                    }
                    if (intQty <= 0)
                    {
                        throw new AlertException("Quantity entered is invalid!");
                    }
                    // The confirmed quantity is written back into CurrentBarcode and then copied
                    // into ProductQty, which the stock-check path adds to stock.
                    CurrentBarcode.ProductQty = intQty;

                    ProductCode = CurrentBarcode.ProductCode;
                    ProductDesc = CurrentBarcode.ProductDescription;
                    ProductBarcode = CurrentBarcode.ProductEANBarcode;
                    ProductQty = (int)CurrentBarcode.ProductQty;
                    ProductWeight = CurrentBarcode.ProductWeight;

                    // The product lookup acts only as a guard; the returned object is not used
                    // further.
                    var prdProduct = App.Database.GetProduct(CurrentBarcode.ProductCode, true);
                    if (prdProduct == null)
                    {
                        throw new AlertException("The Product could not be found, Please download data if needed.");
                    }

                    using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();
                        using (SqlTransaction stTransaction = scConnection.BeginTransaction("SubOpTransaction"))
                        {
                            try
                            {
                                // Stock-check path, taken when the config check is on and
                                // per-transaction recall is off. Otherwise the oldest-carton path
                                // below recalls individual cartons.
                                if (m_blnNonTraceableSubOpCheckStockQty && !AppSettings.Instance.NonTraceablePerTransaction)
                                {
                                    // Example: ProductQty 10 with a current sub-op count of 6 asks
                                    // the user to continue. Answering No returns before any write
                                    // and without committing.
                                    int intCurrentSubOp = NonTraceable.GetCurrentSubOp(scConnection, stTransaction, CurrentBarcode.ProductCode, PreviousLocation.PalletLocationID);
                                    if (ProductQty > intCurrentSubOp)
                                    {
                                        blnOverSubOp = await Alert("Alert", "Product (" + CurrentBarcode.ProductCode + ") does not have enough stock to subop! Do you wish to continue?", "Yes", "No");
                                        if (!blnOverSubOp) { return; }
                                    }

                                    // ClearSubOp receives whether the user accepted a shortfall
                                    // and returns sub-op IDs. RemoveSubOps deletes those IDs and
                                    // adds ProductQty to stock as one summary entry.
                                    List<long> lstSubOpIDs = NonTraceable.ClearSubOp(scConnection, stTransaction, ProductCode, ProductQty, PreviousLocation.PalletLocationID, blnOverSubOp);
                                    await RemoveSubOps(scConnection, stTransaction, lstSubOpIDs);
                                }
                                else
                                {
                                    // A fresh buffer is needed because the loop below routes
                                    // entries through RemoveRecordAsync.
                                    m_lstProccessedSubOp = new List<SubOperationEntity>();
                                    List<Tuple<long, long, decimal>> lstValues = new List<Tuple<long, long, decimal>>();
                                    if (AppSettings.Instance.NonTraceablePerTransaction)
                                    {
                                        // Each tuple holds the sub-op ID, transaction ID and
                                        // transaction weight of one of the oldest cartons,
                                        // requested up to intQty. The per-transaction setting
                                        // chooses which query supplies them.
                                        lstValues = await DBSQLSubOperation.GetOldestTransactionsSubOpIDAsync(scConnection, stTransaction, ProductCode, PreviousLocation.PalletLocationID, intQty);
                                    }
                                    else
                                    {
                                        lstValues = await DBSQLSubOperation.GetOldestSerialSubOpIDAsync(scConnection, stTransaction, ProductCode, PreviousLocation.PalletLocationID, intQty);
                                    }

                                    // This list holds the Item2 transaction IDs, and only its
                                    // count is used, in the shortfall message.
                                    List<long> lstSubOpIDs = (from c in lstValues select c.Item2).ToList();
                                    if (lstValues.Count > 0)
                                    {
                                        // Example: intQty 5 with 3 tuples found asks about "only
                                        // has 3 carton(s)". Yes recalls those 3 cartons; No
                                        // returns without committing.
                                        if (intQty > lstValues.Count)
                                        {
                                            blnOverSubOp = await YesNoError("Alert", "Product (" + ProductCode + ") only has " + lstSubOpIDs.Count.ToString() + " carton(s) available to recall, Do you wish to continue?", "Yes", "No");
                                            if (!blnOverSubOp) { return; }
                                        }

                                        foreach (Tuple<long, long, decimal> objTuple in lstValues)
                                        {
                                            long lngSubOpID = objTuple.Item1;
                                            long lngTransactionID = objTuple.Item2;
                                            decimal decTransactionWeight = objTuple.Item3;
                                            // Each carton overwrites the scanned-product fields
                                            // before RemoveRecordAsync copies them, with quantity
                                            // fixed at 1 and the carton's own weight.
                                            ProductSerialNo = lngTransactionID.ToString();
                                            ProductQty = 1;
                                            ProductWeight = decTransactionWeight;
                                            // blnIsPallet is false, so an entry is buffered only
                                            // when the stock-qty check is off and the product is
                                            // non-traceable. With the check on, in per-transaction
                                            // mode, entries go straight to SubOperationList and
                                            // the grouping below adds nothing.
                                            await RemoveRecordAsync(strFullBarcode, scConnection, stTransaction, false, lngSubOpID);
                                            await DBSQLPalletDetail.MarkCartonAsUnSoldAsync(scConnection, stTransaction, lngTransactionID);
                                            await DBSQLTransaction.RecallTransactionAsSubOpAsync(scConnection, stTransaction, lngTransactionID);
                                            await DBSQLPallet.FullPalletUpdateByTransactionIDAsync(scConnection, stTransaction, lngTransactionID);
                                        }
                                        // Builds one summary row per product code and description
                                        // from the buffered cartons, labelled with the scanned
                                        // barcode. This happens before Commit.
                                        GroupAndSumSubOps(strFullBarcode);
                                    }
                                    else
                                    {
                                        // An empty result goes to the catch below, which rolls
                                        // back and rethrows to the inner handler.
                                        throw new AlertException("Product (" + ProductCode + ") has no stock available to recall.");
                                    }
                                }

                                // The popup is closed and the quantity reset before Commit. If
                                // Commit throws, the catch still rolls back and the error is
                                // reported.
                                IsPopup = false;
                                NonTraceableQty = "1";
                                stTransaction.Commit();
                                EmitSuccess();
                            }
                            catch (Exception)
                            {
                                // Only the database writes are undone here; rows already inserted
                                // into SubOperationList are not touched.
                                stTransaction.Rollback();
                                throw;
                            }
                        }
                        scConnection.Close();
                    }
                }
                catch (Exception ex)
                {
                    // Failures in the block above, including the alerts for a missing location, a
                    // bad quantity or a missing product, are reported here and do not reach the
                    // outer catch.
                    await ManageExceptions(ex, "An error has occured recalling sub op!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured recalling sub op!");
            }
            finally
            {
                // This also runs after the early returns, so the command and scanning are
                // re-enabled on every exit.
                m_blnNonTraceableCommandCanExecute = true;
                NonTraceableCommand.ChangeCanExecute();
            }
        }

        #endregion Events

        #region Barcode/Serial Processing

        /// <summary>
        /// Entry point for scanned and typed codes. Confirmed traceable pallets go to
        /// ProcessPalletLog or ProcessPalletBarcode, and traceable cartons with a serial go to
        /// ProcessBarcodeWithSerialNo. Non-traceable products go straight to NonTraceableSubOp with
        /// defaults, or to the quantity popup.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName = "")
        {
            try
            {
                await ScreenLoading("Please wait");
                // Stops a new scan from overwriting the scanned-product fields while a
                // non-traceable recall is still using them.
                if (!m_blnNonTraceableCommandCanExecute)
                {
                    throw new AlertException("A recall is still in progress, please wait and scan again.");
                }
                // A null result means the code was not recognised. A ProductNotFoundException
                // raised in this block is handled by the dedicated catch below.
                ProductBarcodeEntity objProductBarcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);
                if (objProductBarcodeEntity != null)
                {
                    CurrentBarcode = objProductBarcodeEntity;
                    m_blnProductTraceable = CurrentBarcode.ProductTraceble;
                    if (m_blnProductTraceable)
                    {
                        if (CurrentBarcode.IsPallet == true)
                        {
                            // A pallet recall runs only after the user confirms; answering NO ends
                            // the scan with no change.
                            if (await Alert("Pallet Barcode Detected!", "Are you sure you want to recall ID '" + objProductBarcodeEntity.PalletNo + "'?", "YES", "NO"))
                            {
                                // The config flag loaded by SetConfigs chooses between the
                                // pallet-log check and the plain pallet recall.
                                if (m_blnRecallSubOpCheckPallet)
                                {
                                    await ProcessPalletLog(objProductBarcodeEntity);
                                }
                                else
                                {
                                    await ProcessPalletBarcode(objProductBarcodeEntity);
                                }
                            }
                        }
                        else if (objProductBarcodeEntity.ProductSerialNo != null)
                        {
                            await ProcessBarcodeWithSerialNo(objProductBarcodeEntity);
                        }
                        else
                        {
                            throw new AlertException("Invalid barcode no serial number detected.");
                        }
                    }
                    else
                    {
                        if (AppSettings.Instance.SubOpNonTraceableDefaultScan)
                        {
                            // With default scan on, the location and quantity come from settings
                            // and the recall starts without the popup. NonTraceableSubOp is not
                            // awaited, so the finally here can clear the overlay while it is still
                            // running.
                            PreviousLocation = PalletLocations.FirstOrDefault(p => p.PalletLocationID == AppSettings.Instance.SubOpNonTraceableDefaultLocationID);
                            NonTraceableQty = AppSettings.Instance.SubOpNonTraceableDefaultQty.ToString();
                            NonTraceableSubOp();
                        }
                        else
                        {
                            // Otherwise the non-traceable popup collects the quantity, and the
                            // location when shown, before the user triggers NonTraceableCommand.
                            ShowPopup(1);
                        }
                    }
                }
                else
                {
                    throw new AlertException("Invalid Code or Product Not Found. Please download data if needed.");
                }
            }
            catch (ProductNotFoundException ex)
            {
                // Only master operators, or all users when AllowAllUsersToAssociate is set, are
                // offered the association page. Other users get a message to see their supervisor.
                if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                {
                    if (await Alert("Alert", ex.Message, "Yes", "No"))
                    {
                        await ScreenLoading("Loading...");
                        // The raw code and symbology are passed as FullBarcode init data. While
                        // the pushed page is shown, ViewIsDisappearing keeps scanning blocked
                        // here.
                        FullBarcode fbFullBarcode = new FullBarcode() { Barcode = strBarcode, SymbolName = strSymbolName };
                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(fbFullBarcode, false, true);
                    }
                }
                else
                {
                    await Alert("Alert", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!");
            }
            finally
            {
                // Clears the overlay for every outcome, including after pushing the association
                // page.
                ScreenFinished();
            }
        }

        /// <summary>
        /// Recalls the sold cartons of a pallet in one transaction. Each carton that still has a
        /// sub-op row goes through RemoveRecordAsync as a pallet entry. The pallet's full
        /// transaction list is then marked unsold and recalled, and the pallet is recomputed.
        /// </summary>
        async private Task ProcessPalletBarcode(ProductBarcodeEntity objProductBarcodeEntity)
        {
            await ScreenLoading("Please wait...");
            try
            {
                string strFullBarcode = objProductBarcodeEntity.FullBarcode;
                // Duplicate check against this session's rows by full barcode, since the grouped
                // pallet rows carry the pallet barcode.
                if (SubOperationList.Where(c => c.BarcodeScanned == strFullBarcode).FirstOrDefault() != null)
                {
                    throw new AlertException("This barcode was already recalled!");
                }
                
                m_lstProccessedSubOp = new List<SubOperationEntity>();
                // An empty table means one of the three cases the alert below lists: an unknown
                // pallet, a pallet not sub op'd, or a pallet not wholly sold.
                DataTable dtPalletDetail = DBSQLPalletDetail.GetSoldPalletDetailByPalletID(objProductBarcodeEntity.PalletNo);
                if (dtPalletDetail.Rows.Count > 0)
                {
                    SqlTransaction stTransaction = null;
                    try
                    {
                        List<long> lstTransactionID = new List<long>();
                        foreach (DataRow dr in dtPalletDetail.Rows)
                        {
                            // Unboxes fldTransactionID directly as long. Any other stored type
                            // throws InvalidCastException, which the catch below handles.
                            lstTransactionID.Add((long)dr["fldTransactionID"]);
                        }
                        // One lookup covers all transaction IDs, so the loop matches rows in
                        // memory instead of querying per carton.
                        DataTable dtExistingSubOp = DBSQLSubOperation.CheckSerialNosAreSubOp(lstTransactionID);
                        using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                        {
                            scConnection.Open();
                            // The transaction is assigned to a variable declared outside the
                            // using, so the catch can reach it to roll back.
                            stTransaction = scConnection.BeginTransaction("SubOpTransaction");
                            foreach (DataRow drRow in dtPalletDetail.Rows)
                            {
                                long lngSubOpID = -1;
                                // The scanned-product fields are reloaded from each row because
                                // RemoveRecordAsync reads them.
                                ProductQty = 1;
                                ProductDesc = drRow["fldProductDescription"].ToString();
                                ProductCode = drRow["fldProductCode"].ToString();
                                ProductBarcode = drRow["fldProductEAN"].ToString();
                                ProductWeight = Converters.ConvertToDecimal(drRow["fldTransactionNetWeight"].ToString());
                                
                                ProductSerialNo = drRow["fldTransactionID"].ToString();
                                // DataTable.Select filter built from the numeric transaction ID;
                                // the first match supplies the sub-op ID.
                                DataRow[] drExistingSubOps = dtExistingSubOp.Select("fldSubOperationTransactionID=" + ProductSerialNo);
                                // Cartons without a sub-op row are not recorded. They still take
                                // part in the pallet-wide updates below, because lstTransactionID
                                // holds every row.
                                if (drExistingSubOps.Length > 0)
                                {
                                    lngSubOpID = Converters.ConvertToLong(drExistingSubOps[0]["fldSubOperationID"].ToString());
                                    await RemoveRecordAsync(strFullBarcode, scConnection, stTransaction, true, lngSubOpID);
                                }
                            }
                            // These three updates take the whole transaction list and run inside
                            // the same transaction as the per-carton recalls.
                            await DBSQLPalletDetail.MarkPalletAsUnSoldAsync(scConnection, stTransaction, objProductBarcodeEntity.PalletNo, lstTransactionID);
                            await DBSQLTransaction.RecallTransactionAsSubOpAsync(scConnection, stTransaction, lstTransactionID);
                            await DBSQLPallet.FullPalletUpdateAsync(scConnection, stTransaction, objProductBarcodeEntity.PalletNo);
                            stTransaction.Commit();
                            EmitSuccess();
                            scConnection.Close();
                            // Grouping runs after Commit, so the rows shown reflect committed
                            // recalls.
                            GroupAndSumSubOps(strFullBarcode);
                        }
                    }
                    catch (Exception ex)
                    {
                        try
                        {
                            // Rollback sits in its own try because stTransaction is still null if
                            // the failure came before BeginTransaction. The empty catch absorbs
                            // that, so the original error is still reported.
                            stTransaction.Rollback();
                        }
                        catch (Exception) { }
                        await ManageExceptions(ex, "An error has occured processing pallet barcode!");
                    }
                }
                else
                {
                    // The CR LF pairs split the alert into three lines.
                    throw new AlertException("Invalid Pallet ID.\r\nor This Pallet was not sub op.\r\nor The whole Pallet was not sold.");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing pallet barcode!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Pallet recall that reads the sub-op state per carton, where rows with fldSubOperationID
        /// -1 have no sub-op record. If some cartons lack one, the user chooses between recalling
        /// the whole pallet and recalling only the sub-op'd cartons. Only the chosen cartons'
        /// transaction IDs reach the pallet-wide updates.
        /// </summary>
        async private Task ProcessPalletLog(ProductBarcodeEntity objProductBarcodeEntity)
        {
            await ScreenLoading("Please wait...");
            try
            {
                string strFullBarcode = objProductBarcodeEntity.FullBarcode;
                int intPalletNo = objProductBarcodeEntity.PalletNo;
                bool blnRecallEntirePallet = false;
                if (SubOperationList.Where(c => c.BarcodeScanned == strFullBarcode).FirstOrDefault() != null)
                {
                    throw new AlertException("This barcode was already recalled!");
                }

                m_lstProccessedSubOp = new List<SubOperationEntity>();
                DataTable dtPalletDetails = await DBSQLPalletDetail.GetSubOpPalletDetailsAsync(intPalletNo);
                if (dtPalletDetails.Rows.Count > 0)
                {
                    SqlTransaction stTransaction = null;
                    try
                    {
                        // intNotSetAsSubOp counts rows whose fldSubOperationID is not -1.
                        // intIsSubOp counts rows at -1, which the message below reports as cartons
                        // that have not been sub op'd.
                        int intNotSetAsSubOp = dtPalletDetails.Select("fldSubOperationID <> -1").Length;
                        int intIsSubOp = dtPalletDetails.Select("fldSubOperationID = -1").Length;
                        // Example: 12 rows all at -1 give intNotSetAsSubOp 0 and raise this alert.
                        // 10 rows with IDs and 2 at -1 ask about the 2.
                        if (intNotSetAsSubOp < 1)
                        {
                            throw new AlertException("There are no cartons sub op'd on this Pallet (" + intPalletNo.ToString() + ")");
                        }

                        // When every row has an ID, the question is skipped and
                        // blnRecallEntirePallet stays false. Every row then passes the lngSubOpID
                        // > -1 branch, so all cartons are still recalled.
                        if (intIsSubOp > 0)
                        {
                            blnRecallEntirePallet = await Alert("Alert", "There are cartons (" + intIsSubOp.ToString() + ") that havent been sub op'd on this Pallet (" + intPalletNo.ToString() + "), Do you wish to recall the entire pallet?", "Yes", "No");
                        }

                        using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                        {
                            await scConnection.OpenAsync();
                            stTransaction = scConnection.BeginTransaction("SubOpTransaction");
                            long lngSubOpID;
                            List<long> lstTransactionID = new List<long>();
                            foreach (DataRow drRow in dtPalletDetails.Rows)
                            {
                                lngSubOpID = Converters.ConvertToLong(drRow["fldSubOperationID"].ToString());
                                ProductQty = 1;
                                ProductDesc = drRow["fldProductDescription"].ToString();
                                ProductCode = drRow["fldProductCode"].ToString();
                                ProductBarcode = drRow["fldProductEAN"].ToString();
                                ProductWeight = Converters.ConvertToDecimal(drRow["fldTransactionNetWeight"].ToString());
                                ProductSerialNo = drRow["fldTransactionID"].ToString();
                                long lngTransactionID = Converters.ConvertToLong(ProductSerialNo);
                                // Entire-pallet mode: sub-op'd cartons are recalled, and cartons
                                // at -1 are only listed through RemoveRecordWithoutID, with no
                                // stock change. Every row's transaction ID is collected.
                                if (blnRecallEntirePallet)
                                {
                                    if (lngSubOpID > -1)
                                    {
                                        await RemoveRecordAsync(strFullBarcode, scConnection, stTransaction, true, lngSubOpID);
                                    }
                                    else
                                    {
                                        await RemoveRecordWithoutID(strFullBarcode, true);
                                    }
                                    lstTransactionID.Add(lngTransactionID);
                                }
                                else if (lngSubOpID > -1)
                                {
                                    await RemoveRecordAsync(strFullBarcode, scConnection, stTransaction, true, lngSubOpID);
                                    lstTransactionID.Add(lngTransactionID);
                                }
                            }
                            // Only the collected IDs are marked unsold and recalled, so in partial
                            // mode the skipped cartons are not passed on.
                            await DBSQLPalletDetail.MarkPalletAsUnSoldAsync(scConnection, stTransaction, intPalletNo, lstTransactionID);
                            await DBSQLTransaction.RecallTransactionAsSubOpAsync(scConnection, stTransaction, lstTransactionID);
                            await DBSQLPallet.FullPalletUpdateAsync(scConnection, stTransaction, intPalletNo);
                            stTransaction.Commit();
                            EmitSuccess();
                            scConnection.Close();
                            GroupAndSumSubOps(strFullBarcode);
                        }
                    }
                    catch (Exception ex)
                    {
                        try
                        {
                            // As in ProcessPalletBarcode, Rollback on a null or already committed
                            // transaction throws, and the empty catch absorbs it.
                            stTransaction.Rollback();
                        }
                        catch (Exception) { }
                        await ManageExceptions(ex, "An error has occured processing pallet barcode!");
                    }
                }
                else
                {
                    throw new AlertException("Invalid Pallet ID.\r\nor This Pallet was not sub op.\r\nor The whole Pallet was not sold.");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing pallet barcode!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Recalls one traceable carton. It resolves the barcode to a transaction and checks that
        /// the transaction has a sub-op row. In one transaction it then recalls the sub-op, marks
        /// the carton unsold, recalls the transaction, recalls packets when present, and recomputes
        /// the pallet.
        /// </summary>
        async private Task ProcessBarcodeWithSerialNo(ProductBarcodeEntity objProductBarcodeEntity)
        {
            try
            {
                long lngSubOpID = -1;
                long lngTransactionID = -1;
                string strFullBarcode = objProductBarcodeEntity.FullBarcode;
                ProductCode = objProductBarcodeEntity.ProductCode;
                ProductDesc = objProductBarcodeEntity.ProductDescription;
                ProductBarcode = objProductBarcodeEntity.ProductEANBarcode;
                string strTransactionID = objProductBarcodeEntity.ProductSerialNo ?? "";
                // TryParse sets an initial ID, which is 0 when the serial is missing or not
                // numeric. Both the string and numeric values are replaced by the transaction
                // found below.
                Int64.TryParse(objProductBarcodeEntity.ProductSerialNo, out lngTransactionID);
                //Check if Barcode was already recalled this run. - IMPORTANT!
                SubOperationEntity objSubOperation = SubOperationList.Where(c => c.BarcodeScanned == strFullBarcode).FirstOrDefault();
                // A repeat scan moves the existing row to the top so the user sees it, then stops
                // with an alert.
                if (objSubOperation != null)
                {
                    SubOperationList.Remove(objSubOperation);
                    SubOperationList.Insert(0, objSubOperation);
                    throw new AlertException("This barcode was already recalled!");
                }

                m_lstProccessedSubOp = new List<SubOperationEntity>();
                DateTime? dtmUseByDate = null;
                // dtmPackedDate takes the barcode's UseBy value. dtmUseByDate takes PackedDate, or
                // ProductionDate when PackedDate is null. GetTransactionByID receives them in that
                // order, along with the full barcode.
                DateTime? dtmPackedDate = objProductBarcodeEntity.UseBy;
                if (objProductBarcodeEntity.PackedDate != null)
                {
                    dtmUseByDate = objProductBarcodeEntity.PackedDate;
                }
                else if (objProductBarcodeEntity.ProductionDate != null)
                {
                    dtmUseByDate = objProductBarcodeEntity.ProductionDate;
                }

                // This lookup uses MyDeclaration.SQLConnectionString with no transaction. The
                // recall below opens a second connection from AppSettings.
                SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString);

                try
                {
                    scConnection.Open();
                    Transaction trxTransaction = DBSQLTransaction.GetTransactionByID(scConnection, strTransactionID, ProductCode, dtmUseByDate, dtmPackedDate, strFullBarcode);
                    // When a transaction is found, its ID, net weight and pieces replace the
                    // barcode's values. Null stops with "Invalid Serial No!", and the finally
                    // still disposes the connection.
                    if (trxTransaction != null)
                    {
                        strTransactionID = trxTransaction.TransactionID.ToString();
                        lngTransactionID = trxTransaction.TransactionID;
                        objProductBarcodeEntity.ProductWeight = trxTransaction.TransactionNetWeight;
                        objProductBarcodeEntity.ProductQty = trxTransaction.TransactionPieces;
                        if (AppSettings.Instance.PacketLogicActive)
                        {
                            // With packet logic active, the entity loads its packet quantity and
                            // weight on the still-open connection. HasPackets is read later during
                            // the recall.
                            await objProductBarcodeEntity.GetSubOpPacketQtyWgt(scConnection);
                        }
                    }
                    else
                    {
                        throw new AlertException("Invalid Serial No!");
                    }
                    scConnection.Close();
                }
                finally
                {
                    scConnection?.Dispose();
                }
                
                // This check runs outside any transaction, before the recall connection opens. A
                // returned row means the carton currently has a sub-op record.
                DataTable dtExistingSubOp = DBSQLSubOperation.CheckSerialNoIsSubOp(strTransactionID);
                if (dtExistingSubOp.Rows.Count > 0)
                {
                    lngSubOpID = Converters.ConvertToLong(dtExistingSubOp.Rows[0]["fldSubOperationID"].ToString());
                    // The recorded quantity is at least 1: 4 pieces record 4, while 0 or 1 piece
                    // records 1.
                    ProductQty = objProductBarcodeEntity.ProductQty > 1 ? (int)objProductBarcodeEntity.ProductQty : 1;
                    ProductWeight = objProductBarcodeEntity.ProductWeight;
                    ProductSerialNo = strTransactionID;

                    try
                    {
                        // The variable is reused for a fresh connection; the first one was already
                        // disposed above.
                        scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString);
                        try
                        {
                            scConnection.Open();
                            using (SqlTransaction stTransaction = scConnection.BeginTransaction("SubOpTransaction"))
                            {
                                try
                                {
                                    await RemoveRecordAsync(strFullBarcode, scConnection, stTransaction, false, lngSubOpID);
                                    // The carton-level updates need a non-negative transaction ID,
                                    // whereas RemoveRecordAsync above runs regardless.
                                    if (lngTransactionID > -1)
                                    {
                                        await DBSQLPalletDetail.MarkCartonAsUnSoldAsync(scConnection, stTransaction, lngTransactionID);
                                        await DBSQLTransaction.RecallTransactionAsSubOpAsync(scConnection, stTransaction, lngTransactionID);
                                        if (objProductBarcodeEntity.HasPackets)
                                        {
                                            // Packet recall runs after the transaction recall and
                                            // before the pallet recomputation, inside the same
                                            // transaction.
                                            await objProductBarcodeEntity.RecallSubOpCartonsPackets(scConnection, stTransaction);
                                        }
                                        await DBSQLPallet.FullPalletUpdateByTransactionIDAsync(scConnection, stTransaction, lngTransactionID);
                                    }
                                    stTransaction.Commit();
                                    EmitSuccess();
                                }
                                catch (Exception)
                                {
                                    stTransaction.Rollback();
                                    throw;
                                }
                            }
                            scConnection.Close();
                        }
                        finally
                        {
                            scConnection?.Dispose();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Failures in the recall block are reported here after the rollback and do
                        // not reach the outer catch.
                        await ManageExceptions(ex, "An error has occured processing barcode!");
                    }
                }
                else
                {
                    throw new AlertException("Serial No: " + strTransactionID + " not found in Sub Op!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!");
            }
        }

        /// <summary>
        /// Same entry building and routing as RemoveRecordAsync, but with synchronous calls. The
        /// sub-op recall and the kill and batch deletes receive a connection string rather than
        /// stTransaction. Errors are reported without being rethrown, so the caller carries on.
        /// </summary>
        async private Task RemoveRecord(string strData, SqlConnection scConnection, SqlTransaction stTransaction, bool blnIsPallet, long lngSubOpID)
        {
            // The entry's fields are copied from the scanned-product properties at call time, so
            // the caller sets those first.
            SubOperationEntity objSubOperation = new SubOperationEntity();
            objSubOperation.ID = System.Guid.NewGuid();
            objSubOperation.BarcodeScanned = strData;
            objSubOperation.ProductDescription = ProductDesc;
            objSubOperation.Qty = ProductQty;
            objSubOperation.Weight = ProductWeight;
            objSubOperation.SerialNo = ProductSerialNo;
            objSubOperation.DateEntered = DateTime.Now;
            objSubOperation.ProductCode = ProductCode;
            objSubOperation.ProductBarcode = ProductBarcode;
            objSubOperation.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
            objSubOperation.DeviceName = MyDeclaration.DeviceName;

            try
            {
                string strSerialNo = objSubOperation.SerialNo;

                long lngKillNumber = -1;
                // With a sub-op ID of -1, nothing is written and no entry is recorded.
                if (lngSubOpID != -1)
                {
                    DBSQLSubOperationDeleted.RecallSubOp(lngSubOpID);
                    lngKillNumber = DBSQLKill.GetLatestKillNumberByRFID(MyDeclaration.SQLConnectionString, strSerialNo);
                    if (lngKillNumber > -1)
                    {
                        //Adding Batch Details to delete
                        DBSQLBatchDetails.DeleteByKill(MyDeclaration.SQLConnectionString, lngKillNumber);
                        //Adding Kill Record to delete
                        DBSQLKill.Delete(MyDeclaration.SQLConnectionString, lngKillNumber);
                    }

                    decimal decLevel = DBSQLProduct.GetCurrentLevel(scConnection, stTransaction, objSubOperation.ProductCode);
                    decimal decWeightLevel = DBSQLProduct.GetCurrentWeightLevel(scConnection, stTransaction, objSubOperation.ProductCode);
                    // Example: a level of 20 and a weight level of 150.5, with Qty 1 and Weight
                    // 12.3, become 21 and 162.8.
                    DBSQLProduct.UpdateProductLevel(scConnection, stTransaction, objSubOperation.ProductCode, decLevel + objSubOperation.Qty, decWeightLevel + objSubOperation.Weight);

                    // Pallet recalls, and non-traceable recalls with the stock check off, are
                    // buffered for GroupAndSumSubOps; every other entry is shown at once.
                    if (blnIsPallet || (!m_blnNonTraceableSubOpCheckStockQty && !m_blnProductTraceable))
                    {
                        m_lstProccessedSubOp.Add(objSubOperation);
                    }
                    else
                    {
                        SubOperationList.Insert(0, objSubOperation);
                        TotalScannedProduct = SubOperationList.Count;
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured removing sub op records!");
            }
        }

        /// <summary>
        /// Recalls one sub-op row on the caller's connection and transaction, removes any kill and
        /// batch records linked to the serial, adds the carton back to product stock, and records
        /// the entry for display. Errors are reported here and rethrown, so the caller's
        /// transaction is rolled back after a failure.
        /// </summary>
        async private Task RemoveRecordAsync(string strData, SqlConnection scConnection, SqlTransaction stTransaction, bool blnIsPallet, long lngSubOpID)
        {
            // Each entry gets a new Guid, and the other fields come from the scanned-product
            // properties. Each caller therefore sets ProductQty, ProductWeight, ProductSerialNo
            // and the rest before calling.
            SubOperationEntity objSubOperation = new SubOperationEntity();
            objSubOperation.ID = System.Guid.NewGuid();
            objSubOperation.BarcodeScanned = strData;
            objSubOperation.ProductDescription = ProductDesc;
            objSubOperation.Qty = ProductQty;
            objSubOperation.Weight = ProductWeight;
            objSubOperation.SerialNo = ProductSerialNo;
            objSubOperation.DateEntered = DateTime.Now;
            objSubOperation.ProductCode = ProductCode;
            objSubOperation.ProductBarcode = ProductBarcode;
            objSubOperation.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
            objSubOperation.DeviceName = MyDeclaration.DeviceName;

            try
            {
                // The serial number is passed as the RFID key for the kill lookup below.
                string strSerialNo = objSubOperation.SerialNo;

                long lngKillNumber = -1;
                // A sub-op ID of -1 skips every write and every list change; only the unused entry
                // object is built.
                if (lngSubOpID != -1)
                {
                    await DBSQLSubOperationDeleted.RecallSubOpAsync(scConnection, stTransaction, lngSubOpID);
                    // A result of -1 means there is no kill record. Otherwise the kill's batch
                    // details are deleted before the kill itself.
                    lngKillNumber = await DBSQLKill.GetLatestKillNumberByRFIDAsync(scConnection, stTransaction, strSerialNo);
                    if (lngKillNumber > -1)
                    {
                        //Adding Batch Details to delete
                        await DBSQLBatchDetails.DeleteByKillAsync(scConnection, stTransaction, lngKillNumber);
                        //Adding Kill Record to delete
                        await DBSQLKill.DeleteAsync(scConnection, stTransaction, lngKillNumber);
                    }

                    decimal decLevel = await DBSQLProduct.GetCurrentLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode);
                    decimal decWeightLevel = await DBSQLProduct.GetCurrentWeightLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode);
                    // Reads and writes both levels within the caller's transaction, adding the
                    // entry's Qty and Weight. Example: 20 + 1 units and 150.5 + 12.3 weight.
                    await DBSQLProduct.UpdateProductLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode, decLevel + objSubOperation.Qty, decWeightLevel + objSubOperation.Weight);

                    // Same routing rule as in RemoveRecord: buffered for grouping, or inserted at
                    // the top with the count refreshed.
                    if (blnIsPallet || (!m_blnNonTraceableSubOpCheckStockQty && !m_blnProductTraceable))
                    {
                        m_lstProccessedSubOp.Add(objSubOperation);
                    }
                    else
                    {
                        SubOperationList.Insert(0, objSubOperation);
                        TotalScannedProduct = SubOperationList.Count;
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured removing sub op records!");
                // The callers' own catch blocks also call ManageExceptions, so one failure here
                // can be reported twice.
                throw;
            }
        }

        /// <summary>
        /// Records an entry for a carton that has no sub-op row, touching neither the database nor
        /// the stock levels. ProcessPalletLog uses it in entire-pallet mode, so those cartons still
        /// count in the grouped row.
        /// </summary>
        async private Task RemoveRecordWithoutID(string strData, bool blnIsPallet)
        {
            SubOperationEntity objSubOperation = new SubOperationEntity();
            objSubOperation.ID = System.Guid.NewGuid();
            objSubOperation.BarcodeScanned = strData;
            objSubOperation.ProductDescription = ProductDesc;
            objSubOperation.Qty = ProductQty;
            objSubOperation.Weight = ProductWeight;
            objSubOperation.SerialNo = ProductSerialNo;
            objSubOperation.DateEntered = DateTime.Now;
            objSubOperation.ProductCode = ProductCode;
            objSubOperation.ProductBarcode = ProductBarcode;
            objSubOperation.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
            objSubOperation.DeviceName = MyDeclaration.DeviceName;

            try
            {
                if (blnIsPallet || (!m_blnNonTraceableSubOpCheckStockQty && !m_blnProductTraceable))
                {
                    m_lstProccessedSubOp.Add(objSubOperation);
                }
                else
                {
                    SubOperationList.Insert(0, objSubOperation);
                    TotalScannedProduct = SubOperationList.Count;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured removing sub op records!");
            }
        }

        /// <summary>
        /// Bulk step of the stock-checked non-traceable recall. It deletes the given sub-op IDs,
        /// adds ProductQty and ProductWeight to stock once for the whole batch, and shows one entry
        /// with an empty barcode.
        /// </summary>
        async private Task RemoveSubOps(SqlConnection scConnection, SqlTransaction stTransaction, List<long> lstSubOpIDs)
        {
            SubOperationEntity objSubOperation = new SubOperationEntity();
            objSubOperation.ID = System.Guid.NewGuid();
            objSubOperation.BarcodeScanned = "";
            objSubOperation.ProductDescription = ProductDesc;
            objSubOperation.Qty = ProductQty;
            objSubOperation.Weight = ProductWeight;
            objSubOperation.SerialNo = ProductSerialNo;
            objSubOperation.DateEntered = DateTime.Now;
            objSubOperation.ProductCode = ProductCode;
            objSubOperation.ProductBarcode = ProductBarcode;
            objSubOperation.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
            objSubOperation.DeviceName = MyDeclaration.DeviceName;

            try
            {
                // An empty ID list skips the delete, but the stock levels and the displayed entry
                // are still updated. For example, ProductQty 5 raises the level by 5 however many
                // IDs were deleted.
                if (lstSubOpIDs.Count > 0)
                {
                    DBSQLSubOperation.DeleteSubOps(scConnection, stTransaction, lstSubOpIDs);
                }
                decimal decLevel = DBSQLProduct.GetCurrentLevel(scConnection, stTransaction, objSubOperation.ProductCode);
                decimal decWeightLevel = DBSQLProduct.GetCurrentWeightLevel(scConnection, stTransaction, objSubOperation.ProductCode);
                DBSQLProduct.UpdateProductLevel(scConnection, stTransaction, objSubOperation.ProductCode, decLevel + objSubOperation.Qty, decWeightLevel + objSubOperation.Weight);
                SubOperationList.Insert(0, objSubOperation);
                TotalScannedProduct = SubOperationList.Count;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured sub op records!");
                // Rethrown so that NonTraceableSubOp's catch rolls back its transaction.
                throw;
            }
        }

        #endregion Barcode/Serial Processing

        #region Popups

        /// <summary>
        /// Bound to SerialCommand; opens the serial or pallet number popup.
        /// </summary>
        private void OpenSerialPopup()
        {
            ShowPopup(0);
        }

        /// <summary>
        /// Handles the serial popup's submit. DBSQLGeneral.ProcessSerialNo turns the typed number
        /// into a barcode string, which is parsed and passed straight to ProcessPalletBarcode or
        /// ProcessBarcodeWithSerialNo. The pallet-log config, pallet confirmation and in-progress
        /// check in ProcessBarcode do not apply here.
        /// </summary>
        public async void ProcessEnteredSerial()
        {
            string strData = String.Empty;
            try
            {
                strData = await DBSQLGeneral.ProcessSerialNo(SerialNo, EnterPalletID);
                // An empty result means the number was not found. The message names a pallet or a
                // serial according to EnterPalletID.
                if (strData != string.Empty)
                {
                    CurrentBarcode = BarcodeHelper.ParseBarcode(strData, "");
                    if (CurrentBarcode != null)
                    {
                        if (EnterPalletID)
                        {
                            await ProcessPalletBarcode(CurrentBarcode);
                        }
                        else
                        {
                            await ProcessBarcodeWithSerialNo(CurrentBarcode);
                        }
                    }
                    else
                    {
                        if (EnterPalletID)
                        {
                            throw new AlertException("Pallet No (" + SerialNo + ") not found!");
                        }
                        throw new AlertException("Serial No (" + SerialNo + ") not found!");
                    }
                }
                else
                {
                    if (EnterPalletID)
                    {
                        throw new AlertException("Pallet No (" + SerialNo + ") not found!");
                    }
                    throw new AlertException("Serial No (" + SerialNo + ") not found!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing serial number!");
            }
            finally
            {
                // The input and the popup are cleared on every outcome, so the next entry starts
                // empty.
                SerialNo = "";
                IsPopup = false;

                if (SelectedEntry != null)
                {
                    SelectedEntry.Unfocus();
                }
            }
        }

        /// <summary>
        /// Index 0 shows the serial popup and 1 the non-traceable popup. Any other value clears
        /// both kinds but still sets IsPopup.
        /// </summary>
        public void ShowPopup(int intIndex)
        {
            // Both kinds are cleared first so that only one popup section is flagged visible.
            IsPopupSerialNo = false;
            IsPopupNonTraceable = false;
            switch (intIndex)
            {
                case 0:
                    IsPopupSerialNo = true;
                    PopupTitle = "Enter Internal Serial No";
                    PopupHeight = 200;
                    break;
                case 1:
                    // Height is 200 when SubOpNonTraceableOnlyQty is set, which is when Init hides
                    // the location picker, and 250 otherwise.
                    if (AppSettings.Instance.SubOpNonTraceableOnlyQty)
                    {
                        PopupHeight = 200;
                    }
                    else
                    {
                        PopupHeight = 250;
                    }
                    if (CurrentBarcode != null)
                    {
                        PopupTitle = "Non-Traceable (" + CurrentBarcode.ProductCode + ") Product";
                    }
                    else
                    {
                        PopupTitle = "Non-Traceable Product";
                    }
                    IsPopupNonTraceable = true;
                    break;
            }
            IsPopup = true;
        }

        #endregion Popups

        #region General

        /// <summary>
        /// Loads two config flags from App.Database. A missing key is inserted with its default
        /// through DBSQLConfig, and that default is used at once. An insert affecting fewer than
        /// one row throws an alert that aborts the rest of Init's setup.
        /// </summary>
        private async Task SetConfigs()
        {
            Config objConfig = App.Database.GetConfig("NonTraceableSubOpCheckStockQty");
            if (objConfig == null)
            {
                objConfig = new Config();
                objConfig.ConfigKey = "NonTraceableSubOpCheckStockQty";
                objConfig.ConfigValue = "TRUE";
                objConfig.ConfigDescription = "NonTraceableSubOpCheckStockQty - Check stock qty for non-traceable or oldest transactions.";
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }
            // Defaults to TRUE when the key was missing.
            m_blnNonTraceableSubOpCheckStockQty = Converters.ConvertToBoolean(objConfig.ConfigValue);

            objConfig = App.Database.GetConfig("PCSMobileRecallSubOpCheckPallet");
            if (objConfig == null)
            {
                objConfig = new Config();
                objConfig.ConfigKey = "PCSMobileRecallSubOpCheckPallet";
                objConfig.ConfigValue = "FALSE";
                objConfig.ConfigDescription = "PCSMobileRecallSubOpCheckPallet - Alerts if not entire pallet was sub op'd. (DEFAULT FALSE)";
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }
            // Defaults to FALSE when the key was missing, so pallet scans use
            // ProcessPalletBarcode.
            m_blnRecallSubOpCheckPallet = Converters.ConvertToBoolean(objConfig.ConfigValue);
        }

        /// <summary>
        /// Collapses m_lstProccessedSubOp into one row per product code and description. Qty is the
        /// number of buffered entries, not the sum of their Qty, and Weight is the sum. Example:
        /// three cartons of one product weighing 10.5, 11 and 9.5 become one row with Qty 3 and
        /// Weight 31, labelled with strFullBarcode.
        /// </summary>
        private void GroupAndSumSubOps(string strFullBarcode)
        {
            foreach (SubOperationEntity objSubOperation in (from c in m_lstProccessedSubOp
                                                            group c by new
                                                            {
                                                                c.ProductCode,
                                                                c.ProductDescription
                                                            } into g
                                                            select new SubOperationEntity()
                                                            {
                                                                BarcodeScanned = strFullBarcode,
                                                                ProductCode = g.Key.ProductCode,
                                                                ProductDescription = g.Key.ProductDescription,
                                                                Qty = Converters.ConvertToDecimal((from n in g select n).Count().ToString()),
                                                                Weight = (from n in g select n).Sum(c => c.Weight)
                                                            }
                            ).ToList<SubOperationEntity>())
            {
                // Each group is inserted at the top, so the last group produced ends up first.
                SubOperationList.Insert(0, objSubOperation);
            }
            // The count is refreshed once, after all groups are added.
            TotalScannedProduct = SubOperationList.Count;
        }
        #endregion General

        #endregion Local Methods
    }
}
