/*
 * Records proof of delivery for one order and then sends or prints its invoice. Init takes the
 * order, credit and mode flags from navigation data. GetSignature must fill the signature buffer
 * before either command runs, because both refuse to continue while it is null. PODCommand calls
 * PerformPOD, which picks a vehicle, looks up the driver and writes a delivery, a delivery detail
 * and a signed delivery event on one SQL connection before marking the order delivered. Each
 * command turns off its own can-execute flag while it runs, so a second tap is ignored until it
 * finishes.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.XForms.SignaturePad;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Proof_Of_Delivery
{
    public class ProofOfDeliveryPageModel : BasePageModel
    {
        #region Properties

        /// <summary>
        /// Signature image bytes filled by GetSignature; null until then or after a failed capture,
        /// which makes both commands raise "Signature required!".
        /// </summary>
        private byte[] m_bySignature;
        /// <summary>
        /// Set only from EmailOrderCredit in Init; when true, PODCommand returns to the root page
        /// after every attempt, whether it succeeded, failed or threw.
        /// </summary>
        private bool m_blnReturnAfterSubmit;
        /// <summary>
        /// When true, PODCommand sends or prints the invoice straight after a successful submission
        /// instead of asking first.
        /// </summary>
        private bool m_blnQuickSubmission;

        private long m_lngOrderID = 0;
        public long OrderID
        {
            get { return m_lngOrderID; }
            set
            {
                m_lngOrderID = value;
                RaisePropertyChanged("OrderID");
            }
        }

        /// <summary>
        /// Stays -1 unless Init receives an EmailOrderCredit; it is passed unchanged to
        /// EmailInvoice.
        /// </summary>
        private long m_lngCreditID = -1;
        public long CreditID
        {
            get { return m_lngCreditID; }
            set
            {
                m_lngCreditID = value;
                RaisePropertyChanged("CreditID");
            }
        }

        private string m_strAcceptedBy = string.Empty;
        public string AcceptedBy
        {
            get { return m_strAcceptedBy; }
            set
            {
                m_strAcceptedBy = value;
                RaisePropertyChanged("AcceptedBy");
            }
        }

        private string m_strInvoiceButtonText = "Print Invoice";
        public string InvoiceButtonText
        {
            get { return m_strInvoiceButtonText; }
            set
            {
                m_strInvoiceButtonText = value;
                RaisePropertyChanged("InvoiceButtonText");
            }
        }

        private bool m_blnEmail;
        /// <summary>
        /// Changing this also switches the invoice button caption, so the caption always matches
        /// the current mode.
        /// </summary>
        public bool Email
        {
            get { return m_blnEmail; }
            set
            {
                m_blnEmail = value;

                if (m_blnEmail)
                    InvoiceButtonText = "Email Invoice";
                else
                    InvoiceButtonText = "Print Invoice";

                RaisePropertyChanged("Email");
            }
        }

        public bool m_blnReprintInvoiceVisible = true;
        public bool ReprintInvoiceVisible
        {
            get { return m_blnReprintInvoiceVisible; }
            set
            {
                m_blnReprintInvoiceVisible = value;
                RaisePropertyChanged("ReprintInvoiceVisible");
            }
        }

        #endregion

        #region Commands

        public Command PODCommand { get; }
        private bool m_blnPODCommandCanExecute = true;
        /// <summary>
        /// Bound to the submit button; async void, so every failure must be handled inside the
        /// catch block.
        /// </summary>
        private async void ExecutePODCommand()
        {
            try
            {
                m_blnPODCommandCanExecute = false;
                PODCommand.ChangeCanExecute();
                await ScreenLoading("Processing Proof of Delivery...");

                // Checked before PerformPOD so no delivery rows are written without a signature.
                if (m_bySignature == null)
                    throw new AlertException("Signature required!");

                // Quick mode gives one summary alert; the normal path confirms the submission,
                // then asks Yes/No before emailing or printing.
                if (m_blnQuickSubmission)
                {
                    if (await PerformPOD(OrderID))
                    {
                        if (Email)
                            await EmailInvoice(OrderID, m_bySignature, AcceptedBy, CreditID);
                        else
                            await PrintInvoice(OrderID);

                        await Alert("Success", "Submitted successfully.", "OK");
                    }
                    else
                    {
                        await Alert("Proof of Delivery", "Unable to submit Proof of Delivery.", "OK");
                    }
                }
                else
                {
                    // A false result means no vehicle was chosen or the saved event got no ID; the
                    // user only sees a generic failure alert.
                    if (await PerformPOD(OrderID))
                    {
                        await Alert("Success", "Proof of Delivery completed successfully.", "OK");

                        if (Email)
                        {
                            if (await Alert("Email Invoice", "Do you wish to email an invoice?", "Yes", "No"))
                                await EmailInvoice(OrderID, m_bySignature, AcceptedBy, CreditID);
                        }
                        else
                        {
                            if (await Alert("Print Invoice", "Do you wish to print an invoice?", "Yes", "No"))
                                await PrintInvoice(OrderID);
                        }
                    }
                    else
                    {
                        await Alert("Proof of Delivery", "Unable to submit Proof of Delivery.", "OK");
                    }
                }
            }
            catch (global::System.Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnPODCommandCanExecute = true;
                PODCommand.ChangeCanExecute();
                ScreenFinished();

                // Runs after the loading screen is cleared and the button is re-enabled, so
                // navigation happens even after an exception.
                if (m_blnReturnAfterSubmit)
                    await CoreMethods.PopToRoot();
            }
        }

        public Command PrintInvoiceCommand { get; }
        private bool m_blnPrintInvoiceCommandCanExecute = true;
        /// <summary>
        /// Lets the invoice be resent or reprinted on its own, without recording a delivery.
        /// </summary>
        private async void ExecutePrintInvoiceCommand()
        {
            try
            {
                m_blnPrintInvoiceCommandCanExecute = false;
                PrintInvoiceCommand.ChangeCanExecute();

                // Only the email path needs the signature; printing uses just the order ID.
                if (Email)
                {
                    await ScreenLoading("Emailing Invoice...");

                    if (m_bySignature == null)
                        throw new AlertException("Signature required!");

                    await EmailInvoice(OrderID, m_bySignature, AcceptedBy, CreditID);
                    await Alert("Email", "Email sent.", "OK");
                }
                else
                {
                    await ScreenLoading("Printing Invoice...");
                    await PrintInvoice(OrderID);
                }
            }
            catch (global::System.Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnPrintInvoiceCommandCanExecute = true;
                PrintInvoiceCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        #endregion

        #region Constructor

        public ProofOfDeliveryPageModel()
        {
            // The can-execute lambdas read the flags, so each command calls ChangeCanExecute after
            // flipping its flag to make bound buttons re-query them.
            PODCommand = new Command(ExecutePODCommand, () => m_blnPODCommandCanExecute);
            PrintInvoiceCommand = new Command(ExecutePrintInvoiceCommand, () => m_blnPrintInvoiceCommandCanExecute);
        }

        #endregion

        #region Methods

        public override void Init(object initData)
        {
            base.Init(initData);

            if (initData != null)
            {
                // Only a boxed int sets the order this way; any other type except EmailOrderCredit
                // leaves OrderID at 0. The int always parses, so the TryParse branch always
                // assigns.
                if (initData is int)
                {
                    if(long.TryParse(initData.ToString(), out long lngOrderID))
                        OrderID = lngOrderID;
                }
                else if (initData is EmailOrderCredit emailOrderCredit)
                {
                    OrderID = emailOrderCredit.OrderID;
                    CreditID = emailOrderCredit.CreditID;
                    // Going through the Email property, not the field, also updates the button
                    // caption.
                    Email = emailOrderCredit.Email;
                    m_blnReturnAfterSubmit = emailOrderCredit.ReturnToRootAfterSubmission;
                    m_blnQuickSubmission = emailOrderCredit.QuickSubmission;
                    ReprintInvoiceVisible = emailOrderCredit.Reprint;
                }
            }
        }

        public async Task GetSignature(SfSignaturePad spPad)
        {
            try
            {
                // Save is called before ImageSource is read, so the image reflects what was drawn.
                spPad.Save();

                ImageSource imageSource = spPad.ImageSource;
                // If the source is not a StreamImageSource, the as-cast yields null and the call
                // throws; the catch below turns that into a null signature.
                Stream stream = await (imageSource as StreamImageSource).Stream(global::System.Threading.CancellationToken.None);

                // The buffer is sized from stream.Length and filled with a single Read call.
                m_bySignature = new byte[stream.Length];
                stream.Read(m_bySignature, 0, m_bySignature.Length);
            }
            catch (global::System.Exception)
            {
                // Any capture error is reduced to a null signature, which the commands then report
                // as a missing signature.
                m_bySignature = null;
            }
        }

        /// <summary>
        /// Returns false without writing anything when the vehicle choice is cancelled or does not
        /// match; otherwise returns true only when the saved event got an ID above 0.
        /// </summary>
        public async Task<bool> PerformPOD(long lngOrderID)
        {
            bool blnProofOfDeliverySuccessful = false;
            int intVehicleID = -1;
            int intDriverID = -1;
            int intCartonCount = 0;
            int intHookCount = 0;

            // The configured default vehicle is used when it exists; otherwise the user picks from
            // all vehicles sorted by plate.
            Vehicle vehicleDefault = await App.Database.GetVehicle(AppSettings.Instance.ProofOfDeliveryDefaultVehicleID);

            if (vehicleDefault != null)
            {
                intVehicleID = vehicleDefault.VehicleID;
            }
            else
            {
                List<Vehicle> lstVehicles = await App.Database.GetVehicles();
                lstVehicles = lstVehicles.OrderBy(v => v.CarPlate).ToList();

                string strVehicle = await Options("Please select a vehicle...", lstVehicles.Select(v => v.CarPlate).ToList(), "Cancel");

                if (!string.IsNullOrEmpty(strVehicle))
                {
                    // Matching is by plate text, so when two vehicles share a plate the first one
                    // in sorted order is used.
                    Vehicle vehicle = lstVehicles.FirstOrDefault(v => v.CarPlate == strVehicle);
                    if (vehicle != null)
                        intVehicleID = vehicle.VehicleID;
                    else
                        return false;
                }
                else
                {
                    return false;
                }
            }

            // The current operator is resolved to an employee ID, which is stored as the driver on
            // both the delivery and the event.
            intDriverID = DBSQLEmployee.GetEmployeeID(AppSettings.Instance.SQLSMSConnectionString, AppSettings.Instance.Operator);

            using (SqlConnection connection = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
            {
                connection.Open();

                SMSDelivery smsDelivery = new SMSDelivery(intVehicleID, intDriverID, global::System.DateTime.Now, false, string.Empty);
                // The delivery header must be loaded first because its DeliveryID links the detail
                // row created next.
                smsDelivery.Load(connection, true);

                SMSDeliveryDetails smsDeliveryDetail = new SMSDeliveryDetails(smsDelivery.DeliveryID, (int)lngOrderID, 0, string.Empty, false, 0, false, string.Empty);
                smsDeliveryDetail.Load(connection, true);

                // The event carries the signature bytes and AcceptedBy name; carton and hook
                // counts are always 0 from this page.
                DeliveryEvent deliveryEvent = new DeliveryEvent(smsDeliveryDetail.DeliveryID, smsDeliveryDetail.OrderID, AcceptedBy, m_bySignature, string.Empty, 0, global::System.DateTime.Now, intDriverID, intCartonCount, intHookCount, 0, 0, 0);
                deliveryEvent.Save(connection);

                // The order is marked delivered on the same connection before success is judged
                // from DeliveryEventID.
                DBSQLSMSOrder.SetAsDelivery(connection, lngOrderID, true);

                blnProofOfDeliverySuccessful = deliveryEvent.DeliveryEventID > 0;

                connection.Close();
            }

            return blnProofOfDeliverySuccessful;
        }

        #endregion
    }
}
