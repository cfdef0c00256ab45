/*
 * Lets the user pick a supplier and then either open one of that supplier's existing no-PO orders
 * or create a new one. Init loads the full supplier list and the no-PO prefix, and SearchSuppliers
 * filters that list into the bound Suppliers collection, preselecting the first match. Ok opens
 * one SQL connection and hands it to FindOrder, which may pass it on to NewOrder. Both paths mark
 * the chosen order as no-PO and push the detail page with it.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Receiving
{
    public class CreatePurchaseOrderPageModel : BasePageModel
    {
        /// <summary>
        /// Default no-PO prefix. Init replaces it with the configured value, using this default as
        /// the fallback.
        /// </summary>
        String m_strNoPOPrefix = "(NP)";
        /// <summary>
        /// Full unfiltered supplier list loaded once in Init. Each search rebuilds Suppliers from
        /// this list, so filters never stack.
        /// </summary>
        List<Supplier> m_lstSuppliers = new List<Supplier>();
        ObservableCollection<Supplier> m_ocSuppliers = new ObservableCollection<Supplier>();
        public ObservableCollection<Supplier> Suppliers
        {
            get
            {
                return m_ocSuppliers;
            }
            set
            {
                m_ocSuppliers = value;
                RaisePropertyChanged("Suppliers");
            }
        }
        Supplier m_sSelectedSupplier;
        public Supplier SelectedSupplier { get { return m_sSelectedSupplier; } set { m_sSelectedSupplier = value; RaisePropertyChanged("SelectedSupplier"); } }
        String m_strSupplierName = "";
        public String SupplierName { get { return m_strSupplierName; } set { m_strSupplierName = value; RaisePropertyChanged("SupplierName"); } }
        public Command CancelCommand
        {
            get;
        }
        public Command OkCommand
        {
            get;
        }

        public CreatePurchaseOrderPageModel()
        {
            OkCommand = new Command(
                execute: () =>
                {
                    Ok();
                });
            CancelCommand = new Command(
                execute: () =>
                {
                    Cancel();
                });
        }
        /// <summary>
        /// The loading screen is shown before base initialisation, and the finally block clears it
        /// whether loading succeeds or fails.
        /// </summary>
        public override async void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);

            try
            {
                m_lstSuppliers = App.Database.GetSuppliers();
                m_strNoPOPrefix = App.Database.GetConfigValue("PCSMobileNoPOPrefix", m_strNoPOPrefix);

                // An empty search fills Suppliers with every supplier and preselects the first
                // one.
                SearchSuppliers("");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured during initial load!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Queries the orders for the selected supplier that carry the no-PO prefix. With none
        /// found, it goes straight to NewOrder; otherwise the user chooses from an action sheet.
        /// </summary>
        async Task FindOrder(SqlConnection scConnection)
        {
            if (SelectedSupplier == null)
                throw new AlertException("Supplier not selected!");

            List<Order> lstOrders = Order.GetOrdersNoPO(scConnection, SelectedSupplier.SupplierCode, m_strNoPOPrefix);
            if (lstOrders.Count > 0)
            {
                List<String> lstOrOrders = lstOrders.Select(o => o.OrderNumber).ToList();
                // The "create" choice is placed first, above the order numbers, and the reply is
                // matched against that exact text.
                lstOrOrders.Insert(0, "Create a New Order.");
                String strResult = await CoreMethods.DisplayActionSheet("Found PO's: Please select a PO or create a new one.", "Cancel", null, lstOrOrders.ToArray());

                if (strResult == "Cancel")
                    return;
                if (strResult == "Create a New Order.")
                    await NewOrder(scConnection);
                else
                {
                    // A reply that matches no order number, such as a dismissed sheet, finds
                    // nothing here and the method ends without navigating.
                    Order oSelected = lstOrders.FirstOrDefault(o => o.OrderNumber == strResult);

                    if (oSelected != null)
                    {
                        oSelected.IsNoPO = true;
                        await CoreMethods.PushPageModel<PurchaseOrderDetailPageModel>(oSelected, false, true);
                    }
                }
            }
            else
            {
                await NewOrder(scConnection);
            }
        }
        /// <summary>
        /// Builds the order number as the no-PO prefix, then the database prefix, then the serial.
        /// For example, "(NP)" + "R" + "1001" gives "(NP)R1001".
        /// </summary>
        async Task NewOrder(SqlConnection scConnection)
        {
            String strOrderNumber;
            String strBillTo;
            String strShipTo;

            strBillTo = AppSettings.Instance.OrderBillTo;
            strShipTo = AppSettings.Instance.OrderShipTo;
            Guid guOrder = Guid.Empty;

            if (SelectedSupplier == null)
                throw new AlertException("Supplier not selected!");

            String strPreFix = DBSQLOrder.GetPrefix(scConnection);
            String strOrderSerial = DBSQLOrder.GetSerial(scConnection);
            strOrderNumber = m_strNoPOPrefix + strPreFix + strOrderSerial;
            DBSQLOrder.OrderNumberParser parser = new DBSQLOrder.OrderNumberParser(strOrderNumber);
            // If that number is already taken, the parser searches the database for a free variant
            // instead.
            if (parser.OrderNumberExists(scConnection, strOrderNumber))
            {
                strOrderNumber = parser.FindAvailableOrderNumber(scConnection);
            }

            guOrder = DBSQLOrder.NewOrder(scConnection, strOrderNumber, "", SelectedSupplier.SupplierCode, AppSettings.Instance.Operator.OperatorCode, strBillTo, strShipTo, 0);

            // An empty id means the insert failed. Throwing here skips the serial increment, so no
            // serial is consumed.
            if (guOrder == Guid.Empty)
                throw new AlertException("Order unable to be inserted!");

            // The serial is advanced only after a successful insert, even when
            // FindAvailableOrderNumber supplied the number.
            DBSQLOrder.IncrementOrderSerial(scConnection);

            // The order is re-read by its new id so the detail page gets the stored row rather
            // than local values.
            Order o = Order.GetOrder(scConnection, guOrder);
            if (o == null)
                throw new AlertException("Order cannot be found!");

            o.IsNoPO = true;

            await CoreMethods.PushPageModel<PurchaseOrderDetailPageModel>(o, false, true);
        }
        /// <summary>
        /// The outer try/finally clears the loading screen even if ManageExceptions itself throws.
        /// The inner catch reports SQL, alert and navigation errors alike.
        /// </summary>
        async void Ok()
        {
            await ScreenLoading("Loading...");
            try
            {
                try
                {
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        scConnection.Open();
                        try
                        {
                            await FindOrder(scConnection);
                        }
                        finally
                        {
                            // The connection is closed as soon as FindOrder finishes, including
                            // after it has pushed the next page.
                            scConnection.Close();
                        }
                    }
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured creating new order!");
                }
            }
            finally
            {
                ScreenFinished();
            }
        }
        async void Cancel()
        {
            await ScreenLoading("Loading...");
            try
            {
                await CoreMethods.PopPageModel();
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
        /// Matches the search text, ignoring case, as a substring of either the supplier name or
        /// the code.
        /// </summary>
        public void SearchSuppliers(String strSupplier)
        {
            if (String.IsNullOrWhiteSpace(strSupplier))
                Suppliers = new ObservableCollection<Supplier>(m_lstSuppliers);
            else
            {
                Suppliers = new ObservableCollection<Supplier>(m_lstSuppliers.Where(s => s.SupplierName.ToUpper().Contains(strSupplier.ToUpper()) || s.SupplierCode.ToUpper().Contains(strSupplier.ToUpper())));
            }
            // When nothing matches, SelectedSupplier keeps its previous value.
            if (Suppliers.Count > 0)
                SelectedSupplier = Suppliers[0];
        }
    }
}
