/*
 * Runs the screen where an operator builds a pallet. Cartons arrive by barcode scan, typed serial
 * number, a carton picker or a non-traceable quantity, and are checked for mixed product,
 * duplicates, sold or deleted state and the expiry window. They are then either written straight
 * to SQL Server or held in the device cache until Print or Complete uploads them. Init reads
 * configuration, picks the pallet and its locations, then Load fills ProductList. After each
 * change, helpers keep the pallet's code, description, use-by date, counts and bound labels in
 * step. The m_blnCacheScans flag, set only in SetConfigsAsync, chooses between the direct and
 * cached paths, and one customization value (the drum customization below) relabels the page and
 * splits drums by weight.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using FreshMvvm;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers.Barcode;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class PalletBuildPageModel : BasePageModel, IBarcodeListener
    {
        #region Declarations

        /// <summary>
        /// True while a barcode is being processed or while the page is hidden; BarcodeScanned
        /// drops any scan that arrives while it is set, so scans are never queued.
        /// </summary>
        private Boolean m_blnScannerBusy;
        /// <summary>
        /// Mirrors ViewIsAppearing and ViewIsDisappearing so that BarcodeScanned can leave the
        /// scanner blocked when the page was hidden during a scan.
        /// </summary>
        private Boolean m_blnViewHidden;
        /// <summary>
        /// Set by EditPallet before the product page opens: true for Edit, so AddCartonsToPallet
        /// un-produces the pallet before adding, and false for Add, which keeps existing cartons.
        /// </summary>
        private bool m_blnClearBeforeAdd;

        private bool m_blnShowLocation = true;
        private bool m_blnShowSerialButton = true;

        /// <summary>
        /// The last non-traceable barcode seen by ProcessBarcode. NonTraceable writes the quantity
        /// onto it and queries stock through it, and ShowPopup(3) puts its product code in the
        /// popup title.
        /// </summary>
        private ProductBarcodeEntity m_pbeCurrentBarcode;
        private PalletLocation m_plPreviousLocation;
        private List<PalletLocation> m_lstPalletLocations = new List<PalletLocation>();

        /// <summary>
        /// Read from the PalletBuildCacheScans config row. When true, cartons go to the local cache
        /// through CacheScan and DeleteScan and reach the server only in UploadScans; when false,
        /// each carton is written to the server as it is added.
        /// </summary>
        private bool m_blnCacheScans;
        /// <summary>
        /// Read once in Init and passed on every find-or-create transaction lookup, both for direct
        /// scans and for cached uploads.
        /// </summary>
        private long m_lngDefaultBatchID;

        /// <summary>
        /// Text bound to the non-traceable quantity entry; NonTraceable converts it to an integer
        /// each time it runs, and the default scan path overwrites it with the configured default
        /// quantity.
        /// </summary>
        private string m_strNonTraceableQty = "1";

        private List<ProductSerial> m_lstTransactionList = new List<ProductSerial>();
        private ProductSerial m_objSelectedTransaction = new ProductSerial();

        private bool m_blnIsSplitTransactions;
        private string m_strDrumPercentLabel = "Drum %";
        private string m_strDrumLabel = "Drum";
        /// <summary>
        /// Text entered for splitting a drum. CheckForProductSerialAsync and EnterSerial convert it
        /// to a decimal weight, split only when it is above zero, and clear it after a split so the
        /// next carton is not split again.
        /// </summary>
        private string m_strPercent = "";
        private bool m_blnIsPrintLabel = true;
        /// <summary>
        /// Set in SetConfigsAsync: 2 under the drum customization, where IsPrintLabel is false, and
        /// 1 otherwise.
        /// </summary>
        private int m_intCompleteCol = 1;

        /// <summary>
        /// Filled from the DefaultCustomerCustomization config row in SetConfigsAsync and left
        /// empty when the row is missing. The level-updating branches compare it in lower case,
        /// while several other checks read AppSettings.Instance.DefaultCustomerCustomization
        /// instead.
        /// </summary>
        private string m_strDefaultCustomerCustomization = "";

        private string m_strTitleLabel = "Pallet Build";
        private string m_strListOfCartonsLabel = "List Of Cartons:";
        private string m_strPalletNoLabel = "Pallet No:";
        private string m_strPalletWord = "Pallet";

        private Entry m_SelectedEntry;
        /// <summary>
        /// Its ConfigValue is the number of days either side of the benchmark expiry that a carton
        /// may fall in; SetConfigsAsync supplies 120 when the row is missing.
        /// </summary>
        private Config m_configExpiryDateRange;
        /// <summary>
        /// Its ConfigValue replaces both product code and description once the pallet holds more
        /// than one product code; SetConfigsAsync supplies PALLET-MIX when the row is missing.
        /// </summary>
        private Config m_configPalletMix;
        private bool m_blPrintPalletOnComplete = true;
        private bool m_blPalletUseByCartonExp = true;
        private string m_palletDescription = "";
        private string m_palletProductCode = "";
        /// <summary>
        /// The earliest expiry date among the cartons on screen, recomputed by
        /// SetBenchmarkExpiryDate and used as the centre of the expiry window.
        /// </summary>
        private DateTime? m_benchmarkExpiryDate;
        private Pallet m_selectedPallet;
        private PalletLocation m_selectedLocation;
        private string m_strPalletLocation;
        private string m_strPalletNo;
        private string m_strPalletNote = "";
        private double m_totalCartons;
        private decimal m_totalWeight;
        private string m_strPopupTitle = "Enter Serial No";
        private int m_intPopupHeight = 100;
        /// <summary>
        /// IsPopup shows the popup; the three flags below pick which panel it shows, and ShowPopup
        /// clears all three before setting one.
        /// </summary>
        private bool m_blnIsPopup;
        private bool m_blnIsPopupMultiTransaction;
        private bool m_blnIsPopupSerial;
        private bool m_blnIsPopupNonTraceable;
        /// <summary>
        /// Cartons on the pallet with the newest first, because every add inserts at index 0;
        /// ProductList[0] is therefore the most recently added carton, not the first one placed.
        /// </summary>
        private ObservableRangeCollection<ProductSerial> m_ocProductList;
        /// <summary>
        /// Index of the selected row; Delete checks it against the list bounds and resets it to -1
        /// afterwards.
        /// </summary>
        private int m_intItemIndex;
        private string m_serialNo = "";

        /// <summary>
        /// Back the can-execute predicates of ClearAllCommand and NonTraceableCommand so a bound
        /// button is disabled while its command is running.
        /// </summary>
        private bool m_blnClearAllCommandCanExecute = true;
        private bool m_blnNonTraceableCommandCanExecute = true;

        #endregion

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
                RaisePropertyChanged("ShowLocation");
            }
        }

        public bool ShowSerialButton
        {
            get
            {
                return m_blnShowSerialButton;
            }
            set
            {
                m_blnShowSerialButton = value;
                RaisePropertyChanged("ShowSerialButton");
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
                RaisePropertyChanged("PreviousLocation");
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
                RaisePropertyChanged("PalletLocations");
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
                RaisePropertyChanged("NonTraceableQty");
            }
        }

        public List<ProductSerial> TransactionList
        {
            get
            {
                return m_lstTransactionList;
            }
            set
            {
                m_lstTransactionList = value;
                RaisePropertyChanged("TransactionList");
            }
        }

        public ProductSerial SelectedTransaction
        {
            get
            {
                return m_objSelectedTransaction;
            }
            set
            {
                m_objSelectedTransaction = value;
                RaisePropertyChanged("SelectedTransaction");
            }
        }

        public string DrumPercentLabel
        {
            get
            {
                return m_strDrumPercentLabel;
            }
            set
            {
                m_strDrumPercentLabel = value;
                RaisePropertyChanged("DrumPercentLabel");
            }
        }

        public string DrumLabel
        {
            get
            {
                return m_strDrumLabel;
            }
            set
            {
                m_strDrumLabel = value;
                RaisePropertyChanged("DrumLabel");
            }
        }

        public string Percent
        {
            get
            {
                return m_strPercent;
            }
            set
            {
                m_strPercent = value;
                RaisePropertyChanged("Percent");
            }
        }

        public bool IsSplitTransactions
        {
            get
            {
                return m_blnIsSplitTransactions;
            }
            set
            {
                m_blnIsSplitTransactions = value;
                RaisePropertyChanged("IsSplitTransactions");
            }
        }

        public bool IsPrintLabel
        {
            get
            {
                return m_blnIsPrintLabel;
            }
            set
            {
                m_blnIsPrintLabel = value;
                RaisePropertyChanged("IsPrintLabel");
            }
        }

        public int CompleteCol
        {
            get
            {
                return m_intCompleteCol;
            }
            set
            {
                m_intCompleteCol = value;
                RaisePropertyChanged("CompleteCol");
            }
        }

        public string TitleLabel
        {
            get
            {
                return m_strTitleLabel;
            }
            set
            {
                m_strTitleLabel = value;
                RaisePropertyChanged("TitleLabel");
            }
        }

        public string ListOfCartonsLabel
        {
            get
            {
                return m_strListOfCartonsLabel;
            }
            set
            {
                m_strListOfCartonsLabel = value;
                RaisePropertyChanged("ListOfCartonsLabel");
            }
        }

        public string PalletNoLabel
        {
            get
            {
                return m_strPalletNoLabel;
            }
            set
            {
                m_strPalletNoLabel = value;
                RaisePropertyChanged("PalletNoLabel");
            }
        }

        public string PalletWord
        {
            get
            {
                return m_strPalletWord;
            }
            set
            {
                m_strPalletWord = value;
                RaisePropertyChanged("PalletWord");
            }
        }

        public Entry SelectedEntry
        {
            get
            {
                return m_SelectedEntry;
            }
            set
            {
                m_SelectedEntry = value;
                RaisePropertyChanged("SelectedEntry");
            }
        }

        public Config ConfigExpiryDateRange
        {
            get
            {
                return m_configExpiryDateRange;
            }
            set
            {
                m_configExpiryDateRange = value;
                RaisePropertyChanged("ConfigExpiryDateRange");
            }
        }

        public Config ConfigPalletMix
        {
            get
            {
                return m_configPalletMix;
            }
            set
            {
                m_configPalletMix = value;
                RaisePropertyChanged("ConfigPalletMix");
            }
        }

        public bool PrintPalletOnComplete
        {
            get { return m_blPrintPalletOnComplete; }
            set
            {
                m_blPrintPalletOnComplete = value;
                RaisePropertyChanged("PrintPalletOnComplete");
            }
        }

        public bool PalletUseByCartonExp
        {
            get { return m_blPalletUseByCartonExp; }
            set
            {
                m_blPalletUseByCartonExp = value;
                RaisePropertyChanged("PalletUseByCartonExp");
            }
        }

        public string PalletDescription
        {
            get { return m_palletDescription; }
            set
            {
                m_palletDescription = value;
                RaisePropertyChanged("PalletDescription");
            }
        }

        public string ProductCode
        {
            get { return m_palletProductCode; }
            set
            {
                m_palletProductCode = value;
                RaisePropertyChanged("ProductCode");
            }
        }

        public DateTime? BenchmarkExpiryDate
        {
            get { return m_benchmarkExpiryDate; }
            set
            {
                m_benchmarkExpiryDate = value;
                RaisePropertyChanged("BenchmarkExpiryDate");
            }
        }

        public Pallet SelectedPallet
        {
            get { return m_selectedPallet; }
            set
            {
                m_selectedPallet = value;
                RaisePropertyChanged("SelectedPallet");
            }
        }

        public PalletLocation SelectedLocation
        {
            get { return m_selectedLocation; }
            set
            {
                m_selectedLocation = value;
                RaisePropertyChanged("SelectedLocation");
            }
        }

        public string PalletLocation
        {
            get { return m_strPalletLocation; }
            set
            {
                m_strPalletLocation = value;
                RaisePropertyChanged("PalletLocation");
            }
        }

        public string PalletNote
        {
            get { return m_strPalletNote; }
            set
            {
                m_strPalletNote = value;
                RaisePropertyChanged("PalletNote");
            }
        }

        public string PalletNo
        {
            get { return m_strPalletNo; }
            set
            {
                m_strPalletNo = value;
                RaisePropertyChanged("PalletNo");
            }
        }

        public double TotalCartons
        {
            get { return m_totalCartons; }
            set
            {
                m_totalCartons = value;
                RaisePropertyChanged("TotalCartons");
            }
        }

        public decimal TotalWeight
        {
            get { return m_totalWeight; }
            set
            {
                m_totalWeight = value;
                RaisePropertyChanged("TotalWeight");
            }
        }

        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged("PopupTitle");
            }
        }

        public int PopupHeight
        {
            get { return m_intPopupHeight; }
            set
            {
                m_intPopupHeight = value;
                RaisePropertyChanged("PopupHeight");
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
                RaisePropertyChanged("IsPopup");
            }
        }

        public bool IsPopupMultiTransaction
        {
            get
            {
                return m_blnIsPopupMultiTransaction;
            }
            set
            {
                m_blnIsPopupMultiTransaction = value;
                RaisePropertyChanged("IsPopupMultiTransaction");
            }
        }

        public bool IsPopupSerial
        {
            get
            {
                return m_blnIsPopupSerial;
            }
            set
            {
                m_blnIsPopupSerial = value;
                RaisePropertyChanged("IsPopupSerial");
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
                RaisePropertyChanged("IsPopupNonTraceable");
            }
        }

        public ObservableRangeCollection<ProductSerial> ProductList
        {
            get
            {
                return m_ocProductList;
            }
            set
            {
                m_ocProductList = value;
                RaisePropertyChanged("ProductList");
            }
        }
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

        public string SerialNo
        {
            get { return m_serialNo; }
            set
            {
                m_serialNo = value;
                RaisePropertyChanged("SerialNo");
            }
        }

        public Command SerialProduct { get; }
        public Command SelectTransaction { get; }
        public Command DeleteProduct { get; }
        public Command PrintLabel { get; }
        public Command CompletePallet { get; }

        public Command ClearAllCommand { get; }

        /// <summary>
        /// Disables its own command before the first await so a second tap cannot start another
        /// clear during the loading screen or confirmation. The finally re-enables it on every
        /// path, including a No answer and an exception.
        /// </summary>
        private async void ClearAll()
        {
            m_blnClearAllCommandCanExecute = false;
            ClearAllCommand.ChangeCanExecute();
            try
            {
                await ScreenLoading("Clearing...");

                // Nothing touches the database unless the operator answers Yes.
                if (await Alert("Alert", "Are you sure you want to CLEAR ALL cartons?", "Yes", "No"))
                {
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();
                        try
                        {
                            await Clear(scConnection);
                        }
                        finally
                        {
                            scConnection.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnClearAllCommandCanExecute = true;
                ClearAllCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        /// <summary>
        /// Clears every carton of the pallet on the server, then empties ProductList and reruns the
        /// helpers. With an empty list the code and description become empty, BenchmarkExpiryDate
        /// becomes null and quantity and weight become zero. PalletUsedBy keeps its old value,
        /// because SetBenchmarkExpiryDate writes it only when cartons remain.
        /// </summary>
        private async Task Clear(SqlConnection scConnection)
        {
            await DBSQLPallet.ClearAllAsync(scConnection, SelectedPallet.PalletID);

            ProductList.Clear();
            SetPalletDescriptionAsync();
            SetBenchmarkExpiryDate();
            CalculateCartons();

            SetPalletData();
        }

        public Command NonTraceableCommand { get; }

        /// <summary>
        /// Adds a non-traceable product by quantity. It asks the server for barcodes of
        /// m_pbeCurrentBarcode's product in PreviousLocation, builds a carton for each one returned
        /// and adds it through the cache or direct path. The command stays disabled until the
        /// finally, so a repeated tap or scan cannot start a second run.
        /// </summary>
        private async void NonTraceable()
        {
            m_blnNonTraceableCommandCanExecute = false;
            NonTraceableCommand.ChangeCanExecute();
            await ScreenLoading("Loading...");
            try
            {
                // PreviousLocation comes from the location picker or from the configured default
                // location; a default ID that matches no location leaves it null and ends here.
                if (PreviousLocation == null)
                {
                    throw new AlertException("Location not selected!");
                }

                Int32 intQty = Converters.ConvertToInteger(NonTraceableQty);

                // A negative quantity is replaced by 1, so -3 is sent as 1; zero is passed on
                // unchanged.
                if (intQty < 0)
                {
                    intQty = 1;
                }

                // The quantity is stored on the shared barcode entity because
                // GetOldestBarcodesAsync is called on that entity and is given only the connection
                // and location.
                m_pbeCurrentBarcode.ProductQty = intQty;

                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    List<ProductBarcodeEntity> lstBarcodes = await m_pbeCurrentBarcode.GetOldestBarcodesAsync(scConnection, PreviousLocation.PalletLocationID);

                    if (lstBarcodes.Count < 1)
                    {
                        throw new AlertException("Product (" + m_pbeCurrentBarcode.ProductCode + ") has no stock available in selected location (" + PreviousLocation.PalletLocationDescription + ")!");
                    }

                    // Any mismatch between rows found and quantity asked needs confirmation. For
                    // example, 5 asked and 3 found shows a stock of 3. Answering No returns before
                    // anything is added, and the finally still re-enables the command.
                    if (lstBarcodes.Count != intQty)
                    {
                        if (!await YesNoMessage("Non Traceable (" + m_pbeCurrentBarcode.ProductCode + ")", $"Product ({m_pbeCurrentBarcode.ProductCode}) only has stock ({lstBarcodes.Count}) in selected location ({PreviousLocation.PalletLocationDescription}), Do you wish to add?"))
                        {
                            return;
                        }
                    }

                    // Each barcode becomes a ProductSerial with its sound suppressed, and one
                    // EmitSuccess follows the loop. CacheScan handles its own exceptions so the
                    // loop carries on, but an exception from Add ends the loop and the cartons
                    // already added stay added.
                    foreach (ProductBarcodeEntity item in lstBarcodes)
                    {
                        ProductSerial pdi = new ProductSerial
                        {
                            ProductSerialNo = item.SerialNo,
                            ProductCode = item.ProductCode,
                            ProductDescription = item.ProductDescription,
                            ProductWeight = item.ProductWeight,
                            TransactionCustomer = item.TransactionCustomer,
                            TransactionSold = item.TransactionSold,
                            BatchID = item.BatchID,
                            TransactionStateDescription = item.TransactionStateDescription,
                            ProductExpiryDate = item.TransactionExpiryDate,
                            PiecesDependant = item.PiecesDependant,
                            Pieces = item.Pieces
                        };

                        if (m_blnCacheScans)
                        {
                            await CacheScan(pdi, false);
                        }
                        else
                        {
                            await Add(scConnection, pdi, false);
                        }
                    }

                    EmitSuccess();
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnNonTraceableCommandCanExecute = true;
                NonTraceableCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        public Command EditPalletCommand { get; }

        /// <summary>
        /// Add and Edit both open the product page expecting a product back. The product then
        /// arrives through ReverseInit into AddCartonsToPallet, which reads m_blnClearBeforeAdd, so
        /// the flag must be set before the push. Any other answer, including cancel, does nothing.
        /// </summary>
        private async void EditPallet()
        {
            switch (await Options("Select Edit Action", new List<String>() { "Add", "Edit", "Clear" }))
            {
                case ("Add"):
                    {
                        m_blnClearBeforeAdd = false;

                        await CoreMethods.PushPageModel<ProductPageModel>(sendingBackModel: true);
                        break;
                    }
                case ("Edit"):
                    {
                        m_blnClearBeforeAdd = true;

                        await CoreMethods.PushPageModel<ProductPageModel>(sendingBackModel: true);
                        break;
                    }
                case ("Clear"):
                    {
                        ClearPalletProduction();
                        break;
                    }
                default: { break; }
            }
        }

        /// <summary>
        /// Asks for a carton count; zero or less ends without opening a connection. Otherwise Edit
        /// mode un-produces the pallet first, then a batch number and expiry date are asked. The
        /// product code, count, batch and date go to the pallet's AddToPallet, and Load rereads
        /// ProductList.
        /// </summary>
        private async void AddCartonsToPallet(String strProductCode)
        {
            try
            {
                await ScreenLoading("Loading...");

                Int32 intQty = await InputNumber("Add To Pallet", "How many cartons do you wish to add to the pallet?");

                if (intQty > 0)
                {
                    using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();
                        // The un-produce runs before the batch and date questions, so by the time
                        // those are asked the pallet has already lost its earlier cartons.
                        if (m_blnClearBeforeAdd)
                        {
                            await UnProducePallet(scConnection);
                        }

                        long lngBatchNo = await InputLong("Add Batch", "Enter a batch no.");

                        DateTime? dtExpiryDate = await InputDate("Enter Expiry Date.");

                        await SelectedPallet.AddToPallet(scConnection, strProductCode, intQty, lngBatchNo, dtExpiryDate);

                        await Load(scConnection);
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Same reset as Clear but through the pallet's own UnProducePallet. The Edit action and
        /// the Clear action of EditPallet use it.
        /// </summary>
        private async Task UnProducePallet(SqlConnection scConnection)
        {
            await SelectedPallet.UnProducePallet(scConnection);

            ProductList.Clear();
            SetPalletDescriptionAsync();
            SetBenchmarkExpiryDate();
            CalculateCartons();
            SetPalletData();
        }

        /// <summary>
        /// Confirmation-guarded wrapper around UnProducePallet for the Clear edit action; unlike
        /// ClearAll it has no can-execute flag, so repeated taps are not blocked.
        /// </summary>
        private async void ClearPalletProduction()
        {
            try
            {
                await ScreenLoading("Clearing...");

                if (await Alert("Alert", "Are you sure you want to CLEAR ALL cartons?", "Yes", "No"))
                {
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();
                        try
                        {
                            await UnProducePallet(scConnection);
                        }
                        finally
                        {
                            scConnection.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion

        /// <summary>
        /// Wires each command to its handler. Only ClearAllCommand and NonTraceableCommand get
        /// can-execute predicates, backed by the two flags that their handlers toggle.
        /// </summary>
        public PalletBuildPageModel()
        {
            SelectTransaction = new Command(SelectCarton);
            SerialProduct = new Command(EnterSerial);
            PrintLabel = new Command(Print);
            CompletePallet = new Command(Complete);
            DeleteProduct = new Command(Delete);
            ClearAllCommand = new Command(ClearAll, () => { return m_blnClearAllCommandCanExecute; });
            NonTraceableCommand = new Command(NonTraceable, () => { return m_blnNonTraceableCommandCanExecute; });
            EditPalletCommand = new Command(EditPallet);
        }

        /// <summary>
        /// Called with the navigation data, and only a Pallet argument loads anything.
        /// SetConfigsAsync must come first because it sets m_blnCacheScans and ConfigPalletMix,
        /// which Load reads. SelectedPallet must be set before Load, and SelectedLocation before
        /// SetPalletData shows its description.
        /// </summary>
        public async override void Init(object initData)
        {
            base.Init(initData);

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        if (initData is Pallet)
                        {
                            // SetConfigsAsync opens its own connection and handles its own errors,
                            // so a config failure does not stop the pallet from loading; it only
                            // leaves some settings at their defaults.
                            await SetConfigsAsync();

                            m_lngDefaultBatchID = DBSQLBatch.CheckForDefaultBatch(scConnection);

                            SelectedPallet = initData as Pallet;

                            SelectedLocation = App.Database.GetPalletLocation(SelectedPallet.PalletLocationID);
                            PalletLocations = App.Database.GetPalletLocations();

                            // When only non-traceable quantities are used, the location picker is
                            // hidden and the configured default location is preselected, so
                            // NonTraceable gets a location without the operator choosing one.
                            if (AppSettings.Instance.OrderPickingNonTraceableOnlyQty)
                            {
                                ShowLocation = false;
                                PreviousLocation = m_lstPalletLocations.FirstOrDefault(p => p.PalletLocationID == AppSettings.Instance.PalletBuildNonTraceableDefaultLocationID);
                            }
                            else
                            {
                                ShowLocation = true;
                            }

                            await Load(scConnection);
                        }
                    }
                    finally
                    {
                        ScreenFinished();
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        /// <summary>
        /// Only a Product coming back from the product page is used; any other returned data is
        /// ignored.
        /// </summary>
        public override void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);
            var returnedProduct = returnedData as Product;
            if (returnedProduct != null)
            {
                AddCartonsToPallet(returnedProduct.ProductCode);
            }
        }

        /// <summary>
        /// Clears both flags so scanning resumes whenever the page is shown again.
        /// IsSplitTransactions is true only for an exact, case-sensitive match of the drum
        /// customization value in AppSettings.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnViewHidden = false;
            m_blnScannerBusy = false;

            if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
            {
                IsSplitTransactions = true;
            }
            else
            {
                IsSplitTransactions = false;
            }
        }

        /// <summary>
        /// Setting both flags makes BarcodeScanned ignore scans while the page is hidden, including
        /// any scan that finishes after this point.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }

        #region Scanning

        /// <summary>
        /// The busy flag is set before the first await, so a second scan arriving during processing
        /// is dropped rather than run in parallel. Afterwards it is reset to the hidden state, so a
        /// page hidden mid-scan stays blocked until ViewIsAppearing.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (m_blnScannerBusy == false)
            {
                m_blnScannerBusy = true;
                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }

        /// <summary>
        /// Routes a parsed barcode. Null means unreadable, so an alert follows. A traceable carton
        /// goes to CacheScan or CheckForProductSerialAsync, and a pallet label is refused. A
        /// non-traceable product is accepted only when NonTraceablePerTransaction is on, and is
        /// then either added with configured defaults or handed to the non-traceable popup.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            await ScreenLoading("Please wait");

            try
            {
                ProductBarcodeEntity objProductBarcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);

                if (objProductBarcodeEntity != null)
                {
                    if (objProductBarcodeEntity.ProductTraceble)
                    {
                        if (!objProductBarcodeEntity.IsPallet)
                        {
                            if (m_blnCacheScans)
                            {
                                await CacheScan(objProductBarcodeEntity);
                            }
                            else
                            {
                                await CheckForProductSerialAsync(objProductBarcodeEntity);
                            }
                        }
                        else
                        {
                            throw new AlertException("Invalid Barcode, (Pallet Label)!");
                        }
                    }
                    else
                    {
                        if (AppSettings.Instance.NonTraceablePerTransaction)
                        {
                            m_pbeCurrentBarcode = objProductBarcodeEntity;

                            // With the default-scan setting on, the default location and quantity
                            // are filled in and NonTraceable runs without a popup. Because
                            // NonTraceable is async void, this call returns at its first await,
                            // and the finally below may run before it finishes.
                            if (AppSettings.Instance.PalletBuildNonTraceableDefaultScan)
                            {
                                PreviousLocation = m_lstPalletLocations.FirstOrDefault(p => p.PalletLocationID == AppSettings.Instance.PalletBuildNonTraceableDefaultLocationID);
                                Int32 intQty = AppSettings.Instance.PalletBuildNonTraceableDefaultQty;
                                NonTraceableQty = intQty.ToString();
                                NonTraceableCommand.Execute(null);
                            }
                            else
                            {
                                ShowPopup(3);
                            }
                        }
                        else
                        {
                            throw new AlertException("Product (" + objProductBarcodeEntity.ProductCode + ") is non-traceable, cannot be scanned to a pallet!");
                        }
                    }
                }
                else
                {
                    throw new AlertException("Invalid Barcode. Please download data if needed.");
                }
            }
            catch (ProductNotFoundException pnf)
            {
                if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                {
                    if (await Alert("Alert", pnf.Message, "Yes", "No"))
                    {
                        await ScreenLoading("Loading...");

                        FullBarcode fbBarcode = new FullBarcode
                        {
                            Barcode = strBarcode,
                            SymbolName = strSymbolName
                        };

                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(fbBarcode);
                    }
                }
                else
                {
                    await Alert("Alert", $"The Barcode ({strBarcode}) could not be found on your system, please see your supervisor", "Ok");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, $"An error has occured, unable to process barcode!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Direct server path for one traceable carton. The order is: mixed-pallet check,
        /// find-or-create the transaction, local product lookup, duplicate check, the drum
        /// customization's state check and optional split, then the level customization's hook.
        /// After that it builds the carton, rejects deleted state, handles sold cartons and passes
        /// the carton to CheckExpiryDateAsync, which calls Add.
        /// </summary>
        private async Task CheckForProductSerialAsync(ProductBarcodeEntity objProductBarcodeEntity)
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    String strProductCode = objProductBarcodeEntity.ProductCode;
                    try
                    {
                        long lngSerialNo = Converters.ConvertToLong(objProductBarcodeEntity.ProductSerialNo);

                        #region Mixed Pallet Check

                        // IsMixedPallet(x) is true when any carton's code differs from x. The
                        // prompt appears only when the pallet is currently single-product and the
                        // new code is different. For example [A,A] plus B prompts, [A,B] plus C
                        // does not, and an empty pallet never prompts.
                        if (!AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                        {
                            if (ProductList.Count > 0)
                            {
                                if (!IsMixedPallet(ProductList[0].ProductCode))
                                {
                                    if (IsMixedPallet(strProductCode))
                                    {
                                        if (!await YesNoError("Mixed Pallet", "The Pallet will now be Mixed, Do you wish to continue?", "Yes", "No"))
                                        {
                                            return;
                                        }
                                    }
                                }
                            }
                        }

                        #endregion

                        // Looks up or creates the transaction from the barcode with the default
                        // batch; a null result stops the carton with an alert.
                        Transaction objTrans = await DBSQLTransaction.FindOrCreateTransactionReadAsync(scConnection, objProductBarcodeEntity, m_lngDefaultBatchID, "Pallet Build");

                        if (objTrans == null)
                        {
                            throw new AlertException($"Transaction ({objProductBarcodeEntity.ProductSerialNo}) was not found!");
                        }

                        Product pProduct = App.Database.GetProduct(objTrans.ProductCode, true);
                        if (pProduct == null)
                        {
                            throw new AlertException("Product Code (" + objTrans.ProductCode + ") could not found!");
                        }

                        // Duplicates are detected only against cartons already in ProductList, by
                        // transaction ID.
                        ProductSerial carton = ProductList.FirstOrDefault(x => x.ProductSerialNo.Equals(objTrans.TransactionID));
                        if (carton != null)
                        {
                            throw new AlertException($"The serial number ({objTrans.TransactionID}) has already been added to this pallet!");
                        }

                        if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                        {
                            // Under the drum customization a drum must be in the PROCESSING state,
                            // compared in upper case, before it can be added at all.
                            if (!objTrans.TransactionStateDescription.ToUpper().Equals("PROCESSING"))
                            {
                                throw new AlertException(DrumLabel + " is not in PROCESSING, please transfer " + DrumLabel + " to PROCESSING!");
                            }

                            // A positive weight splits the drum. For example, a drum of net 50
                            // with 20 entered is split, while 60 entered is refused. The split
                            // returns a new transaction ID, and a negative value means the split
                            // failed.
                            decimal decNewWeight = Converters.ConvertToDecimal(Percent);
                            if (decNewWeight > 0)
                            {
                                if (decNewWeight > objTrans.TransactionNetWeight)
                                {
                                    throw new AlertException("The entered weight is greater then the current Drum Weight (" + objTrans.TransactionNetWeight.ToString() + "kg)");
                                }

                                DateTime dtCurrent = DateTime.Now;
                                long lngNewTransactionID = await DBSQLTransaction.SplitTransactionAsync(scConnection, lngSerialNo, decNewWeight, dtCurrent);

                                if (lngNewTransactionID < 0)
                                {
                                    throw new AlertException("Splitting Transaction failed!");
                                }

                                // The barcode entity now points at the split-off transaction, with
                                // production and packed dates set to the split time, so the
                                // re-read transaction and the carton built below describe the new
                                // piece, not the original drum.
                                objProductBarcodeEntity.ProductSerialNo = lngNewTransactionID.ToString();
                                lngSerialNo = Converters.ConvertToLong(objProductBarcodeEntity.ProductSerialNo);
                                objProductBarcodeEntity.ProductionDate = dtCurrent;
                                objProductBarcodeEntity.PackedDate = dtCurrent;
                                objTrans = await DBSQLTransaction.GetTransactionByIDAsync(scConnection, objProductBarcodeEntity);
                                Percent = "";
                            }
                        }

                        // The level customization compares the config field in lower case, so a
                        // differently cased config value still matches.
                        if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                        {
                            await DBSQLPallet.RenvariaCustomAsync(scConnection, objTrans.TransactionID, objTrans.ProductCode);
                        }

                        carton = new ProductSerial
                        {
                            ProductSerialNo = objTrans.TransactionID,
                            ProductCode = objTrans.ProductCode,
                            ProductDescription = pProduct.ProductDescription,
                            ProductWeight = objTrans.TransactionNetWeight,
                            TransactionCustomer = objTrans.TransactionCustomer ?? "",
                            TransactionSold = objTrans.TransactionSold,
                            BatchID = objTrans.BatchID,
                            TransactionStateDescription = objTrans.TransactionStateDescription ?? "",
                            ProductExpiryDate = objTrans.TransactionExpiryDate,
                            PiecesDependant = objProductBarcodeEntity.PiecesDependant,
                            Pieces = objProductBarcodeEntity.Pieces
                        };

                        // Upper-casing before Contains means any state text containing delete in
                        // any case, for example Deleted, is refused.
                        if (carton.TransactionStateDescription.ToUpper().Contains("DELETE"))
                        {
                            throw new AlertException("Carton scanned state is deleted.");
                        }

                        // Sold cartons skip confirmation when NoPromptOnSoldPalletCarton is set or
                        // under the level customization. Otherwise the operator must confirm that
                        // the carton becomes unsold; No drops it silently. Unsold cartons go
                        // straight to the expiry check.
                        if (carton.TransactionSold)
                        {
                            if (AppSettings.Instance.NoPromptOnSoldPalletCarton)
                            {
                                await CheckExpiryDateAsync(scConnection, carton);
                            }
                            else
                            {
                                if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                                {
                                    await CheckExpiryDateAsync(scConnection, carton);
                                }
                                else
                                {
                                    if (await YesNoError("Alert", $"The carton ({carton.ProductSerialNo}) has been marked as sold to {carton.TransactionCustomer}, adding will mark it as unsold this action cannot be reversed, do you wish to add the carton?", "Yes", "No"))
                                    {
                                        await CheckExpiryDateAsync(scConnection, carton);
                                    }
                                }
                            }
                        }
                        else
                        {
                            await CheckExpiryDateAsync(scConnection, carton);
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured, failed to get transaction record!");
            }
        }

        /// <summary>
        /// Recomputes the earliest expiry on the pallet and accepts cartons strictly inside the
        /// window of that date plus or minus the configured days. With benchmark day D and range
        /// 120, D+119 is added directly, while D+120 or D-120 asks the operator first. An empty
        /// pallet has no benchmark, so any carton is added.
        /// </summary>
        private async Task CheckExpiryDateAsync(SqlConnection scConnection, ProductSerial carton)
        {
            SetBenchmarkExpiryDate();

            if (BenchmarkExpiryDate != null)
            {
                int intDateRange = Converters.ConvertToInteger(ConfigExpiryDateRange.ConfigValue);
                DateTime dtBelow = ((DateTime)BenchmarkExpiryDate).AddDays(-intDateRange);
                DateTime dtAbove = ((DateTime)BenchmarkExpiryDate).AddDays(intDateRange);

                if ((carton.ProductExpiryDate > dtBelow) && (carton.ProductExpiryDate < dtAbove))
                {
                    await Add(scConnection, carton);
                }
                else
                {
                    if (await YesNoError("Alert", $"The carton: ({carton.ProductSerialNo}) expiry date is out of bounds, do you want to still add it to the pallet?", "Yes", "No"))
                    {
                        await Add(scConnection, carton);
                    }
                }
            }
            else
            {
                await Add(scConnection, carton);
            }
        }

        /// <summary>
        /// Writes one carton to the server pallet and updates the screen. blnEmit is false when
        /// NonTraceable adds several cartons, so only one success sound plays.
        /// </summary>
        private async Task Add(SqlConnection scConnection, ProductSerial carton, Boolean blnEmit = true)
        {
            // Under the drum customization the pallet record is created on the first add, when
            // PalletID is still below 1, and SetPalletData shows the new number before the carton
            // is attached to it.
            if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
            {
                if (SelectedPallet.PalletID < 1)
                {
                    SelectedPallet.PalletID = await DBSQLPallet.InsertPalletAsync(scConnection, SelectedPallet, SelectedPallet.ID);
                    SetPalletData();
                }
            }

            bool blnAnswer = true;
            // A result above -1 is the pallet the carton already sits on. The same pallet needs no
            // question. Another pallet is moved without asking under the drum customization, and
            // otherwise only after the operator agrees.
            long lngNewPalletID = await DBSQLPalletDetail.CheckPalletDetailAsync(scConnection, carton.ProductSerialNo);
            if (lngNewPalletID > -1)
            {
                if (lngNewPalletID != SelectedPallet.PalletID)
                {
                    if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                    {
                        blnAnswer = true;
                    }
                    else
                    {
                        blnAnswer = await YesNoError("Alert", $"Adding this carton will remove it from pallet({lngNewPalletID}), Do you wish to add?", "Yes", "No");
                    }
                }
            }

            if (blnAnswer)
            {
                // The carton is attached with the pallet's own location. When the operator refused
                // the move, nothing is written and the list is unchanged.
                await DBSQLPallet.AddCartonAsync(scConnection, SelectedPallet.PalletID, carton.ProductSerialNo, SelectedPallet.PalletLocationID);

                // Under the level customization a sold carton raises the product level by its
                // pieces and weight. The pieces are Pieces when PiecesDependant is set and 1
                // otherwise; for example a 6-piece carton adds 6.
                if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                {
                    if (carton.TransactionSold)
                    {
                        int intPieces = 1;
                        if (carton.PiecesDependant)
                        {
                            intPieces = carton.Pieces;
                        }

                        await UpdateLevel(scConnection, carton.ProductCode, intPieces, carton.ProductWeight);
                    }
                }

                // Inserted at the top; SetPalletDescriptionAsync is not called here, so the pallet
                // code and description change only on the next clear, removal or load.
                ProductList.Insert(0, carton);
                SetBenchmarkExpiryDate();
                CalculateCartons();

                SetPalletData();

                if (blnEmit)
                {
                    EmitSuccess();
                }
            }
        }

        /// <summary>
        /// Removes one carton from the server pallet. The deleted-row count must be above zero, or
        /// an alert is raised and the list is left unchanged. The pallet row is then updated with
        /// the new totals, and zero updated rows also raises an alert. SetPalletData is left to the
        /// caller, Delete.
        /// </summary>
        private async Task RemoveCartonAsync(ProductSerial carton)
        {
            using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                try
                {
                    if (await DBSQLPalletDetail.DeletePalletDetailAsync(scConnection, SelectedPallet.PalletID, carton.ProductSerialNo) > 0)
                    {
                        ProductList.Remove(carton);

                        // Under the drum customization the split is undone and the whole list is
                        // reread from the server, since un-splitting changes the drum rows that
                        // remain on the pallet.
                        if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                        {
                            await DBSQLTransaction.UnSplitTransactionAsync(scConnection, carton.ProductSerialNo);

                            var pslinfo = await DBSQLProductSerial.GetPalletCartonDetailsAsync(scConnection, SelectedPallet.PalletID);

                            ProductList = new ObservableRangeCollection<ProductSerial>(pslinfo);
                        }

                        SetPalletDescriptionAsync();
                        SetBenchmarkExpiryDate();
                        CalculateCartons();

                        if (await DBSQLPallet.UpdatePalletAsync(scConnection, SelectedPallet) < 1)
                        {
                            throw new AlertException("Pallet table wasn't updated!");
                        }
                    }
                    else
                    {
                        throw new AlertException("Pallet Detail table wasn't updated!");
                    }
                }
                finally
                {
                    scConnection.Close();
                }
            }
        }
        #endregion

        /// <summary>
        /// Runs synchronously. It takes the code and description of ProductList[0], then switches
        /// both to the pallet-mix config value as soon as any carton's code differs. For example
        /// [A,A] gives A, and [A,B] gives PALLET-MIX by default. An empty list gives empty strings,
        /// and the result is copied onto SelectedPallet.
        /// </summary>
        private void SetPalletDescriptionAsync()
        {
            if (ProductList.Count > 0)
            {
                ProductCode = ProductList[0].ProductCode;
                PalletDescription = ProductList[0].ProductDescription;

                foreach (var item in ProductList)
                {
                    if (ProductCode != item.ProductCode)
                    {
                        ProductCode = ConfigPalletMix.ConfigValue;
                        PalletDescription = ConfigPalletMix.ConfigValue;
                        break;
                    }
                }
            }
            else
            {
                ProductCode = "";
                PalletDescription = "";
            }

            SelectedPallet.PalletProductCode = ProductCode;
            SelectedPallet.PalletProductDescription = PalletDescription;
        }

        /// <summary>
        /// Finds the earliest expiry date in ProductList and, when one exists, copies it to
        /// PalletUsedBy. If the benchmark is null after the first entry, the loop cannot change it,
        /// because every comparison is guarded by the null check. An empty list sets the benchmark
        /// to null and leaves PalletUsedBy as it was.
        /// </summary>
        private void SetBenchmarkExpiryDate()
        {
            if (ProductList.Count > 0)
            {
                BenchmarkExpiryDate = ProductList[0].ProductExpiryDate;

                foreach (var item in ProductList)
                {
                    if (BenchmarkExpiryDate != null)
                    {
                        if (item.ProductExpiryDate < BenchmarkExpiryDate)
                        {
                            BenchmarkExpiryDate = item.ProductExpiryDate;
                        }
                    }
                }

                if (BenchmarkExpiryDate != null)
                {
                    SelectedPallet.PalletUsedBy = (DateTime)BenchmarkExpiryDate;
                }
            }
            else
            {
                BenchmarkExpiryDate = null;
            }
        }

        /// <summary>
        /// Quantity is the carton count and weight is the sum of carton weights. For example,
        /// cartons of 10.5, 12 and 9.25 give quantity 3 and weight 31.75. The total fields copy
        /// those values.
        /// </summary>
        private void CalculateCartons()
        {
            SelectedPallet.PalletQuantity = 0;
            SelectedPallet.PalletWeight = 0.0M;

            SelectedPallet.PalletQuantity = ProductList.Count;
            
            foreach (var item in ProductList)
            {
                SelectedPallet.PalletWeight += item.ProductWeight;
            }

            SelectedPallet.PalletTotalQuantity = (int)SelectedPallet.PalletQuantity;
            SelectedPallet.PalletTotalWeight = SelectedPallet.PalletWeight;
        }

        /// <summary>
        /// Copies pallet and location values into the bound properties; each half is skipped when
        /// its object is null, which keeps this safe to call before a pallet is chosen.
        /// </summary>
        private void SetPalletData()
        {
            if (SelectedPallet != null)
            {
                PalletNo = SelectedPallet.PalletID.ToString();
                PalletNote = SelectedPallet.PalletNote;
                TotalCartons = SelectedPallet.PalletQuantity;
                TotalWeight = SelectedPallet.PalletWeight;
            }

            if (SelectedLocation != null)
            {
                PalletLocation = SelectedLocation.PalletLocationDescription;
            }
        }

        /// <summary>
        /// Reads pallet-build settings from the local config table. A missing row gets a default
        /// value, which is also inserted on the server. For the first two rows a failed insert only
        /// shows an error and the default is still used. For the later rows a failed insert throws,
        /// which skips every setting after it; m_blnCacheScans then keeps its previous value, false
        /// at first.
        /// </summary>
        private async Task SetConfigsAsync()
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        ConfigPalletMix = App.Database.GetConfig("DefaultPalletMixProductCode");
                        ConfigExpiryDateRange = App.Database.GetConfig("PalletCartonExpiryDateRange");

                        if (ConfigPalletMix == null)
                        {
                            ConfigPalletMix = new Config
                            {
                                ConfigKey = "DefaultPalletMixProductCode",
                                ConfigValue = "PALLET-MIX",
                                ConfigDescription = "Pallet Build - Default pallet mix description"
                            };

                            if (await DBSQLConfig.InsertConfigAsync(scConnection, ConfigPalletMix) < 1)
                            {
                                await Error("Error", "Config table was not updated!", "OK");
                            }
                        }

                        if (ConfigExpiryDateRange == null)
                        {
                            ConfigExpiryDateRange = new Config
                            {
                                ConfigKey = "PalletCartonExpiryDateRange",
                                ConfigValue = "120",
                                ConfigDescription = "Pallet Build - Pallet expiry date range"
                            };

                            if (await DBSQLConfig.InsertConfigAsync(scConnection, ConfigExpiryDateRange) < 1)
                            {
                                await Error("Error", "Config table was not updated!", "OK");
                            }
                        }

                        Config configuration = App.Database.GetConfig("PalletUseByCartonExp");
                        if (configuration == null)
                        {
                            configuration = new Config
                            {
                                ConfigKey = "PalletUseByCartonExp",
                                ConfigValue = "TRUE",
                                ConfigDescription = "Pallet Build - Pallet Used by set via the transaction date or expiry date"
                            };

                            if (await DBSQLConfig.InsertConfigAsync(scConnection, configuration) < 1)
                            {
                                throw new AlertException("Config table was not updated!");
                            }
                        }

                        // ConvertToBoolean turns the stored text, TRUE by default, into the flag
                        // that MarkPalletAsCompleteAsync receives.
                        PalletUseByCartonExp = Converters.ConvertToBoolean(configuration.ConfigValue);

                        configuration = App.Database.GetConfig("PrintPalletOnComplete");
                        if (configuration == null)
                        {
                            configuration = new Config
                            {
                                ConfigKey = "PrintPalletOnComplete",
                                ConfigValue = "TRUE",
                                ConfigDescription = "Pallet Build - If True the pallet is printed upon completion."
                            };

                            if (await DBSQLConfig.InsertConfigAsync(scConnection, configuration) < 1)
                            {
                                throw new AlertException("Config table was not updated!");
                            }
                        }

                        PrintPalletOnComplete = Converters.ConvertToBoolean(configuration.ConfigValue);

                        configuration = App.Database.GetConfig("DefaultCustomerCustomization");
                        if (configuration != null)
                        {
                            m_strDefaultCustomerCustomization = configuration.ConfigValue;
                        }

                        // The drum customization swaps the page wording: Bucket and Drum when
                        // GALNETRAContainer is set, Skip Bin and Bucket otherwise. It also hides
                        // label printing and sets CompleteCol to 2. Every other value restores the
                        // pallet wording.
                        if (m_strDefaultCustomerCustomization.Equals("GALNETRA"))
                        {
                            if (MyDeclaration.GALNETRAContainer)
                            {
                                PalletWord = "Bucket";
                                PalletNoLabel = "Bucket No:";
                                DrumPercentLabel = "Drum (Kg)";
                                DrumLabel = "Drum";
                            }
                            else
                            {
                                PalletWord = "Skip Bin";
                                PalletNoLabel = "Skip Bin No:";
                                DrumPercentLabel = "Bucket (Kg)";
                                DrumLabel = "Bucket";
                            }

                            ListOfCartonsLabel = MyDeclaration.GALNETRAListOfCartons;

                            IsPrintLabel = false;
                            CompleteCol = 2;
                        }
                        else
                        {
                            PalletNoLabel = "Pallet No:";
                            PalletWord = "Pallet";
                            ListOfCartonsLabel = "List Of Cartons:";

                            IsPrintLabel = true;
                            CompleteCol = 1;
                        }

                        Config objConfig = App.Database.GetConfig("PalletBuildCacheScans");
                        if (objConfig == null)
                        {
                            objConfig = new Config
                            {
                                ConfigKey = "PalletBuildCacheScans",
                                ConfigValue = "FALSE",
                                ConfigDescription =
                                    "PCS Mobile - cache each scan before uploading at complete. (DEFAULT FALSE)"
                            };

                            if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                            {
                                throw new AlertException("Config table was not updated!");
                            }
                        }
                        m_blnCacheScans = Converters.ConvertToBoolean(objConfig.ConfigValue);

                        // The manual serial button is hidden in cache mode.
                        if (m_blnCacheScans)
                        {
                            ShowSerialButton = false;
                        }
                        else
                        {
                            ShowSerialButton = true;
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, $"An error has occured, failed to set configurations!");
            }
        }

        /// <summary>
        /// All over an empty list is true, so an empty pallet is never mixed. For example [A,A,B]
        /// with A gives true, and [A,A] with A gives false.
        /// </summary>
        private Boolean IsMixedPallet(String strProductCode)
        {
            return !ProductList.All(i => i.ProductCode.Equals(strProductCode));
        }

        /// <summary>
        /// Handles the carton chosen in the multi-carton popup that EnterSerial opens. The chosen
        /// carton goes to the cache or through the expiry check to Add. The popup closes only when
        /// no exception occurs, and the finally unfocuses the entry.
        /// </summary>
        private async void SelectCarton()
        {
            await ScreenLoading("Loading...");
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();
                    try
                    {
                        if (SelectedTransaction != null)
                        {
                            if (m_blnCacheScans)
                            {
                                await CacheScan(SelectedTransaction);
                            }
                            else
                            {
                                await CheckExpiryDateAsync(scConnection, SelectedTransaction);
                            }

                            IsPopup = false;
                        }
                        else
                        {
                            throw new AlertException("Carton not selected!");
                        }
                    }
                    finally
                    {
                        ScreenFinished();

                        if (SelectedEntry != null)
                        {
                            SelectedEntry.Unfocus();
                        }

                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured, unable to select carton!");
            }
        }

        /// <summary>
        /// Adds a carton by typed serial number. Under the drum customization the single serial row
        /// is read, must be in PROCESSING and may be split by the entered weight, with synchronous
        /// split and lookup calls. Otherwise every match is fetched. One match is added, several
        /// open the picker handled by SelectCarton, and none raises an alert.
        /// </summary>
        private async void EnterSerial()
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();
                    try
                    {
                        if (SerialNo != "")
                        {
                            await ScreenLoading("Loading...");

                            long lngSerialNo = Converters.ConvertToLong(SerialNo);

                            // A negative converted serial is refused before any lookup.
                            if (lngSerialNo < 0)
                            {
                                throw new AlertException("Serial Number is invalid!");
                            }

                            if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                            {
                                var pslinfo = DBSQLProductSerial.GetProductSerialByID(scConnection, lngSerialNo);

                                if (!pslinfo.TransactionStateDescription.ToUpper().Equals("PROCESSING"))
                                {
                                    throw new AlertException(DrumLabel + " is not in PROCESSING, please transfer " + DrumLabel + " to PROCESSING!");
                                }

                                decimal decNewWeight = Converters.ConvertToDecimal(Percent);
                                if (decNewWeight > 0)
                                {
                                    if (decNewWeight > pslinfo.ProductWeight)
                                    {
                                        throw new AlertException("The entered weight is greater then the current Drum Weight (" + pslinfo.ProductWeight.ToString() + "kg)");
                                    }

                                    DateTime dtCurrent = DateTime.Now;
                                    long lngTransactionID = DBSQLTransaction.SplitTransaction(scConnection, lngSerialNo, decNewWeight, dtCurrent);

                                    if (lngTransactionID < 0)
                                    {
                                        throw new AlertException("Splitting Transaction failed!");
                                    }

                                    pslinfo = DBSQLProductSerial.GetProductSerialByID(scConnection, lngTransactionID);
                                    Percent = "";
                                }

                                if (pslinfo != null)
                                {
                                    if (m_blnCacheScans)
                                    {
                                        await CacheScan(pslinfo);
                                    }
                                    else
                                    {
                                        await CheckExpiryDateAsync(scConnection, pslinfo);
                                    }

                                    IsPopup = false;
                                }
                                else
                                {
                                    throw new AlertException("Serial Number not found!");
                                }
                            }
                            else
                            {
                                // TransactionList is bound to the picker, so storing the matches
                                // here is what fills the multi-carton popup when ShowPopup(2)
                                // opens it.
                                TransactionList = DBSQLProductSerial.GetProductSerialsByID(scConnection, SerialNo);

                                if (TransactionList.Count == 1)
                                {
                                    if (TransactionList[0] != null)
                                    {
                                        if (m_blnCacheScans)
                                        {
                                            await CacheScan(TransactionList[0]);
                                        }
                                        else
                                        {
                                            await CheckExpiryDateAsync(scConnection, TransactionList[0]);
                                        }

                                        IsPopup = false;
                                    }
                                    else
                                    {
                                        throw new AlertException("Serial Number not found!");
                                    }
                                }
                                else if (TransactionList.Count > 1)
                                {
                                    ShowPopup(2);
                                }
                                else
                                {
                                    throw new AlertException("Serial Number not found!");
                                }
                            }
                            // The serial is cleared only after a lookup that did not throw, so a
                            // failed entry stays in the field for correction.
                            SerialNo = null;
                        }
                        else
                        {
                            throw new AlertException("Serial number field is empty!");
                        }
                    }
                    finally
                    {
                        ScreenFinished();

                        if (SelectedEntry != null)
                        {
                            SelectedEntry.Unfocus();
                        }

                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        /// <summary>
        /// Prints without leaving the page, and needs both mobile printing settings. In cache mode
        /// the operator confirms, UploadScans must succeed, the pallet is marked complete and the
        /// label is sent. In direct mode the server must already hold cartons for the pallet. A
        /// print result of zero or less raises an alert.
        /// </summary>
        private async void Print()
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                        {
                            #region Caching

                            if (m_blnCacheScans)
                            {
                                if (await Alert("Alert", "Are you sure you want to print this pallet?", "Yes", "No"))
                                {
                                    // UploadScans returns false when the cache is empty, the
                                    // operator cancels or any barcode fails, so nothing is marked
                                    // or printed. A second Print after a successful upload finds
                                    // the cache empty and does nothing.
                                    if (await UploadScans())
                                    {
                                        if (await DBSQLPallet.MarkPalletAsCompleteAsync(scConnection, SelectedPallet, PalletUseByCartonExp) < 1)
                                        {
                                            throw new AlertException("Upload unsuccessful!");
                                        }

                                        if (DBSQLMobileLabelPrinter.PrintPallet(scConnection, SelectedPallet, "PalletLabel") > 0)
                                        {
                                            await Alert("Alert", "Pallet: (" + SelectedPallet.PalletID.ToString() + ") has been sent to the printer!", "OK");
                                        }
                                        else
                                        {
                                            throw new AlertException("Print unsuccessful!");
                                        }
                                    }
                                }
                            }
                            else if (DBSQLPallet.GetPalletAmount(scConnection, SelectedPallet.PalletID) > 0)
                            {
                                if (await Alert("Alert", "Are you sure you want to print this pallet?", "Yes", "No"))
                                {
                                    if (await DBSQLPallet.MarkPalletAsCompleteAsync(scConnection, SelectedPallet, PalletUseByCartonExp) < 1)
                                    {
                                        throw new AlertException("Upload unsuccessful!");
                                    }

                                    if (DBSQLMobileLabelPrinter.PrintPallet(scConnection, SelectedPallet, "PalletLabel") > 0)
                                    {
                                        await Alert("Alert", "Pallet: (" + SelectedPallet.PalletID.ToString() + ") has been sent to the printer!", "OK");
                                    }
                                    else
                                    {
                                        throw new AlertException("Print unsuccessful!");
                                    }
                                }
                            }
                            else
                            {
                                throw new AlertException("There are no cartons scanned onto this pallet!");
                            }
                            #endregion
                        }
                        else
                        {
                            throw new AlertException("Mobile Printing not available!");
                        }
                    }
                    finally
                    {
                        ScreenFinished();
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        private async void Complete()
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        #region Caching Pallet Build

                        // In cache mode no server carton count is checked; the cache test below
                        // decides whether anything must be uploaded first.
                        if (m_blnCacheScans)
                        {
                            if (await Alert("Alert", $"Are you sure you want to complete this {m_strPalletWord}?", "Yes", "No"))
                            {
                                // Marking complete happens only when every cached scan uploaded.
                                // With nothing cached (already uploaded, for example by Print)
                                // the pallet is still completed.
                                if ((await App.Database.GetCachePalletDetailsByPalletID(SelectedPallet.PalletID)).Count > 0 && !await UploadScans())
                                {
                                    return;
                                }

                                // Printing comes after marking complete and only when
                                // PrintPalletOnComplete and both printer settings are on. A print
                                // failure raises an alert but leaves the completion in place, and
                                // the page is popped only after the success alert.
                                if (await DBSQLPallet.MarkPalletAsCompleteAsync(scConnection, SelectedPallet, PalletUseByCartonExp) > 0)
                                {
                                    if(PrintPalletOnComplete && AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                                    {
                                        if (DBSQLMobileLabelPrinter.PrintPallet(scConnection, SelectedPallet, "PalletLabel") < 1)
                                        {
                                            throw new AlertException("Print unsuccessful!");
                                        }
                                    }

                                    await Alert("Alert", m_strPalletWord + ": (" + SelectedPallet.PalletID.ToString() + ") uploaded successfully to the database!", "OK");
                                    await CoreMethods.PopPageModel(false, animate: true);
                                }
                                else
                                {
                                    throw new AlertException("Upload unsuccessful!");
                                }
                            }
                        }
                        else if (DBSQLPallet.GetPalletAmount(scConnection, SelectedPallet.PalletID) > 0)
                        {
                            if (await Alert("Alert", $"Are you sure you want to complete this {m_strPalletWord}?", "Yes", "No"))
                            {
                                if (await DBSQLPallet.MarkPalletAsCompleteAsync(scConnection, SelectedPallet, PalletUseByCartonExp) > 0)
                                {
                                    if (PrintPalletOnComplete && AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                                    {
                                        if (DBSQLMobileLabelPrinter.PrintPallet(scConnection, SelectedPallet, "PalletLabel") < 1)
                                        {
                                            throw new AlertException("Print unsuccessful!");
                                        }
                                    }

                                    await Alert("Alert", m_strPalletWord + ": (" + SelectedPallet.PalletID.ToString() + ") uploaded successfully to the database!", "OK");
                                    await CoreMethods.PopPageModel(false, animate: true);
                                }
                                else
                                {
                                    throw new AlertException("Upload unsuccessful!");
                                }
                            }
                        }
                        else
                        {
                            throw new AlertException("There are no cartons scanned onto this pallet!");
                        }
                        #endregion
                    }
                    finally
                    {
                        ScreenFinished();
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        /// <summary>
        /// Removes the selected row through DeleteScan in cache mode or RemoveCartonAsync
        /// otherwise. It then refreshes the bound totals and clears the selection. An index outside
        /// the list or a null row gives the No item selected alert.
        /// </summary>
        private async void Delete()
        {
            try
            {
                if (ItemIndex >= 0 && ItemIndex < ProductList.Count && ProductList[ItemIndex] != null)
                {
                    if (await Alert("Alert", "Are you sure you want to remove?", "Yes", "No"))
                    {
                        if (m_blnCacheScans)
                        {
                            await DeleteScan(ProductList[ItemIndex]);
                        }
                        else
                        {
                            await RemoveCartonAsync(ProductList[ItemIndex]);
                        }

                        SetPalletData();
                        ItemIndex = -1;
                    }
                }
                else
                {
                    throw new AlertException("No item selected!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Reads the current level and weight level, then writes both back increased. For example,
        /// a level of 40 and weight level of 800 with a 1-piece, 20 kg carton become 41 and 820.
        /// </summary>
        private async Task UpdateLevel(SqlConnection scConnection, string strProductCode, decimal decQty, decimal decWeight)
        {
            decimal decLevel = await DBSQLProduct.GetCurrentLevelAsync(scConnection, strProductCode);
            decimal decWeightLevel = await DBSQLProduct.GetCurrentWeightLevelAsync(scConnection, strProductCode);

            await DBSQLProduct.UpdateProductLevelAsync(scConnection, strProductCode, decLevel + decQty, decWeightLevel + decWeight);
        }

        /// <summary>
        /// Applies the same strict expiry window as CheckExpiryDateAsync but returns the decision
        /// instead of adding: true inside the window or with no benchmark, otherwise the operator's
        /// answer.
        /// </summary>
        private async Task<Boolean> CheckBenchMarkExpiry(ProductSerial carton)
        {
            SetBenchmarkExpiryDate();

            if (BenchmarkExpiryDate != null)
            {
                int intDateRange = Converters.ConvertToInteger(ConfigExpiryDateRange.ConfigValue);
                DateTime dtBelow = ((DateTime)BenchmarkExpiryDate).AddDays(-intDateRange);
                DateTime dtAbove = ((DateTime)BenchmarkExpiryDate).AddDays(intDateRange);

                if ((carton.ProductExpiryDate > dtBelow) && (carton.ProductExpiryDate < dtAbove))
                {
                    return true;
                }

                return await YesNoError("Alert", $"The carton: ({carton.ProductSerialNo}) expiry date is out of bounds, do you want to still add it to the pallet?", "Yes", "No");
            }

            return true;
        }

        /// <summary>
        /// Index 1 shows the serial entry at height 100. Index 2 shows the carton picker at 400.
        /// Index 3 shows the non-traceable panel at 200 when PalletBuildNonTraceableOnlyQty is set,
        /// otherwise 250. Any other index leaves all three panels off but still opens the popup.
        /// </summary>
        public void ShowPopup(Int32 intIndex)
        {
            IsPopupSerial = false;
            IsPopupMultiTransaction = false;
            IsPopupNonTraceable = false;

            switch (intIndex)
            {
                case (1):
                    {
                        PopupTitle = "Enter Serial No";
                        PopupHeight = 100;
                        IsPopupSerial = true;
                        break;
                    }
                case (2):
                    {
                        PopupTitle = "Select a Carton";
                        PopupHeight = 400;
                        IsPopupMultiTransaction = true;

                        break;
                    }
                case (3):
                    {
                        if (AppSettings.Instance.PalletBuildNonTraceableOnlyQty)
                        {
                            PopupHeight = 200;
                        }
                        else
                        {
                            PopupHeight = 250;
                        }

                        if (m_pbeCurrentBarcode != null)
                        {
                            PopupTitle = "Non-Traceable (" + m_pbeCurrentBarcode.ProductCode + ") Product";
                        }
                        else
                        {
                            PopupTitle = "Non-Traceable Product";
                        }

                        IsPopupNonTraceable = true;

                        break;
                    }
                default: { break; }
            }

            IsPopup = true;
        }

        /// <summary>
        /// Checks the local cache twice, first by full barcode and then by product code,
        /// transaction date and serial. Either hit throws an alert naming the pallet the carton was
        /// cached to, so callers stop before caching.
        /// </summary>
        public async Task CheckBarcode(string strFullBarcode, string strProductCode, DateTime dtTransactionDate, long lngSerialNo)
        {
            ProductSerial psCheck = await App.Database.GetCachePalletDetail(strFullBarcode);

            if (psCheck != null)
            {
                throw new AlertException(String.Format("Barcode ({0}) has already been scanned to Pallet ID ({1})!",
                    strFullBarcode, psCheck.PalletID));
            }

            psCheck = await App.Database.GetCachePalletDetail(strProductCode, dtTransactionDate, lngSerialNo);
            if (psCheck != null)
            {
                throw new AlertException(String.Format("Serial No ({0}) has already been scanned to Pallet ID ({1})!",
                    lngSerialNo, psCheck.PalletID));
            }
        }

        /// <summary>
        /// Caches a scanned traceable carton without contacting the server. The product must exist
        /// locally, and the mixed-pallet prompt works as in CheckForProductSerialAsync. The carton
        /// is stored unsold with state Stock and then shown at the top. All errors are handled
        /// here, so callers never see them.
        /// </summary>
        public async Task CacheScan(ProductBarcodeEntity pbeBarcode)
        {
            try
            {
                Product pProduct = App.Database.GetProduct(pbeBarcode.ProductCode, true);
                if (pProduct == null)
                {
                    throw new AlertException("Product Code (" + pbeBarcode.ProductCode + ") not found in system!");
                }

                #region Mixed Pallet Check

                if (!AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                {
                    if (ProductList.Count > 0)
                    {
                        if (!IsMixedPallet(ProductList[0].ProductCode))
                        {
                            if (IsMixedPallet(pProduct.ProductCode))
                            {
                                if (!await YesNoError("Mixed Pallet", "The Pallet will now be Mixed, Do you wish to continue?", "Yes", "No"))
                                {
                                    return;
                                }
                            }
                        }
                    }
                }

                #endregion

                // With no use-by on the barcode the expiry becomes the current time, which then
                // takes part in the benchmark calculation.
                DateTime dtExpiryDate = DateTime.Now;
                if(pbeBarcode.UseBy != null)
                {
                    dtExpiryDate = (DateTime)pbeBarcode.UseBy;
                }

                // The transaction date prefers the production date, then the packed date, then the
                // current time.
                DateTime dtTransactionDate = DateTime.Now;
                if (pbeBarcode.ProductionDate != null)
                {
                    dtTransactionDate = (DateTime)pbeBarcode.ProductionDate;
                }
                else if (pbeBarcode.PackedDate != null)
                {
                    dtTransactionDate = (DateTime)pbeBarcode.PackedDate;
                }

                // Only the full-barcode duplicate test applies here; the serial test in
                // CheckBarcode is used by the other overload.
                ProductSerial psCheck = await App.Database.GetCachePalletDetail(pbeBarcode.FullBarcode);

                if (psCheck != null)
                {
                    throw new AlertException(String.Format("Barcode ({0}) has already been scanned to Pallet ID ({1})!",
                        pbeBarcode.FullBarcode, psCheck.PalletID));
                }

                ProductSerial carton = new ProductSerial
                {
                    ProductSerialNo = pbeBarcode.SerialNo,
                    ProductCode = pProduct.ProductCode,
                    ProductDescription = pProduct.ProductDescription,
                    ProductWeight = pbeBarcode.ProductWeight,
                    TransactionCustomer = "",
                    TransactionSold = false,
                    TransactionStateDescription = "Stock",
                    ProductExpiryDate = dtExpiryDate,
                    PiecesDependant = pProduct.ProductPiecesDependent,
                    Pieces = pProduct.ProductPieces,
                    PalletID = SelectedPallet.PalletID,
                    FullBarcode = pbeBarcode.FullBarcode,
                    TransactionDate = dtTransactionDate
                };

                await App.Database.CachePalletDetails(carton);

                ProductList.Insert(0, carton);
                SetBenchmarkExpiryDate();
                CalculateCartons();

                SetPalletData();

                EmitSuccess();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
        }

        /// <summary>
        /// Caches a carton already found on the server, from EnterSerial, SelectCarton or
        /// NonTraceable. The passed object itself is changed: its full barcode becomes the serial
        /// number text and its PalletID the current pallet. A carton cached twice therefore matches
        /// in CheckBarcode's first test.
        /// </summary>
        public async Task CacheScan(ProductSerial psSerial, Boolean blnEmit = true)
        {
            try
            {
                #region Mixed Pallet Check

                if (!AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                {
                    if (ProductList.Count > 0)
                    {
                        if (!IsMixedPallet(ProductList[0].ProductCode))
                        {
                            if (IsMixedPallet(psSerial.ProductCode))
                            {
                                if (!await YesNoError("Mixed Pallet", "The Pallet will now be Mixed, Do you wish to continue?", "Yes", "No"))
                                {
                                    return;
                                }
                            }
                        }
                    }
                }

                #endregion

                psSerial.FullBarcode = psSerial.ProductSerialNo.ToString();
                psSerial.PalletID = SelectedPallet.PalletID;

                await CheckBarcode(psSerial.FullBarcode, psSerial.ProductCode, psSerial.TransactionDate, psSerial.ProductSerialNo);

                await App.Database.CachePalletDetails(psSerial);

                ProductList.Insert(0, psSerial);
                SetBenchmarkExpiryDate();
                CalculateCartons();

                SetPalletData();

                if (blnEmit)
                {
                    EmitSuccess();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
        }

        /// <summary>
        /// Removes a cached carton from the cache and the list, recomputes the pallet and saves it
        /// locally; the bound totals are refreshed by the caller, Delete.
        /// </summary>
        public async Task DeleteScan(ProductSerial psProduct)
        {
            try
            {
                await App.Database.RemoveCachePalletDetails(psProduct);

                ProductList.Remove(psProduct);
                SetPalletDescriptionAsync();
                SetBenchmarkExpiryDate();
                CalculateCartons();
                await App.Database.SavePallet(SelectedPallet);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
        }

        /// <summary>
        /// Merges cached and server cartons, with cached ones first and server cartons appended
        /// unless a cached carton has the same serial. For example, cached [5,7] and server [7,9]
        /// give [5,7,9]. Two cached rows with the same serial make ToDictionary throw, which is
        /// reported and leaves ProductList unchanged.
        /// </summary>
        public async Task GetScans(SqlConnection scConnection, long lngPalletID)
        {
            try
            {
                List<ProductSerial> lstOnlineProducts =
                    DBSQLProductSerial.GetPalletCartonDetails(scConnection, lngPalletID);

                List<ProductSerial> lstCachedProducts =
                    await App.Database.GetCachePalletDetailsByPalletID(lngPalletID);

                Dictionary<long, ProductSerial> dicCachedProducts =
                    lstCachedProducts.ToDictionary(x => x.ProductSerialNo);

                foreach (ProductSerial psProduct in lstOnlineProducts)
                {
                    if (!dicCachedProducts.ContainsKey(psProduct.ProductSerialNo))
                    {
                        lstCachedProducts.Add(psProduct);
                    }
                }

                ProductList = new ObservableRangeCollection<ProductSerial>(lstCachedProducts);

                SetPalletData();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
        }

        /// <summary>
        /// Sends the pallet's cached cartons to the server and returns true only when every one was
        /// written. An empty cache returns false at once. Each carton's serial is replaced by its
        /// found or created transaction ID, and cartons with no transaction are collected by full
        /// barcode.
        /// </summary>
        public async Task<Boolean> UploadScans()
        {
            List<string> lstBarcodeError = new List<string>();

            try
            {
                await ScreenLoading("Uploading...");
                
                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        List<ProductSerial> lstUploads =
                            await App.Database.GetCachePalletDetailsByPalletID(SelectedPallet.PalletID);

                        if (lstUploads.Count > 0)
                        {
                            foreach (ProductSerial psProduct in lstUploads)
                            {
                                Transaction itTransaction = await DBSQLTransaction.FindOrCreateTransactionReadAsync(scConnection, psProduct, m_lngDefaultBatchID, "Pallet Build");

                                if(itTransaction != null)
                                {
                                    psProduct.ProductSerialNo = itTransaction.TransactionID;
                                }
                                else
                                {
                                    lstBarcodeError.Add(psProduct.FullBarcode);
                                }
                            }

                            List<PalletDetails> lstPalletDetails = DBSQLPalletDetail.GetPalletDetails(scConnection, lstUploads.Select(p => p.ProductSerialNo).ToList());

                            // When any of the serials already have pallet rows, the operator sees
                            // those on other pallets and may cancel; cancelling returns false with
                            // the cache untouched.
                            if (lstPalletDetails.Count > 0)
                            {
                                List<String> lstPalletBarcodeInfo = lstPalletDetails.Where(p => p.PalletID != SelectedPallet.PalletID).Select(p => $"Pallet ID: {p.PalletID} - Serial No: {p.TransactionID}").ToList();

                                if (!await Alert("Pallet Upload", $"Serial no's on different pallets:\n\n{String.Join("\n", lstPalletBarcodeInfo)}\n\nDo you wish to continue?", "Yes", "No"))
                                {
                                    return false;
                                }
                            }

                            // Cartons without a transaction are not written. They are reported
                            // afterwards.
                            foreach (ProductSerial carton in lstUploads)
                            {
                                if (lstBarcodeError.Contains(carton.FullBarcode))
                                {
                                    continue;
                                }

                                await AddCache(scConnection, carton);
                            }

                            // The cache for the pallet is emptied even when some barcodes failed,
                            // so those are dropped after the alert and log. For example, with 5
                            // cached and 1 failing, 4 are written, the cache is cleared and false
                            // is returned, so Complete and Print stop.
                            if (lstBarcodeError.Count > 0)
                            {
                                String strError = "Barcodes have not been uploaded. They could not be found or created:\n" + String.Join("\n", lstBarcodeError) + ".";
                                await Alert("Uploaded", strError, "Ok");
                                await App.Database.AddLog("PalletBuildPageModel", "UploadScans", strError);
                            }

                            await App.Database.DeleteCachePalletDetailsByPalletID(SelectedPallet.PalletID);
                        }
                        else
                        {
                            return false;
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
                return false;
            }
            finally
            {
                ScreenFinished();
            }

            return lstBarcodeError.Count < 1;
        }

        /// <summary>
        /// Upload counterpart of Add for one cached carton. It still creates the pallet record
        /// under the drum customization and updates levels under the level customization. It does
        /// not ask about other pallets, change ProductList or play a sound.
        /// </summary>
        private async Task AddCache(SqlConnection scConnection, ProductSerial carton)
        {
            if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
            {
                if (SelectedPallet.PalletID < 1)
                {
                    SelectedPallet.PalletID = await DBSQLPallet.InsertPalletAsync(scConnection, SelectedPallet, SelectedPallet.ID);
                    SetPalletData();
                }
            }

            await DBSQLPallet.AddCartonAsync(scConnection, SelectedPallet.PalletID, carton.ProductSerialNo, SelectedPallet.PalletLocationID);

            if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
            {
                if (carton.TransactionSold)
                {
                    int intPieces = 1;
                    if (carton.PiecesDependant)
                    {
                        intPieces = carton.Pieces;
                    }

                    await UpdateLevel(scConnection, carton.ProductCode, intPieces, carton.ProductWeight);
                }
            }
        }

        /// <summary>
        /// Fills ProductList from the cache merge or straight from the server, depending on cache
        /// mode. It then reruns all four helpers so the code, description, use-by, totals and
        /// labels match the loaded list.
        /// </summary>
        private async Task Load(SqlConnection scConnection)
        {
            if (m_blnCacheScans)
            {
                await GetScans(scConnection, SelectedPallet.PalletID);
            }
            else
            {
                List<ProductSerial> lstProducts = DBSQLProductSerial.GetPalletCartonDetails(scConnection, SelectedPallet.PalletID);
                ProductList = new ObservableRangeCollection<ProductSerial>(lstProducts);
            }

            SetPalletDescriptionAsync();
            SetBenchmarkExpiryDate();
            CalculateCartons();

            SetPalletData();
        }
    }
}
