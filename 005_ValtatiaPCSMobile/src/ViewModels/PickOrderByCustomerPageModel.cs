/*
 * Drives a list of picking orders that the operator opens by tapping or scanning. On the first
 * appearance, InitialLoad reads or seeds the config keys and sets the date range and filter
 * choices. Every appearance then reloads orders through GetOrders. GetOrders picks a query by
 * IsVisionCustom and IsCyreBex, keeps approved orders and fills OrderList, and SortOrders narrows
 * that into OrderSearchList by SearchText. Scans pass through BarcodeScanned behind a busy flag
 * that the page's appear and disappear events also set, and they either filter the list by product
 * code or fetch one order and push OrderPickingPageModel. Init loads the device location that
 * picking slip printing needs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class PickOrderByCustomerPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Set while a scan is being processed and while the page is hidden. BarcodeScanned drops
        /// any barcode that arrives while it is true, so scans are handled one at a time.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// True from ViewIsDisappearing until the next ViewIsAppearing. BarcodeScanned copies it
        /// into the busy flag, so a scan that finishes after the page has left does not turn
        /// scanning back on.
        /// </summary>
        private bool m_blnPageHidden;
        /// <summary>
        /// Read from the PCSMobileShowAllPickingOrders setting in SetConfigsAsync and passed to the
        /// non-custom order queries. It has no bound property.
        /// </summary>
        private bool m_blnShowAllPickingOrders;
        private bool m_blnFilterOrderByVehicle;
        /// <summary>
        /// Location names for the picking slip action sheet, split on commas from the
        /// CyreBexPickingSlipLocations setting. It is null until SetConfigsAsync has run.
        /// </summary>
        private string[] m_arrLocations;
        /// <summary>
        /// The device's own pallet location, loaded in Init from MyLocationID. PrintPickingSlip
        /// refuses to print while it is null.
        /// </summary>
        private PalletLocation m_plCurrentLocation;
        /// <summary>
        /// Starts true, but InitialLoad overwrites it with AppSettings.Instance.UseProductLocation.
        /// </summary>
        private bool m_blnUseProductLocation = true;
        private bool m_blnBoningRoomUseSubGroup;
        private bool m_blnInitialDone;
        private bool m_blnIsPopup;
        private Entry m_SelectedEntry;
        /// <summary>
        /// Full result of the last successful order query. OrderSearchList is either this same
        /// instance or a filtered copy of it.
        /// </summary>
        private ObservableRangeCollection<SMSOrder> m_OrderList = new ObservableRangeCollection<SMSOrder>();
        private ObservableRangeCollection<SMSOrder> m_OrderSearchList = new ObservableRangeCollection<SMSOrder>();
        private SMSOrder m_SelectedOrder;
        private DateTime m_PurchaseOrderStartDate;
        private DateTime m_PurchaseOrderEndDate;
        private string m_OrderNumber = "";
        private string m_SearchText = "";

        private List<ProductLocation> m_lstProductLocations = new List<ProductLocation>();
        private ProductLocation m_objSelectedProductLocation;

        private List<OrdersLocation> m_lstOrderLocations = new List<OrdersLocation>();
        private OrdersLocation m_olSelectedOrderLocation;

        private List<int> m_lstCompanyRuns;
        private int m_intSelectedCompanyRun;

        private List<string> m_lstSubGroups;
        private string m_strSelectedSubGroup;

        private string m_strBoningRoomSubGroupCustomText;

        private List<Vehicle> m_lstVehicles = new List<Vehicle>();
        private Vehicle m_vSelectedVehicle;

        /// <summary>
        /// Entry point from the scanner. The busy check and the set both happen before the first
        /// await, so a second scan that arrives while the first is still being looked up is ignored
        /// rather than queued.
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
                    // The flag is cleared in finally, unless this page is hidden, so that a failed
                    // lookup does not leave the scanner ignoring every later scan.
                    m_blnScannerBusy = m_blnPageHidden;
                }
            }
        }

        /// <summary>
        /// Turns a scanned barcode into an action. Lookup failures are raised as AlertException and
        /// reported through ManageExceptions, and the loading screen is cleared in finally whether
        /// or not an order was found.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                // Which branch runs depends on the IsCyreBex and IsVisionCustom checks, and
                // IsCyreBex is tested first. On an CyreBex device the barcode is always treated as
                // a product code and filters the list, and it never opens an order directly.
                if (IsCyreBex)
                {
                    // GetOrders(string) shows and clears its own loading screen and reports its
                    // own errors, including a product code that matches no order.
                    GetOrders(strBarcode);
                }
                else if (IsVisionCustom)
                {
                    // In this branch the raw barcode is used as the order number, with no prefix
                    // stripping or numeric conversion.
                    SelectedOrder = DBSQLSMSOrder.GetPickOrder(MyDeclaration.SQLSMSConnectionString, strBarcode);
                    if (SelectedOrder == null)
                        throw new AlertException("Order Number (" + strBarcode + ") not found or inactive!");

                    await SelectOrderAsync();
                }
                else
                {
                    // Other devices expect an order ID, optionally with a configured invoice
                    // prefix. Replace removes every occurrence of the prefix, not just a leading
                    // one: with prefix INV, the barcode INV1234 becomes 1234.
                    string strPrefix = App.Database.GetSMSConfigValue("InvoiceNoPrefix", "");
                    if (!strPrefix.IsEmpty())
                        strBarcode = strBarcode.Replace(strPrefix, "");

                    int intOrderID = Converters.ConvertToInteger(strBarcode);
                    // Only a negative result of the conversion is rejected here. Zero is passed on
                    // to the lookup.
                    if (intOrderID < 0)
                    {
                        throw new AlertException("Order ID (" + strBarcode + ") is invalid!");
                    }

                    // Passes the current filter selections, the sub-group flag and the lock time,
                    // the same values the list query in GetOrders uses.
                    SelectedOrder = DBSQLSMSOrder.GetPickOrderByOrderNo(MyDeclaration.SQLSMSConnectionString, intOrderID, SelectedProductLocation, SelectedOrderLocation, SelectedCompanyRun, SelectedSubGroup, BoningRoomSubGroupCustomText, DefaultOrderLockSeconds, m_blnBoningRoomUseSubGroup);
                    if (SelectedOrder == null)
                        throw new AlertException("Order ID (" + strBarcode + ") not found or inactive!");

                    await SelectOrderAsync();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing the barcode!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public bool UseProductLocation
        {
            get { return m_blnUseProductLocation; }
            set
            {
                m_blnUseProductLocation = value;
                RaisePropertyChanged("UseProductLocation");
            }
        }

        public bool FilterOrderByVehicle
        {
            get { return m_blnFilterOrderByVehicle; }
            set
            {
                m_blnFilterOrderByVehicle = value;
                RaisePropertyChanged("FilterOrderByVehicle");
            }
        }

        public bool BoningRoomUseSubGroup
        {
            get { return m_blnBoningRoomUseSubGroup; }
            set
            {
                m_blnBoningRoomUseSubGroup = value;
                RaisePropertyChanged("BoningRoomUseSubGroup");
            }
        }

        /// <summary>
        /// Set only after InitialLoad completes every step. Any exception leaves it false, so
        /// ViewIsAppearing runs the whole load again the next time the page shows.
        /// </summary>
        public bool InitialDone
        {
            get { return m_blnInitialDone; }
            set
            {
                m_blnInitialDone = value;
                RaisePropertyChanged("InitialDone");
            }
        }

        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }

        public Entry SelectedEntry
        {
            get { return m_SelectedEntry; }
            set
            {
                m_SelectedEntry = value;
                RaisePropertyChanged("SelectedEntry");
            }
        }

        public ObservableRangeCollection<SMSOrder> OrderList
        {
            get { return m_OrderList; }
            set
            {
                m_OrderList = value;
                RaisePropertyChanged("OrderList");
            }
        }

        public ObservableRangeCollection<SMSOrder> OrderSearchList
        {
            get { return m_OrderSearchList; }
            set
            {
                m_OrderSearchList = value;
                RaisePropertyChanged("OrderSearchList");
            }
        }

        public SMSOrder SelectedOrder
        {
            get { return m_SelectedOrder; }
            set
            {
                m_SelectedOrder = value;
                RaisePropertyChanged("SelectedOrder");
            }
        }

        public DateTime PurchaseOrderStartDate
        {
            get { return m_PurchaseOrderStartDate; }
            set
            {
                m_PurchaseOrderStartDate = value;
                RaisePropertyChanged("PurchaseOrderStartDate");
            }
        }
        public DateTime PurchaseOrderEndDate
        {
            get { return m_PurchaseOrderEndDate; }
            set
            {
                m_PurchaseOrderEndDate = value;
                RaisePropertyChanged("PurchaseOrderEndDate");
            }
        }

        /// <summary>
        /// Holds the number of visible orders as text, as set by GetOrders and SortOrders, not an
        /// order number.
        /// </summary>
        public string OrderNumber
        {
            get { return m_OrderNumber; }
            set
            {
                m_OrderNumber = value;
                RaisePropertyChanged("OrderNumber");
            }
        }

        /// <summary>
        /// SortOrders runs before the change notification, so OrderSearchList and OrderNumber are
        /// already updated by the time bindings see the new text.
        /// </summary>
        public string SearchText
        {
            get { return m_SearchText; }
            set
            {
                m_SearchText = value;
                SortOrders();
                RaisePropertyChanged("SearchText");
            }
        }

        //------------------------------------//
        // Properties for Picking Stuff //
        //------------------------------------//
        public List<ProductLocation> ProductLocations
        {
            get { return m_lstProductLocations; }
            set
            {
                m_lstProductLocations = value;
                RaisePropertyChanged("ProductLocations");
            }
        }
        public ProductLocation SelectedProductLocation
        {
            get { return m_objSelectedProductLocation; }
            set
            {
                m_objSelectedProductLocation = value;
                RaisePropertyChanged("SelectedProductLocation");
            }
        }

        public List<OrdersLocation> OrderLocations
        {
            get { return m_lstOrderLocations; }
            set
            {
                m_lstOrderLocations = value;
                RaisePropertyChanged("OrderLocations");
            }
        }
        public OrdersLocation SelectedOrderLocation
        {
            get { return m_olSelectedOrderLocation; }
            set
            {
                m_olSelectedOrderLocation = value;
                RaisePropertyChanged("SelectedOrderLocation");
            }
        }

        public List<int> CompanyRuns
        {
            get { return m_lstCompanyRuns; }
            set
            {
                m_lstCompanyRuns = value;
                RaisePropertyChanged("CompanyRuns");
            }
        }
        public int SelectedCompanyRun
        {
            get { return m_intSelectedCompanyRun; }
            set
            {
                m_intSelectedCompanyRun = value;
                RaisePropertyChanged("SelectedCompanyRun");
            }
        }

        public List<string> SubGroups
        {
            get { return m_lstSubGroups; }
            set
            {
                m_lstSubGroups = value;
                RaisePropertyChanged("SubGroups");
            }
        }

        public string SelectedSubGroup
        {
            get { return m_strSelectedSubGroup; }
            set
            {
                m_strSelectedSubGroup = value;
                RaisePropertyChanged("SelectedSubGroup");
            }
        }

        /// <summary>
        /// Read from AppSettings on every access rather than cached, so a changed setting applies
        /// to the next query or scan.
        /// </summary>
        public int DefaultOrderLockSeconds
        {
            get { return AppSettings.Instance.DefaultOrderLockSeconds; }
        }

        public string BoningRoomSubGroupCustomText
        {
            get { return m_strBoningRoomSubGroupCustomText; }
            set
            {
                m_strBoningRoomSubGroupCustomText = value;
                RaisePropertyChanged("BoningRoomSubGroupCustomText");
            }
        }

        public List<Vehicle> Vehicles
        {
            get { return m_lstVehicles; }
            set
            {
                m_lstVehicles = value;
                RaisePropertyChanged("Vehicles");
            }
        }
        public Vehicle SelectedVehicle
        {
            get { return m_vSelectedVehicle; }
            set
            {
                m_vSelectedVehicle = value;
                RaisePropertyChanged("SelectedVehicle");
            }
        }

        /// <summary>
        /// Reads five settings from the local database. When a key is missing, it builds a default,
        /// tries to insert it on the server and uses the default either way. A failed insert only
        /// shows an error and does not stop the load. The two SMS keys go to the SMS connection and
        /// the other three to the main connection.
        /// </summary>
        private async Task SetConfigsAsync()
        {
            SMSConfig SMSPickOrderConfig;

            SMSPickOrderConfig = App.Database.GetSMSConfig("PCSMobileShowAllPickingOrders");
            if (SMSPickOrderConfig == null)
            {
                SMSPickOrderConfig = new SMSConfig { ConfigKey = "PCSMobileShowAllPickingOrders", ConfigValue = "FALSE" };

                if (await DBSQLSMSConfig.InsertSMSConfigAsync(MyDeclaration.SQLSMSConnectionString, SMSPickOrderConfig) < 1)
                    await Error("Error", "SMS Config table was not updated!", "OK");
            }
            m_blnShowAllPickingOrders = Converters.ConvertToBoolean(SMSPickOrderConfig.ConfigValue);

            SMSPickOrderConfig = App.Database.GetSMSConfig("PCSMobileFilterOrderByVehicle");
            if (SMSPickOrderConfig == null)
            {
                SMSPickOrderConfig = new SMSConfig { ConfigKey = "PCSMobileFilterOrderByVehicle", ConfigValue = "FALSE" };

                if (await DBSQLSMSConfig.InsertSMSConfigAsync(MyDeclaration.SQLSMSConnectionString, SMSPickOrderConfig) < 1)
                    await Error("Error", "SMS Config table was not updated!", "OK");
            }
            FilterOrderByVehicle = Converters.ConvertToBoolean(SMSPickOrderConfig.ConfigValue);

            Config PCSPickOrderConfig = App.Database.GetConfig("BoningRoomSubGroupCustomText");
            if (PCSPickOrderConfig == null)
            {
                PCSPickOrderConfig = new Config
                {
                    ConfigKey = "BoningRoomSubGroupCustomText",
                    ConfigValue = "",
                    ConfigDescription = "BoningRoomSubGroupCustomText - Defines which Company Custom Text to use for the Sub Group in Picking Orders"
                };

                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, PCSPickOrderConfig) < 1)
                    await Error("Error", "Config table was not updated!", "OK");
            }
            // Empty by default. InitialLoad loads sub-groups only when this text parses as a
            // number.
            BoningRoomSubGroupCustomText = PCSPickOrderConfig.ConfigValue;

            PCSPickOrderConfig = App.Database.GetConfig("BoningRoomUseSubGroup");
            if (PCSPickOrderConfig == null)
            {
                PCSPickOrderConfig = new Config { ConfigKey = "BoningRoomUseSubGroup", ConfigValue = "FALSE", ConfigDescription = "" };

                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, PCSPickOrderConfig) < 1)
                    await Error("Error", "Config table was not updated!", "OK");
            }
            BoningRoomUseSubGroup = Converters.ConvertToBoolean(PCSPickOrderConfig.ConfigValue);

            PCSPickOrderConfig = App.Database.GetConfig("CyreBexPickingSlipLocations");
            if (PCSPickOrderConfig == null)
            {
                PCSPickOrderConfig = new Config
                {
                    ConfigKey = "CyreBexPickingSlipLocations",
                    ConfigValue = "North Branch,South Branch,Warehouse,Online Sales Branch",
                    ConfigDescription = "CyreBex Picking Slip filter locations"
                };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, PCSPickOrderConfig) < 1)
                    await Error("Error", "Config table was not updated!", "OK");
            }
            // The default value gives four names. The split does not trim, so a space after a
            // comma stays part of the next name.
            m_arrLocations = PCSPickOrderConfig.ConfigValue.Split(',');
        }

        /// <summary>
        /// Uses float.TryParse with the current culture: 3 and 2.5 give true, while an empty string
        /// or null gives false.
        /// </summary>
        public static bool IsNumeric(string s)
        {
            float output;
            return float.TryParse(s, out output);
        }

        /// <summary>
        /// Each read builds a new Command, and it always asks for the SHOW AVAILABLE slip.
        /// PrintPickingSlip catches its own errors, so the finally here is what clears any loading
        /// screen it showed.
        /// </summary>
        public Command PrintPickingSlipCommand
        {
            get
            {
                return new Command(async() =>
                {
                    try
                    {
                        await PrintPickingSlip("SHOW AVAILABLE");
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        // Printing the Picking Slip
        private async Task PrintPickingSlip(string strType)
        {
            // Handles the SHOW ALL and SHOW AVAILABLE types and does nothing for any other value.
            // Printing happens only when both the printing and printer flags in AppSettings are
            // true. Otherwise the method still shows the loading screen and waits a second without
            // printing.
            try
            {
                if (strType == "SHOW ALL")
                {
                    await ScreenLoading("Printing Picking Slip");

                    // Joins the IDs of the orders currently visible, so the search filter decides
                    // the range: orders 12 and 15 give 12,15.
                    string strOrders = string.Join(",", OrderSearchList.Select(x => x.OrderID.ToString()));
                    if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                    {
                        int Result = DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileReportPrinterID, strOrders, "PickingSlipRange", 1);
                        if (Result < 1)
                            throw new AlertException("Label was not printed!");
                    }
                    // Keeps the loading message on screen for a second after the request. Clearing
                    // it is left to the caller.
                    await Task.Delay(1000);
                }
                else if (strType == "SHOW AVAILABLE")
                {
                    // The choices come from the CyreBexPickingSlipLocations setting that
                    // SetConfigsAsync loads. That method must therefore run before this action
                    // sheet is shown.
                    string strReturn = await CoreMethods.DisplayActionSheet("Select Location", "Cancel", null, m_arrLocations);

                    // Choosing Cancel prints nothing and shows no loading screen.
                    if (strReturn != "Cancel")
                    {
                        await ScreenLoading("Printing Picking Slip");

                        if (m_plCurrentLocation == null)
                        {
                            throw new AlertException("Device location not set!");
                        }

                        // Joins the device location and the chosen location with a bar: a device
                        // location described as Dock 1 and the choice Warehouse give Dock
                        // 1|Warehouse.
                        string strParam = m_plCurrentLocation.PalletLocationDescription + "|" + strReturn;
                        if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                        {
                            int Result = DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileReportPrinterID, strParam, "PickingSlipRange_Available", 1);
                            if (Result < 1)
                                throw new AlertException("Label was not printed!");
                        }
                        await Task.Delay(1000);
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Loads orders for the current date range and filters. IsVisionCustom devices query by
        /// order dates only, adding MyLocationID when IsCyreBex is set, and then keep orders whose
        /// EmployeeCode is the current operator's code or -1. Other devices pass every filter
        /// selection to the server query. Both paths then drop whatever FilterApprovedOrders
        /// removes.
        /// </summary>
        public async void GetOrders()
        {
            await ScreenLoading("Loading...");

            try
            {
                List<SMSOrder> lstOrders = new List<SMSOrder>();
                if (IsVisionCustom)
                {
                    if (IsCyreBex)
                    {
                        lstOrders = DBSQLSMSOrder.GetPickOrdersBetweenOrderDates(MyDeclaration.SQLSMSConnectionString, PurchaseOrderStartDate, PurchaseOrderEndDate, DefaultOrderLockSeconds, AppSettings.Instance.MyLocationID);
                    }
                    else
                    {
                        lstOrders = DBSQLSMSOrder.GetPickOrdersBetweenOrderDates(MyDeclaration.SQLSMSConnectionString, PurchaseOrderStartDate, PurchaseOrderEndDate, DefaultOrderLockSeconds);
                    }
                    lstOrders = lstOrders.Where(o => o.EmployeeCode == AppSettings.Instance.Operator.OperatorCode || o.EmployeeCode == -1).ToList();
                }
                else
                {
                    lstOrders = DBSQLSMSOrder.GetPickOrdersBetweenDates(MyDeclaration.SQLSMSConnectionString, PurchaseOrderStartDate, PurchaseOrderEndDate, SelectedProductLocation, SelectedOrderLocation, SelectedCompanyRun, SelectedSubGroup, BoningRoomSubGroupCustomText, DefaultOrderLockSeconds, m_blnBoningRoomUseSubGroup, SelectedVehicle, m_blnFilterOrderByVehicle, m_blnShowAllPickingOrders);
                }

                lstOrders = SMSOrder.FilterApprovedOrders(lstOrders);

                // A new collection replaces the old one rather than being refilled, so bindings
                // see the whole list change at once.
                OrderList = new ObservableRangeCollection<SMSOrder>(lstOrders);
                // The search list is reset to the full list. Any search text that is still entered
                // is applied again by the SortOrders call below.
                OrderSearchList = OrderList;
                OrderNumber = OrderSearchList.Count.ToString();
                SortOrders();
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
        /// Product-code version of GetOrders, used for scans on IsCyreBex devices. It follows the
        /// same branches, but an empty result throws before the lists are touched, so the previous
        /// list stays on screen behind the alert. It does not call SortOrders, so any entered
        /// search text is not applied to the new list.
        /// </summary>
        public async void GetOrders(string strProductCode)
        {
            await ScreenLoading("Loading...");

            try
            {
                List<SMSOrder> lstOrders = new List<SMSOrder>();
                if (IsVisionCustom)
                {
                    if (IsCyreBex)
                    {
                        lstOrders = DBSQLSMSOrder.GetPickOrdersByProductCode(MyDeclaration.SQLSMSConnectionString, DefaultOrderLockSeconds, strProductCode, AppSettings.Instance.MyLocationID);
                    }
                    else
                    {
                        lstOrders = DBSQLSMSOrder.GetPickOrdersByProductCode(MyDeclaration.SQLSMSConnectionString, DefaultOrderLockSeconds, strProductCode);
                    }
                    lstOrders = lstOrders.Where(o => o.EmployeeCode == AppSettings.Instance.Operator.OperatorCode || o.EmployeeCode == -1).ToList();
                }
                else
                {
                    lstOrders = DBSQLSMSOrder.GetPickOrdersByProductCode(MyDeclaration.SQLSMSConnectionString, SelectedProductLocation, SelectedOrderLocation, SelectedCompanyRun, SelectedSubGroup, BoningRoomSubGroupCustomText, DefaultOrderLockSeconds, m_blnBoningRoomUseSubGroup, strProductCode, m_blnShowAllPickingOrders);
                }

                lstOrders = SMSOrder.FilterApprovedOrders(lstOrders);

                if (lstOrders.Count == 0)
                {
                    throw new AlertException("Product Code (" + strProductCode + ") could not be found in any order!");
                }

                OrderList = new ObservableRangeCollection<SMSOrder>(lstOrders);
                OrderSearchList = OrderList;
                OrderNumber = OrderSearchList.Count.ToString();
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
        /// Builds OrderSearchList from OrderList, and blank text shows the full list. Matching
        /// ignores case on company name, needs an exact order ID, and tests OrderNo for the
        /// upper-cased text as a substring. For example, typing ab searches for AB: it matches
        /// company Abc Ltd and any OrderNo containing AB, and it matches an order ID only when the
        /// text is exactly that ID.
        /// </summary>
        public async void SortOrders()
        {
            try
            {
                string strSearch = SearchText.ToUpper();
                if (string.IsNullOrWhiteSpace(strSearch))
                {
                    OrderSearchList = OrderList;
                }
                else
                {
                    OrderSearchList = new ObservableRangeCollection<SMSOrder>(OrderList.Where(x => x.CompanyName.ToUpper().Contains(strSearch) || x.OrderID.ToString() == strSearch || x.OrderNo.Contains(strSearch)).ToList());
                }
                OrderNumber = OrderSearchList.Count.ToString();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Requires SelectedOrder to be set. The current product location is copied onto the order
        /// before the order is handed to OrderPickingPageModel as its init data, so the picking
        /// page receives the location chosen here.
        /// </summary>
        public async Task SelectOrderAsync()
        {
            await ScreenLoading("Loading...");

            try
            {
                SelectedOrder.ProductLocation = SelectedProductLocation;
                await CoreMethods.PushPageModel<OrderPickingPageModel>(SelectedOrder, false, true);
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
        /// Returns the text for a lock message, or null when nothing blocks the order. An exported
        /// order takes priority. The detail lock check runs only when SMSLockEntireOrder is on, and
        /// its result is returned unchanged. Requires SelectedOrder to be set.
        /// </summary>
        public string IsLocked()
        {
            if (SelectedOrder.IsExported(MyDeclaration.SQLSMSConnectionString))
            {
                return "export. Please see office staff for any changes.";
            }
            else if (AppSettings.Instance.SMSLockEntireOrder)
            {
                return DBSQLSMSOrderDetail.CheckOrderLocks(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID);
            }
            return null;
        }

        public async Task InitialLoad()
        {
            try
            {
                // Must come first, because the sub-group step below depends on
                // BoningRoomSubGroupCustomText and the filter flags feed GetOrders.
                await SetConfigsAsync();

                if (IsCyreBex)
                {
                    // On an CyreBex device only the start date is set, to one year back. The end
                    // date keeps its earlier value, or the default DateTime if none was set.
                    PurchaseOrderStartDate = DateTime.Now.AddYears(-1);
                }
                else
                {
                    // An offset above zero moves the date forward by that many days, so an offset
                    // of 2 on the 10th gives the 12th. Zero and negative offsets both give today.
                    if (AppSettings.Instance.OrderPickingStartDateOffset > 0)
                        PurchaseOrderStartDate = DateTime.Now.AddDays(AppSettings.Instance.OrderPickingStartDateOffset);
                    else
                        PurchaseOrderStartDate = DateTime.Now;

                    if (AppSettings.Instance.OrderPickingEndDateOffset > 0)
                        PurchaseOrderEndDate = DateTime.Now.AddDays(AppSettings.Instance.OrderPickingEndDateOffset);
                    else
                        PurchaseOrderEndDate = DateTime.Now;
                }

                UseProductLocation = AppSettings.Instance.UseProductLocation;

                #region Locations filtering
                // A saved product location is matched by ID. If it is no longer in the list, or
                // none is saved, the first entry is used, and an empty list leaves the selection
                // unchanged.
                ProductLocations = App.Database.GetProductLocations();
                if (ProductLocations.Count > 0)
                {
                    if (AppSettings.Instance.OrderProductLocation != null)
                    {
                        SelectedProductLocation = ProductLocations.FirstOrDefault(p => p.ProductLocationID == AppSettings.Instance.OrderProductLocation.ProductLocationID);
                        if (SelectedProductLocation == null)
                            SelectedProductLocation = ProductLocations[0];
                    }
                    else
                    {
                        SelectedProductLocation = ProductLocations[0];
                    }
                }

                // Follows the same rule as product locations: saved ID first, then the first
                // entry, and no change when the list is empty.
                OrderLocations = App.Database.GetOrdersLocations();
                if (OrderLocations.Count > 0)
                {
                    if (AppSettings.Instance.OrderLocation != null)
                    {
                        SelectedOrderLocation = OrderLocations.FirstOrDefault(p => p.OrdersLocationID == AppSettings.Instance.OrderLocation.OrdersLocationID);
                        if (SelectedOrderLocation == null)
                            SelectedOrderLocation = OrderLocations[0];
                    }
                    else
                    {
                        SelectedOrderLocation = OrderLocations[0];
                    }
                }
                #endregion

                // The first run number is the default. An empty list leaves SelectedCompanyRun at
                // its previous value, which is 0 on the first load.
                CompanyRuns = DBSQLCompany.GetCompanyTruckRunNumbers(MyDeclaration.SQLSMSConnectionString);
                if (CompanyRuns.Count > 0)
                {
                    SelectedCompanyRun = CompanyRuns[0];
                }

                #region Vehicle filtering
                Vehicles = await App.Database.GetVehicles();
                Vehicles = Vehicles.OrderBy(i => i.CarPlate).ToList();
                // An All entry with VehicleID -1 is put in front after the sort by plate, so the
                // list is never empty and All is the default choice.
                Vehicles.Insert(0, new Vehicle { CarPlate = "All", VehicleID = -1 });
                if (Vehicles.Count > 0)
                {
                    SelectedVehicle = Vehicles[0];
                }
                #endregion

                // Sub-groups are fetched only when the custom text parses as a number. Otherwise
                // SubGroups stays null and SelectedSubGroup keeps its value.
                if (IsNumeric(BoningRoomSubGroupCustomText))
                {
                    SubGroups = DBSQLCompany.GetCompanySubGroups(MyDeclaration.SQLSMSConnectionString, BoningRoomSubGroupCustomText);

                    if (SubGroups.Count > 0)
                    {
                        SelectedSubGroup = SubGroups[0];
                    }
                }

                // Loading stops when neither the local config table nor AppSettings has a carton
                // count mode. InitialDone then stays false, the operator is sent to the settings
                // page, and the whole load repeats when this page appears again.
                if (App.Database.GetConfig("CartonCountMode") == null
                    && string.IsNullOrWhiteSpace(AppSettings.Instance.CartonCountMode))
                    throw new CartonCountModeException("Carton Count Mode has not been set!");
                InitialDone = true;
            }
            catch (CartonCountModeException)
            {
                await Error("Error", "Carton Count Mode has not been set, Please set the Carton Count Mode in the settings!", "OK");

                await CoreMethods.PushPageModel<SettingPageModel>(true);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }

        }
        /// <summary>
        /// Turns scanning back on and runs InitialLoad on the first appearance or after a failed
        /// one. The order list is reloaded every time the page appears, so returning from the
        /// picking page refreshes it.
        /// </summary>
        protected async override void ViewIsAppearing(object sender, EventArgs e)
        {
            try
            {
                m_blnPageHidden = false;
                m_blnScannerBusy = false;

                if (!InitialDone)
                    await InitialLoad();

                // GetOrders is async void and is not awaited. SortOrders may therefore run against
                // the previous list first; GetOrders applies the search again once the new orders
                // arrive.
                GetOrders();
                SortOrders();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", false);
            }
        }

        /// <summary>
        /// Blocks scans while another page is on top. ViewIsAppearing clears both flags again.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnPageHidden = true;
            m_blnScannerBusy = true;
        }

        //-------------------//
        // Page Life Cycle //
        //-------------------//
        public async override void Init(object initData)
        {
            // Runs when the page model is created. The device location is loaded first for picking
            // slips. The three AddNonExistingColumn calls then name the OrderLockBy and
            // OrderLockMachine columns on Orders and OrdersDetailLockBy on OrdersDetails, each
            // VARCHAR(50) and nullable.
            base.Init(initData);

            try
            {
                m_plCurrentLocation = App.Database.GetPalletLocation(AppSettings.Instance.MyLocationID);

                await DBSQLGeneral.AddNonExistingColumn(AppSettings.Instance.SQLSMSConnectionString, "Orders", "OrderLockBy", "VARCHAR(50)", "NULL");
                await DBSQLGeneral.AddNonExistingColumn(AppSettings.Instance.SQLSMSConnectionString, "Orders", "OrderLockMachine", "VARCHAR(50)", "NULL");
                await DBSQLGeneral.AddNonExistingColumn(AppSettings.Instance.SQLSMSConnectionString, "OrdersDetails", "OrdersDetailLockBy", "VARCHAR(50)", "NULL");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        public async override void ReverseInit(object returnedData)
        {
            // Only passes the returned data to the base class. The list refresh after returning
            // happens in ViewIsAppearing.
            base.ReverseInit(returnedData);
        }
    }
}
