/*
 * Lists orders for a date range and opens the adjustment page for an order picked from the list or
 * read from a scanned barcode, or starts creating a new order. Showing the page clears the scan
 * guard and reloads the list, and hiding it blocks scans. A scan strips the configured invoice
 * prefix, parses the rest as an order ID, loads that order into SelectedOrder and pushes
 * OrderAdjustmentPageModel with its ID. Each command disables itself while it runs and re-enables
 * in its finally block, and errors go to ManageExceptions.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
using FreshMvvm;

using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Exceptions;

namespace Valtatia.PCS.Mobile.Views.Order_Picking {
    public class FulfilledOrdersPageModel : BasePageModel, IBarcodeListener {

        #region Fields

        /// <summary>
        /// GetOrders replaces this list as a whole instead of editing it in place, so the setter's
        /// change notification is what refreshes the bound view.
        /// </summary>
        private List<SMSOrder> m_lstOrders = new List<SMSOrder>();

        private SMSOrder m_soSelectedOrder = null;

        /// <summary>
        /// Drops scans while one is already being processed or while the page is hidden.
        /// </summary>
        private bool m_blnScannerBusy = false;

        /// <summary>
        /// Set while another page covers this one, so BarcodeScanned's finally block leaves
        /// scanning blocked behind that page.
        /// </summary>
        private bool m_blnViewHidden = false;

        /// <summary>
        /// The default range runs from seven days before this page model was created up to that
        /// moment; it is not recomputed when the page reappears.
        /// </summary>
        private DateTime m_dteStartDate = DateTime.Now.AddDays(-7);
        private DateTime m_dteEndDate = DateTime.Now;

        #endregion

        #region Properties

        public List<SMSOrder> Orders {
            get {
                return m_lstOrders;
            }
            set {
                m_lstOrders = value;
                RaisePropertyChanged(nameof(Orders));
            }
        }

        public SMSOrder SelectedOrder {
            get {
                return m_soSelectedOrder;
            }
            set {
                m_soSelectedOrder = value;
                RaisePropertyChanged(nameof(SelectedOrder));
            }
        }

        public DateTime StartDate {
            get {
                return m_dteStartDate;
            }
            set {
                // Raises the notification only on a real change, so a picker writing back the same
                // date causes no refresh.
                if (m_dteStartDate != value) {
                    m_dteStartDate = value;
                    RaisePropertyChanged(nameof(StartDate));
                }
            }
        }

        public DateTime EndDate {
            get {
                return m_dteEndDate;
            }
            set {
                if (m_dteEndDate != value) {
                    m_dteEndDate = value;
                    RaisePropertyChanged(nameof(EndDate));
                }
            }
        }

        #endregion

        #region IBarcodeListener

        /// <summary>
        /// A second scan arriving during the await returns at once instead of starting a second
        /// lookup alongside the first.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName) {
            if (m_blnScannerBusy) {
                return;
            }
            m_blnScannerBusy = true;

            try {
                await ProcessBarcode(strBarcode, strSymbologyName);
            }
            finally {
                // Cleared even when processing fails, unless another page now covers this one, so a
                // bad barcode never leaves the scanner ignored for the rest of the page's life.
                if (!m_blnViewHidden) {
                    m_blnScannerBusy = false;
                }
            }
        }

        private async Task ProcessBarcode(string strBarcode, string strSymbologyName) {
            try {
                await ScreenLoading("Loading...");

                // Replace removes every occurrence of the prefix, not just a leading one; for
                // example, prefix "INV" and barcode "INV1234" leave "1234", which parses to 1234.
                string strPrefix = App.Database.GetSMSConfigValue("InvoiceNoPrefix", "");

                if (!strPrefix.IsEmpty()) {
                    strBarcode = strBarcode.Replace(strPrefix, "");
                }

                int intOrderID = strBarcode.ConvertToInteger();
                // Only negative results are rejected here; zero passes on to the lookup.
                if (intOrderID < 0) {
                    throw new AlertException($"Order ID ({strBarcode}) is invalid!");
                }

                SelectedOrder = await SMSOrder.GetOrder(AppSettings.Instance.SQLSMSConnectionString, intOrderID);
                // A missing order becomes an alert instead of navigating with a null order.
                if (SelectedOrder == null) {
                    throw new AlertException($"Unable to find the order ({intOrderID})!");
                }

                await CoreMethods.PushPageModel<OrderAdjustmentPageModel>(SelectedOrder.OrderID);
            }
            catch (Exception e) {
                await ManageExceptions(e);
            }
            finally {
                ScreenFinished();
            }
        }

        #endregion

        #region Command

        bool m_blnGetOrderCommandCanExecute = true;
        public Command GetOrdersCommand {
            get;
            private set;
        }
        /// <summary>
        /// Disables the command, loads orders between StartDate and EndDate over a connection that
        /// the using block disposes, then re-enables the command.
        /// </summary>
        async void GetOrders() {
            await ScreenLoading("Loading...");
            m_blnGetOrderCommandCanExecute = false;
            GetOrdersCommand.ChangeCanExecute();
            try {
                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString)) {
                    await scConnection.OpenAsync();

                    // Assigning through the property raises the change notification for the list.
                    Orders = await SMSOrder.GetAllOrders(scConnection, StartDate, EndDate);

                    scConnection.Close();
                }
            }
            catch (Exception e) {
                await ManageExceptions(e);
            }
            finally {
                // Runs even after a failed load, so the refresh command never stays disabled.
                m_blnGetOrderCommandCanExecute = true;
                GetOrdersCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        bool m_blnSelectOrderCommandCanExecute = true;
        public Command SelectOrderCommand {
            get;
            private set;
        }
        /// <summary>
        /// Uses whatever SelectedOrder holds, whether it was set by the list binding or by the last
        /// scan, and does nothing when it is null.
        /// </summary>
        async void SelectOrder() {
            m_blnSelectOrderCommandCanExecute = false;
            SelectOrderCommand.ChangeCanExecute();
            try {
                if (SelectedOrder != null) {
                    await CoreMethods.PushPageModel<OrderAdjustmentPageModel>(SelectedOrder.OrderID);
                }
            }
            catch (Exception e) {
                await ManageExceptions(e);
            }
            finally {
                m_blnSelectOrderCommandCanExecute = true;
                SelectOrderCommand.ChangeCanExecute();
            }
        }

        bool m_blnCreateOrderCommandCanExecute = true;
        public Command CreateOrderCommand {
            get;
            private set;
        }
        async void CreateNewOrder() {
            m_blnCreateOrderCommandCanExecute = false;
            CreateOrderCommand.ChangeCanExecute();
            try {
                // CreateOrder.Adjust is passed to the customer page as its navigation data.
                await CoreMethods.PushPageModel<CreateOrderCustomersPageModel>(CreateOrder.Adjust);
            }
            catch (Exception e) {
                await ManageExceptions(e);
            }
            finally {
                m_blnCreateOrderCommandCanExecute = true;
                CreateOrderCommand.ChangeCanExecute();
            }
        }

        #endregion

        public FulfilledOrdersPageModel() : base() {
            // Each canExecute lambda reads its own flag, and the handlers' ChangeCanExecute calls
            // make bound controls query it again.
            GetOrdersCommand = new Command(GetOrders, () => { return m_blnGetOrderCommandCanExecute; });
            SelectOrderCommand = new Command(SelectOrder, () => { return m_blnSelectOrderCommandCanExecute; });
            CreateOrderCommand = new Command(CreateNewOrder, () => { return m_blnCreateOrderCommandCanExecute; });
        }

        #region Screen Methods

        /// <summary>
        /// Runs on every showing, including the return from the adjustment page, so both flags are
        /// cleared and the list reloads.
        /// </summary>
        protected async override void ViewIsAppearing(object sender, EventArgs e) {
            try {
                m_blnViewHidden = false;
                m_blnScannerBusy = false;

                // Not awaited, because GetOrders is async void and handles its own load errors.
                GetOrders();
            }
            catch (Exception ex) {
                await ManageExceptions(ex);
            }
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e) {
            m_blnViewHidden = true;
            // ViewIsAppearing clears both flags again.
            m_blnScannerBusy = true;
        }

        #endregion
    }
}
