/*
 * Adds scanned cartons to a batch picked from today's SQL Server batches. Each scan is parsed into
 * a product barcode, and its serial number is added to SelectedBatch inside its own SQL
 * transaction. BarcodeScanned lets one scan through at a time using m_blnScannerBusy, and the
 * appearing and disappearing hooks keep that flag set while the page is hidden. When a product is
 * unknown, master operators, or any user when all users may associate, are offered supplier
 * barcode association, and everyone else gets an error.
 */
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;
using Xamarin.Forms.Internals;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class BatchTransferPageModel : BasePageModel, IBarcodeListener
    {
        private bool m_blnScannerBusy = false;
        /// <summary>
        /// True while the page is off screen. BarcodeScanned then leaves the busy flag set after a
        /// scan.
        /// </summary>
        private bool m_blnPageHidden = false;

        #region Bindable Properties

        private Databases.Models.Batch? m_objSelectedBatch;
        public Databases.Models.Batch? SelectedBatch
        {
            get { return m_objSelectedBatch; }
            set
            {
                m_objSelectedBatch = value;
                RaisePropertyChanged(nameof(SelectedBatch));
            }
        }

        private List<Databases.Models.Batch>? m_lstBatchList = new List<Databases.Models.Batch>();
        public List<Databases.Models.Batch>? BatchList
        {
            get { return m_lstBatchList; }
            set
            {
                m_lstBatchList = value;
                RaisePropertyChanged(nameof(BatchList));
            }
        }

        #endregion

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
                    // If the page was hidden during the scan, for example by pushing the
                    // association page, the scanner stays blocked until ViewIsAppearing clears the
                    // flag.
                    m_blnScannerBusy = m_blnPageHidden;
                }
            }
        }

        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            // The exception and its kind are stored here so that the prompts run after the try and
            // catch blocks, with 0 meaning no error.
            Exception exe = null;
            int intError = 0;
            try
            {
                try
                {
                    await ScreenLoading("Please wait");
                    // A null result means the code could not be parsed or matched, and the scan
                    // stops with a message.
                    ProductBarcodeEntity objPCSBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);
                    if (objPCSBarcode == null)
                    {
                        await Error("Error", "Invalid Code or Product Not Found. Please download data if needed.", "OK");
                        return;
                    }
                    if (SelectedBatch == null)
                    {
                        await Error("Error", "Please select a batch!", "OK");
                        return;
                    }
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();
                        // The commit runs only after the carton has been added. Disposing a
                        // SqlTransaction that was not committed rolls it back, so a failed add
                        // leaves the batch unchanged.
                        using (SqlTransaction stTransaction = scConnection.BeginTransaction("BatchTransfer"))
                        {
                            await DBSQLTransaction.AddCartonToBatchAsync(scConnection, stTransaction, objPCSBarcode.ProductSerialNo, SelectedBatch.BatchID);
                            stTransaction.Commit();
                        }
                    }
                }
                catch (ProductNotFoundException exUnkWncode)
                {
                    exe = exUnkWncode;
                    intError = 1;
                }
                catch (Exception ex)
                {
                    exe = ex;
                    intError = 2;
                }

                switch (intError)
                {
                    case 1:
                        // A ProductNotFoundException offers association only when the operator is
                        // a master or association is allowed for all users.
                        ProductNotFoundException exUnkWncode = (ProductNotFoundException)exe;
                        if (AppSettings.Instance.Operator.OperatorMaster ||
                            AppSettings.Instance.AllowAllUsersToAssociate)
                        {
                            bool blnYesNo = await Alert("Alert", exUnkWncode.Message, "Yes", "No");
                            if (blnYesNo)
                            {
                                await ScreenLoading("Loading...");
                                FullBarcode objFullBarcode = new FullBarcode()
                                {
                                    Barcode = strBarcode,
                                    SymbolName = strSymbolName
                                };
                                // Passes the raw barcode and symbology to the association page.
                                // Pushing that page hides this one, which keeps the scanner
                                // blocked here.
                                await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(objFullBarcode, false);
                            }
                        }
                        else
                        {
                            await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                        }
                        break;

                    case 2:
                        await Error("Error", exe.Message, "OK");
                        break;
                }
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Loads today's batches from SQL Server synchronously. The finally block hides the loading
        /// indicator even when the load throws.
        /// </summary>
        public override async void Init(Object initData)
        {
            base.Init(initData);

            try
            {
                BatchList = DBSQLBatch.GetBatchByDate(MyDeclaration.SQLConnectionString, DateTime.Today);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Clears both flags, so scanning resumes whenever the page comes back into view.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnPageHidden = false;
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnPageHidden = true;
            m_blnScannerBusy = true;  // so don't scan and process if page is not assigned or false scan will result
        }
    }
}
