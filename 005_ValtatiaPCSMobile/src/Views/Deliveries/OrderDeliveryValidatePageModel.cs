/*
 * Validates goods loaded onto a delivery. A delivery record (vehicle, location, transport company,
 * temperature, trailer hygiene, note) is opened, created or edited in the SQLSMSConnectionString
 * database, and its orders and carton transactions are loaded by Populate. Cartons, pallets or
 * non-traceable quantities are then stamped as validated on transaction rows in the
 * SQLConnectionString database. Scans travel BarcodeScanned → ProcessBarcode →
 * ProcessCarton/ProcessPallet, typed numbers travel Serial, and quantities travel NonTraceable;
 * each path resolves the order through Find or FindDelivery, records through Append and closes
 * finished orders through CheckForValidated. These paths share SelectedDelivery,
 * SelectedOrderSerial, DeliveryValidatedList, m_decDeliveryTemp, the popup flags and the replay
 * fields used by ReProcess, and Init must have run first to load vehicles, config, columns and the
 * bulk-update table schema.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Databases.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    /// <summary>Order delivery validate page model.</summary>
    public class OrderDeliveryValidatePageModel : BasePageModel, IBarcodeListener
    {
        #region Private Variables

        /// <summary>The scanner busy.</summary>
        private bool m_blnScannerBusy;

        /// <summary>The view hidden.</summary>
        private bool m_blnViewHidden;

        /// <summary>The re processing.</summary>
        private bool m_blnReProcessing;

        /// <summary>The non traceable qty.</summary>
        private string m_strNonTraceableQty = "1";

        /// <summary>The default freight code.</summary>
        private string m_strDefaultFreightCode = "FREIGHT";

        /// <summary>The delivery temp.</summary>
        private decimal m_decDeliveryTemp = new decimal();

        /// <summary>The prompt delivery temp.</summary>
        private bool m_blnPromptDeliveryTemp;

        /// <summary>The append.</summary>
        private bool m_blnAppend;

        /// <summary>The create new.</summary>
        private bool m_blnCreateNew;

        /// <summary>The transactions.</summary>
        private DataTable m_dtTransactions = new DataTable();

        /// <summary>The is scanning.</summary>
        private bool m_blnIsScanning;

        /// <summary>The barcode.</summary>
        private ProductBarcodeEntity m_pbeBarcode;

        /// <summary>The order ID.</summary>
        private int m_intOrderID = -1;

        /// <summary>The employee ID.</summary>
        private int m_intEmployeeID;

        /// <summary>The select transport company.</summary>
        private bool m_blnSelectTransportCompany;

        /// <summary>The allow update.</summary>
        private bool m_blnAllowUpdate;

        /// <summary>The serial no label.</summary>
        private string m_strSerialNoLabel = "Serial No:";

        /// <summary>The re process serial.</summary>
        private string m_strReProcessSerialNo = String.Empty;

        /// <summary>The is pallet.</summary>
        private bool m_blnIsPallet;

        /// <summary>The serial no.</summary>
        private string m_strSerialNo = String.Empty;

        /// <summary>The is popup deliveries.</summary>
        private bool m_blnIsPopupDeliveries;

        /// <summary>The is popup information.</summary>
        private bool m_blnIsPopupInfo;

        /// <summary>The is popup serial.</summary>
        private bool m_blnIsPopupSerial;

        /// <summary>The is popup non traceable.</summary>
        private bool m_blnIsPopupNonTraceable;

        /// <summary>The is popup.</summary>
        private bool m_blnIsPopup;

        /// <summary>The popup title.</summary>
        private string m_strPopupTitle = String.Empty;

        /// <summary>The is full screen.</summary>
        private bool m_blnIsFullScreen;

        /// <summary>The popup height.</summary>
        private int m_intPopupHeight = 250;

        /// <summary>The order serial list.</summary>
        private ObservableRangeCollection<OrderSerials> m_lstOrderSerials = new ObservableRangeCollection<OrderSerials>();

        /// <summary>The selected order serial.</summary>
        private OrderSerials m_osSelectedOrderSerial;

        /// <summary>The delivery validated.</summary>
        private List<DeliveryValidated> m_lstDeliveryValidated = new List<DeliveryValidated>();

        /// <summary>The delivery validated list.</summary>
        private ObservableRangeCollection<DeliveryValidated> m_lstDeliveryValidatedList = new ObservableRangeCollection<DeliveryValidated>();

        /// <summary>The selected delivery validated.</summary>
        private DeliveryValidated m_dvSelectedDeliveryValidated;

        /// <summary>The selected date.</summary>
        private DateTime m_dtSelectedDate = DateTime.Now;

        /// <summary>The deliveries.</summary>
        private List<SMSDelivery> m_lstDeliveries = new List<SMSDelivery>();

        /// <summary>The selected delivery.</summary>
        private SMSDelivery m_dSelectedDelivery;

        /// <summary>The item delivery.</summary>
        private SMSDelivery m_dItemDelivery;

        /// <summary>The vehicle label.</summary>
        private string m_strVehicleLabel;

        /// <summary>The vehicles.</summary>
        private List<Vehicle> m_lstVehicles = new List<Vehicle>();

        /// <summary>The selected vehicle.</summary>
        private Vehicle m_vSelectedVehicle;

        /// <summary>The location.</summary>
        private string m_strLocation = String.Empty;

        /// <summary>The transport company.</summary>
        private string m_strTransportCompany;

        /// <summary>The transport companies.</summary>
        private ObservableCollection<string> m_lstTransportCompanies = new ObservableCollection<string>();

        /// <summary>The delivery temp.</summary>
        private string m_strDeliveryTemp = String.Empty;

        /// <summary>The trailer hygiene satisfactory.</summary>
        private bool m_blnTrailerHygieneSatisfactory;

        /// <summary>The comments.</summary>
        private string m_strComments = String.Empty;

        #region UpdateCommand
        /// <summary>The update command can execute.</summary>
        private bool m_blnUpdateCommandCanExecute = true;

        /// <summary>Gets or sets the update command.</summary>
        /// <value>The update command.</value>
        public Command UpdateCommand { get; private set; }

        /// <summary>Updates this instance.</summary>
        private async void Update()
        {
            // The outer try/finally re-enables the command, removes the loading overlay and clears
            // m_blnCreateNew on every exit path, including when a validation step below throws an
            // AlertException.
            try
            {
                // The command is disabled before the first await, so a second tap cannot start a
                // parallel insert or update while this one is still waiting on the database or an
                // alert.
                m_blnUpdateCommandCanExecute = false;
                UpdateCommand.ChangeCanExecute();

                await ScreenLoading("Loading...");

                try
                {
                    // Both branches copy the vehicle ID and car plate onto the delivery, so a
                    // vehicle must be selected; the check throws before anything is read from the
                    // form or written to the database.
                    if (SelectedVehicle == null)
                    {
                        throw new AlertException("Vehicle not selected!");
                    }

                    // dDelivery stays null in create-new mode even when a delivery is already
                    // open, which forces the insert branch; otherwise the open delivery, if any,
                    // is edited in place.
                    SMSDelivery dDelivery = null;

                    if (m_blnCreateNew == false)
                    {
                        dDelivery = SelectedDelivery;
                    }

                    // Edit branch: the selected delivery object itself receives the form values
                    // before the database call, so the in-memory record already holds the edited
                    // values when the update result is checked.
                    if (dDelivery != null)
                    {
                        dDelivery.VehicleID = SelectedVehicle.VehicleID;
                        dDelivery.Vehicle = SelectedVehicle.CarPlate;
                        dDelivery.DeliveryLocation = SelectedLocation;
                        dDelivery.DeliveryTransportCompany = TransportCompany;
                        // The form holds the temperature as text, so it is converted once here and
                        // the same decimal goes to the object and to the fldDeliveryTemp
                        // parameter.
                        dDelivery.DeliveryTemp = Converters.ConvertToDecimal(DeliveryTemp);
                        dDelivery.DeliveryTrailerHygieneSatisfactory = TrailerHygieneSatisfactory;
                        dDelivery.DeliveryNote = Comments;

                        // Update receives the delivery ID plus one named parameter per column; a
                        // positive return is taken as success, and zero or less raises the "failed
                        // to update" alert.
                        if (DBSQLSMSDelivery.Update(MyDeclaration.SQLSMSConnectionString, dDelivery.DeliveryID, new SqlParameter("@VehicleID", dDelivery.VehicleID),
                            new SqlParameter("@fldDeliveryLocation", dDelivery.DeliveryLocation),
                            new SqlParameter("@fldDeliveryTransportCompany", dDelivery.DeliveryTransportCompany),
                            new SqlParameter("@fldDeliveryTemp", dDelivery.DeliveryTemp),
                            new SqlParameter("@DeliveryNote", dDelivery.DeliveryNote),
                            new SqlParameter("@fldDeliveryTrailerHygieneSatisfactory", dDelivery.DeliveryTrailerHygieneSatisfactory)) > 0)
                        {
                            await Alert("Alert", "Delivery Updated!", "Ok");

                            // Re-assigning runs the SelectedDelivery setter, which copies vehicle,
                            // location, transport company, note, temperature and hygiene back into
                            // the form and rebuilds VehicleLabel from the saved values.
                            SelectedDelivery = dDelivery;
                        }
                        else
                        {
                            throw new AlertException("Delivery failed to update!");
                        }
                    }
                    else
                    {
                        // Insert branch: the new delivery is stamped with the employee ID resolved
                        // in Init and the current time, and starts as active.
                        dDelivery = new SMSDelivery
                        {
                            VehicleID = SelectedVehicle.VehicleID,
                            Vehicle = SelectedVehicle.CarPlate,
                            EmployeeID = m_intEmployeeID,
                            DeliveryDate = DateTime.Now,
                            DeliveryLocation = SelectedLocation,
                            DeliveryTransportCompany = TransportCompany,
                            DeliveryTemp = Converters.ConvertToDecimal(DeliveryTemp),
                            DeliveryTrailerHygieneSatisfactory = TrailerHygieneSatisfactory,
                            DeliveryNote = Comments,
                            DeliveryInactive = false
                        };

                        // Insert returns the new delivery ID, or a negative number on failure.
                        int intReturnValue = DBSQLSMSDelivery.Insert(MyDeclaration.SQLSMSConnectionString, dDelivery);

                        // For example, a return of 57 becomes DeliveryID 57 and the delivery is
                        // selected; a return of -1 raises the failure alert, and no order is
                        // linked.
                        if (intReturnValue > -1)
                        {
                            dDelivery.DeliveryID = intReturnValue;

                            SelectedDelivery = dDelivery;

                            // m_intOrderID is set by FindDelivery when a scanned serial or pallet
                            // was matched to an order that had no delivery; that order becomes the
                            // first detail of the new delivery, and a failed link does not stop
                            // the insert flow.
                            if (m_intOrderID > -1)
                            {
                                try
                                {
                                    await DBSQLSMSDeliveryDetails.NewAsync(MyDeclaration.SQLSMSConnectionString, SelectedDelivery.DeliveryID, m_intOrderID);
                                }
                                catch (Exception)
                                {
                                }
                            }

                            await Alert("Alert", "Delivery Added!", "Ok");

                            // Reloads orders and lines for the new delivery so the order just
                            // linked is listed and selectable before any replay.
                            await Populate(SelectedDelivery.DeliveryID);

                            // Here the flag is true only when the form came from New; when
                            // FindDelivery opened this popup to create a delivery for an unknown
                            // scan, the flag is false and the scan or typed number that triggered
                            // it is replayed against the new delivery.
                            if (m_blnCreateNew == false)
                            {
                                await ReProcess();
                            }

                            // PopupClose also clears m_blnCreateNew, and the finally block clears
                            // it again for the paths that never reach this line.
                            PopupClose();
                        }
                        else
                        {
                            throw new AlertException("Delivery failed to update!");
                        }
                    }
                }
                catch (Exception exException)
                {
                    // Every failure, including the AlertExceptions thrown above, is routed to
                    // ManageExceptions with a generic fallback message.
                    await ManageExceptions(exException, "An error has occured!");
                }
            }
            finally
            {
                ScreenFinished();

                m_blnUpdateCommandCanExecute = true;
                UpdateCommand.ChangeCanExecute();

                // Clearing the flag here means the next Update edits the selected delivery unless
                // New is tapped again, even when this insert failed.
                m_blnCreateNew = false;
            }
        }
        #endregion

        #region SerialCommand
        /// <summary>The serial command can execute.</summary>
        private bool m_blnSerialCommandCanExecute = true;

        /// <summary>Gets or sets the serial command.</summary>
        /// <value>The serial command.</value>
        public Command SerialCommand { get; private set; }

        /// <summary>Serials this instance.</summary>
        private async void Serial()
        {
            // Same pattern as Update: the command is disabled for the whole run and re-enabled in
            // the finally block whatever happens.
            try
            {
                m_blnSerialCommandCanExecute = false;
                SerialCommand.ChangeCanExecute();

                await ScreenLoading("Loading...");

                try
                {
                    string strReturnValue = String.Empty;

                    // The typed text is converted to a long; values below zero are rejected before
                    // any connection is opened.
                    long lngSerialNo = Converters.ConvertToLong(SerialNo);

                    if (lngSerialNo < 0)
                    {
                        throw new AlertException("Serial No is invalid!");
                    }

                    // The number is kept in ReProcessSerialNo so ReProcess can run it again after
                    // FindDelivery sends the user to create a delivery.
                    ReProcessSerialNo = SerialNo;

                    // Clearing m_blnIsScanning marks typed entry as the last input, so ReProcess
                    // replays ReProcessSerialNo rather than the last scanned barcode.
                    m_blnIsScanning = false;

                    // One connection to the SQLConnectionString database is shared by the lookups
                    // and the transaction updates performed by ProcessPallet or ProcessCarton.
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        try
                        {
                            // IsPallet, toggled from the view, decides whether the number is a
                            // pallet ID or a transaction ID (the carton serial).
                            if (IsPallet == true)
                            {
                                // ProcessPallet returns one message line per rejected carton; any
                                // text is shown as an alert, and the entered number stays in the
                                // field because SerialNo is cleared only when the result is empty.
                                strReturnValue = await ProcessPallet(scConnection, lngSerialNo);

                                if (strReturnValue != String.Empty)
                                {
                                    throw new AlertException(strReturnValue);
                                }

                                // The entry is cleared only after a pass with no messages, so a
                                // failed number stays on screen for correction.
                                SerialNo = String.Empty;
                            }
                            else
                            {
                                // ProcessCarton returns an empty string on success and also when
                                // the user was redirected to another or a new delivery; only real
                                // messages become alerts.
                                strReturnValue = await ProcessCarton(scConnection, lngSerialNo);

                                if (strReturnValue != String.Empty)
                                {
                                    throw new AlertException(strReturnValue);
                                }

                                SerialNo = String.Empty;
                            }
                        }
                        finally
                        {
                            scConnection.Close();
                        }
                    }
                }
                catch (Exception exException)
                {
                    // Errors from opening the connection or from the processing methods share the
                    // same generic alert path as the rest of the page.
                    await ManageExceptions(exException, "An error has occured!");
                }
            }
            finally
            {
                ScreenFinished();

                m_blnSerialCommandCanExecute = true;
                SerialCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region ClearCommand
        /// <summary>The clear command can execute.</summary>
        private bool m_blnClearCommandCanExecute = true;

        /// <summary>Gets or sets the clear command.</summary>
        /// <value>The clear command.</value>
        public Command ClearCommand { get; private set; }

        /// <summary>Clears this instance.</summary>
        private async void Clear()
        {
            // Clearing undoes validation for one line: its transaction rows lose their validation
            // stamp and the line and order totals go back down.
            try
            {
                m_blnClearCommandCanExecute = false;
                ClearCommand.ChangeCanExecute();

                // Both a line and its order are required because the undo changes the line's
                // transaction rows and the order's validated total.
                if (SelectedDeliveryValidated == null)
                {
                    throw new AlertException("Line item not selected!");
                }

                if (SelectedOrderSerial == null)
                {
                    throw new AlertException("Order not selected!");
                }

                // A line with no recorded serials has nothing to undo, so the command ends without
                // asking anything.
                if (SelectedDeliveryValidated.SerialNos.Count > 0)
                {
                    await ScreenLoading("Loading...");

                    // The database and the totals change only after the user answers Yes.
                    if (await Alert("Clear", "Are you sure you wish to clear?", "Yes", "No") == true)
                    {
                        // Every serial recorded on the line has its validated date, order,
                        // delivery and temperature set back to NULL in one call; ProcessCarton and
                        // ProcessPallet treat a NULL validated date as not yet validated, so these
                        // cartons can be scanned again.
                        DBSQLTransaction.Update(MyDeclaration.SQLConnectionString,
                            SelectedDeliveryValidated.SerialNos,
                            new SqlParameter("@fldTransactionDeliveryValidatedDate", DBNull.Value),
                            new SqlParameter("@fldTransactionDeliveryValidatedOrderID", DBNull.Value),
                            new SqlParameter("@fldTransactionDeliveryValidatedDeliveryID", DBNull.Value),
                            new SqlParameter("@fldTransactionDeliveryTemp", DBNull.Value));

                        SelectedOrderSerial.OrderValidatedQty -= SelectedDeliveryValidated.ValidatedQty;

                        if (SelectedOrderSerial.OrderValidatedQty < 0)
                        {
                            SelectedOrderSerial.OrderValidatedQty = 0;
                        }

                        // The line keeps its place in DeliveryValidatedList but starts again from
                        // zero with an empty serial list.
                        SelectedDeliveryValidated.ValidatedQty = 0;
                        SelectedDeliveryValidated.SerialNos = new List<long>();

                        await Alert("Cleared", "Line cleared!", "Ok");
                    }
                }
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "An error has occured!");
            }
            finally
            {
                ScreenFinished();

                m_blnClearCommandCanExecute = true;
                ClearCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region ManualCommand
        /// <summary>The manual command can execute.</summary>
        private bool m_blnManualCommandCanExecute = true;

        /// <summary>Gets or sets the manual command.</summary>
        /// <value>The manual command.</value>
        public Command ManualCommand { get; private set; }

        /// <summary>Manuals this instance.</summary>
        private async void Manual()
        {
            // Manual starts entry for the selected line without scanning, choosing the popup by
            // whether the product is traceable.
            try
            {
                m_blnManualCommandCanExecute = false;
                ManualCommand.ChangeCanExecute();

                if (SelectedDeliveryValidated == null)
                {
                    throw new AlertException("Line item not selected!");
                }

                // With ValidationNonTraceableOrderedQty on, the quantity field defaults to the
                // line's picked quantity, for example 12 becomes "12", so one confirmation can
                // cover the whole line; otherwise it defaults to "1".
                if (AppSettings.Instance.ValidationNonTraceableOrderedQty == true)
                {
                    NonTraceableQty = SelectedDeliveryValidated.PickedQty.ToString();
                }
                else
                {
                    NonTraceableQty = "1";
                }

                // The product is read from the local App.Database by the line's product code; if
                // it is not there the user is told rather than guessing a popup.
                Product pProduct = App.Database.GetProduct(SelectedDeliveryValidated.ProductCode, true);

                if (pProduct == null)
                {
                    throw new AlertException("Product Code (" + SelectedDeliveryValidated.ProductCode + ") not found!");
                }

                // Traceable products must be validated serial by serial, so popup 1 (serial or
                // pallet entry) opens; other products open popup 3 for a quantity, titled with the
                // product code.
                if (pProduct.ProductTraceble == true)
                {
                    PopupOpen(1);
                }
                else
                {
                    PopupOpen(3, pProduct.ProductCode);
                }
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "An error has occured!");
            }
            finally
            {
                ScreenFinished();

                m_blnManualCommandCanExecute = true;
                ManualCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region NewCommand
        /// <summary>The new command can execute.</summary>
        private bool m_blnNewCommandCanExecute = true;

        /// <summary>Gets or sets the new command.</summary>
        /// <value>The new command.</value>
        public Command NewCommand { get; private set; }

        /// <summary>News this instance.</summary>
        private async void New()
        {
            // New prepares a blank delivery form; nothing is saved until UpdateCommand runs.
            try
            {
                m_blnNewCommandCanExecute = false;
                NewCommand.ChangeCanExecute();

                await ScreenLoading("Loading...");

                // The create-new flag makes Update insert even if a delivery is open, and
                // resetting m_intOrderID stops an order matched by an earlier FindDelivery from
                // being linked to this delivery.
                m_blnCreateNew = true;
                m_intOrderID = -1;

                // The form fields are blanked, while SelectedVehicle and SelectedDelivery are left
                // as they are, so the current vehicle stays preselected.
                SelectedLocation = String.Empty;
                TransportCompany = String.Empty;
                Comments = String.Empty;
                DeliveryTemp = String.Empty;
                TrailerHygieneSatisfactory = false;

                // With m_blnCreateNew set, popup 0 is titled "New Delivery".
                PopupOpen(0);
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "An error has occured!");
            }
            finally
            {
                ScreenFinished();

                m_blnNewCommandCanExecute = true;
                NewCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region OpenCommand
        /// <summary>The open command can execute.</summary>
        private bool m_blnOpenCommandCanExecute = true;

        /// <summary>Gets or sets the open command.</summary>
        /// <value>The open command.</value>
        public Command OpenCommand { get; private set; }

        /// <summary>Opens this instance.</summary>
        private async void Open()
        {
            // Open shows the deliveries list for the chosen date so one can be picked with
            // SelectDeliveryCommand.
            try
            {
                m_blnOpenCommandCanExecute = false;
                OpenCommand.ChangeCanExecute();

                await ScreenLoading("Loading...");

                // Deliveries is refreshed for SelectedDate before the popup opens;
                // PopulateDeliveries reports its own errors, so the popup still opens with the
                // previous list if loading fails.
                await PopulateDeliveries();

                PopupOpen(2);
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "An error has occured!");
            }
            finally
            {
                ScreenFinished();

                m_blnOpenCommandCanExecute = true;
                OpenCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region SelectDeliveryCommand
        /// <summary>The select delivery command can execute.</summary>
        private bool m_blnSelectDeliveryCommandCanExecute = true;

        /// <summary>Gets or sets the select delivery command.</summary>
        /// <value>The select delivery command.</value>
        public Command SelectDeliveryCommand { get; private set; }

        /// <summary>Selects the delivery.</summary>
        private async void SelectDelivery()
        {
            // SelectDelivery loads the delivery tapped in the deliveries popup.
            try
            {
                m_blnSelectDeliveryCommandCanExecute = false;
                SelectDeliveryCommand.ChangeCanExecute();

                await ScreenLoading("Loading...");

                // ItemDelivery is the row tapped in the list; with no row tapped the command does
                // nothing and the popup stays open.
                if (ItemDelivery != null)
                {
                    // The setter fills the delivery form first, then Populate loads that
                    // delivery's orders and lines, and the popup closes only after both have run.
                    SelectedDelivery = ItemDelivery;

                    await Populate(SelectedDelivery.DeliveryID);

                    PopupClose();
                }
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "An error has occured!");
            }
            finally
            {
                ScreenFinished();

                m_blnSelectDeliveryCommandCanExecute = true;
                SelectDeliveryCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region NonTraceableQty
        /// <summary>
        /// Gets or sets the non traceable qty.
        /// </summary>
        /// <value>
        /// The non traceable qty.
        /// </value>
        public string NonTraceableQty
        {
            get { return m_strNonTraceableQty; }
            set
            {
                m_strNonTraceableQty = value;
                RaisePropertyChanged("NonTraceableQty");
            }
        }
        #endregion

        #region SelectTransportCompany
        /// <summary>
        /// Gets or sets the select transport company.
        /// </summary>
        /// <value>
        /// The select transport company.
        /// </value>
        public bool SelectTransportCompany
        {
            get { return m_blnSelectTransportCompany; }
            set
            {
                m_blnSelectTransportCompany = value;
                RaisePropertyChanged("SelectTransportCompany");
            }
        }
        #endregion

        #region AllowUpdate
        /// <summary>
        /// Gets or sets a value indicating whether [allow update].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [allow update]; otherwise, <c>false</c>.
        /// </value>
        public bool AllowUpdate
        {
            get { return m_blnAllowUpdate; }
            set 
            {
                m_blnAllowUpdate = value;
                RaisePropertyChanged("AllowUpdate");
            }
        }
        #endregion

        #region SerialNoLabel
        /// <summary>
        /// Gets or sets the serial no label.
        /// </summary>
        /// <value>
        /// The serial no label.
        /// </value>
        public string SerialNoLabel
        {
            get { return m_strSerialNoLabel; }
            set
            {
                m_strSerialNoLabel = value;
                RaisePropertyChanged("SerialNoLabel");
            }
        }
        #endregion

        #region ReProcessSerialNo
        /// <summary>
        /// Gets or sets the re process serial no.
        /// </summary>
        /// <value>
        /// The re process serial no.
        /// </value>
        public string ReProcessSerialNo
        {
            get { return m_strReProcessSerialNo; }
            set
            {
                m_strReProcessSerialNo = value;
                RaisePropertyChanged("ReProcessSerialNo");
            }
        }
        #endregion

        #region SerialNo
        /// <summary>
        /// Gets or sets the serial no.
        /// </summary>
        /// <value>
        /// The serial no.
        /// </value>
        public string SerialNo
        {
            get { return m_strSerialNo; }
            set
            {
                m_strSerialNo = value;
                RaisePropertyChanged("SerialNo");
            }
        }
        #endregion

        #region IsPallet
        /// <summary>
        /// Gets or sets a value indicating whether this instance is pallet.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is pallet; otherwise, <c>false</c>.
        /// </value>
        public bool IsPallet
        {
            get { return m_blnIsPallet; }
            set
            {
                // The setter acts only on a real change and keeps PopupTitle and SerialNoLabel in
                // step; for example setting true gives "Enter Pallet No" and "Pallet No:", and it
                // changes PopupTitle even while another popup is showing.
                if (m_blnIsPallet != value)
                {
                    m_blnIsPallet = value;

                    if (m_blnIsPallet == true)
                    {
                        PopupTitle = "Enter Pallet No";
                        SerialNoLabel = "Pallet No:";
                    }
                    else
                    {
                        PopupTitle = "Enter Serial No";
                        SerialNoLabel = "Serial No:";
                    }

                    RaisePropertyChanged("IsPallet");
                }
            }
        }
        #endregion

        #region IsPopupDeliveries
        /// <summary>
        /// Gets or sets a value indicating whether this instance is popup deliveries.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is popup deliveries; otherwise, <c>false</c>.
        /// </value>
        public bool IsPopupDeliveries
        {
            get { return m_blnIsPopupDeliveries; }
            set
            {
                m_blnIsPopupDeliveries = value;
                RaisePropertyChanged("IsPopupDeliveries");
            }
        }
        #endregion

        #region IsPopupInfo
        /// <summary>
        /// Gets or sets a value indicating whether this instance is popup information.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is popup information; otherwise, <c>false</c>.
        /// </value>
        public bool IsPopupInfo
        {
            get { return m_blnIsPopupInfo; }
            set
            {
                m_blnIsPopupInfo = value;
                RaisePropertyChanged("IsPopupInfo");
            }
        }
        #endregion

        #region IsPopupSerial
        /// <summary>
        /// Gets or sets a value indicating whether this instance is popup serial.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is popup serial; otherwise, <c>false</c>.
        /// </value>
        public bool IsPopupSerial
        {
            get { return m_blnIsPopupSerial; }
            set
            {
                m_blnIsPopupSerial = value;
                RaisePropertyChanged("IsPopupSerial");
            }
        }
        #endregion

        #region IsPopupNonTraceable
        /// <summary>
        /// Gets or sets a value indicating whether this instance is popup non traceable.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is popup non traceable; otherwise, <c>false</c>.
        /// </value>
        public bool IsPopupNonTraceable
        {
            get { return m_blnIsPopupNonTraceable; }
            set
            {
                m_blnIsPopupNonTraceable = value;
                RaisePropertyChanged("IsPopupNonTraceable");
            }
        }
        #endregion

        #region IsPopup
        /// <summary>
        /// Gets or sets a value indicating whether this instance is popup.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is popup; otherwise, <c>false</c>.
        /// </value>
        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }
        #endregion

        #region PopupTitle
        /// <summary>
        /// Gets or sets the popup title.
        /// </summary>
        /// <value>
        /// The popup title.
        /// </value>
        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged("PopupTitle");
            }
        }
        #endregion

        #region IsFullScreen
        /// <summary>
        /// Gets or sets a value indicating whether this instance is full screen.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is full screen; otherwise, <c>false</c>.
        /// </value>
        public bool IsFullScreen
        {
            get { return m_blnIsFullScreen; }
            set
            {
                m_blnIsFullScreen = value;
                RaisePropertyChanged("IsFullScreen");
            }
        }
        #endregion

        #region PopupHeight
        /// <summary>
        /// Gets or sets the height of the popup.
        /// </summary>
        /// <value>
        /// The height of the popup.
        /// </value>
        public int PopupHeight
        {
            get { return m_intPopupHeight; }
            set 
            {
                m_intPopupHeight = value;
                RaisePropertyChanged("PopupHeight");
            }
        }
        #endregion

        #region OrderSerialList
        /// <summary>
        /// Gets or sets the order serial list.
        /// </summary>
        /// <value>
        /// The order serial list.
        /// </value>
        public ObservableRangeCollection<OrderSerials> OrderSerialList
        {
            get { return m_lstOrderSerials; }
            set
            {
                m_lstOrderSerials = value;
                RaisePropertyChanged("OrderSerialList");
            }
        }
        #endregion

        #region SelectedOrderSerial
        /// <summary>
        /// Gets or sets the selected order serial.
        /// </summary>
        /// <value>
        /// The selected order serial.
        /// </value>
        public OrderSerials SelectedOrderSerial 
        {
            get { return m_osSelectedOrderSerial; }
            set
            {
                // Selecting an order rebuilds the visible line list from the full
                // m_lstDeliveryValidated, so Append, Clear and the non-traceable lookup always
                // work on the lines of this order.
                m_osSelectedOrderSerial = value;

                try
                {
                    if (m_osSelectedOrderSerial != null)
                    {
                        // Only lines of this order with a picked quantity above zero are shown,
                        // most validated first; lines A=3, B=0 and C=5 validated show as C, A, B.
                        DeliveryValidatedList = new ObservableRangeCollection<DeliveryValidated>(m_lstDeliveryValidated.Where(d => d.OrderID == m_osSelectedOrderSerial.OrderID && d.PickedQty > 0).OrderByDescending(d => d.ValidatedQty));
                    }
                    else
                    {
                        // With no order selected the view gets an empty list instead of the
                        // previous order's lines.
                        DeliveryValidatedList = new ObservableRangeCollection<DeliveryValidated>();
                    }
                }
                catch (Exception)
                {

                }

                // The change is raised after the line list is rebuilt, so anything reacting to
                // SelectedOrderSerial already sees the matching lines.
                RaisePropertyChanged("SelectedOrderSerial");
            }
        }
        #endregion

        #region SelectedDeliveryValidated
        /// <summary>
        /// Gets or sets the selected delivery validated.
        /// </summary>
        /// <value>
        /// The selected delivery validated.
        /// </value>
        public DeliveryValidated SelectedDeliveryValidated
        {
            get { return m_dvSelectedDeliveryValidated; }
            set
            {
                m_dvSelectedDeliveryValidated = value;
                RaisePropertyChanged("SelectedDeliveryValidated");
            }
        }
        #endregion

        #region DeliveryValidatedList
        /// <summary>
        /// Gets or sets the delivery validated list.
        /// </summary>
        /// <value>
        /// The delivery validated list.
        /// </value>
        public ObservableRangeCollection<DeliveryValidated> DeliveryValidatedList
        {
            get { return m_lstDeliveryValidatedList; }
            set
            {
                m_lstDeliveryValidatedList = value;
                RaisePropertyChanged("DeliveryValidatedList");
            }
        }
        #endregion

        #region SelectedDelivery
        /// <summary>
        /// Gets or sets the selected delivery.
        /// </summary>
        /// <value>
        /// The selected delivery.
        /// </value>
        public SMSDelivery SelectedDelivery
        {
            get { return m_dSelectedDelivery; }
            set
            {
                m_dSelectedDelivery = value;

                try
                {
                    if (m_dSelectedDelivery != null)
                    {
                        // The vehicle is matched by ID in Vehicles; when no vehicle matches,
                        // SelectedVehicle becomes null and Update refuses until one is chosen.
                        SelectedVehicle = Vehicles.FirstOrDefault(v => v.VehicleID == m_dSelectedDelivery.VehicleID);

                        // For example delivery 57 on plate ABC123 shows as "57 (ABC123)".
                        VehicleLabel = m_dSelectedDelivery.DeliveryID.ToString() + " (" + m_dSelectedDelivery.Vehicle + ")";

                        SelectedLocation = m_dSelectedDelivery.DeliveryLocation;

                        // In list mode the stored name is matched without regard to case against
                        // TransportCompanies, so the picker selects its own string; a name not in
                        // the list leaves TransportCompany null. In free-text mode the stored
                        // value is copied unchanged.
                        if (SelectTransportCompany == true)
                        {
                            TransportCompany = TransportCompanies.FirstOrDefault(i => i.Equals(m_dSelectedDelivery.DeliveryTransportCompany, StringComparison.OrdinalIgnoreCase));
                        }
                        else
                        {
                            TransportCompany = m_dSelectedDelivery.DeliveryTransportCompany;
                        }

                        Comments = m_dSelectedDelivery.DeliveryNote;
                        // The decimal temperature becomes text for the form; Update converts it
                        // back with Converters.ConvertToDecimal.
                        DeliveryTemp = m_dSelectedDelivery.DeliveryTemp.ToString();
                        TrailerHygieneSatisfactory = m_dSelectedDelivery.DeliveryTrailerHygieneSatisfactory;
                        // AllowUpdate is true only while a delivery is selected, and the null
                        // branch below sets it back to false.
                        AllowUpdate = true;
                    }
                    else
                    {
                        // Clearing the delivery, as CheckForValidated does when the last order is
                        // done, blanks the form but leaves SelectedVehicle as it was.
                        VehicleLabel = String.Empty;
                        SelectedLocation = String.Empty;
                        TransportCompany = String.Empty;
                        Comments = String.Empty;
                        DeliveryTemp = String.Empty;
                        TrailerHygieneSatisfactory = false;
                        AllowUpdate = false;
                    }
                }
                catch (Exception)
                {

                }

                RaisePropertyChanged("SelectedDelivery");
            }
        }
        #endregion

        #region ItemDelivery
        /// <summary>
        /// Gets or sets the item delivery.
        /// </summary>
        /// <value>
        /// The item delivery.
        /// </value>
        public SMSDelivery ItemDelivery
        {
            get { return m_dItemDelivery; }
            set
            {
                m_dItemDelivery = value;
                RaisePropertyChanged("ItemDelivery");
            }
        }
        #endregion

        #region SelectedDate
        /// <summary>
        /// Gets or sets the selected date.
        /// </summary>
        /// <value>
        /// The selected date.
        /// </value>
        public DateTime SelectedDate
        {
            get { return m_dtSelectedDate; }
            set
            {
                m_dtSelectedDate = value;
                RaisePropertyChanged("SelectedDate");
            }
        }
        #endregion

        #region Deliveries
        /// <summary>
        /// Gets or sets the deliveries.
        /// </summary>
        /// <value>
        /// The deliveries.
        /// </value>
        public List<SMSDelivery> Deliveries
        {
            get { return m_lstDeliveries; }
            set
            {
                m_lstDeliveries = value;
                RaisePropertyChanged("Deliveries");
            }
        }
        #endregion

        #region VehicleLabel
        /// <summary>
        /// Gets or sets the vehicle label.
        /// </summary>
        /// <value>
        /// The vehicle label.
        /// </value>
        public string VehicleLabel
        {
            get { return m_strVehicleLabel; }
            set
            {
                m_strVehicleLabel = value;
                RaisePropertyChanged("VehicleLabel");
            }
        }
        #endregion

        #region Vehicles
        /// <summary>
        /// Gets or sets the vehicles.
        /// </summary>
        /// <value>
        /// The vehicles.
        /// </value>
        public List<Vehicle> Vehicles
        {
            get { return m_lstVehicles; }
            set 
            {
                m_lstVehicles = value;
                RaisePropertyChanged("Vehicles");
            }
        }
        #endregion

        #region SelectedVehicle
        /// <summary>
        /// Gets or sets the selected vehicle.
        /// </summary>
        /// <value>
        /// The selected vehicle.
        /// </value>
        public Vehicle SelectedVehicle
        {
            get { return m_vSelectedVehicle; }
            set
            {
                m_vSelectedVehicle = value;
                RaisePropertyChanged("SelectedVehicle");
            }
        }
        #endregion

        #region SelectedLocation
        /// <summary>
        /// Gets or sets the selected location.
        /// </summary>
        /// <value>
        /// The selected location.
        /// </value>
        public string SelectedLocation
        {
            get { return m_strLocation; }
            set
            {
                m_strLocation = value;
                RaisePropertyChanged("SelectedLocation");
            }
        }
        #endregion

        #region TransportCompany
        /// <summary>
        /// Gets or sets the transport company.
        /// </summary>
        /// <value>
        /// The transport company.
        /// </value>
        public string TransportCompany
        {
            get { return m_strTransportCompany; }
            set
            {
                m_strTransportCompany = value;
                RaisePropertyChanged("TransportCompany");
            }
        }
        #endregion

        #region TransportCompanies
        /// <summary>
        /// Gets or sets the transport companies.
        /// </summary>
        /// <value>
        /// The transport companies.
        /// </value>
        public ObservableCollection<string> TransportCompanies
        {
            get { return m_lstTransportCompanies; }
            set
            {
                m_lstTransportCompanies = value;
                RaisePropertyChanged("TransportCompanies");
            }
        }
        #endregion

        #region DeliveryTemp
        /// <summary>
        /// Gets or sets the delivery temp.
        /// </summary>
        /// <value>
        /// The delivery temp.
        /// </value>
        public string DeliveryTemp
        {
            get { return m_strDeliveryTemp; }
            set
            {
                m_strDeliveryTemp = value;
                RaisePropertyChanged("DeliveryTemp");
            }
        }
        #endregion

        #region TrailerHygieneSatisfactory
        /// <summary>
        /// Gets or sets a value indicating whether [trailer hygiene satisfactory].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [trailer hygiene satisfactory]; otherwise, <c>false</c>.
        /// </value>
        public bool TrailerHygieneSatisfactory
        {
            get { return m_blnTrailerHygieneSatisfactory; }
            set
            {
                m_blnTrailerHygieneSatisfactory = value;
                RaisePropertyChanged("TrailerHygieneSatisfactory");
            }
        }
        #endregion

        #region Comments
        /// <summary>
        /// Gets or sets the comments.
        /// </summary>
        /// <value>
        /// The comments.
        /// </value>
        public string Comments
        {
            get { return m_strComments; }
            set
            {
                m_strComments = value;
                RaisePropertyChanged("Comments");
            }
        }
        #endregion
        #endregion
        #region Constructors

        /// <summary>Initializes a new instance of the <see cref="OrderDeliveryValidatePageModel" /> class.</summary>
        public OrderDeliveryValidatePageModel()
        {
            // Each command runs its method and reads a can-execute flag; the methods clear their
            // flag and call ChangeCanExecute while working, so bound buttons are disabled until
            // the work ends.
            UpdateCommand = new Command(Update, () => { return m_blnUpdateCommandCanExecute; });
            SerialCommand = new Command(Serial, () => { return m_blnSerialCommandCanExecute; });
            ClearCommand = new Command(Clear, () => { return m_blnClearCommandCanExecute; });
            ManualCommand = new Command(Manual, () => { return m_blnManualCommandCanExecute; });
            NewCommand = new Command(New, () => { return m_blnNewCommandCanExecute; });
            OpenCommand = new Command(Open, () => { return m_blnOpenCommandCanExecute; });
            SelectDeliveryCommand = new Command(SelectDelivery, () => { return m_blnSelectDeliveryCommandCanExecute; });
            // NonTraceableCommand is bound in the same way to NonTraceable, which is declared near
            // the end of the class.
            NonTraceableCommand = new Command(NonTraceable, () => { return m_blnNonTraceableCommandCanExecute; });
        }

        #endregion
        #region Override Methods

        /// <summary>Views the is appearing.</summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Showing the page re-enables scanning; BarcodeScanned drops every scan while
            // m_blnScannerBusy is true.
            m_blnViewHidden = false;
            m_blnScannerBusy = false;
        }

        /// <summary>Views the is disappearing.</summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // While another page, such as the barcode association page pushed from ProcessBarcode,
            // is on top, scans are ignored; BarcodeScanned also leaves the scanner busy if a scan
            // finishes while the page is hidden.
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }

        /// <inheritdoc />
        /// <summary>
        /// Inits the specified initialise data.
        /// </summary>
        /// <param name="initData">The initialise data.</param>
        public override async void Init(object initData)
        {                      
            // The overlay is shown before base.Init and is removed in the finally block once
            // vehicles, config, columns and any initial delivery are loaded.
            await ScreenLoading("Loading...");

            base.Init(initData);

            try
            {
                // Vehicles come from the local App.Database, and the first one is preselected so
                // Update has a vehicle by default.
                Vehicles = await App.Database.GetVehicles();

                if (Vehicles.Count > 0)
                {
                    SelectedVehicle = Vehicles[0];
                }
                
                // Config must be read before the block below because SelectTransportCompany
                // decides whether the transport company list is loaded.
                await SetConfigAsync();

                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnectionSMS.OpenAsync();

                    try
                    {
                        // The operator's employee ID is resolved once here and stored on every
                        // delivery that Update inserts.
                        m_intEmployeeID = DBSQLEmployee.GetEmployeeID(scConnectionSMS, AppSettings.Instance.Operator);

                        // Each missing Delivery column is added as nullable, so the location,
                        // transport company, temperature and hygiene parameters used by Update and
                        // Insert have columns to write to.
                        if (DBSQLGeneral.CheckColumnExists(scConnectionSMS, "Delivery", "fldDeliveryLocation") == false)
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "Delivery", "fldDeliveryLocation", "VARCHAR(300)", "NULL");
                        }

                        if (DBSQLGeneral.CheckColumnExists(scConnectionSMS, "Delivery", "fldDeliveryTransportCompany") == false)
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "Delivery", "fldDeliveryTransportCompany", "VARCHAR(300)", "NULL");
                        }

                        if (DBSQLGeneral.CheckColumnExists(scConnectionSMS, "Delivery", "fldDeliveryTemp") == false)
                        {
                            // DECIMAL(10,4) holds four decimal places; the transaction column
                            // added below is NUMERIC(18,2), so a temperature such as 3.125 is kept
                            // in full on the delivery.
                            DBSQLGeneral.AddColumn(scConnectionSMS, "Delivery", "fldDeliveryTemp", "DECIMAL(10,4)", "NULL");
                        }

                        if (DBSQLGeneral.CheckColumnExists(scConnectionSMS, "Delivery", "fldDeliveryTrailerHygieneSatisfactory") == false)
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "Delivery", "fldDeliveryTrailerHygieneSatisfactory", "BIT", "NULL");
                        }

                        if (SelectTransportCompany == true)
                        {
                            // The list is loaded only in select mode; in free-text mode
                            // TransportCompanies stays empty.
                            TransportCompanies = new ObservableCollection<string>(DBSQLFreightCompany.GetFreightCompanies(scConnectionSMS, true));
                        }
                    }
                    finally
                    {
                        scConnectionSMS.Close();
                    }
                }


                // The second connection targets the SQLConnectionString database, whose
                // TRANSACTION table receives the validation stamp written by Append, Clear and the
                // pallet bulk update.
                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnectionSMS.OpenAsync();

                    try
                    {
                        if (DBSQLGeneral.CheckColumnExists(scConnectionSMS, "TRANSACTION", "fldTransactionDeliveryValidatedDate") == false)
                        {
                            // TRANSACTION is a reserved word in T-SQL, so the name is bracketed
                            // where it goes into the ALTER statement, while the existence check
                            // receives it bare.
                            DBSQLGeneral.AddColumn(scConnectionSMS, "[TRANSACTION]", "fldTransactionDeliveryValidatedDate", "DATETIME", "NULL");
                        }

                        if (DBSQLGeneral.CheckColumnExists(scConnectionSMS, "TRANSACTION", "fldTransactionDeliveryValidatedOrderID") == false)
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "[TRANSACTION]", "fldTransactionDeliveryValidatedOrderID", "INT", "NULL");
                        }

                        if (DBSQLGeneral.CheckColumnExists(scConnectionSMS, "TRANSACTION", "fldTransactionDeliveryValidatedDeliveryID") == false)
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "[TRANSACTION]", "fldTransactionDeliveryValidatedDeliveryID", "INT", "NULL");
                        }

                        if (DBSQLGeneral.CheckColumnExists(scConnectionSMS, "TRANSACTION", "fldTransactionDeliveryTemp") == false)
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "[TRANSACTION]", "fldTransactionDeliveryTemp", "NUMERIC(18,2)", "NULL");
                        }
                    }
                    finally
                    {
                        scConnectionSMS.Close();
                    }
                }

                // The buffer's column names and types must match the TRANSACTION columns, because
                // ProcessPallet fills it through the DataTable Append and bulk-updates the table
                // keyed on fldTransactionID.
                m_dtTransactions = new DataTable();
                m_dtTransactions.Columns.Add("fldTransactionID", typeof(long));
                m_dtTransactions.Columns.Add("fldTransactionDeliveryValidatedDate", typeof(DateTime));
                m_dtTransactions.Columns.Add("fldTransactionDeliveryValidatedOrderID", typeof(int));
                m_dtTransactions.Columns.Add("fldTransactionDeliveryValidatedDeliveryID", typeof(int));
                m_dtTransactions.Columns.Add("fldTransactionDeliveryTemp", typeof(decimal));

                // The delivery chosen on the Order Delivery Validation page
                if (initData is SMSDelivery dInitDelivery)
                {
                    // A delivery passed in is selected and loaded at once; without one the page
                    // starts empty and waits for New, Open or a scan.
                    SelectedDelivery = dInitDelivery;
                    await Populate(dInitDelivery.DeliveryID);
                }
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region BarcodeScanned

        /// <summary>Barcodes the scanned.</summary>
        /// <param name="strBarcode">The barcode.</param>
        /// <param name="strSymbologyName">Name of the symbology.</param>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // Only one scan is handled at a time; scans arriving while one is still running or
            // while the page is hidden are dropped, not queued.
            if (m_blnScannerBusy == false)
            {
                m_blnScannerBusy = true;

                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    // The flag is reset even if processing throws, unless the page was hidden
                    // meanwhile. Without this, the scanner would stay locked for the life of the page.
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }
        #endregion

        #region ProcessBarcode
        /// <summary>Processes the barcode.</summary>
        /// <param name="strBarcode">The barcode.</param>
        /// <param name="strSymbolName">Name of the symbol.</param>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            // A ProductNotFoundException raised anywhere in this try block goes to its own handler
            // below; every other failure goes to ManageExceptions, and the overlay is always
            // removed.
            try
            {
                string strReturnValue = String.Empty;

                await ScreenLoading("Please wait");

                strReturnValue = String.Empty;

                // The parsed barcode is kept in m_pbeBarcode so ReProcess can replay the same scan
                // through FullBarcode after a delivery is created.
                m_pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);

                if (m_pbeBarcode == null)
                {
                    throw new AlertException("Invalid Barcode. Please download data if needed.");
                }

                // The scan is marked as the last input source, so ReProcess replays it rather than
                // the typed serial.
                m_blnIsScanning = true;

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        // Three routes follow: a pallet goes to ProcessPallet, a traceable carton
                        // to ProcessCarton, and a non-traceable product to the quantity popup.
                        if (m_pbeBarcode.IsPallet == false)
                        {
                            if (m_pbeBarcode.ProductTraceble == true)
                            {
                                // Traceable cartons are validated by their transaction serial, so
                                // a traceable barcode without a serial number cannot be matched
                                // and is rejected.
                                if (m_pbeBarcode.HasSerialNo == false)
                                {
                                    throw new AlertException("Invalid Barcode. Please scan a barcode with a valid serial no.");
                                }
                                else
                                {
                                    strReturnValue = await ProcessCarton(scConnection, m_pbeBarcode);

                                    if (strReturnValue != string.Empty)
                                    {
                                        throw new AlertException(strReturnValue);
                                    }

                                    // After a successful carton, CheckForValidated removes the
                                    // order if its picked and validated totals now match, and
                                    // moves on to the next order or ends the delivery.
                                    EmitSuccess();
                                    await CheckForValidated();
                                }
                            }
                            else
                            {
                                // Non-traceable products are matched by product code within the
                                // current order, so an order must already be selected.
                                if (SelectedOrderSerial == null)
                                {
                                    throw new AlertException("Order not selected!");
                                }

                                // The search uses the visible lines, which excludes lines whose
                                // picked quantity is zero.
                                SelectedDeliveryValidated = DeliveryValidatedList.FirstOrDefault(i => i.ProductCode == m_pbeBarcode.ProductCode && i.OrderID == SelectedOrderSerial.OrderID);

                                if (SelectedDeliveryValidated == null)
                                {
                                    throw new AlertException(string.Format("Product Code ({0}) not found in order ({1})!", m_pbeBarcode.ProductCode, SelectedOrderSerial.OrderID));
                                }

                                // The quantity field defaults to the line's picked quantity when
                                // ValidationNonTraceableOrderedQty is on, otherwise to the
                                // quantity held in the parsed barcode.
                                if (AppSettings.Instance.ValidationNonTraceableOrderedQty == true)
                                {
                                    NonTraceableQty = SelectedDeliveryValidated.PickedQty.ToString();
                                }
                                else
                                {
                                    NonTraceableQty = m_pbeBarcode.ProductQty.ToString();
                                }

                                // Nothing is validated yet; the quantity is confirmed in the
                                // popup, which runs NonTraceableCommand.
                                PopupOpen(3, SelectedDeliveryValidated.ProductCode);
                            }
                        }
                        else
                        {
                            // Pallet scans use the barcode overload, which collects one message
                            // per rejected carton and lets this method run CheckForValidated
                            // itself.
                            strReturnValue = await ProcessPallet(scConnection, m_pbeBarcode);

                            if (strReturnValue != string.Empty)
                            {
                                throw new AlertException(strReturnValue);
                            }

                            EmitSuccess();
                            await CheckForValidated();
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (ProductNotFoundException pnfException)
            {
                // Master operators, or every operator when AllowAllUsersToAssociate is on, may
                // confirm the exception's message and go on to associate the unknown barcode; all
                // others only get an error naming the barcode.
                if (AppSettings.Instance.Operator.OperatorMaster == true || AppSettings.Instance.AllowAllUsersToAssociate == true)
                {
                    if (await Alert("Alert", pnfException.Message, "Yes", "No") == true)
                    {
                        await ScreenLoading("Loading...");

                        // The raw barcode and its symbology are passed on, so the association page
                        // receives the scan exactly as it was read.
                        FullBarcode fbFullBarcode = new FullBarcode { Barcode = strBarcode, SymbolName = strSymbolName };
                        // Pushing the page raises ViewIsDisappearing here, so scans stay blocked
                        // until this page shows again.
                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(fbFullBarcode, false, true);
                    }
                }
                else
                {
                    await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                }
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region ProcessCarton
        /// <summary>Processes the carton.</summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="pbeBarcode">The barcode.</param>
        private async Task<string> ProcessCarton(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode)
        {
            // The transaction row is located from the parsed barcode; problems are returned as
            // text for the caller to throw, and an empty string means nothing is to be reported.
            DataRow drTransaction = await DBSQLTransaction.FindTransactionReadAsync(scConnection, pbeBarcode);

            if (drTransaction == null)
            {
                return ("Serial No (" + pbeBarcode.ProductExternalSerialNo + ") cannot be found, Please scan another carton!");
            }

            // A carton counts 1 unless its product is pieces-dependent, in which case it counts
            // the row's piece count, with 1 as the GetInt fallback; a 24-piece carton of such a
            // product adds 24 to the line and order totals.
            bool blnPiecesDependant = App.Database.GetProductPiecesDependant(pbeBarcode.ProductCode);
            int intPieces = drTransaction.GetInt("fldTransactionPieces", 1);
            int intQty = 1;

            if (blnPiecesDependant == true)
            {
                intQty = intPieces;
            }

            DateTime? dtValidatedDateTime = null;

            // A non-null validated date means the carton was validated before, and that date is
            // included in the message.
            if (drTransaction.IsNull("fldTransactionDeliveryValidatedDate") == false)
            {
                dtValidatedDateTime = Convert.ToDateTime(drTransaction["fldTransactionDeliveryValidatedDate"]);            
            }

            if (dtValidatedDateTime != null)
            {
                return ("Serial No (" + pbeBarcode.ProductExternalSerialNo + ") has already been validated on (" + dtValidatedDateTime.Value.ToString("dd/MM/yyyy hh:mm:ss") + ")!");
            }

            // Only sold cartons may be validated; the sold flag is read as text and converted to a
            // boolean.
            if (Converters.ConvertToBoolean(drTransaction["fldTransactionSold"].ToString()) == false)
            {
                return ("Serial No (" + pbeBarcode.ProductExternalSerialNo + ") is unsold, Please scan a sold carton!");
            }

            // The row's transaction ID is the serial used by Find, kept in the line's SerialNos
            // and written back by Append.
            long lngSerialNo = Converters.ConvertToLong(drTransaction["fldTransactionID"].ToString());

            // Passing -1 as the pallet ID means only the orders' serial lists are meant to match.
            OrderSerials osFound = Find(lngSerialNo, -1);

            if (osFound == null)
            {
                // An unknown serial goes to FindDelivery, which may append its order to the open
                // delivery and reload, switch to the delivery holding that order, or open the
                // create form.
                string strFindResult = await FindDelivery(lngSerialNo.ToString());

                // "Delivery Not Found" (create form opened) and "Cancel" end quietly; any other
                // result, including a skip or error message, falls through to a second Find, and
                // if the serial still is not loaded the not-found message is returned.
                if ((strFindResult == "Delivery Not Found") || (strFindResult == "Cancel"))
                {
                    return (String.Empty);
                }
        
                osFound = Find(lngSerialNo, -1);
            
                if (osFound != null)
                {
                    // Selecting the order rebuilds the visible lines, which Append searches next.
                    SelectedOrderSerial = osFound;
                }
                else
                {
                    return ("Serial No (" + lngSerialNo.ToString() + ") not found in order!");
                }
            }
            else
            {
                SelectedOrderSerial = osFound;
            }

            // With prompting on, the user enters the temperature stored with the carton; without a
            // value the carton is left as it was and the method still returns an empty string.
            bool blnApply = await PromptTemp();

            if (blnApply == true)
            {
                // Append uses SelectedDelivery, which is set here either because it was already
                // open or because FindDelivery selected or populated it.
                await Append(scConnection, lngSerialNo, SelectedOrderSerial.OrderID, SelectedDelivery.DeliveryID, pbeBarcode.ProductCode, intQty);
            }

            return (String.Empty);
        }
        #endregion

        #region ProcessNonTraceable
        /// <summary>
        /// Processes the non traceable.
        /// </summary>
        /// <param name="scConnection">The connection.</param>
        /// <param name="dvValidated">The validated.</param>
        /// <param name="intQty">The int qty.</param>
        private async Task<string> ProcessNonTraceable(SqlConnection scConnection, DeliveryValidated dvValidated, int intQty)
        {
            // The product, delivery and order are read once, before any prompt, and reused for the
            // message text and every Append below.
            string strProductCode = dvValidated.ProductCode;
            int intDeliveryID = SelectedDelivery.DeliveryID;
            int intOrderID = SelectedOrderSerial.OrderID;

            // The temperature prompt comes first; if it yields no value, nothing is validated and
            // an empty string is returned.
            bool blnApply = await PromptTemp();

            if (blnApply == true)
            {
                // Up to intQty unvalidated transactions of this product on this order are fetched;
                // each is then validated on its own.
                List<long> lstSerials = await dvValidated.FindUnValidatedTransactions(scConnection, intQty, intOrderID);

                // No remaining stock is an error thrown to NonTraceable's handler, which also
                // closes the popup.
                if (lstSerials.Count < 1)
                {
                    throw new AlertException(string.Format("Product ({0}) has no stock for delivery on this order ({1})", strProductCode, intOrderID));
                }

                // When the count differs from the request, the user chooses; for example, asking
                // for 10 with 4 left shows "only has (4) left", Yes validates the 4, and No
                // returns "Cancelled", which NonTraceable ignores.
                if (lstSerials.Count != intQty)
                {
                    if (await YesNoMessage("Non Traceable (" + strProductCode + ")", string.Format("Product ({0}) only has ({1}) left to validate in order ({2}), Do you wish to validate?", strProductCode, lstSerials.Count, intOrderID)) == false)
                    {
                        return "Cancelled";
                    }
                }

                foreach (long lngSerialNo in lstSerials)
                {
                    // Each transaction is written separately with quantity 1, so every row adds
                    // exactly 1 to the line and order totals whatever its piece count.
                    await Append(scConnection, lngSerialNo, intOrderID, intDeliveryID, dvValidated.ProductCode, 1);
                }
            }

            return string.Empty;
        }
        #endregion

        #region ProcessCarton
        /// <summary>Processes the carton.</summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="lngSerialNo">The LNG serial no.</param>
        private async Task<string> ProcessCarton(SqlConnection scConnection, long lngSerialNo)
        {
            // The typed-serial variant finds the row by transaction ID and reads the product code
            // from the row, because no barcode was parsed.
            DataRow drTransaction = await DBSQLTransaction.GetTransactionDataRowAsync(scConnection, lngSerialNo);

            if (drTransaction == null)
            {
                return ("Serial No (" + lngSerialNo.ToString() + ") cannot be found, Please scan another carton!");
            }

            string strProductCode = drTransaction["fldProductCode"].ToString();

            // Quantity follows the same rule as the scanned variant: 1, or the piece count for
            // pieces-dependent products.
            bool blnPiecesDependant = App.Database.GetProductPiecesDependant(strProductCode);
            int intPieces = drTransaction.GetInt("fldTransactionPieces", 1);
            int intQty = 1;

            if (blnPiecesDependant == true)
            {
                intQty = intPieces;
            }

            DateTime? dtValidatedDateTime = null;

            if (drTransaction.IsNull("fldTransactionDeliveryValidatedDate") == false)
            {
                dtValidatedDateTime = Convert.ToDateTime(drTransaction["fldTransactionDeliveryValidatedDate"]);
            }

            if (dtValidatedDateTime != null)
            {
                return ("Serial No (" + lngSerialNo.ToString() + ") has already been validated on (" + dtValidatedDateTime.Value.ToString("dd/MM/yyyy hh:mm:ss") + ")!");
            }

            if (Converters.ConvertToBoolean(drTransaction["fldTransactionSold"].ToString()) == false)
            {
                return ("Serial No (" + lngSerialNo.ToString() + ") is unsold, Please scan a sold carton!");
            }

            // The redirection through FindDelivery and the second Find work as in the scanned
            // variant.
            OrderSerials osFound = Find(lngSerialNo, -1);

            if (osFound == null)
            {
                string strFindResult = await FindDelivery(lngSerialNo.ToString());

                if ((strFindResult == "Delivery Not Found") || (strFindResult == "Cancel"))
                {
                    return (String.Empty);
                }

                osFound = Find(lngSerialNo, -1);

                if (osFound != null)
                {
                    SelectedOrderSerial = osFound;
                }
                else
                {
                    return ("Serial No (" + lngSerialNo.ToString() + ") not found in order!");
                }
            }
            else
            {
                SelectedOrderSerial = osFound;
            }

            bool blnApply = await PromptTemp();

            if (blnApply == true)
            {
                // This variant runs CheckForValidated itself, because Serial does not call it
                // after processing.
                await Append(scConnection, lngSerialNo, SelectedOrderSerial.OrderID, SelectedDelivery.DeliveryID, strProductCode, intQty);

                // A false result means the order is still open, so the single serial is confirmed
                // with its own alert; a completed order already got the CheckForValidated alert.
                if (await CheckForValidated() == false)
                {
                    await Alert("Validated", "Serial No (" + lngSerialNo.ToString() + ") Validated!", "Ok");
                }
            }

            return (String.Empty);
        }
        #endregion

        #region ProcessPallet

        /// <summary>Processes the pallet.</summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="pbeBarcode">The barcode.</param>
        private async Task<string> ProcessPallet(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode)
        {
            string strErrors = String.Empty;

            // The barcode carries the pallet ID, which Find also checks against each order's
            // pallet list.
            long lngPalletID = pbeBarcode.PalletNo;

            // An unknown pallet or one with no cartons is thrown as an AlertException rather than
            // returned, so no carton messages are collected for it.
            Pallet drPallet = await DBSQLPallet.GetPalletAsync(scConnection, lngPalletID);

            if (drPallet == null)
            {
                throw new AlertException("Pallet No (" + pbeBarcode.PalletNo.ToString() + ") cannot be found, Please scan another pallet!");
            }

            DataTable dtPalletDetails = await DBSQLPalletDetail.GetCartonsByPalletIDAsync(scConnection, pbeBarcode.PalletNo);

            if (dtPalletDetails.Rows.Count < 1)
            {
                throw new AlertException("Pallet No (" + pbeBarcode.PalletNo.ToString() + ") has no valid cartons, Please scan another pallet!");
            }

            // One temperature prompt covers every carton on the pallet; without a value nothing is
            // validated and the empty error text is returned.
            bool blnApply = await PromptTemp();

            if (blnApply == true)
            {
                // The shared buffer is cleared first so rows from an earlier pallet are not
                // written again.
                m_dtTransactions.Clear();

                // Each carton is checked in turn: already validated, unsold or not on any loaded
                // order adds one message line ending in "\n" and skips the carton, the rest are
                // buffered; with 10 cartons of which 2 were validated before, 8 rows are written
                // and 2 lines returned.
                foreach (DataRow drTransaction in dtPalletDetails.Rows)
                {
                    long lngSerialNo = Converters.ConvertToLong(drTransaction["fldTransactionID"].ToString());
                    string strProductCode = drTransaction["fldProductCode"].ToString();
                    string strProductDescription = drTransaction["fldProductDescription"].ToString();

                    bool blnPiecesDependant = App.Database.GetProductPiecesDependant(strProductCode);
                    int intPieces = drTransaction.GetInt("fldTransactionPieces", 1);
                    int intQty = 1;

                    if (blnPiecesDependant == true)
                    {
                        intQty = intPieces;
                    }

                    DateTime? dtValidatedDateTime = null;

                    if (drTransaction.IsNull("fldTransactionDeliveryValidatedDate") == false)
                    {
                        dtValidatedDateTime = Convert.ToDateTime(drTransaction["fldTransactionDeliveryValidatedDate"]);
                    }

                    if (dtValidatedDateTime != null)
                    {
                        strErrors += "Serial No (" + lngSerialNo.ToString() + ") has already been validated on (" + dtValidatedDateTime.Value.ToString("dd/MM/yyyy hh:mm:ss") + ")!\n";
                    }
                    else if (Converters.ConvertToBoolean(drTransaction["fldTransactionSold"].ToString()) == false)
                    {
                        strErrors += "Serial No (" + lngSerialNo.ToString() + ") is unsold, Please scan a sold carton!\n";
                    }
                    else
                    {
                        // Find checks this pallet ID against each order's pallet list and then the
                        // carton's serial, so an order listing the pallet claims every carton on
                        // it.
                        OrderSerials osFound = Find(lngSerialNo, lngPalletID);

                        if (osFound == null)
                        {
                            // If FindDelivery opens the create form or is cancelled, the whole
                            // pallet stops at once before the bulk update, so rows buffered so far
                            // are not written.
                            string strFindResult = await FindDelivery(lngSerialNo.ToString(), lngPalletID.ToString());

                            if ((strFindResult == "Delivery Not Found") || (strFindResult == "Cancel"))
                            {
                                return (String.Empty);
                            }

                            osFound = Find(lngSerialNo, lngPalletID);

                            if (osFound != null)
                            {
                                SelectedOrderSerial = osFound;
                            }
                            else
                            {
                                strErrors += "Serial No (" + lngSerialNo.ToString() + ") not found in order!\n";
                                continue;
                            }
                        }
                        else
                        {
                            SelectedOrderSerial = osFound;
                        }

                        // The DataTable Append raises the in-memory line and order totals at once
                        // but only buffers the database change.
                        Append(m_dtTransactions, lngSerialNo, SelectedOrderSerial.OrderID, SelectedDelivery.DeliveryID, strProductCode, intQty);
                    }
                }

                if (m_dtTransactions.Rows.Count > 0)
                {
                    // All buffered rows reach TRANSACTION in one bulk update keyed on
                    // fldTransactionID.
                    SqlBulkOperations.BulkUpdate(scConnection, "TRANSACTION", new string[] { "fldTransactionID" }, m_dtTransactions);
                }
            }

            // The returned text is empty when every carton was accepted; ProcessBarcode and Serial
            // throw any text as a single alert.
            return (strErrors);
        }

        /// <summary>Processes the pallet.</summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="lngPalletID">The pallet ID.</param>
        private async Task<string> ProcessPallet(SqlConnection scConnection, long lngPalletID)
        {
            // The typed-pallet variant repeats the scanned one, but takes the pallet ID directly
            // and runs CheckForValidated itself.
            string strErrors = String.Empty;

            Pallet drPallet = await DBSQLPallet.GetPalletAsync(scConnection, lngPalletID);

            if (drPallet == null)
            {
                throw new AlertException("Pallet No (" + lngPalletID.ToString() + ") cannot be found, Please scan another pallet!");
            }

            // The carton query receives the pallet ID as an int.
            DataTable dtPalletDetails = await DBSQLPalletDetail.GetCartonsByPalletIDAsync(scConnection, (int)lngPalletID);

            if (dtPalletDetails.Rows.Count < 1)
            {
                throw new AlertException("Pallet No (" + lngPalletID.ToString() + ") has no valid cartons, Please scan another pallet!");
            }

            bool blnApply = await PromptTemp();

            if (blnApply == true)
            {
                m_dtTransactions.Clear();

                // The per-carton rules, message lines and buffering are the same as in the scanned
                // variant.
                foreach (DataRow drTransaction in dtPalletDetails.Rows)
                {
                    long lngSerialNo = Converters.ConvertToLong(drTransaction["fldTransactionID"].ToString());
                    string strProductCode = drTransaction["fldProductCode"].ToString();

                    bool blnPiecesDependant = App.Database.GetProductPiecesDependant(strProductCode);
                    int intPieces = drTransaction.GetInt("fldTransactionPieces", 1);
                    int intQty = 1;

                    if (blnPiecesDependant == true)
                    {
                        intQty = intPieces;
                    }

                    DateTime? dtValidatedDateTime = null;

                    if (drTransaction.IsNull("fldTransactionDeliveryValidatedDate") == false)
                    {
                        dtValidatedDateTime = Convert.ToDateTime(drTransaction["fldTransactionDeliveryValidatedDate"]);
                    }

                    if (dtValidatedDateTime != null)
                    {
                        strErrors += "Serial No (" + lngSerialNo.ToString() + ") has already been validated on (" + dtValidatedDateTime.Value.ToString("dd/MM/yyyy hh:mm:ss") + ")!\n";
                    }
                    else if (Converters.ConvertToBoolean(drTransaction["fldTransactionSold"].ToString()) == false)
                    {
                        strErrors += "Serial No (" + lngSerialNo.ToString() + ") is unsold, Please scan a sold carton!\n";
                    }
                    else
                    {
                        OrderSerials osFound = Find(lngSerialNo, lngPalletID);

                        if (osFound == null)
                        {
                            // Creating a delivery or cancelling stops the pallet before the bulk
                            // update, exactly as in the scanned variant.
                            string strFindResult = await FindDelivery(lngSerialNo.ToString(), lngPalletID.ToString());

                            if ((strFindResult == "Delivery Not Found") || (strFindResult == "Cancel"))
                            {
                                return (String.Empty);
                            }

                            osFound = Find(lngSerialNo, lngPalletID);

                            if (osFound != null)
                            {
                                SelectedOrderSerial = osFound;
                            }
                            else
                            {
                                strErrors += "Serial No (" + lngSerialNo.ToString() + ") not found in order!\n";
                                continue;
                            }
                        }
                        else
                        {
                            SelectedOrderSerial = osFound;
                        }

                        Append(m_dtTransactions, lngSerialNo, SelectedOrderSerial.OrderID, SelectedDelivery.DeliveryID, strProductCode, intQty);
                    }
                }

                if (m_dtTransactions.Rows.Count > 0)
                {
                    // The buffered rows are written in one bulk update before the order is checked
                    // for completion.
                    SqlBulkOperations.BulkUpdate(scConnection, "TRANSACTION", new string[] { "fldTransactionID" }, m_dtTransactions);
                }

                // A false result means the order is still open, so the pallet as a whole is
                // confirmed with one alert.
                if (await CheckForValidated() == false)
                {
                    await Alert("Validated", "Pallet No (" + lngPalletID.ToString() + ") Validated!", "Ok");
                }
            }

            return (strErrors);
        }
        #endregion

        #region Find
        /// <summary>Finds the specified LNG serial no.</summary>
        /// <param name="lngSerialNo">The LNG serial no.</param>
        /// <param name="lngPallet">The LNG pallet.</param>
        /// <returns>OrderSerials.</returns>
        private OrderSerials Find(long lngSerialNo, long lngPallet)
        { 
            // Orders are searched in list order, and within each order the pallet list is checked
            // before the serial list; the first order matching either is returned, or null when
            // none does.
            foreach (OrderSerials osOrder in m_lstOrderSerials)
            {
                // With serial 100 listed on order A and pallet 7 listed on order B, Find(100, 7)
                // returns whichever of A and B comes first in the list.
                if (osOrder.PalletIDs.Contains(lngPallet) == true)
                {
                    return osOrder;
                }

                // The list searched is the same collection as OrderSerialList, so orders removed
                // by CheckForValidated or hidden by Populate are never matched here.
                if (osOrder.SerialNos.Contains(lngSerialNo) == true)
                {
                    return osOrder;
                }
            }

            return null;
        }
        #endregion Find

        #region Append
        /// <summary>Appends the specified serial no to the delivery.</summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="lngSerialNo">The LNG serial no.</param>
        /// <param name="intOrderID">The int order ID.</param>
        /// <param name="intDeliveryID">The int delivery ID.</param>
        /// <param name="strProductCode">The string product code.</param>
        /// <param name="intQty">The int qty.</param>
        private async Task Append(SqlConnection scConnection, long lngSerialNo, int intOrderID, int intDeliveryID, string strProductCode, int intQty)
        {
            // The line is matched by order and product in the visible list; when none matches, the
            // line is left alone but the order total and the database are still updated.
            SelectedDeliveryValidated = DeliveryValidatedList.FirstOrDefault(d => d.OrderID == intOrderID && d.ProductCode == strProductCode);

            if (SelectedDeliveryValidated != null)
            {
                // For example, a 24-piece pieces-dependent carton moves the line from 10 to 34
                // validated and adds its serial, which Clear later uses to undo the line.
                SelectedDeliveryValidated.ValidatedQty += intQty;
                SelectedDeliveryValidated.SerialNos.Add(lngSerialNo);

                // The updated line is moved to the top so the user sees the last validated product
                // first.
                MoveToTop(SelectedDeliveryValidated);
            }

            if (SelectedOrderSerial != null)
            {
                // The order total feeds CheckForValidated, which compares it with OrderPickedQty.
                SelectedOrderSerial.OrderValidatedQty += intQty;
            }

            // The row is stamped with the current time, the order, the delivery and
            // m_decDeliveryTemp, which holds the last temperature entered, or zero when none has
            // been entered yet.
            await DBSQLTransaction.UpdateAsync(scConnection, lngSerialNo,
                new SqlParameter("@fldTransactionDeliveryValidatedDate", DateTime.Now),
                new SqlParameter("@fldTransactionDeliveryValidatedOrderID", intOrderID),
                new SqlParameter("@fldTransactionDeliveryValidatedDeliveryID", intDeliveryID),
                new SqlParameter("@fldTransactionDeliveryTemp", m_decDeliveryTemp));
        }
        #endregion Append

        #region Append
        /// <summary>
        /// Appends the specified dt table.
        /// </summary>
        /// <param name="dtTable">The dt table.</param>
        /// <param name="lngSerialNo">The LNG serial no.</param>
        /// <param name="intOrderID">The int order ID.</param>
        /// <param name="intDeliveryID">The int delivery ID.</param>
        /// <param name="strProductCode">The string product code.</param>
        /// <param name="intQty">The int qty.</param>
        private void Append(DataTable dtTable, long lngSerialNo, int intOrderID, int intDeliveryID, string strProductCode, int intQty)
        {
            // The in-memory side matches the connection overload; only the database write is
            // deferred to the pallet bulk update.
            SelectedDeliveryValidated = DeliveryValidatedList.FirstOrDefault(d => d.OrderID == intOrderID && d.ProductCode == strProductCode);

            if (SelectedDeliveryValidated != null)
            {
                SelectedDeliveryValidated.ValidatedQty += intQty;
                SelectedDeliveryValidated.SerialNos.Add(lngSerialNo);

                MoveToTop(SelectedDeliveryValidated);
            }

            if (SelectedOrderSerial != null)
            {
                SelectedOrderSerial.OrderValidatedQty += intQty;
            }

            // Column names here must match the buffer schema built in Init, or adding the row
            // fails.
            DataRow drTransactionRow = dtTable.NewRow();
            drTransactionRow["fldTransactionID"] = lngSerialNo;
            drTransactionRow["fldTransactionDeliveryValidatedDate"] = DateTime.Now;
            drTransactionRow["fldTransactionDeliveryValidatedOrderID"] = intOrderID;
            drTransactionRow["fldTransactionDeliveryValidatedDeliveryID"] = intDeliveryID;
            // Every row of one pallet gets the same temperature, because PromptTemp runs once per
            // pallet.
            drTransactionRow["fldTransactionDeliveryTemp"] = m_decDeliveryTemp;
            dtTable.Rows.Add(drTransactionRow);
        }
        #endregion Append

        #region CheckForValidated
        /// <summary>
        /// Checks for validated.
        /// </summary>
        /// <returns></returns>
        private async Task<bool> CheckForValidated()
        {
            // Returns true only when the selected order's validated total equals its picked total;
            // for example picked 20 and validated 20 completes the order, while 19 or 21 does not.
            bool blnValidated = false;

            if (SelectedOrderSerial != null)
            {
                if (SelectedOrderSerial.OrderPickedQty == SelectedOrderSerial.OrderValidatedQty)
                {
                    // The finished order leaves OrderSerialList, so Find no longer matches its
                    // serials or pallets.
                    OrderSerialList.Remove(SelectedOrderSerial);
                    blnValidated = true;
                }

                if (blnValidated == true)
                {
                    if (OrderSerialList.Count > 0)
                    {
                        // SelectedOrderSerial still refers to the removed order here, so the alert
                        // names it before the next order is selected.
                        await Alert("Validated!", "Order (" + SelectedOrderSerial.OrderID.ToString() + ") has been fully validated!", "Ok");

                        // Selecting the first remaining order rebuilds the visible lines for it.
                        SelectedOrderSerial = OrderSerialList[0];
                    }
                    else
                    {
                        await Alert("Validated!", "Delivery (" + SelectedDelivery.DeliveryID.ToString() + ") has been completed!", "Ok");

                        // With no orders left the delivery is complete; clearing it blanks the
                        // form and turns AllowUpdate off.
                        SelectedDelivery = null;
                    }
                }
            }
            
            // Callers use a false result to show their own per-serial or per-pallet confirmation
            // instead.
            return blnValidated;
        }
        #endregion

        #region ReProcess
        /// <summary>Reprocesses this instance.</summary>
        private async Task ReProcess()
        {
            // While the flag is set, PromptTemp skips the temperature prompt and keeps the
            // temperature already held, so a replay does not ask again.
            m_blnReProcessing = true;

            try
            {
                // The last input source decides the replay: a scanned barcode goes back through
                // ProcessBarcode.
                if (m_blnIsScanning == true)
                {
                    if (m_pbeBarcode != null)
                    {
                        // The symbology is passed empty because only the stored full barcode text
                        // is replayed.
                        await ProcessBarcode(m_pbeBarcode.FullBarcode, "");

                        // The stored barcode is cleared after replay so it cannot be replayed a
                        // second time.
                        m_pbeBarcode = null;
                    }
                }
                else
                {
                    // A typed number is restored into SerialNo so Serial processes it against the
                    // new delivery.
                    SerialNo = ReProcessSerialNo;
                    Serial();
                }
            }
            finally
            {
                m_blnReProcessing = false;
            }
        }
        #endregion ReProcess

        #region Prompt

        /// <summary>
        /// Prompts this instance.
        /// </summary>
        /// <returns></returns>
        private async Task<bool> PromptTemp()
        {
            // The prompt appears only when PCSMobileDeliveryValidationPromptTemp is on and no
            // replay is running.
            if ((m_blnPromptDeliveryTemp == true) && (m_blnReProcessing == false))
            {
                string strCurrentTemp = String.Empty;

                // A positive current temperature pre-fills the prompt, for example 3.5 shows
                // "3.5", while zero leaves it blank.
                if (m_decDeliveryTemp > 0)
                {
                    strCurrentTemp = m_decDeliveryTemp.ToString();
                }

                string strTemp = await Input("Temperature", "Please enter a temperature...", "", Keyboard.Numeric, "Ok", "Cancel", strCurrentTemp);

                // An answer with a value is converted, stored in m_decDeliveryTemp for every later
                // Append, and allows validation; an answer without one returns false and the
                // caller validates nothing.
                if (strTemp.HasValue() == true)
                {
                    m_decDeliveryTemp = Converters.ConvertToDecimal(strTemp);
                    return true;
                }

                return false;
            }

            // With prompting off, validation always goes ahead and m_decDeliveryTemp keeps its
            // current value.
            return true;
        }
        #endregion Prompt

        #region Populate
        /// <summary>Populates the specified int delivery ID.</summary>
        /// <param name="intDeliveryID">The int delivery ID.</param>
        private async Task Populate(int intDeliveryID)
        {
            // Populate rebuilds the order list and every line for a delivery from scratch; the
            // earlier lists are replaced, not merged.
            await ScreenLoading("Loading...");

            try
            {
                List<OrderSerials> lstOrderSerials = new List<OrderSerials>();
                m_lstDeliveryValidated = new List<DeliveryValidated>();

                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnectionSMS.OpenAsync();

                    try
                    {
                        using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
                        {
                            await scConnectionPCS.OpenAsync();

                            try
                            {
                                // One row comes back per carton of each order on the delivery,
                                // read across both connections with the default freight code
                                // passed through; rows whose DeliveryID is not null count as
                                // already validated.
                                DataTable dtOrderCartons = await DBSQLSMSDeliveryDetails.GetOrderCartonsAsync(scConnectionSMS, scConnectionPCS, intDeliveryID, m_strDefaultFreightCode);

                                foreach (DataRow drItem in dtOrderCartons.Rows)
                                {
                                    String strOrderNo = drItem["OrderNo"].ToString();

                                    // With ValidationShowCustomer on, orders are labelled with the
                                    // customer's company name instead of the order number.
                                    if (AppSettings.Instance.ValidationShowCustomer == true)
                                    {
                                        strOrderNo = drItem["CompanyName"].ToString();
                                    }

                                    int intOrderID = Converters.ConvertToInteger(drItem["OrderID"].ToString());
                                    // The item quantity is parsed as a decimal and truncated to an
                                    // int, so "12.75" becomes 12.
                                    int intOrderItemQuantity = (int)Converters.ConvertToDecimal(drItem["OrderItemQuantity"].ToString());
                                    string strProductCode = drItem["ProductPLUCode"].ToString();
                                    string strProductDescription = drItem["ProductDescription"].ToString();
                                    long lngSerialNo = Converters.ConvertToLong(drItem["fldTransactionID"].ToString());
                                    bool blnDelivered = drItem.IsNull("DeliveryID") == false;

                                    bool blnPiecesDependant = App.Database.GetProductPiecesDependant(strProductCode);
                                    // The piece count is read without a fallback here, unlike the
                                    // carton methods.
                                    int intPieces = Converters.ConvertToInteger(drItem["fldTransactionPieces"].ToString());
                                    int intQty = 1;

                                    if (blnPiecesDependant == true)
                                    {
                                        intQty = intPieces;
                                    }                              

                                    // Rows are grouped into one OrderSerials per OrderID; only
                                    // serials of zero or more go into its serial list.
                                    OrderSerials osOrder = lstOrderSerials.FirstOrDefault(o => o.OrderID == intOrderID);

                                    if (osOrder == null)
                                    {
                                        osOrder = new OrderSerials { OrderID = intOrderID, OrderNo = strOrderNo };

                                        if (lngSerialNo > -1)
                                        {
                                            osOrder.SerialNos = new List<long> { lngSerialNo };
                                        }

                                        lstOrderSerials.Add(osOrder);
                                    }
                                    else
                                    {
                                        if (lngSerialNo > -1)
                                        {
                                            osOrder.SerialNos.Add(lngSerialNo);
                                        }
                                    }

                                    // One line exists per delivery, order and product; its picked
                                    // quantity is taken from the first row of that combination,
                                    // and later rows do not change it.
                                    DeliveryValidated dvFound = m_lstDeliveryValidated.FirstOrDefault(d => d.DeliveryID == intDeliveryID && d.OrderID == intOrderID && d.ProductCode == strProductCode);

                                    if (dvFound == null)
                                    {
                                        dvFound = new DeliveryValidated
                                        {
                                            DeliveryID = intDeliveryID,
                                            OrderID = intOrderID,
                                            ProductCode = strProductCode,
                                            ProductDescription = strProductDescription,
                                            PickedQty = intOrderItemQuantity,
                                            ValidatedQty = 0,
                                            SerialNos = new List<long>()
                                        };

                                        // Validated rows add their serial and quantity to both the
                                        // line and the order; three rows of a 6-piece
                                        // pieces-dependent product, two validated, give the line a
                                        // validated quantity of 12.
                                        if (blnDelivered == true)
                                        {
                                            dvFound.SerialNos.Add(lngSerialNo);
                                            dvFound.ValidatedQty += intQty;

                                            osOrder.OrderValidatedQty += intQty;
                                        }

                                        m_lstDeliveryValidated.Add(dvFound);
                                    }
                                    else
                                    {
                                        if (blnDelivered == true)
                                        {
                                            dvFound.SerialNos.Add(lngSerialNo);
                                            dvFound.ValidatedQty += intQty;

                                            osOrder.OrderValidatedQty += intQty;
                                        }
                                    }
                                }

                                // The order's picked total is the sum of its lines' picked
                                // quantities, for example lines of 10 and 4 give 14.
                                foreach (OrderSerials osOrder in lstOrderSerials)
                                {
                                    osOrder.OrderPickedQty = m_lstDeliveryValidated.Where(o => o.OrderID == osOrder.OrderID).Sum(o => o.PickedQty);
                                }

                                // With DeliveryValidationShowAllOrders on, finished orders stay
                                // listed; otherwise only orders still short of their picked total
                                // appear.
                                if (AppSettings.Instance.DeliveryValidationShowAllOrders == true)
                                {
                                    OrderSerialList = new ObservableRangeCollection<OrderSerials>(lstOrderSerials);
                                }
                                else
                                {
                                    // Orders left out of the list also cannot be matched by Find.
                                    OrderSerialList = new ObservableRangeCollection<OrderSerials>(lstOrderSerials.Where(o => o.OrderValidatedQty < o.OrderPickedQty));
                                }

                                if (OrderSerialList.Count > 0)
                                {
                                    // Selecting the first order also rebuilds the visible lines
                                    // for it.
                                    SelectedOrderSerial = OrderSerialList[0];
                                }
                            }
                            finally
                            {
                                scConnectionPCS.Close();
                            }
                        }
                    }
                    finally
                    {
                        scConnectionSMS.Close();
                    }
                }
            }
            catch (Exception exException)
            {
                // Load failures are handed to ManageExceptions without a message, and the overlay
                // is still removed by the finally block.
                await ManageExceptions(exException, "", false);
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region FindDelivery
        /// <summary>
        /// Finds the delivery.
        /// </summary>
        /// <param name="strSerial">The string serial.</param>
        /// <param name="strPallet">The string pallet.</param>
        private async Task<string> FindDelivery(string strSerial = "", string strPallet = "")
        {
            // Either argument may be empty; the serial is searched under "SERIAL NO" and the
            // pallet under "PALLET NO" in the order item notes.
            long lngSerial = Converters.ConvertToLong(strSerial);
            long lngPallet = Converters.ConvertToLong(strPallet);
            // Reset before searching so no earlier match survives; the value is left set on return
            // so Update can link the order to a delivery created afterwards.
            m_intOrderID = -1;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        // No candidate items is thrown, handled below and returned as the generic
                        // retrieval error text.
                        DataTable dtFind = await DBSQLSMSDelivery.CheckSerialPalletAsync(scConnection, strSerial, strPallet);

                        if (dtFind.Rows.Count < 1)
                        {
                            throw new AlertException("Cannot find (" + strSerial + ") in any order!");
                        }

                        // The first item whose note lists the serial, or failing that the pallet,
                        // supplies the order ID; an item noting serial 100 matches serial 100.
                        foreach (DataRow drItem in dtFind.Rows)
                        {
                            List<long> lstSerialNos = Converters.ReturnSerialNumbers("SERIAL NO", drItem["OrderItemNote"].ToString());

                            if (lstSerialNos.Contains(lngSerial) == true)
                            {
                                m_intOrderID = Converters.ConvertToInteger(drItem["OrderID"].ToString());
                                break;
                            }

                            lstSerialNos = Converters.ReturnSerialNumbers("PALLET NO", drItem["OrderItemNote"].ToString());

                            if (lstSerialNos.Contains(lngPallet) == true)
                            {
                                m_intOrderID = Converters.ConvertToInteger(drItem["OrderID"].ToString());
                                break;
                            }
                        }

                        // No item matched, so a not-found message is returned instead of an
                        // exception.
                        if (m_intOrderID < 0)
                        {
                            return ("Cannot find (" + strSerial + "|" + strPallet + ") in any order!");
                        }

                        // With a delivery open, the order is added to it rather than opening
                        // another delivery.
                        if (SelectedDelivery != null)
                        {
                            // After the user once answers Append, later unknown orders are
                            // appended without asking; nothing in this class sets m_blnAppend back
                            // to false.
                            if (m_blnAppend == true)
                            {
                                try
                                {
                                    // Linking and then reloading lets the caller's second Find see
                                    // the serial.
                                    await DBSQLSMSDeliveryDetails.NewAsync(MyDeclaration.SQLSMSConnectionString, SelectedDelivery.DeliveryID, m_intOrderID);
                                    await Populate(SelectedDelivery.DeliveryID);
                                }
                                catch (Exception)
                                {
                                    return ("Delivery error (" + strSerial + "|" + strPallet + ")");
                                }

                                return (String.Empty);
                            }
                            else
                            {
                                // The answer is stored in m_blnAppend, so Append here also covers
                                // every later unknown order.
                                m_blnAppend = await Alert("Delivery", "Apppend to Delivery, Order ID: (" + m_intOrderID.ToString() + ")?", "Append", "Cancel");

                                if (m_blnAppend == true)
                                {
                                    try
                                    {
                                        await DBSQLSMSDeliveryDetails.NewAsync(MyDeclaration.SQLSMSConnectionString, SelectedDelivery.DeliveryID, m_intOrderID);
                                        await Populate(SelectedDelivery.DeliveryID);
                                    }
                                    catch (Exception)
                                    {
                                        return ("Delivery error (" + strSerial + "|" + strPallet + ")");
                                    }

                                    return (String.Empty);
                                }
                                else
                                {
                                    // A skipped order is not one of the quiet results, so the
                                    // caller runs Find again and returns its not-found message.
                                    return ("Skipped (" + strSerial + "|" + strPallet + ")");
                                }
                            }
                        }

                        // With no delivery open, the delivery already holding this order is looked
                        // up.
                        SMSDelivery dDelivery = await DBSQLSMSDelivery.GetDeliveryAsync(scConnection, m_intOrderID);

                        if (dDelivery != null)
                        {
                            if (await Alert("Delivery", "Delivery found (" + dDelivery.DeliveryID.ToString() + "), Do you wish to continue?", "Yes", "No"))
                            {
                                // Yes switches to that delivery and reloads it; the empty result
                                // lets the caller retry Find on the new lists.
                                SelectedDelivery = dDelivery;

                                await Populate(SelectedDelivery.DeliveryID);

                                return (String.Empty);
                            }
                            else
                            {
                                return ("Cancel");
                            }
                        }
                        else
                        {
                            if (await Alert("Delivery", "Delivery not found, Do you wish to create a delivery?", "Yes", "No") == true)
                            {
                                // The details popup opens outside create-new mode, which tells
                                // Update to replay the original input through ReProcess after
                                // inserting.
                                PopupOpen(0);

                                // This result makes the caller stop quietly; validation continues
                                // after the new delivery is saved.
                                return ("Delivery Not Found");
                            }
                            else
                            {
                                return ("Cancel");
                            }
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception exException)
            {
                // Failures are reported here and returned as text, which callers handle like any
                // other result that is not one of the quiet ones.
                await ManageExceptions(exException, "An error occured retrieving delivery records!");

                return ("An error occured retrieving delivery records!");
            }
        }
        #endregion

        #region PopulateDeliveries
        /// <summary>
        /// Populates the deliveries.
        /// </summary>
        public async Task PopulateDeliveries()
        {
            try
            {
                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnectionSMS.OpenAsync();

                    try
                    {
                        // Deliveries for the chosen date replace the list shown in popup 2; on
                        // failure the previous list stays.
                        Deliveries = await DBSQLSMSDelivery.GetDeliveriesAsync(scConnectionSMS, SelectedDate);
                    }
                    finally
                    {
                        scConnectionSMS.Close();
                    }
                }
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "", false);
            }
        }
        #endregion

        #region Popup Open / Close

        #region PopupOpen
        /// <summary>
        /// Popups the open.
        /// </summary>
        public void PopupOpen(int intPopup, string strTitleAddition = "")
        {
            // One popup shows at a time: every content flag and the title are reset before the
            // chosen popup is set up.
            IsPopupInfo = false;
            IsPopupSerial = false;
            IsPopupDeliveries = false;
            IsPopupNonTraceable = false;
            PopupTitle = String.Empty;

            // Code 0 is the delivery details form, code 1 serial or pallet entry, code 2 the
            // deliveries list, and code 3 the non-traceable quantity.
            if (intPopup == 0)
            {
                if (m_blnCreateNew == true)
                {
                    PopupTitle = "New Delivery";
                }
                else if (SelectedDelivery != null)
                {
                    // An open delivery titles the form like VehicleLabel, for example "57
                    // (ABC123)".
                    PopupTitle = SelectedDelivery.DeliveryID.ToString() + " (" + SelectedDelivery.Vehicle + ")";
                }
                else
                {
                    PopupTitle = "Delivery Details";
                }
  
                PopupHeight = 400;
                IsPopupInfo = true;
            }
            else if (intPopup == 1)
            {
                // The title follows IsPallet, matching what the IsPallet setter writes.
                if (IsPallet == true)
                {
                    PopupTitle = "Enter Pallet No";
                }
                else
                {
                    PopupTitle = "Enter Serial No";
                }

                PopupHeight = 200;
                IsPopupSerial = true;
            }
            else if (intPopup == 2)
            {
                PopupTitle = "Deliveries";
                PopupHeight = 400;
                IsPopupDeliveries = true;
            }
            else if (intPopup == 3)
            {
                // strTitleAddition is used only by the non-traceable popup, for example
                // "Non-Traceable (ABC)" for product code ABC.
                if (string.IsNullOrEmpty(strTitleAddition) == false)
                {
                    PopupTitle = "Non-Traceable (" + strTitleAddition + ")";
                }
                else
                {
                    PopupTitle = "Non-Traceable";
                }

                PopupHeight = 250;
                IsPopupNonTraceable = true;
            }

            // IsPopup is set last, so the popup appears with its content flag, title and height
            // already in place.
            IsPopup = true;
        }
        #endregion

        #region PopupClose
        /// <summary>
        /// Popups the close.
        /// </summary>
        public void PopupClose()
        {
            // Only the container and title are reset; the content flags stay until PopupOpen
            // clears them, and clearing m_blnCreateNew makes a later Update edit the selected
            // delivery instead of inserting.
            IsPopup = false;
            PopupTitle = String.Empty;
            m_blnCreateNew = false;
        }
        #endregion

        #endregion

        #region NonTraceableCommand

        /// <summary>The non traceable command can execute.</summary>
        private bool m_blnNonTraceableCommandCanExecute = true;

        /// <summary>Gets or sets the non traceable command.</summary>
        /// <value>The non traceable command.</value>
        public Command NonTraceableCommand { get; private set; }

        /// <summary>
        /// Confirms the non-traceable popup: the typed quantity is checked and passed to
        /// ProcessNonTraceable for the selected line and order; "Cancelled" changes nothing and
        /// keeps the popup open, an empty result confirms, closes the popup and checks whether the
        /// order is complete, and any other text or error closes the popup after the alert.
        /// </summary>
        private async void NonTraceable()
        {
            try
            {
                m_blnNonTraceableCommandCanExecute = false;
                NonTraceableCommand.ChangeCanExecute();

                if (SelectedDeliveryValidated == null)
                {
                    throw new AlertException("Line item not selected!");
                }

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    // The typed quantity is converted to an int before anything else is done on
                    // the open connection.
                    await scConnection.OpenAsync(); int intQty = Converters.ConvertToInteger(NonTraceableQty);

                    // Quantities below 1 are rejected, for example "0".
                    if (intQty < 1)
                    {
                        throw new AlertException("Invalid Qty!");
                    }

                    string strReturnValue = await ProcessNonTraceable(scConnection, SelectedDeliveryValidated, intQty);

                    // "Cancelled" comes from the user declining a short count, so nothing is
                    // reported and the popup stays open.
                    if (strReturnValue != "Cancelled")
                    {
                        if (strReturnValue != string.Empty)
                        {
                            throw new AlertException(strReturnValue);
                        }

                        EmitSuccess();
                        PopupClose();
                        // Completion is checked after closing, so the order-completed or
                        // delivery-completed alert appears over the page rather than over the
                        // popup.
                        await CheckForValidated();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception exException)
            {
                await ManageExceptions(exException, "An error has occured!");
                // On any failure the popup closes, so the next attempt starts again from Manual or
                // a scan.
                PopupClose();
            }
            finally
            {                
                m_blnNonTraceableCommandCanExecute = true;
                NonTraceableCommand.ChangeCanExecute();
            }
        }
        #endregion
        
        #region SetConfig
        /// <summary>
        /// Sets the configuration.
        /// </summary>
        public async Task SetConfigAsync()
        {
            // Config is read from the local App.Database; the connection is used only to insert a
            // default row when a key is missing.
            using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                try
                {
                    // A missing key is inserted as FALSE on the server, and
                    // m_blnPromptDeliveryTemp keeps its false default for this session.
                    Config cConfig = App.Database.GetConfig("PCSMobileDeliveryValidationPromptTemp");

                    if (cConfig == null)
                    {
                        cConfig = new Config { ConfigKey = "PCSMobileDeliveryValidationPromptTemp", ConfigValue = "FALSE", ConfigDescription = "Delivery Validation Prompt Temp - Prompt delivery temp" };

                        // A failed insert only shows an error; the remaining settings are still
                        // read.
                        if (await DBSQLConfig.InsertConfigAsync(scConnection, cConfig) < 1)
                        {
                            await Error("Error", "Config table was not updated!", "OK");
                        }
                    }
                    else
                    {
                        m_blnPromptDeliveryTemp = Converters.ConvertToBoolean(cConfig.ConfigValue);
                    }

                    // The same missing-key handling applies to the transport company setting, with
                    // SelectTransportCompany staying false when the key is missing.
                    cConfig = App.Database.GetConfig("PCSMobileDeliveryValidationSelectTransportCompany");

                    if (cConfig == null)
                    {
                        cConfig = new Config { ConfigKey = "PCSMobileDeliveryValidationSelectTransportCompany", ConfigValue = "FALSE", ConfigDescription = "Delivery Validation - Select transport company, DEFAULT: FALSE" };

                        if (await DBSQLConfig.InsertConfigAsync(scConnection, cConfig) < 1)
                        {
                            await Error("Error", "Config table was not updated!", "OK");
                        }
                    }
                    else
                    {
                        SelectTransportCompany = Converters.ConvertToBoolean(cConfig.ConfigValue);
                    }

                    // DefaultFreightCode is uppercased and later passed to GetOrderCartonsAsync;
                    // without the key it stays "FREIGHT".
                    cConfig = App.Database.GetConfig("DefaultFreightCode");

                    if (cConfig != null)
                    {
                        m_strDefaultFreightCode = cConfig.ConfigValue.ToUpper();
                    }
                }
                finally
                {
                    scConnection.Close();
                }
            }
        }
        #endregion

        #region MoveToTop
        /// <summary>
        /// Moves to top.
        /// </summary>
        /// <param name="dvValidate">The dv validate.</param>
        private void MoveToTop(DeliveryValidated dvValidate)
        {
            // The list is copied, the item moved to index 0 and a new collection assigned, so the
            // property change tells the view to rebind; [A, B, C] with C becomes [C, A, B].
            List<DeliveryValidated> lstTemp = DeliveryValidatedList.ToList();

            // The item must already be in DeliveryValidatedList, or IndexOf gives -1 and RemoveAt
            // throws; both Append overloads pass an item just found in that list.
            int intIndex = lstTemp.IndexOf(dvValidate);
            lstTemp.RemoveAt(intIndex);
            lstTemp.Insert(0, dvValidate);

            DeliveryValidatedList = new ObservableRangeCollection<DeliveryValidated>(lstTemp);
        }
        #endregion
    }
}
