/*
 * Looks up one carton transaction, either from a typed serial number or from a scanned barcode,
 * and publishes it through Carton for binding. Both paths open a SQL connection, fetch the
 * transaction, then add the received date, pallet ID and pallet location with further queries on
 * that same connection before assigning Carton. Scans pass through a busy flag so only one barcode
 * is handled at a time. The page's appearing and disappearing hooks clear or set that flag.
 */
using System;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Data_View
{
    public class CartonQueryPageModel : BasePageModel, IBarcodeListener
    {
        #region Attributes

        /// <summary>
        /// True while a scan is being processed or the page is hidden; scans arriving then are
        /// dropped, not queued.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Set between disappearing and the next appearing, and copied into the busy flag when a
        /// scan finishes, so a scan completing after the page was hidden leaves scanning blocked.
        /// </summary>
        private bool m_blnViewHidden;
        private Transaction m_tCarton;

        #endregion

        #region Constructor

        public CartonQueryPageModel()
        {
            // The command parameter is the entered serial text; there is no can-execute check, so
            // a search can start while another is running.
            SearchCommand = new Command<string>(Search);
        }

        #endregion

        #region Events

        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // The check and set both run before the first await, so a second scan arriving during
            // this one's database calls sees the flag and returns.
            if (m_blnScannerBusy) return;

            m_blnScannerBusy = true;
            try
            {
                await ProcessBarcode(strBarcode, strSymbologyName);
            }
            finally
            {
                // This is released in finally, unless the page was hidden meanwhile, so that a
                // failed lookup does not leave the scanner blocked for the rest of the page's life.
                m_blnScannerBusy = m_blnViewHidden;
            }
        }

        #endregion

        #region Properties

        public Transaction Carton
        {
            get => m_tCarton;
            // Raises the change notification on every assignment, even when the same transaction
            // is assigned again.
            set
            {
                m_tCarton = value;
                RaisePropertyChanged(nameof(Carton));
            }
        }

        public Command SearchCommand { get; }

        #endregion

        #region Methods

        #region Command Functions

        private async void Search(string strText)
        {
            await ScreenLoading("Loading...");
            try
            {
                using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        // A negative result is rejected as an invalid serial.
                        var lngSerialNo = Converters.ConvertToLong(strText);
                        if (lngSerialNo < 0) throw new AlertException("Serial No is invalid!");

                        var tTransaction = await DBSQLTransaction.GetTransactionBySerialAsync(scConnection, lngSerialNo);
                        if (tTransaction == null) throw new AlertException("Serial No (" + strText + ") not found!");

                        // The description comes from the local database; when no product is found,
                        // the description stays as the server returned it.
                        var product = App.Database.GetProduct(tTransaction.ProductCode, true);
                        if (product != null) tTransaction.ProductDescription = product.ProductDescription;

                        tTransaction.TransactionReceived = await DBSQLReceiveOrder.GetReceivedDate(scConnection, tTransaction.TransactionID.ToString());

                        // Pallet Info
                        tTransaction.PalletID = await DBSQLPalletDetail.CheckPalletDetailAsync(scConnection, tTransaction.TransactionID);

                        tTransaction.Location = await DBSQLTransaction.GetPalletLocationAsync(scConnection, tTransaction.TransactionID);

                        // Carton is replaced only after every lookup succeeds, so any failure
                        // leaves the previously shown carton in place.
                        Carton = tTransaction;
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Alert exceptions thrown above also land here and are handed to the shared
                // exception handler.
                await ManageExceptions(ex, "Error has occured, please check the logs!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            await ScreenLoading("Loading...");
            try
            {
                // Unlike Search, the description is taken from the parsed barcode rather than from
                // the local product table.
                var pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);
                if (pbeBarcode == null) throw new AlertException("Barcode is invalid!");

                using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        var tTransaction = await DBSQLTransaction.FindTransactionObjectAsync(scConnection, pbeBarcode);
                        if (tTransaction == null) throw new AlertException("Serial No (" + pbeBarcode.ProductSerialNo + ") not found!");
                        tTransaction.ProductDescription = pbeBarcode.ProductDescription;
                        tTransaction.TransactionReceived = await DBSQLReceiveOrder.GetReceivedDate(scConnection, tTransaction.TransactionID.ToString());

                        // Pallet Info
                        tTransaction.PalletID = await DBSQLPalletDetail.CheckPalletDetailAsync(scConnection, tTransaction.TransactionID);

                        tTransaction.Location = await DBSQLTransaction.GetPalletLocationAsync(scConnection, tTransaction.TransactionID);

                        Carton = tTransaction;
                        // Success feedback is emitted only after the carton has been fully loaded
                        // and assigned.
                        EmitSuccess();
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (ProductNotFoundException ex)
            {
                // This catch must stay ahead of the general one, which would otherwise take this
                // exception; the raw barcode and symbology are passed on for the not-found
                // handling.
                await ProductNotFound(ex, strBarcode, strSymbolName, "");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Scanning has failed, please check the logs!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion

        #region Events

        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Clearing both flags on reappearing re-enables scanning, whatever state a scan that
            // finished while the page was hidden left behind.
            m_blnViewHidden = false;
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnViewHidden = true;
            // Blocks new scans while hidden; an in-flight scan copies the hidden flag on
            // completion, so it stays blocked too.
            m_blnScannerBusy = true;
        }

        #endregion

        #endregion
    }
}
