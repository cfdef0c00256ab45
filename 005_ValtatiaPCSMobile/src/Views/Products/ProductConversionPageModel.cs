/*
 * Converts an existing stock carton into a different product and keeps a per-device list of
 * today's conversions. A serial number, either scanned or typed, goes to SaveRecord on one SQL
 * connection. SaveRecord marks the source transaction sold, logs a sub-operation and copies the
 * source row into a new stock transaction for the chosen product, batch and dates. It then links
 * the two, refreshes the list and prints a carton label. Init must load the config fields first,
 * because saving, deleting and batch display all read them. The chosen product or batch comes back
 * from pushed pages through ReverseInit, and SaveRecord refuses to run until a target product is
 * set.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Products
{
    /// <summary>
    /// Registers as an IBarcodeListener, so scanner input arrives through BarcodeScanned. Each
    /// command method disables its own command while its async work runs.
    /// </summary>
    public class ProductConversionPageModel : ViewModels.BasePageModel, IBarcodeListener
    {
        #region Globals

        #region >> Configs <<

        /// <summary>
        /// Picks which batch field is shown and later parsed: "BATCHDESCRIPTION", "BATCHID", or
        /// anything else including the empty default, which shows the batch number.
        /// </summary>
        private string m_strBoningRoomBatchDisplay = "";
        private string m_strConversionType;
        /// <summary>
        /// Used as the sub-operation type recorded against the source transaction when a conversion
        /// is saved.
        /// </summary>
        private int m_intConversionTypeID;

        /// <summary>
        /// The sold state is written to the source transaction on save; the stock state goes to the
        /// new transaction and is restored to the source on delete.
        /// </summary>
        private long m_lngSoldStateID;
        private long m_lngStockStateID;
        /// <summary>
        /// Looked up, or created if absent, during SetConfigs; used only when kill record 0 has to
        /// be inserted in SaveRecord.
        /// </summary>
        private long m_lngChangedKillDestinationID;

        private short m_shtOperator;

        /// <summary>
        /// Must run before SetBatchLabel, SaveRecord or DoDelete, since they read these fields;
        /// Init calls it first. The kill destination lookup opens its own SQL connection
        /// synchronously.
        /// </summary>
        private void SetConfigs()
        {
            m_strBoningRoomBatchDisplay = App.Database.GetConfigValue("BoningRoomBatchDisplay", "");
            m_strConversionType = App.Database.GetConfigValue("DefaultProductConversionType", "Conversion");
            m_intConversionTypeID = App.Database.GetProductTypeID(m_strConversionType);

            m_lngSoldStateID = App.Database.GetTransactionStateID("Sold");
            m_lngStockStateID = App.Database.GetTransactionStateID("Stock");
            m_lngChangedKillDestinationID = DBSQLKillDestination.GetIDOrCreate(AppSettings.Instance.SQLConnectionString, "CHNGE", "Product Change");

            m_shtOperator = (short)AppSettings.Instance.Operator.OperatorCode;
        }

        #endregion << Configs >>

        #region >> Data <<

        /// <summary>
        /// Holds the links returned for this device; Populate replaces the whole table, and the
        /// setter notifies the bound list.
        /// </summary>
        private DataTable m_dtTransactionLinks = new DataTable();

        public DataTable TransactionLinks
        {
            get { return m_dtTransactionLinks; }
            set
            {
                m_dtTransactionLinks = value;
                RaisePropertyChanged("TransactionLinks");
            }
        }

        DataRow m_drSelectedRow = null;

        public DataRow SelectedRow
        {
            get
            {
                return m_drSelectedRow == null ? null : m_drSelectedRow;
            }
            set
            {
                m_drSelectedRow = value;
                RaisePropertyChanged("SelectedRow");
            }
        }

        private string m_strPrompt = "";

        public string Prompt
        {
            get
            {
                return m_strPrompt;
            }
            set
            {
                m_strPrompt = value;
                RaisePropertyChanged("Prompt");
            }
        }

        private Batch m_bSelectedBatch = null;

        /// <summary>
        /// Besides storing the batch, the setter rewrites BatchNo in the format chosen by the
        /// display config; for example, under "BATCHID" a batch with ID 42 gives BatchNo "42".
        /// Assigning null leaves BatchNo unchanged.
        /// </summary>
        public Batch SelectedBatch
        {
            get { return m_bSelectedBatch; }
            set
            {
                m_bSelectedBatch = value;
                if (m_bSelectedBatch != null)
                {
                    switch (m_strBoningRoomBatchDisplay)
                    {
                        case "BATCHDESCRIPTION":
                            BatchNo = m_bSelectedBatch.BatchDescription;
                            break;
                        case "BATCHID":
                            BatchNo = m_bSelectedBatch.BatchID.ToString();
                            break;
                        case "BATCHNO":
                        default:
                            BatchNo = m_bSelectedBatch.BatchNo.ToString();
                            break;
                    }
                }

                RaisePropertyChanged("SelectedBatch");
            }
        }

        private string m_strBatchNo = "";

        public string BatchNo
        {
            get { return m_strBatchNo; }
            set
            {
                m_strBatchNo = value;
                RaisePropertyChanged("BatchNo");
            }
        }

        private string m_strBatchLabel = "Batch No:";

        public string BatchLabel
        {
            get { return m_strBatchLabel; }
            set
            {
                m_strBatchLabel = value;
                RaisePropertyChanged("BatchLabel");
            }
        }

        /// <summary>
        /// Uses the same config switch as SelectedBatch, so the label always matches the field that
        /// BatchNo shows.
        /// </summary>
        private void SetBatchLabel()
        {
            switch (m_strBoningRoomBatchDisplay)
            {
                case "BATCHDESCRIPTION":
                    BatchLabel = "Batch Desc.";
                    break;
                case "BATCHID":
                    BatchLabel = "Batch ID";
                    break;
                case "BATCHNO":
                default:
                    BatchLabel = "Batch No.";
                    break;
            }
        }

        private Product m_pSelectedProductTo = null;

        /// <summary>
        /// Builds the "Product: code - description" caption, or clears it on null. It does not
        /// reload the expiry offset; ReverseInit calls SetOffset after assigning.
        /// </summary>
        public Product SelectedProductTo
        {
            get { return m_pSelectedProductTo; }
            set
            {
                m_pSelectedProductTo = value;
                if (m_pSelectedProductTo != null)
                {
                    ProductTo = "Product: " + m_pSelectedProductTo.ProductCode + " - " + m_pSelectedProductTo.ProductDescription; 
                }
                else
                {
                    ProductTo = "";
                }
                RaisePropertyChanged("SelectedProductTo");
            }
        }

        private string m_strProductFrom = "";

        public string ProductFrom
        {
            get { return m_strProductFrom; }
            set
            {
                m_strProductFrom = value;
                RaisePropertyChanged("ProductFrom");
            }
        }

        private string m_strProductTo = "";

        public string ProductTo
        {
            get { return m_strProductTo; }
            set
            {
                m_strProductTo = value;
                RaisePropertyChanged("ProductTo");
            }
        }

        #endregion << Data >>

        #region >> UI <<

        /// <summary>
        /// Typed serial that DoCommit parses as a long before saving.
        /// </summary>
        private string m_strSerialNumber= "";

        public string SerialNumber
        {
            get 
            { 
                return m_strSerialNumber; 
            }
            set 
            { 
                m_strSerialNumber = value;
                RaisePropertyChanged("SerialNumber");
            }
        }

        /// <summary>
        /// Holds only "FRESH" or "FROZEN" when set through IsFresh; it starts as "FROZEN".
        /// </summary>
        private string m_strFreshFrozen = "FROZEN";

        public string FreshFrozen
        {
            get
            {
                return m_strFreshFrozen;
            }
            set
            {
                m_strFreshFrozen = value;
                RaisePropertyChanged("FreshFrozen");
            }
        }

        public bool IsFresh
        {
            // Compares after upper-casing, so a lowercase "fresh" assigned directly to FreshFrozen
            // still counts as fresh.
            get { return m_strFreshFrozen.ToUpper() == "FRESH"; }
            set 
            {
                if (value == true)
                {
                    FreshFrozen = "FRESH";
                }
                else
                {
                    FreshFrozen = "FROZEN";
                }
            }
        }

        public Command FreshFrozenCommand { get; }

        /// <summary>
        /// Flips the state, then reloads the product's best-before offset for that state. Through
        /// the Offset setter, this also recalculates ExpiryDate.
        /// </summary>
        private void DoFreshFrozen()
        {
            IsFresh = !IsFresh;
            SetOffset();
        }

        public Command DeleteCommand { get; }

        private bool m_blnDeleteCommandCanExecute = true;

        /// <summary>
        /// Undoes the selected conversion. It deletes the link, returns the source transaction to
        /// stock (unsold, blank customer, no sub-op flag), deletes the new transaction and removes
        /// the source's sub-operations. It then reloads the list. Missing serial columns read as
        /// -1.
        /// </summary>
        private async void DoDelete()
        {
            // Disabling the command blocks repeat taps while the awaits run; finally re-enables it
            // even when an error was shown.
            m_blnDeleteCommandCanExecute = false;
            DeleteCommand.ChangeCanExecute();

            try
            {
                if (SelectedRow != null)
                {
                    var lngSerialFrom = SelectedRow.GetLong("SerialFrom", -1);
                    var lngSerialTo = SelectedRow.GetLong("SerialTo", -1);
                    var gLinkID = SelectedRow.GetGuid("TransactionLnkID");

                    using (var scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        await TransactionLnk.DeleteAsync(scConnection, gLinkID);

                        await DBSQLTransaction.UpdateAsync(scConnection, lngSerialFrom, new SqlParameter("@fldTransactionStateID", m_lngStockStateID),
                                                                                        new SqlParameter("@fldTransactionSold", false),
                                                                                        new SqlParameter("@fldTransactionCustomer", ""),
                                                                                        new SqlParameter("@fldTransactionSubOp", false));
                        await DBSQLTransaction.DeleteAsync(scConnection, lngSerialTo);

                        await DBSQLSubOperation.DeleteSubOpByTransactonIDAsync(scConnection, lngSerialFrom);

                        scConnection.Close();
                    }

                    // Reloading selects the first remaining row, so the next Delete or Reprint has
                    // a target.
                    await Populate();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnDeleteCommandCanExecute = true;
                DeleteCommand.ChangeCanExecute();
            }
        }

        public Command ReprintCommand { get; }

        private bool m_blnReprintCommandCanExecute = true;

        /// <summary>
        /// Reprints the label of the converted carton (SerialTo), not the source. A result greater
        /// than zero is reported as sent, and anything else as failed.
        /// </summary>
        private async void DoRePrint()
        {
            m_blnReprintCommandCanExecute = false;
            ReprintCommand.ChangeCanExecute();

            try
            {
                if (SelectedRow != null)
                {
                    var lngSerialTo = SelectedRow.GetLong("SerialTo", -1);

                    if (await DBSQLMobileLabelPrinter.PrintCartonAsync(lngSerialTo) > 0)
                    {
                        await Alert("Print Job sent!");
                    }
                    else
                    {
                        await Error("Print Job failed to send!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnReprintCommandCanExecute = true;
                ReprintCommand.ChangeCanExecute();
            }
        }


        public Command SelectBatchCommand { get; }

        private bool m_blnSelectBatchCommandCanExecute = true;

        /// <summary>
        /// Opens the batch picker with "RETURN". The chosen Batch arrives later in ReverseInit. The
        /// command is re-enabled once the push completes, not when the picker closes.
        /// </summary>
        private async void DoSelectBatch()
        {
            m_blnSelectBatchCommandCanExecute = false;
            SelectBatchCommand.ChangeCanExecute();


            try
            {
                await CoreMethods.PushPageModel<SelectBatchPageModel>("RETURN");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnSelectBatchCommandCanExecute = true;
                SelectBatchCommand.ChangeCanExecute();
            }
        }

        public Command SearchCommand { get; }

        private bool m_blnSearchCommandCanExecute = true;

        /// <summary>
        /// Opens product search with true. The picked Product comes back through ReverseInit, which
        /// sets the target and its offset.
        /// </summary>
        private async void DoSearch()
        {
            m_blnSearchCommandCanExecute = false;
            SearchCommand.ChangeCanExecute();


            try
            {
                await CoreMethods.PushPageModel<ProductPageModel>(true);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnSearchCommandCanExecute = true;
                SearchCommand.ChangeCanExecute();
            }
        }

        public Command CommitCommand { get; }

        private bool m_blnCommitCommandCanExecute = true;

        /// <summary>
        /// Manual-entry path into SaveRecord. A serial that does not parse as a long (for example
        /// "12A") is skipped without any message.
        /// </summary>
        private async void DoCommit()
        {
            m_blnCommitCommandCanExecute = false;
            CommitCommand.ChangeCanExecute();

            try
            {
                await ScreenLoading("Loading...");


                if (long.TryParse(SerialNumber, out var lngSerial))
                {
                    await SaveRecord(lngSerial);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnCommitCommandCanExecute = true;
                CommitCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        private bool m_blnDateOverride = false;
        
        /// <summary>
        /// When false, SaveRecord replaces ProductionDate with the source transaction's date and
        /// time, which in turn recalculates ExpiryDate.
        /// </summary>
        public bool DateOverride
        {
            get { return m_blnDateOverride; }
            set
            {
                m_blnDateOverride = value;
                RaisePropertyChanged("DateOverride");
            }
        }

        private DateTime m_dteProductionDate = DateTime.Now;

        /// <summary>
        /// Each change recalculates ExpiryDate from the current offset.
        /// </summary>
        public DateTime ProductionDate
        {
            get { return m_dteProductionDate; }
            set
            {
                m_dteProductionDate = value;
                RaisePropertyChanged("ProductionDate");

                SetDates();
            }
        }

        private DateTime m_dteExpiryDate = DateTime.Now;

        public DateTime ExpiryDate
        {
            get { return m_dteExpiryDate; }
            set
            {
                m_dteExpiryDate = value;
                RaisePropertyChanged("ExpiryDate");
            }
        }



        private string m_strOffset = "";

        /// <summary>
        /// Text offset in days; each change recalculates ExpiryDate.
        /// </summary>
        public string Offset
        {
            get { return m_strOffset; }
            set
            {
                m_strOffset = value;
                RaisePropertyChanged("Offset");

                SetDates();
            }
        }

        /// <summary>
        /// An empty or non-numeric offset counts as 0, so ExpiryDate then equals ProductionDate. An
        /// offset of "14" gives the production date plus 14 days.
        /// </summary>
        public int OffsetValue
        {
            get
            {
                if (int.TryParse(m_strOffset, out var shtOffset))
                {
                    return shtOffset;
                }
                return 0;
            }
        }

        /// <summary>
        /// Expiry is always derived here. A value assigned straight to ExpiryDate is overwritten at
        /// the next production-date or offset change.
        /// </summary>
        private void SetDates()
        {
            ExpiryDate = ProductionDate.AddDays(OffsetValue);
        }

        /// <summary>
        /// Looks up the best-before offset by product code, fresh flag and package. With no target
        /// product, or no matching expiry record, Offset keeps its previous value.
        /// </summary>
        private void SetOffset()
        {
            if (SelectedProductTo == null)
            {
                return;
            }

            var productExpiry = App.Database.GetProductExpiry(SelectedProductTo.ProductCode, IsFresh, SelectedProductTo.ProductPackage);

            if (productExpiry != null)
            {
                Offset = productExpiry.fldProductBestBeforeOffset.ToString();
            }
        }

        #endregion << UI >>

        #region >> Scanning <<

        /// <summary>
        /// Scans that arrive while one is being processed are dropped, not queued; the finally
        /// block clears the busy flag even when processing throws.
        /// </summary>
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
                    m_blnScannerBusy = false;
                }
            }
        }

        private bool m_blnScannerBusy = false;

        /// <summary>
        /// An unparseable barcode becomes an AlertException shown through ManageExceptions.
        /// Otherwise the serial parsed from the barcode is saved exactly as a typed one would be.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbologyName)
        {
            try
            {
                await ScreenLoading("Loading...");

                ProductBarcodeEntity pBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbologyName, true);

                if (pBarcode == null)
                {
                    throw new AlertException("Barcode scanned is invalid! Unable to process: (" + strBarcode + ")");
                }

                await SaveRecord(pBarcode.SerialNo);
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

        #endregion << Scanning >>

        #region >> Methods <<

        /// <summary>
        /// Loads links for this device name using the current time. When rows exist, the first one
        /// becomes SelectedRow for Delete and Reprint.
        /// </summary>
        public async Task Populate()
        {
            TransactionLinks = await TransactionLnk.GetTransactionLnkTable(AppSettings.Instance.SQLConnectionString, AppSettings.Instance.DeviceName, DateTime.Now);
            if (TransactionLinks.Rows.Count > 0)
            {
                SelectedRow = TransactionLinks.Rows[0];
            }
        }

        /// <summary>
        /// Core conversion. The source transaction row is read and then reused as the template for
        /// the new transaction, so any column not overwritten below keeps the source value. All
        /// database steps share one open connection, and the label prints after it is closed.
        /// </summary>
        private async Task SaveRecord(long lngSerial)
        {
            DateTime dteNow = DateTime.Now;

            // Batch ID written onto the source transaction when it is marked sold.
            int intDefaultBatchID = 0;

            // Checked before any connection is opened, so a missing product leaves the database
            // untouched.
            if (SelectedProductTo == null)
            {
                throw new AlertException("Product has not been selected!");
            }

            // Species of the target product, passed on when a batch has to be found or created.
            var shtSpecieCode = (short)SelectedProductTo.SpeciesCode;

            long lngNewTransactionID = -1;

            using (var scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                // get transaction details
                DataRow drTransaction = await DBSQLTransaction.GetTransactionDataRowAsync(scConnection, lngSerial);
                // An unknown serial stops the save before anything is written.
                if (drTransaction == null)
                {
                    throw new AlertException("Internal serial number (" + lngSerial + ") could not be found!");
                }

                var lngFromTransactionID = drTransaction.GetLong("fldTransactionID", -1);
                // Replaces the local "now" with the source transaction's timestamp, which feeds
                // ProductionDate below unless the date is overridden.
                dteNow = drTransaction.GetDateTime("fldTransactionDateTime");
                var intQty = drTransaction.GetInt("fldTransactionPieces", -1);
                var decWgt = drTransaction.GetDecimal("fldTransactionNetWeight", -1);

                if (DateOverride == false)
                {
                    ProductionDate = dteNow;
                }

                // check transaction is not on transaction links

                if ((await TransactionLnk.Find(scConnection, lngFromTransactionID)) is TransactionLnk tDuplicate)
                {
                    // A source already present in a link was converted before. The message shows
                    // when that link was created, and nothing is written.
                    throw new AlertException($"Label with the serial number ({lngFromTransactionID}) had already been scanned on {tDuplicate.TransactionLnkCreated:dd/MM/yyyy HH:mm}");
                }

                // update from transaction
                await DBSQLTransaction.UpdateAsync(scConnection, lngFromTransactionID,
                                                           new SqlParameter("@fldTransactionStateID", m_lngSoldStateID),
                                                           new SqlParameter("@fldTransactionSold", true),
                                                           new SqlParameter("@fldTransactionCustomer", "N/A"),
                                                           new SqlParameter("@fldTrasnactionNote", $"{DateTime.Now:dd/MM/yyyy HH:mm:ss} - marked sold from product conversion"),
                                                           new SqlParameter("@fldBatchID", intDefaultBatchID),
                                                           new SqlParameter("@fldTransactionSubOp", true));

                // add sub op
                // Intentional because there is only one Qty for the whole product conversion.
                await DBSQLSubOperation.InsertAsync(scConnection, drTransaction.GetDecimal("fldTransactionNetWeight", -1), 1, m_intConversionTypeID,
                                                            lngFromTransactionID, drTransaction.GetString("fldProductEAN", ""), drTransaction.GetString("fldProductCode", ""));

                // update new transaction
                drTransaction["fldTransactionDateTime"] = ProductionDate;
                // From here on the source row's fields are changed to describe the new carton:
                // dates, fresh flag, stock state, device, product, operator and package.
                drTransaction["fldTransactionExpiryOffset"] = OffsetValue;
                drTransaction["fldTransactionExpiryDate"] = ExpiryDate;
                drTransaction["fldTransactionFresh"] = IsFresh;
                drTransaction["fldTransactionStateID"] = m_lngStockStateID;
                drTransaction["fldTransactionSold"] = false;
                drTransaction["fldTransactionPC"] = AppSettings.Instance.DeviceName;
                drTransaction["fldProductCode"] = SelectedProductTo.ProductCode;
                drTransaction["fldProductEAN"] = SelectedProductTo.ProductEANBarcode;
                drTransaction["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                drTransaction["fldTrasnactionNote"] = "";
                // fldTransactionID has not been overwritten at this point, so this records the
                // source serial and the time of conversion.
                drTransaction["fldTransactionSupplier"] = $"{DateTime.Now:dd/MM/yyyy HH:mm:ss} - from serial: {drTransaction.GetString("fldTransactionID", "")}";
                drTransaction["fldPackageCode"] = SelectedProductTo.ProductPackage;
                long lngBatchID;
                // With no batch shown, batch zero is used. Otherwise BatchNo is parsed as a
                // number. When it is not numeric (for example a description), today's six-digit
                // year-month-day number is used instead. The batch is found or created with the
                // source's quantity and weight.
                if (BatchNo.IsEmpty())
                {
                    lngBatchID = DBSQLBatch.CheckForBatchZero(scConnection);
                    SelectedBatch = await DBSQLBatch.GetBatchByIDAsync(scConnection, lngBatchID); 
                }
                else
                {
                    if (!(long.TryParse(BatchNo, out var lngBatchNo)))
                    {
                        long.TryParse(DateTime.Now.ToString("yyMMdd"), out lngBatchNo);
                    }
                    lngBatchID = await DBSQLBatch.CheckForBatchNoAsync(scConnection, lngBatchNo, "Product Change", shtSpecieCode, intQty, decWgt);
                    SelectedBatch = await DBSQLBatch.GetBatchByIDAsync(scConnection, lngBatchID);
                }
                

                // If the batch lookup returns nothing, the new row keeps the source's batch ID.
                if (SelectedBatch != null)
                {
                    drTransaction["fldBatchID"] = SelectedBatch.BatchID;
                }

                // check kill exsists
                if (await DBSQLKill.CheckKillNumberAsync(scConnection, 0) == false)
                {
                    // Kill record 0 is created with the product change destination only when it
                    // does not already exist.
                    await DBSQLKill.InsertKillByID(scConnection, 0, "", 0, "", m_lngChangedKillDestinationID);
                }

                //insert batch details
                await DBSQLBatchDetails.InsertAsync(scConnection, DateTime.Now, 0, 1, decWgt, lngBatchID,
                    0, 0, 0, 0, 0,
                    "processed", decWgt);

                // save transaction
                lngNewTransactionID = await DBSQLTransaction.InsertAsync(scConnection, drTransaction);

                // save transaction additional
                if (lngNewTransactionID > -1)
                {
                    // Additional details are saved only when the insert returned an ID above -1,
                    // using the target product's default location.
                    DBSQLTransactionAdditional.Insert(scConnection, lngNewTransactionID, SelectedProductTo.ProductDefaultLocationID, DateTime.Now, DateTime.Now);
                }

                // save transaction link
                tDuplicate = new TransactionLnk
                {
                    TransactionLnkFrom = lngFromTransactionID,
                    TransactionLnkTo = lngNewTransactionID,
                    TransactionLnkCreated = DateTime.Now,
                    TransactionLnkMachine = AppSettings.Instance.DeviceName
                };
                // The saved link is what the duplicate check, Populate and DoDelete read to pair
                // source and new transactions.
                await tDuplicate.SaveAsync(scConnection);

                // Refreshes the list while the connection is still open; Populate uses its own
                // connection string.
                await Populate();
                scConnection.Close();
            }

            // Prints the new carton's label; the print result is not checked here.
            await DBSQLMobileLabelPrinter.PrintCartonAsync(lngNewTransactionID);
        }

        #endregion << Methods >>

        #endregion << Globals >>

        /// <summary>
        /// Every command except FreshFrozen gets a can-execute flag that its method toggles around
        /// its async work.
        /// </summary>
        public ProductConversionPageModel()
        {
            FreshFrozenCommand = new Command(DoFreshFrozen);
            DeleteCommand = new Command(DoDelete, () => m_blnDeleteCommandCanExecute);
            ReprintCommand = new Command(DoRePrint, () => m_blnReprintCommandCanExecute);
            SelectBatchCommand = new Command(DoSelectBatch, () => m_blnSelectBatchCommandCanExecute);
            SearchCommand = new Command(DoSearch, () => m_blnSearchCommandCanExecute);
            CommitCommand = new Command(DoCommit, () => m_blnCommitCommandCanExecute);
        }

        /// <summary>
        /// The order matters here. Configs load first because SetBatchLabel and later saves read
        /// them. SetDates then sets expiry from the production date with the zero starting offset.
        /// Populate runs last to fill the list.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                await ScreenLoading("Loading...");

                SetConfigs();

                SetDates();

                SetBatchLabel();
                await Populate();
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
        /// Handles data returned from pushed pages by its runtime type. A Batch replaces the
        /// selected batch, a Product becomes the target and then loads its offset, and any other
        /// value is ignored.
        /// </summary>
        public override async void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);

            try
            {
                await ScreenLoading("Loading...");

                switch (returnedData)
                {
                    case Batch b:
                        SelectedBatch = b;
                        break;

                    case Product p:
                        SelectedProductTo = p;
                        SetOffset();
                        break;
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
    }
}
