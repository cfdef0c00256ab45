/*
 * Backs the settings screen. It copies values from the shared AppSettings singleton into bindable
 * properties and lets the user edit them. Most edits are written back only when SaveCommand runs,
 * but LogSqlQueries and SMSLockEntireOrder write through at once. Init loads lookup data from the
 * local database and checks SQL Server for mobile label printing when the network is up. Setting a
 * printer takes two steps: a Set*PrinterCommand opens the scan gate and records the printer role,
 * then the next hardware scan reaches ProcessBarcode through BarcodeScanned. The m_blnScannerBusy
 * flag is shared by the view lifecycle, those commands and the scan handler, and it decides
 * whether a scan is acted on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Xamarin.Forms;
using FreshMvvm;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Scans arrive through BarcodeScanned, the IBarcodeListener method. ScannedType, nested at the
    /// end of the class, names the printer role that the next accepted scan will set.
    /// </summary>
    public class SettingPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Site chosen in the picker. SaveSite compares it with the stored default before
        /// overwriting that default.
        /// </summary>
        private string m_strSite = "";
        private List<string> m_lstSites = new List<string>();
        private List<ProductLocation> m_lstProductLocations = new List<ProductLocation>();
        private List<OrdersLocation> m_lstOrderLocations = new List<OrdersLocation>();
        /// <summary>
        /// These initial values hold only until the constructor overwrites them from AppSettings.
        /// </summary>
        private bool m_blnAllowSubOpSoldTransactions = true;
        private string m_strTransactionResource = "FindTransaction";
        private string m_strAddPalletDetailResource = "AddPalletDetail";
        private bool m_blnQRCodeEnabled = true;
        private bool m_blnCameraScannerEnabled = true;
        private bool m_blnBarcodeReadNotification;
        private bool m_blnChangeProductLevel = false;
        private bool m_blnPickSoldTransactions;
        private string m_strShowStocktakePass;
        private string m_strVersion;
        private string m_strStocktakePassCheck;
        private string m_strDeviceName;
        private string m_strScannerDeviceType;
        private string m_strOperatorName;
        private string m_strPriceEmbeddedBarcodeFormat;
        private bool m_blnGetLevelFromSerialNo;
        private int m_intStocktakeListRecordLimit;
        /// <summary>
        /// Gate for hardware scans: while it is true, BarcodeScanned drops every scan. It starts
        /// true and is opened by ViewIsAppearing and by the Set*PrinterCommand handlers.
        /// BarcodeScanned closes it again before processing, so each opening lets at most one scan
        /// through.
        /// </summary>
        private bool m_blnScannerBusy;
        private int m_intPrinterID;
        private int m_intReportPrinterID;
        private bool m_blIsPrinter;
        /// <summary>
        /// Set by SaveSite when the chosen site differs from the stored default. ViewIsDisappearing
        /// reads it and clears it.
        /// </summary>
        private bool m_blnPalletLocationRequired;
        /// <summary>
        /// Printer role for the next scan. The Set*PrinterCommand handlers set it and
        /// ProcessBarcode's switch reads it. Before any command runs it holds the enum's first
        /// member, SetLabelPrinter.
        /// </summary>
        private ScannedType m_scannedType;
        private ProductLocation m_objSelectedProductLocation;
        private OrdersLocation m_olSelectedOrderLocation;
        private bool m_blIsCartonCountMode;
        private string m_strCartonCountMode = "";
        private string m_strStockTransferType = "";
        private bool m_blnShowFullStocktakeList;
        private ObservableRangeCollection<CartonCount> m_listCartCountList;
        private PalletLocation m_MyLocation;
        private PalletLocation m_MyTransitLocation;
        private List<PalletLocation> m_listPalletLocationList;
        private string m_strWebServiceUrl = "";
        /// <summary>
        /// Second web service address. It is loaded from and saved to PCSWebServiceOldUrl alongside
        /// the main URL.
        /// </summary>
        private string m_strWebServiceUrlOld = "";
        private string m_strWebServiceApiKey = "";

        /// <summary>
        /// Scanning stays shut until the view appears. Values are read from AppSettings once, here.
        /// Edits to the properties stay in this object until SaveCommand copies them back.
        /// </summary>
        public SettingPageModel()
        {
            m_blnScannerBusy = true;

            // These three commands are built once and kept. The getter-based commands further down
            // build a new Command each time their getter is read.
            DebugLogsCommand = new Command(DebugLogs);
            ClearDebugLogsCommand = new Command(ClearDebugLogs);
            ShowSqlLogsCommand = new Command(ShowSQLLogs);

            PriceEmbeddedBarcodeFormat = Helpers.AppSettings.Instance.PriceEmbeddedBarcodeFormat;
            GetLevelFromSerialNo = Helpers.AppSettings.Instance.GetLevelFromSerialNo;
            DeviceName = Helpers.AppSettings.Instance.SetDeviceName;
            StocktakeListRecordLimit = Helpers.AppSettings.Instance.StocktakeListRecordLimit;
            StockTransferType = Helpers.AppSettings.Instance.DefaultStockTransfer;

            //Sets operator name
            OperatorName = Helpers.AppSettings.Instance.Operator?.OperatorName;
            // This is written back only by SaveShowFullStocktakeListCommand, which checks the
            // password first.
            ShowFullStocktakeList = Helpers.AppSettings.Instance.ShowFullStocktakeList;

            //Sets WebService
            WebServiceUrl = Helpers.AppSettings.Instance.PCSWebServiceUrl;
            WebServiceApiKey = Helpers.AppSettings.Instance.PCSWebServiceApiKey;
            WebServiceUrlOld = Helpers.AppSettings.Instance.PCSWebServiceOldUrl;

            //Sets version
            Version = global::Xamarin.Essentials.AppInfo.VersionString;

            //Settings
            PickSoldTransactions = Helpers.AppSettings.Instance.PickSoldTransactions;
            ChangeProductLevel = Helpers.AppSettings.Instance.ChangeProductLevel;
            BarcodeReadNotification = Helpers.AppSettings.Instance.BarcodeReadNotification;
            QRCodeEnabled = Helpers.AppSettings.Instance.QRCodeEnabled;
            CameraScannerEnabled = Helpers.AppSettings.Instance.ShowCameraScanner;
            AllowSubOpSoldTransactions = Helpers.AppSettings.Instance.AllowSubOpSoldTransactions;
        }

        /// <summary>
        /// Init is async void, so it returns to its caller at the first await. The lookup lists and
        /// selections arrive later and reach the view through RaisePropertyChanged. SetConfigsAsync
        /// runs first so ShowStocktakePass is ready before anything else loads.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);

            try
            {
                await SetConfigsAsync();

                //Populates sites
                Sites = await App.Database.GetSites();
                // The stored default site becomes the current selection. SaveSite later compares
                // Site against this same stored value to detect a change.
                Site = Helpers.AppSettings.Instance.DefaultSite;

                // The carton count checklist is offered only when the local config table has no
                // CartonCountMode row. When that row exists, IsCartonCountMode is false and
                // CartCountList is left unset.
                if (App.Database.GetConfig("CartonCountMode") == null)
                {
                    IsCartonCountMode = true;
                    CartCountList = new ObservableRangeCollection<CartonCount>();

                    CartonCountMode = Helpers.AppSettings.Instance.CartonCountMode;

                    // Each box is ticked by a case-sensitive substring test on the stored mode
                    // string. For example, a stored value of "CARTON,FRESH" ticks CARTON and FRESH
                    // and leaves HOOK and FROZEN clear.
                    CartCountList.Add(new CartonCount() { Name = "CARTON", Check = CartonCountMode.Contains("CARTON") });
                    CartCountList.Add(new CartonCount() { Name = "HOOK", Check = CartonCountMode.Contains("HOOK") });
                    CartCountList.Add(new CartonCount() { Name = "FROZEN", Check = CartonCountMode.Contains("FROZEN") });
                    CartCountList.Add(new CartonCount() { Name = "FRESH", Check = CartonCountMode.Contains("FRESH") });
                }
                else
                {
                    IsCartonCountMode = false;
                }

                // This inner block swallows its exceptions without a message. A failure here stops
                // the remaining steps, such as the order locations or the printer check, but the
                // page still opens with whatever was already set.
                try
                {
                    // Pallet Location
                    PalletLocations = App.Database.GetPalletLocations();
                    // FirstOrDefault leaves MyLocation null when the stored ID matches no pallet
                    // location. SaveCommand skips null locations, so the stored ID then stays as
                    // it was.
                    MyLocation = PalletLocations.Where(x => x.PalletLocationID == Helpers.AppSettings.Instance.MyLocationID).FirstOrDefault();
                    MyTransitLocation = PalletLocations.Where(x => x.PalletLocationID == Helpers.AppSettings.Instance.MyTransitLocationID).FirstOrDefault();

                    //Populates product location
                    ProductLocations = App.Database.GetProductLocations();

                    // The stored product location is matched by ID, so the selection is an item
                    // from the freshly loaded list. When nothing is stored or no ID matches, the
                    // first entry is used. An empty list makes that index throw, and the inner
                    // catch absorbs it.
                    if(Helpers.AppSettings.Instance.OrderProductLocation != null)
                    {
                        SelectedProductLocation = ProductLocations.FirstOrDefault(p => p.ProductLocationID == Helpers.AppSettings.Instance.OrderProductLocation.ProductLocationID);

                        if (SelectedProductLocation == null)
                        {
                            SelectedProductLocation = ProductLocations[0];
                        }
                    }
                    else
                    {
                        SelectedProductLocation = ProductLocations[0];
                    }

                    //Populates order location
                    OrderLocations = App.Database.GetOrdersLocations();

                    // Same fallback rule as for product locations: match on OrdersLocationID,
                    // otherwise take the first loaded entry.
                    if(Helpers.AppSettings.Instance.OrderLocation != null)
                    {
                        SelectedOrderLocation = OrderLocations.FirstOrDefault(p => p.OrdersLocationID == Helpers.AppSettings.Instance.OrderLocation.OrdersLocationID);

                        if (SelectedOrderLocation == null)
                        {
                            SelectedOrderLocation = OrderLocations[0];
                        }
                    }
                    else
                    {
                        SelectedOrderLocation = OrderLocations[0];
                    }

                    // Check if there's a label printer available from Mobile_LabelPrinter
                    if (await NetworkConnection.CheckNetworkAsync())
                    {
                        Helpers.AppSettings.Instance.MobilePrintingAvailable = DBSQLMobileLabelPrinter.MobilePrintingExists(Helpers.AppSettings.Instance.SQLConnectionString, true);

                        // MobilePrinterAvailable is refreshed only when mobile printing exists;
                        // otherwise it keeps its stored value. IsPrinter follows
                        // MobilePrintingAvailable, not this per-printer check.
                        if (Helpers.AppSettings.Instance.MobilePrintingAvailable)
                            Helpers.AppSettings.Instance.MobilePrinterAvailable = DBSQLMobileLabelPrinter.CheckMobilePrinterByID(Helpers.AppSettings.Instance.SQLConnectionString,
                                Helpers.AppSettings.Instance.MobileLabelPrinterID, true);

                        IsPrinter = Helpers.AppSettings.Instance.MobilePrintingAvailable;
                    }
                    else
                    {
                        IsPrinter = false;
                    }
                }
                catch { }
            }
            catch (Exception ex)
            {
                // Reached for failures in SetConfigsAsync, site loading or the carton count setup.
                // The inner block handles its own failures silently.
                await ManageExceptions(ex, "An error has occured initial loading!", true);
            }
        }

        /// <summary>
        /// Called by the scanner for every read. The gate closes before ProcessBarcode is awaited,
        /// so a second scan that arrives during processing is dropped. Nothing here reopens the
        /// gate, so another printer scan needs a Set*PrinterCommand again or the view to reappear.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (m_blnScannerBusy == false)
            {
                m_blnScannerBusy = true;
                await ProcessBarcode(strBarcode, strSymbologyName);
            }
        }

        public string Site
        {
            get
            {
                return m_strSite;
            }
            set
            {
                m_strSite = value;
                RaisePropertyChanged(nameof(Site));
            }
        }

        public List<string> Sites
        {
            get
            {
                return m_lstSites;
            }
            set
            {
                m_lstSites = value;
                RaisePropertyChanged(nameof(Sites));
            }
        }

        public List<ProductLocation> ProductLocations
        {
            get
            {
                return m_lstProductLocations;
            }
            set
            {
                m_lstProductLocations = value;
                RaisePropertyChanged(nameof(ProductLocations));
            }
        }

        public ProductLocation SelectedProductLocation
        {
            get
            {
                return m_objSelectedProductLocation;
            }
            set
            {
                m_objSelectedProductLocation = value;
                RaisePropertyChanged(nameof(SelectedProductLocation));
            }
        }

        public List<OrdersLocation> OrderLocations
        {
            get
            {
                return m_lstOrderLocations;
            }
            set
            {
                m_lstOrderLocations = value;
                RaisePropertyChanged(nameof(OrderLocations));
            }
        }

        public OrdersLocation SelectedOrderLocation
        {
            get
            {
                return m_olSelectedOrderLocation;
            }
            set
            {
                m_olSelectedOrderLocation = value;
                RaisePropertyChanged(nameof(SelectedOrderLocation));
            }
        }

        /// <summary>
        /// Read-only and taken from AppSettings.DeviceName. This is separate from the editable
        /// DeviceName property, which is loaded from SetDeviceName.
        /// </summary>
        public string FullDeviceName
        {
            get { return Helpers.AppSettings.Instance.DeviceName; }
        }

        /// <summary>
        /// Set only log SQL queries
        /// </summary>
        public bool LogSqlQueries
        {
            // This property has no backing field. Reads and writes go straight to AppSettings, so
            // a change takes effect without SaveCommand.
            get { return Helpers.AppSettings.Instance.LogSqlQueries; }
            set
            {
                Helpers.AppSettings.Instance.LogSqlQueries = value;
                RaisePropertyChanged(nameof(LogSqlQueries));
            }
        }

        /// <summary>
        /// Writes through to AppSettings immediately, like LogSqlQueries, and is not part of
        /// SaveCommand.
        /// </summary>
        public bool SMSLockEntireOrder
        {
            get { return Helpers.AppSettings.Instance.SMSLockEntireOrder; }
            set
            {
                Helpers.AppSettings.Instance.SMSLockEntireOrder = value;
                RaisePropertyChanged(nameof(SMSLockEntireOrder));
            }
        }

        /// <summary>
        /// Allows sub op sold transactions
        /// </summary>
        public bool AllowSubOpSoldTransactions
        {
            // Loaded from AppSettings in the constructor and saved back by SaveCommand.
            get
            { return m_blnAllowSubOpSoldTransactions; }
            set
            {
                m_blnAllowSubOpSoldTransactions = value;
                RaisePropertyChanged(nameof(AllowSubOpSoldTransactions));
            }
        }

        public string TransactionResource
        {
            get { return m_strTransactionResource; }
            set
            {
                m_strTransactionResource = value;
                RaisePropertyChanged(nameof(TransactionResource));
            }
        }

        public string AddPalletDetailResource
        {
            get { return m_strAddPalletDetailResource; }
            set
            {
                m_strAddPalletDetailResource = value;
                RaisePropertyChanged(nameof(AddPalletDetailResource));
            }
        }

        /// <summary>
        /// Set if we are enabling QR codes on the hardware scanner
        /// </summary>
        public bool QRCodeEnabled
        {
            // A change here reaches the hardware scanner only when SaveCommand finds it different
            // from the stored value and pushes it to the scanner.
            get { return m_blnQRCodeEnabled; }
            set
            {
                m_blnQRCodeEnabled = value;
                RaisePropertyChanged(nameof(QRCodeEnabled));
            }
        }

        /// <summary>
        /// Set if we are showing the camera scanner
        /// </summary>
        public bool CameraScannerEnabled
        {
            // Stored in AppSettings as ShowCameraScanner. SaveCommand writes it on every save.
            get { return m_blnCameraScannerEnabled; }
            set
            {
                m_blnCameraScannerEnabled = value;
                RaisePropertyChanged(nameof(CameraScannerEnabled));
            }
        }

        /// <summary>
        /// Saved to AppSettings.BarcodeReadNotification by SaveCommand on every save.
        /// </summary>
        public bool BarcodeReadNotification
        {
            get { return m_blnBarcodeReadNotification; }
            set
            {
                m_blnBarcodeReadNotification = value;
                RaisePropertyChanged(nameof(BarcodeReadNotification));
            }
        }

        public bool ChangeProductLevel
        {
            get { return m_blnChangeProductLevel; }
            set
            {
                m_blnChangeProductLevel = value;
                RaisePropertyChanged(nameof(ChangeProductLevel));
            }
        }

        public bool PickSoldTransactions
        {
            get { return m_blnPickSoldTransactions; }
            set
            {
                m_blnPickSoldTransactions = value;
                RaisePropertyChanged(nameof(PickSoldTransactions));
            }
        }

        /// <summary>
        /// Holds the expected password from the config table, filled in by SetConfigsAsync.
        /// SaveShowFullStocktakeListCommand compares it exactly with StocktakePassCheck.
        /// </summary>
        public string ShowStocktakePass
        {
            get { return m_strShowStocktakePass; }
            set
            {
                m_strShowStocktakePass = value;
                RaisePropertyChanged(nameof(ShowStocktakePass));
            }
        }

        public string Version
        {
            get { return m_strVersion; }
            set
            {
                m_strVersion = value;
                RaisePropertyChanged(nameof(Version));
            }
        }

        /// <summary>
        /// Holds the password the user typed. It is compared with ShowStocktakePass only when the
        /// full stocktake list is being switched on from a stored false.
        /// </summary>
        public string StocktakePassCheck
        {
            get { return m_strStocktakePassCheck; }
            set
            {
                m_strStocktakePassCheck = value;
                RaisePropertyChanged(nameof(StocktakePassCheck));
            }
        }

        /// <summary>
        /// SaveCommand writes this to three places: MyDeclaration, AppSettings.SetDeviceName and
        /// the licensing data, which is then saved.
        /// </summary>
        public string DeviceName
        {
            get { return m_strDeviceName; }
            set
            {
                m_strDeviceName = value;
                RaisePropertyChanged(nameof(DeviceName));
            }
        }

        public string ScannerDeviceType
        {
            get { return m_strScannerDeviceType; }
            set
            {
                m_strScannerDeviceType = value;
                RaisePropertyChanged(nameof(ScannerDeviceType));
            }
        }

        public string OperatorName
        {
            get { return m_strOperatorName; }
            set
            {
                m_strOperatorName = value;
                RaisePropertyChanged(nameof(OperatorName));
            }
        }

        /// <summary>
        /// SaveCommand writes this to both MyDeclaration and AppSettings.
        /// </summary>
        public string PriceEmbeddedBarcodeFormat
        {
            get { return m_strPriceEmbeddedBarcodeFormat; }
            set
            {
                m_strPriceEmbeddedBarcodeFormat = value;
                RaisePropertyChanged(nameof(PriceEmbeddedBarcodeFormat));
            }
        }

        public bool GetLevelFromSerialNo
        {
            get { return m_blnGetLevelFromSerialNo; }
            set
            {
                m_blnGetLevelFromSerialNo = value;
                RaisePropertyChanged(nameof(GetLevelFromSerialNo));
            }
        }

        /// <summary>
        /// SaveCommand writes this to both MyDeclaration and AppSettings.
        /// </summary>
        public int StocktakeListRecordLimit
        {
            get { return m_intStocktakeListRecordLimit; }
            set
            {
                m_intStocktakeListRecordLimit = value;
                RaisePropertyChanged(nameof(StocktakeListRecordLimit));
            }
        }

        public int PrinterID
        {
            get { return m_intPrinterID; }
            set
            {
                m_intPrinterID = value;
                RaisePropertyChanged(nameof(PrinterID));
            }
        }

        public int ReportPrinterID
        {
            get { return m_intReportPrinterID; }
            set
            {
                m_intReportPrinterID = value;
                RaisePropertyChanged(nameof(ReportPrinterID));
            }
        }

        /// <summary>
        /// Set only by Init, from the mobile printing check. It is false when the device is
        /// offline.
        /// </summary>
        public bool IsPrinter
        {
            get { return m_blIsPrinter; }
            set
            {
                m_blIsPrinter = value;
                RaisePropertyChanged(nameof(IsPrinter));
            }
        }

        /// <summary>
        /// True only when the local config has no CartonCountMode row, as decided in Init.
        /// </summary>
        public bool IsCartonCountMode
        {
            get { return m_blIsCartonCountMode; }
            set
            {
                m_blIsCartonCountMode = value;
                RaisePropertyChanged(nameof(IsCartonCountMode));
            }
        }

        /// <summary>
        /// Source string for the checklist ticks built in Init. Each of the four names is looked up
        /// in it by substring.
        /// </summary>
        public string CartonCountMode
        {
            get { return m_strCartonCountMode; }
            set
            {
                m_strCartonCountMode = value;
                RaisePropertyChanged(nameof(CartonCountMode));
            }
        }

        /// <summary>
        /// SaveCommand saves this to AppSettings.DefaultStockTransfer.
        /// </summary>
        public string StockTransferType
        {
            get { return m_strStockTransferType; }
            set
            {
                m_strStockTransferType = value;
                RaisePropertyChanged(nameof(StockTransferType));
            }
        }

        /// <summary>
        /// SaveShowFullStocktakeListCommand can reset this to false when the password check fails.
        /// That reset reaches the bound switch through RaisePropertyChanged.
        /// </summary>
        public bool ShowFullStocktakeList
        {
            get { return m_blnShowFullStocktakeList; }
            set
            {
                m_blnShowFullStocktakeList = value;
                RaisePropertyChanged(nameof(ShowFullStocktakeList));
            }
        }

        /// <summary>
        /// List of Carton Count
        /// </summary>
        public ObservableRangeCollection<CartonCount> CartCountList
        {
            // The field has no initializer, so this stays null unless Init built the checklist.
            get { return m_listCartCountList; }
            set
            {
                m_listCartCountList = value;
                RaisePropertyChanged(nameof(CartCountList));
            }
        }

        /// <summary>
        /// An item of PalletLocations chosen by ID in Init. SaveCommand stores only its
        /// PalletLocationID.
        /// </summary>
        public PalletLocation MyLocation
        {
            get { return m_MyLocation; }
            set
            {
                m_MyLocation = value;
                RaisePropertyChanged(nameof(MyLocation));
            }
        }

        public PalletLocation MyTransitLocation
        {
            get { return m_MyTransitLocation; }
            set
            {
                m_MyTransitLocation = value;
                RaisePropertyChanged(nameof(MyTransitLocation));
            }
        }

        /// <summary>
        /// Unlike the other lists, this field starts null and stays null until Init loads it.
        /// </summary>
        public List<PalletLocation> PalletLocations
        {
            get { return m_listPalletLocationList; }
            set
            {
                m_listPalletLocationList = value;
                RaisePropertyChanged(nameof(PalletLocations));
            }
        }

        public string WebServiceUrl
        {
            get { return m_strWebServiceUrl; }
            set
            {
                m_strWebServiceUrl = value;
                RaisePropertyChanged(nameof(WebServiceUrl));
            }
        }

        public string WebServiceUrlOld
        {
            get { return m_strWebServiceUrlOld; }
            set
            {
                m_strWebServiceUrlOld = value;
                RaisePropertyChanged(nameof(WebServiceUrlOld));
            }
        }

        /// <summary>
        /// SaveCommand saves this to PCSWebServiceApiKey together with both web service URLs.
        /// </summary>
        public string WebServiceApiKey
        {
            get { return m_strWebServiceApiKey; }
            set
            {
                m_strWebServiceApiKey = value;
                RaisePropertyChanged(nameof(WebServiceApiKey));
            }
        }

        #region ProcessBarcode

        /// <summary>
        /// Resolves a scanned barcode to a printer and stores its ID for the role in m_scannedType.
        /// The barcode must convert to a printer ID, and that printer must exist on SQL Server.
        /// Each failure throws AlertException, which ManageExceptions reports. The finally block
        /// always clears the loading screen.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                // Checked before any lookup because the printer record is read from SQL Server,
                // not from the local database.
                if (!NetworkConnection.CheckNetwork())
                {
                    throw new AlertException("Unable to connect to SQL Server, Please check Wifi...");
                }

                int intPrinterID = -1;

                // The initial -1 is replaced by the converter's result. The code treats a result
                // of -1 as a barcode that is not a valid printer number.
                intPrinterID = Helpers.Converters.ConvertToInteger(strBarcode);

                if (intPrinterID == -1)
                {
                    throw new AlertException("Invalid Printer Barcode");
                }

                // Uses MyDeclaration's connection string, while Init and SaveSite use the one held
                // in AppSettings.
                MobileLabelPrinter objMobileLabelPrinter = DBSQLMobileLabelPrinter.GetMobilePrinterByID(MyDeclaration.SQLConnectionString, intPrinterID);

                if (objMobileLabelPrinter == null)
                {
                    throw new AlertException("Printer could not be found!");
                }

                // Each role writes its own pair of ID and availability settings in AppSettings.
                // The default branch writes the stock label printer pair, the same as
                // SetStockLabelPrinter.
                switch (m_scannedType)
                {
                    case ScannedType.SetLabelPrinter:
                        {
                            // The stored ID comes from the printer record returned by the lookup,
                            // not from the raw converted barcode.
                            Helpers.AppSettings.Instance.MobileLabelPrinterID = objMobileLabelPrinter.MobileLabelPrinterID;
                            Helpers.AppSettings.Instance.MobilePrinterAvailable = true;
                        }
                        break;

                    case ScannedType.SetReportPrinter:
                        {
                            Helpers.AppSettings.Instance.MobileReportPrinterID = objMobileLabelPrinter.MobileLabelPrinterID;
                            Helpers.AppSettings.Instance.MobileReportPrinterAvailable = true;
                        }
                        break;

                    case ScannedType.SetStockLabelPrinter:
                        {
                            Helpers.AppSettings.Instance.MobileStockLabelPrinterID = objMobileLabelPrinter.MobileLabelPrinterID;
                            Helpers.AppSettings.Instance.MobileStockLabelPrinterAvailable = true;
                        }
                        break;

                    default:
                        {
                            Helpers.AppSettings.Instance.MobileStockLabelPrinterID = objMobileLabelPrinter.MobileLabelPrinterID;
                            Helpers.AppSettings.Instance.MobileStockLabelPrinterAvailable = true;
                        }
                        break;
                }

                await Alert("Alert", "Printer has been set!", "OK");

                // Keeps the gate closed after a successful assignment. Further scans wait for
                // another Set*PrinterCommand or for the view to reappear.
                m_blnScannerBusy = true;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion ProcessBarcode

        #region Commands

        /// <summary>
        /// Makes sure the stocktake visibility password config exists and loads it into
        /// ShowStocktakePass. The row is read from the local database. When it is missing, a
        /// default row is built and inserted on SQL Server, but only if the network is up. Either
        /// way ShowStocktakePass takes the built row's value, so the check works offline with the
        /// default even when nothing was stored.
        /// </summary>
        private async Task SetConfigsAsync()
        {
            Config objConfig = App.Database.GetConfig("ShowUploadedStocktakePasswordCheck");

            if (objConfig == null)
            {
                //Inserts config for uploaded stocktake lock password
                objConfig = new Config()
                {
                    ConfigKey = "ShowUploadedStocktakePasswordCheck",
                    ConfigValue = "9999",
                    ConfigDescription = "Settings - Password Check for setting Uploaded Stocktake visibility."
                };

                if (NetworkConnection.CheckNetwork())
                {
                    // An insert count below one is treated as failure and shown in an error
                    // dialog. The method still continues and uses the built value.
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                        await Error("Error", "Config table was not updated!", "OK");
                }
            }

            ShowStocktakePass = objConfig.ConfigValue;
        }

        /// <summary>
        /// Shows the loading overlay, opens the log page, and clears the overlay in finally whether
        /// or not navigation succeeded.
        /// </summary>
        private async void Logs()
        {
            await ScreenLoading("Loading...");

            try
            {
                await CoreMethods.PushPageModel<Views.Log.LogPageModel>();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Saves the chosen site locally first, then on SQL Server for this device, keyed by
        /// AppSettings.DeviceName. If the server call throws, the local default and the download
        /// flag have already changed.
        /// </summary>
        public async void SaveSite()
        {
            try
            {
                // This comparison must happen before DefaultSite is overwritten. Done afterwards,
                // the two values would always match and the download prompt would never fire.
                m_blnPalletLocationRequired = (Helpers.AppSettings.Instance.DefaultSite != Site);

                //Sets default site and updates mobile_transaction
                Helpers.AppSettings.Instance.DefaultSite = Site;

                //Updates PC_Transaction secondary site
                await DBSQLTransactionPC.UpdateSite(Helpers.AppSettings.Instance.SQLConnectionString, Helpers.AppSettings.Instance.DeviceName, Helpers.AppSettings.Instance.DefaultSite);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured. Check the logs!", true);
            }
        }

        /// <summary>
        /// A new Command is built each time this getter is read. It only navigates to the database
        /// settings page.
        /// </summary>
        public Command DatabaseSettingCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        await CoreMethods.PushPageModel<DatabaseSettingPageModel>();
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!", true);
                    }
                });
            }
        }

        /// <summary>
        /// Copies the edited values back to AppSettings, and several of them also to MyDeclaration.
        /// The steps run in order with no rollback. An exception partway through leaves the earlier
        /// values saved and the later ones unchanged. ManageExceptions is then called with an empty
        /// message and false.
        /// </summary>
        public Command SaveCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        MyDeclaration.DeviceName = DeviceName;
                        Helpers.AppSettings.Instance.SetDeviceName = DeviceName;
                        Helpers.LicensingData.Licensing.DeviceName = DeviceName;
                        // The licensing data is saved right after its DeviceName changes, before
                        // any other value is copied.
                        Helpers.LicensingData.Licensing.Save();

                        MyDeclaration.PriceEmbeddedBarcodeFormat = PriceEmbeddedBarcodeFormat;
                        Helpers.AppSettings.Instance.PriceEmbeddedBarcodeFormat = PriceEmbeddedBarcodeFormat;

                        MyDeclaration.GetLevelFromSerialNo = GetLevelFromSerialNo;
                        Helpers.AppSettings.Instance.GetLevelFromSerialNo = GetLevelFromSerialNo;

                        MyDeclaration.StocktakeListRecordLimit = StocktakeListRecordLimit;
                        Helpers.AppSettings.Instance.StocktakeListRecordLimit = StocktakeListRecordLimit;

                        //Sets the Default Stock Transfer Source
                        Helpers.AppSettings.Instance.DefaultStockTransfer = StockTransferType;

                        Helpers.AppSettings.Instance.PCSWebServiceUrl = WebServiceUrl;
                        Helpers.AppSettings.Instance.PCSWebServiceApiKey = WebServiceApiKey;
                        Helpers.AppSettings.Instance.PCSWebServiceOldUrl = WebServiceUrlOld;

                        Helpers.AppSettings.Instance.PickSoldTransactions = PickSoldTransactions;

                        // Null means Init found no pallet location with the stored ID. The stored
                        // ID is then kept as it was.
                        if (MyLocation != null)
                        {
                            Helpers.AppSettings.Instance.MyLocationID = MyLocation.PalletLocationID;
                        }

                        // The scanner is reconfigured only when the QR setting has actually
                        // changed, so a save without that change sends nothing to the hardware.
                        if (Helpers.AppSettings.Instance.QRCodeEnabled != QRCodeEnabled)
                        {
                            Helpers.AppSettings.Instance.QRCodeEnabled = QRCodeEnabled;

                            Helpers.HardwareScanner.HardwareScannerEnableQRCode = Helpers.AppSettings.Instance.QRCodeEnabled;
                            await Helpers.HardwareScanner.SetSettings();
                        }

                        Helpers.AppSettings.Instance.ShowCameraScanner = CameraScannerEnabled;

                        Helpers.AppSettings.Instance.BarcodeReadNotification = BarcodeReadNotification;

                        if (MyTransitLocation != null)
                        {
                            Helpers.AppSettings.Instance.MyTransitLocationID = MyTransitLocation.PalletLocationID;
                        }

                        Helpers.AppSettings.Instance.ChangeProductLevel = ChangeProductLevel;
                        Helpers.AppSettings.Instance.AllowSubOpSoldTransactions = AllowSubOpSoldTransactions;

                        // Both selections are stored as objects. Init later matches them by ID
                        // against freshly loaded lists.
                        Helpers.AppSettings.Instance.OrderProductLocation = SelectedProductLocation;

                        Helpers.AppSettings.Instance.OrderLocation = SelectedOrderLocation;
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "", false);
                    }
                });
            }
        }

        /// <summary>
        /// The password is required only while the stored setting is false. Turning the full list
        /// on therefore needs the password, while a change made when the stored value is already
        /// true is saved directly.
        /// </summary>
        public Command SaveShowFullStocktakeListCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        //Checks for password only when setting to show uploaded stocktake
                        if (Helpers.AppSettings.Instance.ShowFullStocktakeList == false)
                        {
                            // Exact string comparison of the configured password with the user's
                            // entry. On a mismatch, both the property and the stored setting are
                            // forced false, so the switch flips back in the view.
                            if (ShowStocktakePass == StocktakePassCheck)
                            {
                                Helpers.AppSettings.Instance.ShowFullStocktakeList = ShowFullStocktakeList;
                            }
                            else
                            {
                                ShowFullStocktakeList = false;
                                Helpers.AppSettings.Instance.ShowFullStocktakeList = false;
                            }
                        }
                        else //Just saves
                        {
                            Helpers.AppSettings.Instance.ShowFullStocktakeList = ShowFullStocktakeList;
                        }
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!", true);
                    }
                });
            }
        }

        /// <summary>
        /// Opens the scan gate and records the label printer role before the prompt is shown. A
        /// scan made while the dialog is up, or after it closes, is therefore accepted. The finally
        /// block clears any loading screen.
        /// </summary>
        public Command SetPrinterCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        m_blnScannerBusy = false;
                        m_scannedType = ScannedType.SetLabelPrinter;
                        await Alert("Alert", "Please scan a Label Printer's barcode after clicking OK button!", "OK");
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured setting printer!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Same two-step handshake as SetPrinterCommand, but for the stock label printer role.
        /// </summary>
        public Command SetStockLabelPrinterCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        m_blnScannerBusy = false;
                        m_scannedType = ScannedType.SetStockLabelPrinter;
                        await Alert("Alert", "Please scan a Label Printer's barcode after clicking OK button!", "OK");
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured setting printer!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Same two-step handshake, here for the report printer role.
        /// </summary>
        public Command SetReportPrinterCommand
        {
            get
            {
                return new Command(async () =>
            {
                try
                {
                    m_blnScannerBusy = false;
                    m_scannedType = ScannedType.SetReportPrinter;
                    await Alert("Alert", "Please scan a new Report Printer's barcode after clicking OK button!", "OK");
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured setting report printer!", true);
                }
                finally
                {
                    ScreenFinished();
                }
            }); }
        }

        public Command DebugLogsCommand { get; }

        /// <summary>
        /// Shows the stored debug log text in a two-button dialog. The text is copied to the
        /// clipboard when Alert returns true, that is, when the copy button is chosen.
        /// </summary>
        private async void DebugLogs()
        {
            if (await Alert("Debug Log", Helpers.AppSettings.Instance.Logs, "Copy To Clipboard", "Close"))
            {
                await global::Xamarin.Essentials.Clipboard.SetTextAsync(Helpers.AppSettings.Instance.Logs);
            }
        }

        public Command ClearDebugLogsCommand { get; }

        /// <summary>
        /// Clears the log text held in AppSettings; nothing else is reset.
        /// </summary>
        private void ClearDebugLogs()
        {
            Helpers.AppSettings.Instance.Logs = string.Empty;
        }

        public Command ShowSqlLogsCommand { get; }

        /// <summary>
        /// Navigates to the SQL log page, without the loading overlay that Logs uses.
        /// </summary>
        private async void ShowSQLLogs()
        {
            await CoreMethods.PushPageModel<Views.Log.SqlLogsPageModel>();
        }

        #endregion Commands

        #region events

        /// <summary>
        /// Opens the scan gate whenever the page shows, without setting m_scannedType. A scan at
        /// that point uses the role left by the last Set*PrinterCommand, or SetLabelPrinter if none
        /// has run.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }

        /// <summary>
        /// Pushing DownloadPageModel from here makes this page disappear again and re-enter this
        /// method. That is why the flag must be cleared before the push.
        /// </summary>
        protected async override void ViewIsDisappearing(object sender, EventArgs e)
        {
            //Preventing barcode to be scanned in background
            m_blnScannerBusy = true;

            // A site change is acted on when leaving the page rather than at save time. The user
            // is sent to the download page once, and the flag is cleared before the prompt.
            if (m_blnPalletLocationRequired)
            {
                m_blnPalletLocationRequired = false;
                await Alert("Download Data is required!");
                await CoreMethods.PushPageModel<DownloadPageModel>();
            }
        }

        #endregion events

        /// <summary>
        /// Printer roles that a scan can assign. ProcessBarcode maps each role to a separate pair
        /// of ID and availability settings in AppSettings.
        /// </summary>
        public enum ScannedType
        {
            SetLabelPrinter,
            SetStockLabelPrinter,
            SetReportPrinter
        }
    }
}
