/*
 * Drives a carton scanning screen that either receives or dispatches cartons, depending on Mode. A
 * scanned barcode goes through ProcessBarcode, which parses it, finds the matching scan logs in
 * the PCS database, picks one, marks it, and reloads every log of its order. A typed order number
 * goes through Search, which only looks the order up and loads its logs. Both paths read order
 * details and ship-via from the SMS database, then call FillData to turn the shared m_lstScanLogs
 * into the bound carton totals and colour. Failures end up in Status rather than being thrown to
 * the caller.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Generic;

using Xamarin.Forms;
using Acr.UserDialogs;

using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Views.Data_View
{
    /// <summary>
    /// State lives on between scans, so the loaded order and its logs carry over until a scan or
    /// search for another order replaces them.
    /// </summary>
    class CustomerLabelQueryPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Set while a scan is being processed; BarcodeScanned drops, rather than queues, any scan
        /// that arrives meanwhile.
        /// </summary>
        private bool m_blnScannerBusy = false;
        private SMSOrder m_oSalesOrder;
        /// <summary>
        /// Every scan log of the current order; FillData totals this list, and it is replaced only
        /// when an order ID is known, otherwise keeping the previous order's logs.
        /// </summary>
        private List<xScanLog> m_lstScanLogs = new List<xScanLog>();
        private string m_strStatus = string.Empty;
        /// <summary>
        /// Compared against the literal "Recieving" throughout; any other value is treated as
        /// dispatch.
        /// </summary>
        private string m_strMode = "Recieving";
        private string m_strOrderID = string.Empty;
        private int m_intTotalCartonCount;
        private string m_strShipVia = string.Empty;
        private int m_intCartonsScanned;
        private int m_intCartonsToBeScanned;
        private string m_strCartonsOutOf = "0 of 0";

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
                    // Cleared in finally so an exception escaping ProcessBarcode cannot leave the
                    // scanner locked for good.
                    m_blnScannerBusy = false;
                }
            }
        }

        /// <summary>
        /// The PCS connection stays open for the whole scan; an SMS connection is opened inside it
        /// only when the scanned order differs from the one shown.
        /// </summary>
        public async Task ProcessBarcode(string strBarcode, string strSymbologyName)
        {
            await ScreenLoading("Loading...");

            try
            {
                // Clears only Status; order details and counts stay until new data replaces them.
                Reset();

                // -1 means no order is known; it stays so when a scan log ID matches no rows,
                // which then skips the final reload of m_lstScanLogs.
                int intOrderID = -1;
                List<xScanLog> lstLogs = new List<xScanLog>();
                xScanLog oLog = null;

                ScanLogParser oParser = new ScanLogParser(strBarcode);
                
                if (oParser.IsValid == false)
                {
                    throw new AlertException("Invalid Barcode (" + strBarcode + ")!");
                }

                using (SqlConnection connectionPCS = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await connectionPCS.OpenAsync();

                    // A barcode carries either a scan log ID, looked up directly, or the order ID,
                    // date, machine name and type that identify its logs.
                    if (oParser.HasScanLogID == true)
                    {
                        lstLogs = DBSQLXScanLog.GetCartonLogs(connectionPCS, oParser.ScanLogID);

                        if (lstLogs.Count > 0)
                        {
                            intOrderID = (int)lstLogs[0].OrderID;
                        }
                    }
                    else
                    {
                        lstLogs = DBSQLXScanLog.GetCartonLogs(connectionPCS, oParser.OrderID, oParser.ScanLogDate, oParser.MachineName, oParser.Type);
                        intOrderID = (int)oParser.OrderID;
                    }

                    // A missing barcode only sets Status; the order lookup and reload below still
                    // run.
                    if (lstLogs.Count == 0)
                    {
                        Status = "Barcode cannot be found!";
                    }
                    else if (lstLogs.Count == 1)
                    {
                        oLog = lstLogs[0];
                    }
                    else if (lstLogs.Count > 1)
                    {
                        // Picks the first log not yet counted for this mode; e.g. logs with
                        // ScanLogReceived 1, 0, 0 in receiving mode yield the second.
                        if (Mode == "Recieving")
                        {
                            oLog = lstLogs.FirstOrDefault<xScanLog>(l => l.ScanLogReceived <= 0);
                        }
                        else
                        {
                            oLog = lstLogs.FirstOrDefault<xScanLog>(l => l.ScanLogDispatched <= 0);
                        }

                        if (oLog == null)
                        {
                            Status = "Barcode has already been scanned!";
                        }
                    }

                    // Order details are fetched only when the order changes, so repeated scans
                    // from one order skip the SMS lookup.
                    if (OrderID != intOrderID.ToString())
                    {
                        using (SqlConnection connectionSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
                        {
                            await connectionSMS.OpenAsync();

                            m_oSalesOrder = DBSQLSMSOrder.GetPickOrder(connectionSMS, intOrderID);

                            // If SMS has no such order, OrderID and ShipVia keep their previous
                            // values while m_oSalesOrder becomes null.
                            if (m_oSalesOrder != null)
                            {
                                OrderID = m_oSalesOrder.OrderID.ToString();
                                ShipVia = DBSQLXScanLog.GetFreightOrder(connectionSMS, m_oSalesOrder.OrderID);
                            }

                            connectionSMS.Close();
                        }
                    }

                    // Receiving needs the log unreceived; dispatch needs it received and not yet
                    // dispatched, so a carton must be received before it can be dispatched.
                    if (oLog != null)
                    {
                        if (Mode == "Recieving")
                        {
                            if (oLog.IsRecieved() == true)
                            {
                                Status = "Barcode has already been recieved!";
                                EmitFailure();
                            }
                            else
                            {
                                await oLog.Recieved(connectionPCS, oParser.FullBarcode);
                                EmitSuccess();
                            }
                        }
                        else
                        {
                            if (oLog.IsRecieved() == false)
                            {
                                Status = "Barcode has NOT been recieved!";
                                EmitFailure();
                            }
                            else if (oLog.IsDispatched() == true)
                            {
                                Status = "Barcode already been dispatched!";
                                EmitFailure();
                            }
                            else
                            {
                                await oLog.Dispatched(connectionPCS, oParser.FullBarcode);
                                EmitSuccess();
                            }
                        }
                    }
                    // Reloaded after the update so the totals include the carton just marked.
                    if (intOrderID > -1)
                    {
                        m_lstScanLogs = DBSQLXScanLog.GetCartonLogs(connectionPCS, intOrderID);
                    }
                    connectionPCS.Close();
                }

                FillData();
            }
            catch (AlertException e)
            {
                // AlertException carries a message meant for the user and is shown as is; anything
                // else goes to ManageExceptions and is replaced by a generic Status.
                Status = e.Message;
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", false);
                Status = "Error occured, please check the logs!";
            }
            finally
            {
                // Runs on every path, pairing the ScreenLoading call made before the try.
                ScreenFinished();
            }
        }

        #region Properties

        /// <summary>
        /// Like every property in this region, the setter stores the value and raises
        /// PropertyChanged with the property's name, without checking for an unchanged value.
        /// </summary>
        public string Status
        {
            get
            {
                return m_strStatus;
            }
            set
            {
                m_strStatus = value;
                RaisePropertyChanged("Status");
            }
        }

        public string Mode
        {
            get
            {
                return m_strMode;
            }
            set
            {
                m_strMode = value;
                RaisePropertyChanged("Mode");
            }
        }

        public string OrderID
        {
            get
            {
                return m_strOrderID;
            }
            set
            {
                m_strOrderID = value;
                RaisePropertyChanged("OrderID");
            }
        }

        public int TotalCartonCount
        {
            get
            {
                return m_intTotalCartonCount;
            }
            set
            {
                m_intTotalCartonCount = value;
                RaisePropertyChanged("TotalCartonCount");
            }
        }

        public string ShipVia
        {
            get
            {
                return m_strShipVia;
            }
            set
            {
                m_strShipVia = value;
                RaisePropertyChanged("ShipVia");
            }
        }

        public int CartonsScanned
        {
            get
            {
                return m_intCartonsScanned;
            }
            set
            {
                m_intCartonsScanned = value;
                // CartonsOutOf is rebuilt from the current CartonsToBeScanned, which stays the old
                // value until that setter also runs.
                CartonsOutOf = $"{CartonsScanned} of {CartonsToBeScanned}";
                RaisePropertyChanged("CartonsScanned");
            }
        }

        public int CartonsToBeScanned
        {
            get
            {
                return m_intCartonsToBeScanned;
            }
            set
            {
                m_intCartonsToBeScanned = value;
                CartonsOutOf = $"{CartonsScanned} of {CartonsToBeScanned}";
                RaisePropertyChanged("CartonsToBeScanned");
            }
        }

        public string CartonsOutOf
        {
            get
            {
                return m_strCartonsOutOf;
            }
            set
            {
                m_strCartonsOutOf = value;
                RaisePropertyChanged("CartonsOutOf");
            }
        }

        /// <summary>
        /// Red until FillData finds enough cartons scanned.
        /// </summary>
        private Color m_cCartonsScannedTextColour = Color.Red;

        public Color CartonsScannedTextColour
        {
            get
            {
                return m_cCartonsScannedTextColour;
            }
            set
            {
                m_cCartonsScannedTextColour = value;
                RaisePropertyChanged("CartonsScannedTextColour");
            }
        }

        #endregion

        /// <summary>
        /// Does nothing on an empty list, so earlier totals stay on screen. In receiving mode, logs
        /// with ProductQty 2, 1, 1 and ScanLogReceived 2, 0, 1 give total 4, scanned 3, "3 of 4" in
        /// red; one more received carton reaches 4 and turns it green.
        /// </summary>
        private void FillData()
        {
            if (m_lstScanLogs.Count > 0)
            {
                TotalCartonCount = (int)m_lstScanLogs.Sum(s => s.ProductQty);

                if (Mode == "Recieving")
                {
                    CartonsScanned = m_lstScanLogs.Sum(s => s.ScanLogReceived);
                    // Setting CartonsToBeScanned after CartonsScanned leaves CartonsOutOf holding
                    // both new values.
                    CartonsToBeScanned = (int)m_lstScanLogs.Sum(s => s.ProductQty);
                }
                else
                {
                    CartonsScanned = m_lstScanLogs.Sum(s => s.ScanLogDispatched);
                    CartonsToBeScanned = (int)m_lstScanLogs.Sum(s => s.ProductQty);
                }

                // Green once scanned meets or exceeds the quantity, including when both are zero.
                if (CartonsScanned >= CartonsToBeScanned)
                {
                    CartonsScannedTextColour = Color.Green;
                }
                else
                {
                    CartonsScannedTextColour = Color.Red;
                }
            }
        }

        private void Reset()
        {
            Status = "";
        }

        
        #region Product Entry

        /// <summary>
        /// Bound to the entry; its parameter is the typed text.
        /// </summary>
        public Command SearchCommand { get; }

        /// <summary>
        /// Unlike ProcessBarcode, always queries SMS and never marks a log; scan logs load only
        /// when the order exists.
        /// </summary>
        private async void Search(string strText)
        {
            await ScreenLoading("Loading...");

            try
            {
                Reset();

                int intOrderID = Converters.ConvertToInteger(strText);

                using (SqlConnection connectionPCS = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await connectionPCS.OpenAsync();

                    using (SqlConnection connectionSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
                    {
                        await connectionSMS.OpenAsync();

                        m_oSalesOrder = DBSQLSMSOrder.GetPickOrder(connectionSMS, intOrderID);

                        if (m_oSalesOrder != null)
                        {
                            OrderID = m_oSalesOrder.OrderID.ToString();
                            ShipVia = DBSQLXScanLog.GetFreightOrder(connectionSMS, intOrderID);
                            m_lstScanLogs = DBSQLXScanLog.GetCartonLogs(connectionPCS, intOrderID);
                        }

                        connectionSMS.Close();
                    }

                    connectionPCS.Close();
                }

                // Thrown after both connections close; OrderID, ShipVia and m_lstScanLogs keep the
                // previous order's values and FillData is skipped.
                if (m_oSalesOrder == null)
                {
                    throw new AlertException("Order not found (" + strText + ") in SMS!");
                }

                FillData();
            }
            catch (AlertException e)
            {
                Status = e.Message;
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", false);
                Status = "Error occured, please check the logs!";
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion

        #region Initialise

        public CustomerLabelQueryPageModel()
        {
            // Command<string> hands the command parameter to Search as the text.
            SearchCommand = new Command<string>(Search);
        }

        /// <summary>
        /// Being async void, it handles errors from mode setup here through ManageExceptions
        /// instead of passing them to the caller.
        /// </summary>
        public async override void Init(object initData)
        {
            base.Init(initData);

            try
            {
                // The navigation parameter selects the mode. "Recieving", spelt as in the
                // comparisons, picks receiving; any other value means dispatch. Opened from the
                // menu (no parameter) it keeps its default mode.
                if (initData != null)
                    Mode = initData.ToString();
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "An error has occured!", true);
            }
        }

        #endregion
    }
}
