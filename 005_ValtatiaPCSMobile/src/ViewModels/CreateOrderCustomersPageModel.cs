/*
 * Lets the user pick a customer, narrowed by a search filter, plus a checkout date and product
 * location, then moves on to an order page. Init reads the navigation mode from its data and loads
 * customers and product locations from the local database, using SQL Server only when a local list
 * is empty. Ok first asks SQL Server for existing pick orders for that customer and date: if any
 * exist it raises IsPopup and stops, so the user can choose one through SelectOrderCommand;
 * otherwise it goes on at once. SelectCustomerTaskAsync is the shared end point: the Create mode
 * hands the choices to CreateOrderPageModel, and other modes insert an order if none is chosen and
 * open the adjustment or picking page. Each command turns itself off while it runs and back on in
 * its finally block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using FreshMvvm;
using ZXing.Net.Mobile.Forms;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Syncfusion.SfAutoComplete.XForms;
using Syncfusion.DataSource;
using Valtatia.PCS.Mobile.Views.Order_Picking;
using Xamarin.Essentials;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class CreateOrderCustomersPageModel : BasePageModel
    {
        #region "Private Fields"
        /// <summary>
        /// Navigation mode, set only when Init receives a CreateOrder value; otherwise it keeps the
        /// enum's default. SelectCustomerTaskAsync branches on it.
        /// </summary>
        CreateOrder m_coReturn;
        List<ProductLocation> m_lstProductLocations = new List<ProductLocation>();

        /// <summary>
        /// Starts at -1. InsertOrder stores a newly created order's ID here, and SelectOrder stores
        /// the chosen order's ID.
        /// </summary>
        int m_intOrderID = -1;

        ProductLocation m_objSelectedProductLocation;

        Entry m_objSelectedEntry;

        bool m_blIsPopup;

        #endregion
        #region "Public Properties"

        /// <summary>
        /// Filled by Init. Its first entry becomes the default SelectedProductLocation.
        /// </summary>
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

        public Entry SelectedEntry
        {
            get { return m_objSelectedEntry; }
            set
            {
                m_objSelectedEntry = value;
                RaisePropertyChanged("SelectedEntry");
            }
        }

        public bool IsPopup
        {
            get { return m_blIsPopup; }
            set
            {
                m_blIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }

        Company m_objSelectedCustomer;
        List<Company> m_lstFullCustomerList;
        List<Company> m_lstCustomerList;

        public Company SelectedCustomer
        {
            get { return m_objSelectedCustomer; }
            set
            {
                m_objSelectedCustomer = value;
                RaisePropertyChanged("SelectedCustomer");
            }
        }

        public List<Company> FullCustomerList
        {
            get { return m_lstFullCustomerList; }
            set
            {
                m_lstFullCustomerList = value;
                RaisePropertyChanged("FullCustomerList");
            }
        }

        public List<Company> CustomerList
        {
            get { return m_lstCustomerList; }
            set
            {
                m_lstCustomerList = value;
                RaisePropertyChanged("CustomerList");
            }
        }

        /// <summary>
        /// Setting the text re-filters CustomerList at once. An exception from filtering is
        /// dropped, for example if FullCustomerList is still null before Init loads it.
        /// CustomerList then keeps its previous value, but the change notification is still raised.
        /// </summary>
        string m_SearchText = "";
        public string SearchText
        {
            get { return m_SearchText; }
            set
            {
                m_SearchText = value;
                try
                {
                    SortCustomers();
                }
                catch (Exception)
                {
                }
                RaisePropertyChanged("SearchText");
            }
        }

        List<SMSOrder> m_lstOrderList;
        public List<SMSOrder> OrderList
        {
            get { return m_lstOrderList; }
            set
            {
                m_lstOrderList = value;
                RaisePropertyChanged("OrderList");
            }
        }

        SMSOrder m_objSelectedOrder;
        public SMSOrder SelectedOrder
        {
            get { return m_objSelectedOrder; }
            set
            {
                m_objSelectedOrder = value;
                RaisePropertyChanged("SelectedOrder");
            }
        }

        /// <summary>
        /// Defaults to the current moment, and Init resets it to the current moment each time the
        /// page is initialised.
        /// </summary>
        DateTime m_dteCheckoutDate = DateTime.Now;
        public DateTime CheckoutDate
        {
            get { return m_dteCheckoutDate; }
            set
            {
                m_dteCheckoutDate = value;
                RaisePropertyChanged("CheckoutDate");
            }
        }

        #endregion
        /// <summary>
        /// Compares upper-cased copies, so the match ignores case and may fall anywhere in the
        /// name. For example, "acme" matches "Big ACME Ltd". Blank or whitespace-only text restores
        /// the full list as the same list instance.
        /// </summary>
        private void SortCustomers()
        {

            if (string.IsNullOrWhiteSpace(SearchText))
            {
                CustomerList = FullCustomerList;
                return;
            }

            CustomerList = FullCustomerList.Where(i => i.CompanyName.ToUpper().Contains(SearchText.ToUpper())).ToList();

        }
        #region "Create Order"
        /// <summary>
        /// Creates a new order row for SelectedCustomer with fixed defaults and returns its new ID,
        /// which it also stores in m_intOrderID. The employee ID fills both the employee and the
        /// user fields. The credit reason and freight company are looked up by the name "N/A".
        /// </summary>
        int InsertOrder(SqlConnection scConnectionSMS)
        {
            #region Order Details

            DateTime dteStartDateTime = DateTime.Now;
            string strOrderNumber = "";
            bool blnIsCancelled = false;
            bool blnIsClosed = false;
            DateTime dteOrderDate;
            bool blnIsDelivery = false;
            // Formats the time as hours, minutes and seconds with no separators: 14:05:09 becomes
            // "140509". It is computed again just before the insert.
            string strOrderTime = DateTime.Now.ToString("HHmmss");
            bool blnIsProductLocked = false;
            string strDeviceInfo = "Created from " + AppSettings.Instance.DeviceName;
            bool blnisPaid = false;
            bool blnVATCalcInd = false;
            bool blnVATCalcOveridden = false;
            int intNoDocPrint = 0;
            string strCustomerOrderNumber = "";
            bool blnEmailConfInd = false;
            DateTime dteGuaran = DateTime.Now;
            bool blnIsNoSO = true;
            string strPoNumber = "";
            string strCon = "";
            int intCreditReason, intUserID, intFreightCompanyID;
            decimal decDeliveryCharge = 0;
            bool blnGuaranteedDel = false;
            int? intProductLocationID = null;
            bool? blnDocPrintInd = null;
            int intEmployeeID = 0;
            int intPackListNumPages = 0;
            int intSoEndUseTypeID = 0;
            int intSoContainerTypeID = 0;
            int intSoEquipmentTypeID = 0;

            #endregion

            #region if SelectedCustomer is null
            // Checked before any lookups, so a missing customer raises the alert without touching
            // the database.
            if (SelectedCustomer == null)
                throw new AlertException("Customer has not been set!");
            #endregion
            // Looked up before the insert because the same value is passed as both the employee
            // and the user ID.
            intEmployeeID = GetEmployee(scConnectionSMS);

            #region
            DateTime? dteEstimatedDateToSite = null;
            decimal? decADRCharge = null;
            decimal? decTBarCharge = null;
            decimal? decCBMCalcOveridde = null;
            DateTime? dteEstDelTime = null;
            string strNotes = null;
            decimal? decQuotedCBM = null;
            decimal? decQuotedTareWeight = null;
            #endregion

            // The order date is the date the user chose. The start time is when this method began
            // to run.
            dteOrderDate = CheckoutDate;
            strOrderTime = DateTime.Now.ToString("HHmmss");
            int intCompanyID = SelectedCustomer.CompanyID;
            intCreditReason = DBSQLCreditReason.GetCreditReasonID(scConnectionSMS, "N/A");

            intUserID = intEmployeeID;

            intFreightCompanyID = DBSQLFreightCompany.GetFreightCompanyID(scConnectionSMS, "N/A");

            m_intOrderID = DBSQLSMSOrder.InsertOrder(scConnectionSMS, intEmployeeID, dteStartDateTime, strOrderNumber, blnIsCancelled, blnIsClosed, dteOrderDate, blnIsDelivery, strOrderTime, blnIsProductLocked, intCompanyID, strDeviceInfo, blnisPaid, blnVATCalcInd, blnVATCalcOveridden, intNoDocPrint, intPackListNumPages, strCustomerOrderNumber, blnEmailConfInd, dteGuaran, blnIsNoSO, intProductLocationID, blnDocPrintInd, strPoNumber, strCon, intCreditReason, intUserID, intFreightCompanyID, blnGuaranteedDel, decDeliveryCharge, dteEstimatedDateToSite, decADRCharge, decTBarCharge, decCBMCalcOveridde, dteEstDelTime, strNotes, decQuotedCBM, decQuotedTareWeight, intSoEndUseTypeID, intSoContainerTypeID, intSoEquipmentTypeID);

            return m_intOrderID;
        }
        /// <summary>
        /// Turns the signed-in operator from AppSettings into an employee ID by a database lookup.
        /// </summary>
        int GetEmployee(SqlConnection scConnectionSMS)
        {
            Operator oOperator = AppSettings.Instance.Operator;
            return DBSQLEmployee.GetEmployeeID(scConnectionSMS, oOperator);
        }

        /// <summary>
        /// An async void entry point for callers that cannot await. Exceptions are reported inside
        /// the task it awaits.
        /// </summary>
        public async void SelectCustomerAsync()
        {
            await SelectCustomerTaskAsync();
        }

        /// <summary>
        /// Opens one SQL Server connection for the whole step. The Create mode only navigates and
        /// returns. Every other mode needs an order object, so it creates one when none is
        /// selected, and then opens the adjustment page in Adjust mode or the picking page in any
        /// other mode.
        /// </summary>
        private async Task SelectCustomerTaskAsync()
        {
            #region "Decarations"
            // Shown before the connection is opened. ScreenFinished in the outer finally hides it
            // on every path, including the early return.
            await ScreenLoading("Loading...");
            try
            {
                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnectionSMS.OpenAsync();
                    try
                    {
                        // CreateOrder.Create hands the customer, date and chosen order (-1: a new
                        // one, inserted when the order page saves) to the order page.
                        if (m_coReturn == CreateOrder.Create)
                        {
                            await CoreMethods.PushPageModel<CreateOrderPageModel>(new Dictionary<string, object> { { "SelectedCustomer", SelectedCustomer }, { "CheckoutDate", CheckoutDate }, { "Order", SelectedOrder ?? new SMSOrder { OrderID = -1 } } }, false, true);
                            return;
                        }

                        if (SelectedOrder == null)
                        {
                            // No existing order was picked, so one is inserted and read back by
                            // its new ID to get the full order object that the next page receives.
                            m_intOrderID = InsertOrder(scConnectionSMS);
                            SelectedOrder = DBSQLSMSOrder.GetPickOrder(scConnectionSMS, m_intOrderID);
                        }

                        // These two values are set on the object in memory for the next page.
                        // Nothing here writes them to the database.
                        SelectedOrder.IsNoSO = true;
                        SelectedOrder.ProductLocation = SelectedProductLocation;

                        if (SelectedOrder != null)
                        {
                            if (m_coReturn == CreateOrder.Adjust)
                                await CoreMethods.PushPageModel<OrderAdjustmentPageModel>(SelectedOrder, false, true);
                            else
                                await CoreMethods.PushPageModel<OrderPickingPageModel>(SelectedOrder, false, true);
                        }
                    }
                    finally { scConnectionSMS.Close(); }

                }
            }
            catch (Exception ex)
            {
                // Covers connection failures, the AlertException from InsertOrder when no customer
                // is set, and navigation errors. The true flag is passed to ManageExceptions.
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
                // Runs even after the early return in the Create branch. The dictionary passed to
                // CreateOrderPageModel already holds its own reference to the order, so clearing
                // this does not reach the next page. A later Ok or SelectOrder then starts with no
                // order chosen.
                SelectedOrder = null;
            }
            #endregion
        }

        /// <summary>
        /// Returns true when the caller should carry on straight away. That means no pick orders
        /// exist for the customer on CheckoutDate. It also returns true when no customer is
        /// selected, and after an error has been reported.
        /// </summary>
        public async Task<bool> CheckForOrders()
        {
            try
            {

                if (SelectedCustomer != null)
                {
                    using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                    {
                        scConnectionSMS.Open();
                        try
                        {
                            // Runs on the calling thread with a synchronous Open. The results are
                            // kept in OrderList so the view can list them.
                            OrderList = DBSQLSMSOrder.GetPickOrdersByCheckoutDate(scConnectionSMS, SelectedCustomer.CompanyID, CheckoutDate);
                        }
                        finally
                        {
                            scConnectionSMS.Close();
                        }
                    }


                    // With one or more orders, IsPopup is raised so the view can offer them, and
                    // false is returned so Ok stops there. With none, the popup flag is cleared.
                    if (OrderList.Count > 0)
                    {
                        IsPopup = true;
                        return false;
                    }
                    else
                    {
                        IsPopup = false;
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }

            return true;
        }
        #endregion

        #region SelectOrder Command
        public Command SelectOrderCommand
        {
            get;
        }

        bool m_blnSelectOrderCommandCanExecute = true;

        /// <summary>
        /// Runs the same flow as Ok for an order the user chose from OrderList.
        /// SelectCustomerTaskAsync then skips the insert because SelectedOrder is set.
        /// </summary>
        async void SelectOrder()
        {
            // Turning the command off before the first await blocks a second tap from starting the
            // flow again while this one is still running.
            m_blnSelectOrderCommandCanExecute = false;
            SelectOrderCommand.ChangeCanExecute();

            try
            {
                // This AlertException is caught just below and shown through ManageExceptions.
                if (SelectedOrder == null)
                    throw new AlertException("Please Select an Order!");

                else
                {
                    m_intOrderID = SelectedOrder.OrderID;
                    await SelectCustomerTaskAsync();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
                m_blnSelectOrderCommandCanExecute = true;
                SelectOrderCommand.ChangeCanExecute();
            }

        }
        #endregion

        #region OK Command

        public Command OkCommand
        {
            get;
        }

        bool m_blnOkCommandCanExecute = true;

        /// <summary>
        /// Ok shows the loading screen for the whole check. It goes on to SelectCustomerTaskAsync
        /// only when CheckForOrders returns true; a false result leaves the order list to the user.
        /// </summary>
        async void Ok()
        {
            m_blnOkCommandCanExecute = false;
            OkCommand.ChangeCanExecute();
            await ScreenLoading("Loading...");
            try
            {
                if (await CheckForOrders())
                {
                    await SelectCustomerTaskAsync();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                // SelectCustomerTaskAsync has already called ScreenFinished. This second call
                // still matches the ScreenLoading made at the start of Ok.
                ScreenFinished();
                m_blnOkCommandCanExecute = true;
                OkCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region Cancel Command

        public Command CancelCommand
        {
            get;
        }

        bool m_blnCancelCommandCanExecute = true;

        /// <summary>
        /// Leaves this page by popping it from the navigation stack. The command stays off until
        /// the pop completes.
        /// </summary>
        async void Cancel()
        {
            m_blnCancelCommandCanExecute = false;
            CancelCommand.ChangeCanExecute();
            await ScreenLoading("Loading...");
            try
            {
                await CoreMethods.PopPageModel(false, true);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
                m_blnCancelCommandCanExecute = true;
                CancelCommand.ChangeCanExecute();
            }
        }


        #endregion

        #region Constructor
        /// <summary>
        /// Each command's can-execute check reads its own flag. The command methods set that flag
        /// and then call ChangeCanExecute so the bound button updates.
        /// </summary>
        public CreateOrderCustomersPageModel()
        {
            SelectOrderCommand = new Command(SelectOrder, () => m_blnSelectOrderCommandCanExecute);

            CancelCommand = new Command(Cancel, () => m_blnCancelCommandCanExecute);
            OkCommand = new Command(Ok, () => m_blnOkCommandCanExecute);
        }
        #endregion

        #region "Page Events"

        /// <summary>
        /// Shows the loading screen before base.Init and hides it in finally, whether the loads
        /// succeed or fail.
        /// </summary>
        public async override void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);

            try
            {

                #region "Continue Onward"

                // A CreateOrder value picks the mode. Any other init data leaves m_coReturn as it
                // was.
                if (initData != null)
                {
                    if (initData is CreateOrder)
                    {
                        m_coReturn = (CreateOrder)initData;
                    }
                }
                // The SQL Server connection is opened even when both local lists turn out to be
                // filled and it goes unused.
                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    scConnectionSMS.Open();
                    try
                    {
                        // The local list is used when it has at least one company. An empty local
                        // list falls back to the server.
                        FullCustomerList = App.Database.GetCompanies();
                        if (FullCustomerList.Count < 1)
                        {
                            FullCustomerList = DBSQLCompany.GetCompanies(scConnectionSMS);
                        }

                        // Shows the unfiltered list until SearchText is set.
                        CustomerList = FullCustomerList;

                        ProductLocations = App.Database.GetProductLocations();
                        if (ProductLocations.Count < 1)
                        {
                            ProductLocations = DBSQLProductLocation.GetProductLocations(scConnectionSMS);
                        }
                        // With no locations from either source, SelectedProductLocation stays
                        // null, and that null is what SelectCustomerTaskAsync attaches to an
                        // order.
                        if (ProductLocations.Count > 0)
                        {
                            SelectedProductLocation = ProductLocations[0];
                        }

                        CheckoutDate = DateTime.Now;

                    }
                    finally
                    {
                        scConnectionSMS.Close();
                    }
                }


                #endregion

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

        #endregion



    }
}
