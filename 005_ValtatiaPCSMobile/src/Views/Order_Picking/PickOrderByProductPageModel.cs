/*
 * Runs a picking screen where the user picks a product and then the orders that contain it,
 * filtered by a date range, product and order location, company run, vehicle and an optional sub
 * group. The first time the view appears, InitialLoad reads or seeds the config values and picks
 * the default filters. After that, every appearance reloads products from the SMS database and
 * re-applies the search text. Full query results stay in private lists, and filtered copies are
 * exposed through bound properties, so searching never queries the database again.
 * SelectOrderAsync loads the orders for the chosen product and passes them to
 * OrderPickingPageModel, and Init first adds the lock columns to the order tables if they are
 * missing.
 */
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Order_Picking
{
    public class PickOrderByProductPageModel : BasePageModel
    {
        private bool m_blnUseProductLocation = true;
        /// <summary>
        /// Set only from the PCSMobileShowAllPickingOrders SMS config in SetConfigsAsync and passed
        /// straight to both order queries; it has no bound property.
        /// </summary>
        private bool m_blnShowAllPickingOrders = false;
        private bool m_blnFilterOrderByVehicle = false;
        private bool m_blnBoningRoomUseSubGroup;
        /// <summary>
        /// Guard that makes ViewIsAppearing run InitialLoad until a load has finished without an
        /// exception.
        /// </summary>
        private bool m_blnInitialDone = false;
        public bool UseProductLocation
        {
            get { return m_blnUseProductLocation; }
            set
            {
                m_blnUseProductLocation = value;
                RaisePropertyChanged(nameof(UseProductLocation));
            }
        }
        public bool FilterOrderByVehicle
        {
            get { return m_blnFilterOrderByVehicle; }
            set
            {
                m_blnFilterOrderByVehicle = value;
                RaisePropertyChanged(nameof(FilterOrderByVehicle));
            }
        }
        public bool BoningRoomUseSubGroup
        {
            get { return m_blnBoningRoomUseSubGroup; }
            set
            {
                m_blnBoningRoomUseSubGroup = value;
                RaisePropertyChanged(nameof(BoningRoomUseSubGroup));
            }
        }
        public bool InitialDone
        {
            get { return m_blnInitialDone; }
            set
            {
                m_blnInitialDone = value;
                RaisePropertyChanged(nameof(InitialDone));
            }
        }

        /// <summary>
        /// Chooses which panel PopupShow turns on inside the shared popup.
        /// </summary>
        public enum Popup
        {
            AdditionalInfo,
            Orders
        }
        /// <summary>
        /// PopupShow clears both panel flags before setting one, so at most one of IsAdditionalInfo
        /// and IsOrders is true after it runs, while IsPopup controls whether the popup is visible
        /// at all.
        /// </summary>
        bool m_blnIsPopup = false;
        bool m_blnIsAdditionalInfo = false;
        bool m_blnIsOrders = false;
        string m_strPopupTitle = "";
        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged(nameof(PopupTitle));
            }
        }
        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged(nameof(IsPopup));
            }
        }
        public bool IsAdditionalInfo
        {
            get { return m_blnIsAdditionalInfo; }
            set
            {
                m_blnIsAdditionalInfo = value;
                RaisePropertyChanged(nameof(IsAdditionalInfo));
            }
        }
        public bool IsOrders
        {
            get { return m_blnIsOrders; }
            set
            {
                m_blnIsOrders = value;
                RaisePropertyChanged(nameof(IsOrders));
            }
        }

        /// <summary>
        /// Both dates start as the construction time; InitialLoad replaces them from settings
        /// before the first query.
        /// </summary>
        DateTime m_dtStartDate = DateTime.Now;
        DateTime m_dtEndDate = DateTime.Now;
        public DateTime PurchaseOrderStartDate
        {
            get { return m_dtStartDate; }
            set
            {
                m_dtStartDate = value;
                RaisePropertyChanged(nameof(PurchaseOrderStartDate));
            }
        }
        public DateTime PurchaseOrderEndDate
        {
            get { return m_dtEndDate; }
            set
            {
                m_dtEndDate = value;
                RaisePropertyChanged(nameof(PurchaseOrderEndDate));
            }
        }
        /// <summary>
        /// The Full lists hold the last database results, and ProductList and OrderList hold the
        /// filtered views that are bound to the UI. With blank search text the bound list is set to
        /// the same list instance as the full one.
        /// </summary>
        List<Product> m_lstFullProductList = new List<Product>();
        List<Product> m_lstProductList = new List<Product>();
        List<SMSOrder> m_lstFullOrderList = new List<SMSOrder>();
        List<SMSOrder> m_lstOrderList = new List<SMSOrder>();
        List<ProductLocation> m_lstProductLocations = new List<ProductLocation>();
        List<OrdersLocation> m_lstOrderLocations = new List<OrdersLocation>();
        /// <summary>
        /// Counts of the filtered lists kept as text for display; they start at "0" and change only
        /// when SearchProducts or SearchOrders runs.
        /// </summary>
        string m_strProducts = "0";
        string m_strOrderNumber = "0";
        string m_strSearchText = string.Empty;
        string m_strSearchOrdersText = string.Empty;
        public List<Product> ProductList
        {
            get { return m_lstProductList; }
            set
            {
                m_lstProductList = value;
                RaisePropertyChanged(nameof(ProductList));
            }
        }
        Product m_pSelectedProduct;
        public Product SelectedProduct
        {
            get { return m_pSelectedProduct; }
            set
            {
                m_pSelectedProduct = value;
                RaisePropertyChanged(nameof(SelectedProduct));
            }
        }
        public List<SMSOrder> OrderList
        {
            get { return m_lstOrderList; }
            set
            {
                m_lstOrderList = value;
                RaisePropertyChanged(nameof(OrderList));
            }
        }
        SMSOrder m_soSelectedOrder;
        public SMSOrder SelectedOrder
        {
            get { return m_soSelectedOrder; }
            set
            {
                m_soSelectedOrder = value;
                RaisePropertyChanged(nameof(SelectedOrder));
            }
        }
        public List<ProductLocation> ProductLocations
        {
            get { return m_lstProductLocations; }
            set
            {
                m_lstProductLocations = value;
                RaisePropertyChanged(nameof(ProductLocations));
            }
        }
        ProductLocation m_objSelectedProductLocation;
        public ProductLocation SelectedProductLocation
        {
            get { return m_objSelectedProductLocation; }
            set
            {
                m_objSelectedProductLocation = value;
                RaisePropertyChanged(nameof(SelectedProductLocation));
            }
        }
        public List<OrdersLocation> OrderLocations
        {
            get { return m_lstOrderLocations; }
            set
            {
                m_lstOrderLocations = value;
                RaisePropertyChanged(nameof(OrderLocations));
            }
        }
        OrdersLocation m_olSelectedOrderLocation;
        public OrdersLocation SelectedOrderLocation
        {
            get { return m_olSelectedOrderLocation; }
            set
            {
                m_olSelectedOrderLocation = value;
                RaisePropertyChanged(nameof(SelectedOrderLocation));
            }
        }
        /// <summary>
        /// Run numbers read from the SMS database; SelectedCompanyRun keeps its default of 0 when
        /// none come back.
        /// </summary>
        List<int> m_lstCompanyRuns = new List<int>();
        public List<int> CompanyRuns
        {
            get { return m_lstCompanyRuns; }
            set
            {
                m_lstCompanyRuns = value;
                RaisePropertyChanged(nameof(CompanyRuns));
            }
        }
        int m_intSelectedCompanyRun;
        public int SelectedCompanyRun
        {
            get { return m_intSelectedCompanyRun; }
            set
            {
                m_intSelectedCompanyRun = value;
                RaisePropertyChanged(nameof(SelectedCompanyRun));
            }
        }

        List<string> m_lstSubGroups = new List<string>();
        public List<string> SubGroups
        {
            get
            {
                return m_lstSubGroups;
            }

            set
            {
                m_lstSubGroups = value;
                RaisePropertyChanged(nameof(SubGroups));
            }
        }
        string m_strSelectedSubGroup;
        public string SelectedSubGroup
        {
            get
            {
                return m_strSelectedSubGroup;
            }

            set
            {
                m_strSelectedSubGroup = value;
                RaisePropertyChanged(nameof(SelectedSubGroup));
            }

        }
        /// <summary>
        /// Read from AppSettings on each access with no change notification, and passed to both
        /// queries.
        /// </summary>
        public int DefaultOrderLockSeconds
        {
            get
            {
                return AppSettings.Instance.DefaultOrderLockSeconds;
            }
        }
        /// <summary>
        /// Set from the BoningRoomSubGroupCustomText config; InitialLoad loads sub groups only when
        /// Utility.IsFloat accepts this text.
        /// </summary>
        string m_strBoningRoomSubGroupCustomText;
        public string BoningRoomSubGroupCustomText
        {
            get
            {
                return m_strBoningRoomSubGroupCustomText;
            }

            set
            {
                m_strBoningRoomSubGroupCustomText = value;
                RaisePropertyChanged(nameof(BoningRoomSubGroupCustomText));
            }
        }

    public string Products
        {
            get { return m_strProducts; }
            set
            {
                m_strProducts = value;
                RaisePropertyChanged(nameof(Products));
            }
        }
        public string OrderNumber
        {
            get { return m_strOrderNumber; }
            set
            {
                m_strOrderNumber = value;
                RaisePropertyChanged(nameof(OrderNumber));
            }
        }

        public string SearchText
        {
            get { return m_strSearchText; }
            set
            {
                m_strSearchText = value;
                RaisePropertyChanged(nameof(SearchText));
            }
        }

        public string SearchOrdersText
        {
            get { return m_strSearchOrdersText; }
            set
            {
                m_strSearchOrdersText = value;
                RaisePropertyChanged(nameof(SearchOrdersText));
            }
        }

        List<Vehicle> m_lstVehicles = new List<Vehicle>();
        public List<Vehicle> Vehicles
        {
            get { return m_lstVehicles; }
            set
            {
                m_lstVehicles = value;
                RaisePropertyChanged(nameof(Vehicles));
            }
        }
        Vehicle m_vSelectedVehicle;
        public Vehicle SelectedVehicle
        {
            get { return m_vSelectedVehicle; }
            set
            {
                m_vSelectedVehicle = value;
                RaisePropertyChanged(nameof(SelectedVehicle));
            }
        }

        /// <summary>
        /// Fills only the private full product list and leaves ProductList unchanged, so
        /// SearchProducts must run afterwards to show the results, as ViewIsAppearing does. If the
        /// query throws, the previous list is kept, and ScreenFinished always ends the loading
        /// state.
        /// </summary>
        public async Task GetOrderProducts()
        {
            await ScreenLoading("Loading...");
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnection.OpenAsync();
                    // Every current filter is sent with the request, so changing any filter has no
                    // effect until this method runs again.
                    m_lstFullProductList = await DBSQLSMSOrder.GetProductOrdersBetweenDates(scConnection, PurchaseOrderStartDate, PurchaseOrderEndDate, SelectedProductLocation, SelectedOrderLocation, SelectedCompanyRun, SelectedSubGroup, BoningRoomSubGroupCustomText, DefaultOrderLockSeconds, m_blnBoningRoomUseSubGroup, SelectedVehicle, FilterOrderByVehicle, m_blnShowAllPickingOrders);
                    scConnection.Close();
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
        /// Builds the bound product list from the full list, so it can run repeatedly as the text
        /// changes without touching the database.
        /// </summary>
        public async Task SearchProducts()
        {
            try
            {
                if (String.IsNullOrWhiteSpace(SearchText))
                {
                    ProductList = m_lstFullProductList;
                }
                else
                {
                    // The match is a case-insensitive substring test on code or description, done
                    // by upper-casing both sides; "bee" matches the code or description "BEEF
                    // MINCE".
                    ProductList = m_lstFullProductList.Where(p => p.ProductCode.ToUpper().Contains(SearchText.ToUpper()) || p.ProductDescription.ToUpper().Contains(SearchText.ToUpper())).ToList();
                }
                // The count is taken from the filtered list, not from the full one.
                Products = ProductList.Count.ToString();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        /// <summary>
        /// Loads the orders for the selected product into the private full order list; OrderList
        /// stays unchanged until SearchOrders runs.
        /// </summary>
        public async Task GetOrders()
        {
            await ScreenLoading("Loading...");
            try
            {
                // Raised as an AlertException so that ManageExceptions shows the message, and no
                // query runs.
                if (SelectedProduct == null) { throw new AlertException("Product has not been selected!"); }
                // The query is synchronous and takes the connection string, so it opens its own
                // connection.
                m_lstFullOrderList = DBSQLSMSOrder.GetPickOrdersByProductCode(MyDeclaration.SQLSMSConnectionString, PurchaseOrderStartDate, PurchaseOrderEndDate, SelectedProductLocation, SelectedOrderLocation, SelectedCompanyRun, SelectedSubGroup, BoningRoomSubGroupCustomText, DefaultOrderLockSeconds, m_blnBoningRoomUseSubGroup, SelectedProduct.ProductCode, SelectedVehicle, FilterOrderByVehicle, m_blnShowAllPickingOrders);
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

        public async Task SearchOrders()
        {
            try
            {
                if (String.IsNullOrWhiteSpace(SearchOrdersText))
                {
                    OrderList = m_lstFullOrderList;
                }
                else
                {
                    // Company name and order number match as case-insensitive substrings, but
                    // OrderID must equal the text exactly: "12" matches OrderID 12, and order 123
                    // matches only if its name or number contains "12".
                    OrderList = m_lstFullOrderList.Where(x => x.CompanyName.ToUpper().Contains(SearchOrdersText.ToUpper()) || x.OrderID.ToString() == SearchOrdersText || x.OrderNo.ToUpper().Contains(SearchOrdersText.ToUpper())).ToList();
                }
                // Shows how many orders passed the filter.
                OrderNumber = OrderList.Count.ToString();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        /// <summary>
        /// Must run before the first product query because it sets every filter that
        /// GetOrderProducts sends. SetConfigsAsync comes first because the sub group step reads
        /// BoningRoomSubGroupCustomText, which it sets.
        /// </summary>
        public async Task InitialLoad()
        {
            try
            {
                await SetConfigsAsync();
                // In this branch only the start date moves, one year back, and the end date keeps
                // its current value.
                if (IsCyreBex)
                {
                    PurchaseOrderStartDate = DateTime.Now.AddYears(-1); //Added One Year, inorder the day to cover all the cases.
                }
                else
                {
                    // Only positive offsets are applied: an offset of 3 gives today plus 3 days,
                    // while 0 or -2 both give today.
                    if (AppSettings.Instance.OrderPickingStartDateOffset > 0)
                    {
                        PurchaseOrderStartDate = DateTime.Now.AddDays(AppSettings.Instance.OrderPickingStartDateOffset);
                    }
                    else
                    {
                        PurchaseOrderStartDate = DateTime.Now;
                    }
                    if (AppSettings.Instance.OrderPickingEndDateOffset > 0)
                    {
                        PurchaseOrderEndDate = DateTime.Now.AddDays(AppSettings.Instance.OrderPickingEndDateOffset);
                    }
                    else
                    {
                        PurchaseOrderEndDate = DateTime.Now;
                    }
                }
                UseProductLocation = AppSettings.Instance.UseProductLocation;
                // The locations come from the local database, and the saved setting is matched by
                // ID, falling back to the first entry when the saved one is gone; with an empty
                // list the selection stays unset.
                ProductLocations = App.Database.GetProductLocations();
                if (ProductLocations.Count > 0)
                {
                    if (AppSettings.Instance.OrderProductLocation != null)
                    {
                        SelectedProductLocation = ProductLocations.FirstOrDefault(p => p.ProductLocationID == AppSettings.Instance.OrderProductLocation.ProductLocationID);
                        if (SelectedProductLocation == null) { SelectedProductLocation = ProductLocations[0]; }
                    }
                    else
                    {
                        SelectedProductLocation = ProductLocations[0];
                    }
                }
                OrderLocations = App.Database.GetOrdersLocations();
                if (OrderLocations.Count > 0)
                {
                    if (AppSettings.Instance.OrderLocation != null)
                    {
                        // Same restore-by-ID with a fallback to the first entry as for product
                        // locations.
                        SelectedOrderLocation = OrderLocations.FirstOrDefault(p => p.OrdersLocationID == AppSettings.Instance.OrderLocation.OrdersLocationID);
                        if (SelectedOrderLocation == null) { SelectedOrderLocation = OrderLocations[0]; }
                    }
                    else
                    {
                        SelectedOrderLocation = OrderLocations[0];
                    }
                }
                // Read synchronously from the SMS database; the first run becomes the default.
                CompanyRuns = DBSQLCompany.GetCompanyTruckRunNumbers(MyDeclaration.SQLSMSConnectionString);
                if (CompanyRuns.Count > 0)
                {
                    SelectedCompanyRun = CompanyRuns[0];
                }
                Vehicles = await App.Database.GetVehicles();
                // Sorting by plate before the insert keeps the "All" entry at the top, and that
                // entry is then selected by default.
                Vehicles = Vehicles.OrderBy(i => i.CarPlate).ToList();
                // The "All" placeholder has VehicleID -1 and does not come from the database; it
                // is what the queries receive when no single vehicle is chosen.
                Vehicles.Insert(0, new Vehicle { CarPlate = "All", VehicleID = -1 });
                if (Vehicles.Count > 0)
                {
                    SelectedVehicle = Vehicles[0];
                }
                // When the custom text is not accepted, for example when it is the empty default
                // that SetConfigsAsync seeds, SubGroups stays empty and SelectedSubGroup stays
                // null.
                if (Utility.IsFloat(BoningRoomSubGroupCustomText))
                {
                    SubGroups = DBSQLCompany.GetCompanySubGroups(MyDeclaration.SQLSMSConnectionString, BoningRoomSubGroupCustomText);
                    if (SubGroups.Count > 0)
                    {
                        SelectedSubGroup = SubGroups[0];
                    }
                }

                // Loading fails unless a carton count mode exists either as a local config row or
                // in AppSettings.
                if (App.Database.GetConfig("CartonCountMode") == null
                    && string.IsNullOrWhiteSpace(AppSettings.Instance.CartonCountMode))
                {
                    throw new CartonCountModeException("Carton Count Mode has not been set!");
                }

                // Reached only when no earlier step threw, so any failure makes the next
                // appearance retry the whole load.
                InitialDone = true;
            }
            
            catch (CartonCountModeException)
            {
                // A missing carton count mode sends the user to the settings page instead of the
                // generic error handler; InitialDone stays false.
                await Error("Error", "Carton Count Mode has not been set, Please set the Carton Count Mode in the settings!", "OK");
                await this.CoreMethods.PushPageModel<SettingPageModel>(true);
            }
            catch (Exception ex)
            {
                // Any other failure is reported, and InitialDone stays false.
                await ManageExceptions(ex, "An error has occured!");
            }
        }
        /// <summary>
        /// Resets both panel flags, enables the requested one, sets its title, and only then shows
        /// the popup.
        /// </summary>
        public void PopupShow(Popup pPopup)
        {
            IsAdditionalInfo = false;
            IsOrders = false;
            switch (pPopup)
            {
                case Popup.AdditionalInfo:
                    IsAdditionalInfo = true;
                    PopupTitle = "Additional Search";
                    break;
                case Popup.Orders:
                    IsOrders = true;
                    // The orders popup is titled with the selected product code and falls back to
                    // "Orders" when no product is selected.
                    if (SelectedProduct != null)
                    {
                        PopupTitle = SelectedProduct.ProductCode;
                    }
                    else
                    {
                        PopupTitle = "Orders";
                    }
                    break;
            }
            IsPopup = true;
        }
        /// <summary>
        /// Hides the popup but leaves the panel flags and the title as they are; the next PopupShow
        /// resets them.
        /// </summary>
        public void PopupClose()
        {
            IsPopup = false;
        }
        /// <summary>
        /// Returns the CheckOrderLocks result for the whole order only when SMSLockEntireOrder is
        /// on; otherwise it returns null without querying.
        /// </summary>
        public string IsLocked(SqlConnection scConnection, SMSOrder soOrder)
        {
            if (AppSettings.Instance.SMSLockEntireOrder) { return DBSQLSMSOrderDetail.CheckOrderLocks(scConnection, soOrder.OrderID); }
            return null;
        }
        /// <summary>
        /// For each of four keys it reads the local copy and, when that is missing, builds a
        /// default and inserts it on the server: the two SMS keys through the SMS connection and
        /// the two general keys through the main connection. A failed insert only shows an error,
        /// and the default value is still used.
        /// </summary>
        async Task SetConfigsAsync()
        {
            SMSConfig smsConfigPickingOrder = App.Database.GetSMSConfig("PCSMobileShowAllPickingOrders");
            if (smsConfigPickingOrder == null)
            {
                smsConfigPickingOrder = new SMSConfig { ConfigKey = "PCSMobileShowAllPickingOrders", ConfigValue = "FALSE" };
                if (await DBSQLSMSConfig.InsertSMSConfigAsync(MyDeclaration.SQLSMSConnectionString, smsConfigPickingOrder) < 1)
                {
                    await Error("Error", "SMS Config table was not updated!", "OK");
                }
            }
            // Converters.ConvertToBoolean turns the stored text, for example the seeded "FALSE",
            // into the flag.
            m_blnShowAllPickingOrders = Converters.ConvertToBoolean(smsConfigPickingOrder.ConfigValue);
            //PCSMobileFilterOrderByVehicle
            smsConfigPickingOrder = App.Database.GetSMSConfig("PCSMobileFilterOrderByVehicle");
            if (smsConfigPickingOrder == null)
            {
                smsConfigPickingOrder = new SMSConfig { ConfigKey = "PCSMobileFilterOrderByVehicle", ConfigValue = "FALSE" };
                if (await DBSQLSMSConfig.InsertSMSConfigAsync(MyDeclaration.SQLSMSConnectionString, smsConfigPickingOrder) < 1)
                {
                    await Error("Error", "SMS Config table was not updated!", "OK");
                }
            }
            FilterOrderByVehicle = Converters.ConvertToBoolean(smsConfigPickingOrder.ConfigValue);
            Config ConfigPickingOrder = App.Database.GetConfig("BoningRoomSubGroupCustomText");
            if (ConfigPickingOrder == null)
            {
                ConfigPickingOrder = new Config { ConfigKey = "BoningRoomSubGroupCustomText", ConfigValue = "", ConfigDescription = "BoningRoomSubGroupCustomText - Defines which Company Custom Text to use for the Sub Group in Picking Orders" };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, ConfigPickingOrder) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }
            // The seeded default here is empty text, which gates the sub group load in
            // InitialLoad.
            BoningRoomSubGroupCustomText = ConfigPickingOrder.ConfigValue;
            ConfigPickingOrder = App.Database.GetConfig("BoningRoomUseSubGroup");
            if (ConfigPickingOrder == null)
            {
                ConfigPickingOrder = new Config { ConfigKey = "BoningRoomUseSubGroup", ConfigValue = "FALSE", ConfigDescription = "" };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, ConfigPickingOrder) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }
            // Set through the property, while the queries read the backing field directly.
            BoningRoomUseSubGroup = Converters.ConvertToBoolean(ConfigPickingOrder.ConfigValue);
        }

        /// <summary>
        /// Needs SelectedProduct; without it, reading ProductCode throws, the exception goes to
        /// ManageExceptions and no page is pushed.
        /// </summary>
        public async Task SelectOrderAsync()
        {
            await ScreenLoading("Loading...");
            try
            {
                ProductOrders poProductOrders = new ProductOrders();
                poProductOrders.ProductCode = SelectedProduct.ProductCode;
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnection.OpenAsync();
                    // This also replaces the private full order list that SearchOrders filters.
                    m_lstFullOrderList = DBSQLSMSOrder.GetPickOrdersByProductCode(MyDeclaration.SQLSMSConnectionString, PurchaseOrderStartDate, PurchaseOrderEndDate, SelectedProductLocation, SelectedOrderLocation, SelectedCompanyRun, SelectedSubGroup, BoningRoomSubGroupCustomText, DefaultOrderLockSeconds, m_blnBoningRoomUseSubGroup, SelectedProduct.ProductCode, SelectedVehicle, FilterOrderByVehicle, m_blnShowAllPickingOrders);
                    foreach (SMSOrder soOrder in m_lstFullOrderList)
                    {
                        // Each order is stamped with the current product location and added both
                        // to the ordered list and to the lookup keyed by OrderID.
                        soOrder.ProductLocation = SelectedProductLocation;
                        poProductOrders.Orders.Add(soOrder);
                        poProductOrders.OrderLookUp.Add(soOrder.OrderID, soOrder);
                    }
                    scConnection.Close();
                }
                // The ProductOrders object is passed to OrderPickingPageModel as its init data.
                await CoreMethods.PushPageModel<OrderPickingPageModel>(poProductOrders);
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
        /// Runs on every appearance: it does the one-time load if it has not succeeded yet, then
        /// always refreshes products and re-applies the current search text. Being async void, it
        /// must catch its own exceptions, which it does here.
        /// </summary>
        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            try
            {
                // If InitialLoad fails, the product query still runs with whatever filters are
                // set.
                if (!InitialDone) { await InitialLoad(); }
                await GetOrderProducts();
                await SearchProducts();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", false);
            }
        }
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
        }

        public PickOrderByProductPageModel()
        {

        }
        /// <summary>
        /// Before any loading, it makes sure the SMS order tables have the lock columns, each added
        /// as a nullable VARCHAR(50) only when it is absent.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                await DBSQLGeneral.AddNonExistingColumn(AppSettings.Instance.SQLSMSConnectionString, "Orders", "OrderLockBy", "VARCHAR(50)", "NULL");
                await DBSQLGeneral.AddNonExistingColumn(AppSettings.Instance.SQLSMSConnectionString, "Orders", "OrderLockMachine", "VARCHAR(50)", "NULL");
                await DBSQLGeneral.AddNonExistingColumn(AppSettings.Instance.SQLSMSConnectionString, "OrdersDetails", "OrdersDetailLockBy", "VARCHAR(50)", "NULL");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }
    }
}
