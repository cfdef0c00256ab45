/*
 * Drives the order picking screen. It holds the screen's fields, wires its commands, loads an
 * order and its settings when the page opens, records carton counts and picks whole product
 * families. Init must run first: it reads the database schemas that become the staging tables,
 * looks up the sold state and label IDs, locks the order and loads its lines. SetOrderCartonCounts
 * and ScanChild both work on SelectedOrder and OrderDetailList[ItemIndex] and write their changes
 * back to them. ScanChild fills the shared m_dtTransactions and m_dtMobilePrinting tables,
 * bulk-inserts them and clears them in a finally block so the next pick starts with empty tables.
 */
namespace Valtatia.PCS.Mobile.ViewModels
{
    using Acr.UserDialogs;
    using Valtatia.PCS.Mobile.Databases.Models;
    using Valtatia.PCS.Mobile.Databases.SQLServer;
    using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
    using Valtatia.PCS.Mobile.Exceptions;
    using Valtatia.PCS.Mobile.Helpers;
    using Valtatia.PCS.Mobile.Interfaces;
    using Valtatia.PCS.Mobile.Models;
    using FreshMvvm;
    using Syncfusion.SfAutoComplete.XForms;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Threading.Tasks;
    using global::Xamarin.Essentials;
    using global::Xamarin.Forms;
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {
        #region Models

        /// <summary>
        /// Screen flags and labels start with these defaults; the counts are kept as text, starting
        /// at "0", for direct display.
        /// </summary>
        private bool m_blnShowLocation = true;
        private bool m_blnAllowCartonCount = true;
        private string m_strSerialNoLabel = "Serial No:";
        private string m_strOrderNoLabel = "Order No:";
        private string m_strCustomerLabel = "Customer:";
        private string m_strListOfItems = "0";
        private string m_strTotalWeight = "0";
        private string m_strTotalOrderCartonCount = "0";

        /// <summary>
        /// Starts empty and is only ever set elsewhere.
        /// </summary>
        private string m_strGenericErrorMessageText = string.Empty;

        private ObservableRangeCollection<Attachments> m_lstAttachmentList = new ObservableRangeCollection<Attachments>();
        private List<string> m_lstExcludeCodeFromPick = new List<string>();

        #region Label Printing

        private string m_strBatchNo = string.Empty;
        private DateTime m_dtBatchDate = DateTime.Now;
        /// <summary>
        /// Shares the Label Printing region with the batch date and the manual quantity, weight and
        /// pieces text fields.
        /// </summary>
        private ObservableRangeCollection<Batch> m_ocBatchList = new ObservableRangeCollection<Batch>();
        private string m_strManualQty = string.Empty;
        private string m_strManualWeight = string.Empty;
        private string m_strManualPieces = string.Empty;

        #endregion Label Printing

        /// <summary>
        /// These start as empty tables with no columns. Init replaces the transaction and scan log
        /// tables with the real table schemas, so ScanChild's column writes only work after Init.
        /// The mobile printing table gets its schema only if MobileLabelPrintJobs exists.
        /// </summary>
        private DataTable m_dtTransactions = new DataTable();
        private DataTable m_dtScanLogs = new DataTable();
        private DataTable m_dtMobilePrinting = new DataTable();

        /// <summary>
        /// Both stay -1 until Init looks them up. The label ID is only looked up when the print
        /// jobs table exists, and the sold state ID is written into every picked transaction row.
        /// </summary>
        private long m_lngMobileLabelID = -1;
        private long m_lngSoldStateID = -1;
        /// <summary>
        /// Default location text for the bin picking order.
        /// </summary>
        private string m_strPickingOrderBinNoLocation = "Warehouse";
        private string m_strProductCode = "";
        private bool m_blnProductTraceable = true;
        private string m_strSerialNo = string.Empty;
        /// <summary>
        /// Holds the full serial list and a filtered copy, so a search can narrow the shown list
        /// without losing the source.
        /// </summary>
        private List<PickerValue> m_lstSerialList = new List<PickerValue>();
        private List<PickerValue> m_lstFilteredSerialList = new List<PickerValue>();
        private List<PalletLocation> m_lstPalletLocations = new List<PalletLocation>();
        /// <summary>
        /// Quantity text defaults to "1", so a single unit is assumed unless the user changes it.
        /// </summary>
        private string m_strEANQty = "1";
        private string m_strScanLogCode = "";
        private List<TransactionPC> m_lstTransactionPCs = new List<TransactionPC>();
        private List<ProductSubstitute> m_lstProductSubstitutes = new List<ProductSubstitute>();
        /// <summary>
        /// The SMTP settings and the recipient start empty and are only filled elsewhere.
        /// </summary>
        private string m_strSmtpUser = "";
        private string m_strSmtpPassword = "";
        private string m_strSmtpPort = "";
        private string m_strSmtpServer = "";
        private string m_strSmtpFrom = "";
        private string m_strSmtpSSL = "";
        private string m_strTo = "";
        private bool m_blnDefaultOrdersBackOrderNoProduct = true;

        /// <summary>
        /// Loaded from the local database in Init along with the product substitutes.
        /// </summary>
        private List<xAbbreviatedType> m_lstAbbreviatedTypes = new List<xAbbreviatedType>();
        private string m_strSalesInitials = "";
        private string m_strRemoveSerialNo = "";
        private string m_strRemovePalletNo = "";
        private string m_strPrintQty = "1";
        private bool m_blnPromptLineDone = true;

        #endregion Models

        #region Commands

        /// <summary>
        /// Each flag backs the CanExecute delegate of the command with the matching name. In
        /// Xamarin.Forms a Command only checks CanExecute again when ChangeCanExecute is raised, so
        /// changing a flag alone does not enable or disable its button.
        /// </summary>
        private bool m_blnNonTraceableByQtyCommandCanExecute = true;
        private bool m_blnNonTraceableCommandCanExecute = true;
        private bool m_blnEnterSerialNoCommandCanExecute = true;
        private bool m_blnTraceableCommandCanExecute = true;
        private bool m_blnOrderCompleteCommandCanExecute = true;
        private bool m_blnManualPickCommandCanExecute = true;
        private bool m_blnRePrintCustomerOrderLabelCommandCanExecute = true;
        private bool m_blnAttachImageCommandCanExecute = true;
        private bool m_blnDeleteAttachmentCommandCanExecute = true;
        private bool m_blnPrintInvoicePODCommandCanExecute = true;

        #endregion Commands
        #region Container Pick

        /// <summary>
        /// Holds the container codes entered for a container pick and the order's container rows.
        /// </summary>
        private string m_strContainerCodes = string.Empty;
        private DataTable m_dtOrderContainers = new DataTable();
        #endregion Container Pick
        #region Constructor

        /// <summary>
        /// Binds every command to its handler. Commands built without a predicate can always run;
        /// the others read their m_bln...CanExecute field each time they are queried.
        /// </summary>
        public OrderPickingPageModel()
        {
            PrintPickingSlipCommand = new Command(PrintPickingSlip);
            PrintCustomerLabelCommand = new Command(PrintCustomerLabel);
            RemoveSerialCommand = new Command(RemoveSerialPopup);
            RemovePalletCommand = new Command(RemovePalletPopup);
            NonTraceableCommand = new Command(NonTraceableQty, () => m_blnNonTraceableCommandCanExecute);
            NonTraceableByQtyCommand = new Command(NonTraceableByQty, () => m_blnNonTraceableByQtyCommandCanExecute);
            EnterSerialNoCommand = new Command(EnterSerialNo, () => m_blnEnterSerialNoCommandCanExecute);
            SearchSerialCommand = new Command<string>(SearchSerial);
            TraceableCommand = new Command(Traceable, () => m_blnTraceableCommandCanExecute);
            OrderCompleteCommand = new Command(OrderComplete, () => m_blnOrderCompleteCommandCanExecute);
            ManualPickCommand = new Command(ManualPick, () => m_blnManualPickCommandCanExecute);
            RePrintCustomerOrderLabelCommand = new Command(RePrintLabel, () => m_blnRePrintCustomerOrderLabelCommandCanExecute);
            AttachImageCommand = new Command(AttachImage, () => m_blnAttachImageCommandCanExecute);
            DeleteAttachmentCommand = new Command(DeleteAttachment, () => m_blnDeleteAttachmentCommandCanExecute);
            ClearCommand = new Command<object>(Clear);
            AddContainerCommand = new Command(AddContainer);
            CommitCommand = new Command(Commit);
            PrintInvoicePODCommand = new Command(PrintInvoicePOD, () => m_blnPrintInvoicePODCommandCanExecute);
        }

        #endregion Constructor

        #region Generic Functions

        /// <summary>
        /// Works on a clone of the selected order, so SelectedOrder is only replaced after the
        /// database update succeeds. Any alert thrown before that leaves the screen state as it
        /// was. The mode at CartonCountModeIndex chooses which counters change. HOOK changes only
        /// the hook count. FRESH and FROZEN add to both the carton total and their own count.
        /// CARTON changes only the total.
        /// </summary>
        public void SetOrderCartonCounts(Entry objEntry)
        {
            var clnOrder = SelectedOrder.Clone();
            // Reloads the counts first, so the entered number adds to the current stored totals
            // rather than the values loaded when the page opened.
            clnOrder.GetLatestCounts(AppSettings.Instance.SQLSMSConnectionString);

            // A result of -1 is treated as invalid input by every branch below and rejected with
            // an alert.
            var intCount = Converters.ConvertToInteger(Count);

            if (CartonCountMode[CartonCountModeIndex] == "HOOK")
            {
                if (intCount == -1)
                {
                    throw new AlertException("The Hook count is invalid!");
                }

                int intPreviousCartonCount = clnOrder.OrderHookCount;
                clnOrder.OrderHookCount += intCount;

                // The hook note is rewritten when the count is positive. A zero or negative count
                // rewrites it only when CartonCountSuppressIfZero is off.
                if (intCount > 0)
                {
                    clnOrder.OrderNote = AlterNoteByKey("HOOK", clnOrder.OrderNote, clnOrder.OrderHookCount.ToString(), intPreviousCartonCount.ToString());
                }
                else if (!CartonCountSuppressIfZero)
                {
                    clnOrder.OrderNote = AlterNoteByKey("HOOK", clnOrder.OrderNote, clnOrder.OrderHookCount.ToString(), intPreviousCartonCount.ToString());
                }
            }
            else if (CartonCountMode[CartonCountModeIndex] == "FRESH")
            {
                if (intCount == -1)
                {
                    throw new AlertException("The Fresh count is invalid!");
                }

                int intPreviousCartonFreshCount = clnOrder.OrderFreshCount;
                int intPreviousCartonCount = clnOrder.OrderCartonCount;

                // Example: carton 5, fresh 2, entry "3" gives carton 8 and fresh 5. The CARTONS
                // note gets 8 (previous 5) and the FRESH note gets 5 (previous 2). With entry "0"
                // and suppression on, the CARTONS note is still rewritten with 5, but the FRESH
                // note is left alone.
                clnOrder.OrderCartonCount += intCount;
                clnOrder.OrderFreshCount += intCount;

                // The CARTONS note is rewritten in every FRESH case, even when the entered count
                // is zero.
                clnOrder.OrderNote = AlterNoteByKey("CARTONS", clnOrder.OrderNote, clnOrder.OrderCartonCount.ToString(),
                                                                intPreviousCartonCount.ToString());

                if (intCount > 0)
                {
                    clnOrder.OrderNote = AlterNoteByKey("FRESH", clnOrder.OrderNote, clnOrder.OrderFreshCount.ToString(),
                                                                intPreviousCartonFreshCount.ToString());
                }
                else if (!CartonCountSuppressIfZero)
                {
                    clnOrder.OrderNote = AlterNoteByKey("FRESH", clnOrder.OrderNote, clnOrder.OrderFreshCount.ToString(),
                                                                intPreviousCartonFreshCount.ToString());
                }
            }
            else if (CartonCountMode[CartonCountModeIndex] == "FROZEN")
            {
                if (intCount == -1)
                {
                    throw new AlertException("The Frozen count is invalid!");
                }

                int intPreviousCartonFrozenCount = clnOrder.OrderFrozenCount;
                int intPreviousCartonCount = clnOrder.OrderCartonCount;

                // Same rules as FRESH, applied to the frozen count.
                clnOrder.OrderCartonCount += intCount;
                clnOrder.OrderFrozenCount += intCount;

                clnOrder.OrderNote = AlterNoteByKey("CARTONS", clnOrder.OrderNote, clnOrder.OrderCartonCount.ToString(),
                                                                intPreviousCartonCount.ToString());

                if (intCount > 0)
                {
                    clnOrder.OrderNote = AlterNoteByKey("FROZEN", clnOrder.OrderNote, clnOrder.OrderFrozenCount.ToString(),
                                                                intPreviousCartonFrozenCount.ToString());
                }
                else if (!CartonCountSuppressIfZero)
                {
                    clnOrder.OrderNote = AlterNoteByKey("FROZEN", clnOrder.OrderNote, clnOrder.OrderFrozenCount.ToString(),
                                                                intPreviousCartonFrozenCount.ToString());
                }
            }
            else if (CartonCountMode[CartonCountModeIndex] == "CARTON")
            {
                if (intCount == -1)
                {
                    throw new AlertException("The Carton count is invalid!");
                }

                // Plain carton mode has no zero suppression: the CARTONS note is always rewritten.
                int intPreviousCartonCount = clnOrder.OrderCartonCount;

                clnOrder.OrderCartonCount += intCount;

                clnOrder.OrderNote = AlterNoteByKey("CARTONS", clnOrder.OrderNote, clnOrder.OrderCartonCount.ToString(),
                                                                intPreviousCartonCount.ToString());
            }
            else
            {
                throw new AlertException("Carton Count Mode invalid format!");
            }

            // Writes through MyDeclaration's connection string, while the counts were read above
            // through AppSettings.Instance's connection string.
            int intRowsUpdated = DBSQLSMSOrder.UpdateCartonCounts(MyDeclaration.SQLSMSConnectionString, clnOrder);

            if (intRowsUpdated < 1)
            {
                throw new AlertException("Unable to update carton counts!");
            }

            // Moves to the next mode so one popup collects each configured count in turn. Example:
            // with modes CARTON and FRESH, index 0 becomes 1 and FRESH is shown. After FRESH,
            // index 2 is past the end, so the popup closes and the index goes back to 0.
            CartonCountModeIndex++;
            if (CartonCountModeIndex > CartonCountMode.Length - 1)
            {
                PopupClose();
                CartonCountModeIndex = 0;
                objEntry.Unfocus();
            }
            else
            {
                CartonCountShow(CartonCountMode[CartonCountModeIndex]);
                objEntry.Focus();
            }

            // Replaces the selected order with the updated clone only after the database update
            // and the popup handling have finished.
            SelectedOrder = clnOrder;
            OrderNote = SelectedOrder.OrderNote;
        }

        /// <summary>
        /// Picks each family child with a positive quantity, one after another. Children with Qty 0
        /// or below are skipped, so ScanChild never divides a weight by zero. ScanChild catches its
        /// own exceptions and passes them to ManageExceptions, so this catch only sees errors
        /// raised outside those calls.
        /// </summary>
        public async Task ProcessMultiple(ProductFamily pfFamily)
        {
            await ScreenLoading("Loading...");

            try
            {
                List<ProductFamily.ProductChild> lstChildren = pfFamily.Children.Where(c => c.Qty > 0).ToList();

                foreach (ProductFamily.ProductChild objChild in lstChildren)
                {
                    await ScanChild(objChild);
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Records a manual pick of one child product. It checks the order line, writes one sold
        /// transaction per unit, updates the line and order counts, queues labels and saves
        /// everything. The PCS connection handles batches, transactions, print jobs and logs; the
        /// SMS connection handles order lines and counts.
        /// </summary>
        private async Task ScanChild(ProductFamily.ProductChild child)
        {
            try
            {
                using (SqlConnection scConnectionPCS = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    scConnectionPCS.Open();

                    using (SqlConnection scConnectionSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
                    {
                        scConnectionSMS.Open();

                        // Missing nullable weight-base and fixed-weight values fall back to false
                        // and 0.
                        Product pProduct = App.Database.GetProduct(child.ProductCode, true);
                        string strProductCode = pProduct.ProductCode;

                        int intQty = child.Qty;

                        bool blnWeightBase = false;
                        if (pProduct.ProductWeightBase.HasValue)
                        {
                            blnWeightBase = pProduct.ProductWeightBase.Value;
                        }

                        decimal decWeight = 0;
                        if (pProduct.ProductFixWeight.HasValue)
                        {
                            decWeight = pProduct.ProductFixWeight.Value;
                        }

                        int intPieces = pProduct.ProductPieces;

                        // Runs before the line lookup below, so whatever this check does to the
                        // order lines is already in place when FindProduct searches them.
                        await CheckOrderDetailNoSO(scConnectionSMS, strProductCode, blnWeightBase, intQty, decWeight, intPieces);

                        // ItemIndex is a shared property that later screen code uses, so it stays
                        // set to this line after the pick.
                        ItemIndex = FindProduct(strProductCode);

                        if (ItemIndex == -1)
                        {
                            throw new AlertException("The Product (" + strProductCode + ") could not be found in the Order!");
                        }

                        // When the weight tolerance check returns false, the method returns before
                        // any rows are built. Nothing is written, and the finally block still ends
                        // the loading state.
                        if (!await CheckMaxWgtTolerance(OrderDetailList[ItemIndex], decWeight, intQty))
                            return;

                        SMSOrder soOrder = SelectedOrder;
                        SMSOrderDetail soOrderDetail = OrderDetailList[ItemIndex];

                        // The fixed weight is split evenly across the units. Example: weight 10
                        // and qty 4 give four rows of 2.5 each, while the line weight below grows
                        // by the full 10.
                        decimal decDividedWeight = decWeight / intQty;
                        long lngBatchID = 0;
                        long lngBatchNo = Converters.ConvertToLong(BatchNo);

                        // A negative converted batch number is clamped to 0 before the batch
                        // lookup.
                        if (lngBatchNo < 0) lngBatchNo = 0;

                        DateTime dtTransactionDate = DateTime.Now;
                        DateTime dtExpiryDate = DateTime.Now;
                        int intWarningDays = pProduct.ProductWarningDays;
                        int intExpiryOffset = 1;

                        string strTansactionNote = "Order No: " + soOrder.OrderID.ToString() + " / Customer: " + soOrder.CompanyName;
                        string strTransactionCustomer = soOrder.CompanyName;

                        PromptLocked(ItemIndex);
                        PromptPicked(ItemIndex);

                        try
                        {
                            lngBatchID = DBSQLBatch.CheckForBatchNo(scConnectionPCS, lngBatchNo, soOrder.OrderID.ToString());
                            intExpiryOffset = DBSQLProductExpiry.GetOffset(scConnectionPCS, strProductCode, false);

                            // The expiry is the transaction time plus the product's offset in
                            // days. Example: an offset of 3 with 5 warning days gives about 3 days
                            // left, which is less than 5, so the user is asked first. Answering No
                            // returns early, and the inner finally clears the staging tables.
                            dtExpiryDate = dtTransactionDate.AddDays(intExpiryOffset);

                            if (intWarningDays > 0)
                            {
                                if ((dtExpiryDate - DateTime.Now).TotalDays < intWarningDays)
                                {
                                    if (!await YesNoError("WARNING : Carton Expiry Date", "Carton expiry date is less than permitted. Do you want to proceed?", "Yes", "No"))
                                        return;
                                }
                            }

                            // One row per unit, so each picked carton gets its own transaction ID
                            // from the insert below.
                            for (int i = 0; i < intQty; i++)
                            {
                                var objRow = m_dtTransactions.NewRow();

                                objRow["fldProductCode"] = pProduct.ProductCode;
                                objRow["fldGradeCode"] = pProduct.ProductGrade;
                                objRow["fldTransactionFresh"] = true;
                                objRow["fldPackageCode"] = pProduct.ProductPackage ?? "";
                                objRow["fldTransactionDateTime"] = dtTransactionDate;
                                objRow["fldTransactionExpiryOffset"] = intExpiryOffset;
                                objRow["fldTransactionExpiryDate"] = dtExpiryDate;
                                objRow["fldTransactionPieces"] = intPieces;
                                objRow["fldTransactionExport"] = pProduct.ProductExport;
                                objRow["fldTransactionCarton"] = !pProduct.ProductPiecesDependent;
                                objRow["fldProductEAN"] = pProduct.ProductEANBarcode;
                                objRow["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                                objRow["fldTransactionNetWeight"] = decDividedWeight;
                                objRow["fldTransactionPC"] = AppSettings.Instance.DeviceName;
                                objRow["fldBatchID"] = lngBatchID;
                                objRow["fldTransactionSold"] = true;
                                objRow["fldExternalSerial"] = "";
                                objRow["fldTransactionCustomer"] = strTransactionCustomer;
                                objRow["fldTransactionTareWeight"] = 0;
                                // These column names must match the TRANSACTION schema loaded in
                                // Init, including fldTransactionOrderID, which Init adds to the
                                // table when it is missing.
                                objRow["fldTrasnactionNote"] = strTansactionNote;
                                objRow["fldTransactionStateID"] = m_lngSoldStateID;
                                objRow["fldTransactionPrice"] = pProduct.ProductPrice;
                                objRow["fldTransactionSupplier"] = "";
                                objRow["fldTransactionOrderID"] = soOrder.OrderID;
                                m_dtTransactions.Rows.Add(objRow);
                            }

                            // The insert returns the fldTransactionID values it generated, and the
                            // serial notes, print jobs and logging below use those IDs.
                            DataTable dtTransactionsCreated = SqlBulkOperations.BulkInsert(scConnectionPCS, "TRANSACTION", new string[] { "fldTransactionID" }, new string[] { "fldTransactionID" }, m_dtTransactions, false);
                            

                            soOrderDetail.OrderItemQuantity += intQty;
                            soOrderDetail.OrderItemWeight += decWeight;

                            // Carton counts are re-read from the database and then raised only for
                            // lines whose type is not PCS, or when m_blnCartonCountIncrement is
                            // set. The raise happens only when auto carton counting is on.
                            if (ReturnItemType(soOrderDetail) != "PCS" || m_blnCartonCountIncrement)
                            {
                                soOrderDetail.GetCartonCounts(scConnectionSMS);
                                soOrder.GetLatestCounts(scConnectionSMS);

                                if (AppSettings.Instance.PCSOrderPickingAutoCartonCount)
                                {
                                    soOrderDetail.OrdersDetailCartonCount += intQty;
                                    soOrderDetail.OrdersDetailCartonPicked += intQty;
                                    soOrder.OrderCartonCount += intQty;
                                }
                            }

                            List<long> loggingIDs = new List<long>();
                            foreach (DataRow dataRow in dtTransactionsCreated.Rows)
                            {
                                string strPrefix = dataRow["fldTransactionID"].ToString();
                                long transId = Converters.ConvertToLong(strPrefix);
                                //if serial no is substitute then attach "S"
                                if (soOrderDetail.ProductReplacementCodes.Contains(strProductCode))
                                {
                                    strPrefix = "S" + strPrefix;
                                }

                                soOrderDetail.OrderItemNote = AppendSerialNoteByKey("SERIAL NO:", soOrderDetail.OrderItemNote, strPrefix);

                                // One print job with one copy is queued per transaction, and only
                                // when printing is requested on manual pick and a mobile printer
                                // is available.
                                if (m_blnPrintOnManual && AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                                {
                                    var objRow = m_dtMobilePrinting.NewRow();

                                    objRow["MobileLabelPrinterID"] = AppSettings.Instance.MobileLabelPrinterID;
                                    objRow["MobileLabelTypeID"] = m_lngMobileLabelID;
                                    objRow["PrimaryKey"] = transId;
                                    objRow["CreatedDate"] = DateTime.Now;
                                    objRow["PrintedDate"] = DBNull.Value;
                                    objRow["PrintError"] = DBNull.Value;
                                    objRow["Copies"] = 1;
                                    m_dtMobilePrinting.Rows.Add(objRow);
                                }
                                loggingIDs.Add(transId);
                            }

                            // Every new transaction ID is tracked against the order pick, and all
                            // of them go into one log entry joined by commas.
                            DBSQLTransaction.TrackOrderPick(scConnectionPCS, loggingIDs, null);

                            DBSQLLog.LogTransaction(scConnectionPCS, string.Join(",", loggingIDs), "Manual Pick", $"Manually picked and entered (Qty={intQty}, Wgt={decWeight}).");

                            // Only m_blnPrintOnManual is tested here, so when no printer was
                            // available the print job table is inserted with no rows added.
                            if (m_blnPrintOnManual)
                            {
                                SqlBulkOperations.BulkInsert(scConnectionPCS, "MobileLabelPrintJobs", new string[] { "MobileLabelPrintJobID" }, new string[] { "MobileLabelPrintJobID" }, m_dtMobilePrinting, false);
                            }

                            soOrderDetail.Changed();
                            soOrderDetail.SetDescription();

                            // The line is locked before its updated row is written back. A failed
                            // line or count update throws an alert after the transactions above
                            // were already inserted.
                            LockLineItem(scConnectionSMS, soOrderDetail);

                            if (DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, soOrderDetail) < 1)
                            {
                                throw new AlertException("Unable to update Order Detail row!");
                            }

                            if (DBSQLSMSOrder.UpdateCartonCounts(scConnectionSMS, soOrder) < 1)
                            {
                                throw new AlertException("Unable to update carton counts!");
                            }

                            OrderDetailList[ItemIndex] = soOrderDetail;
                            SelectedOrder = soOrder;
                        }
                        finally
                        {
                            // Clearing in finally keeps these shared staging tables empty for the
                            // next pick, even after an early return or an exception.
                            m_dtTransactions.Clear();
                            m_dtMobilePrinting.Clear();
                        }

                        // Runs against the stored line only when the pick reached this point. The
                        // early returns above skip it.
                        CheckOrderPicked(OrderDetailList[ItemIndex]);

                        scConnectionSMS.Close();
                    }

                    scConnectionPCS.Close();
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion Generic Functions

        #region Events

        /// <summary>
        /// Clearing the busy flag lets scans through while this page is visible.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }

        /// <summary>
        /// Saves the summed carton counts and releases the line locks when the page goes away.
        /// Scanning is marked busy afterwards even if that work fails, because the exception is
        /// handled before the flag is set.
        /// </summary>
        protected async override void ViewIsDisappearing(object sender, EventArgs e)
        {
            try
            {
                SumCartonCounts();
                UnlockAll();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", false);
            }
            m_blnScannerBusy = true;
        }

        #endregion Events

        #region Init

        /// <summary>
        /// Loads everything the page needs for an SMSOrder or a ProductOrders object. Any other
        /// init data leaves the page unloaded, but the loading state still ends in the finally
        /// block. The order of steps matters. Configs are read first. The order ID column is
        /// ensured before the TRANSACTION schema is read, so the staging table includes it. The
        /// order is locked before its details are loaded.
        /// </summary>
        public override async void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);

            try
            {
                if (initData is SMSOrder || initData is ProductOrders)
                {
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        try
                        {
                            if (initData is ProductOrders)
                            {
                                OrderNoLabel = "Product Code:";
                            }
                            else
                            {
                                OrderNoLabel = "Order No:";
                            }
                            await SetConfigsAsync(scConnection);

                            // ScanChild writes fldTransactionOrderID, so a nullable INT column is
                            // added when it is missing, before the schema below is read.
                            if (!DBSQLGeneral.CheckColumnExists(scConnection, "TRANSACTION", "fldTransactionOrderID"))
                            {
                                DBSQLGeneral.AddColumn(scConnection, "[TRANSACTION]", "fldTransactionOrderID", "INT", "NULL");
                            }

                            m_dtTransactions = DBSQLGeneral.GetTableSchema(scConnection, "TRANSACTION");
                            m_dtScanLogs = DBSQLGeneral.GetTableSchema(scConnection, "xScanLog");

                            // Without the print job table, the label ID stays -1 and the print
                            // staging table keeps no columns.
                            if (DBSQLGeneral.TableExists(scConnection, "MobileLabelPrintJobs"))
                            {
                                m_lngMobileLabelID = DBSQLMobileLabelPrinter.GetLabelID(MyDeclaration.SQLConnectionString, "cartonlabel");
                                m_dtMobilePrinting = DBSQLGeneral.GetTableSchema(scConnection, "MobileLabelPrintJobs");
                            }

                            m_lstAbbreviatedTypes = await App.Database.GetxAbbreviatedTypes();
                            m_lstProductSubstitutes = await App.Database.GetProductSubstitutes();

                            PalletLocations = App.Database.GetPalletLocations();

                            TransactionPCs = await App.Database.GetTransactionPCs("PCS");

                            // The first transaction PC becomes the default choice. An empty list
                            // leaves the selection unset.
                            if (TransactionPCs.Count > 0)
                            {
                                SelectedTransactionPC = TransactionPCs[0];
                            }

                            NoProductSelectedDate = DateTime.Now;

                            // A product entry point shows its first attached order. A product with
                            // no orders stops the load with an alert.
                            if (initData is ProductOrders)
                            {
                                ProductOrder = initData as ProductOrders;

                                if (ProductOrder.Orders.Count > 0)
                                {
                                    SelectedOrder = ProductOrder.Orders[0];
                                }
                                else
                                {
                                    throw new AlertException("No available orders attached to this product! Please see supervisor!");
                                }
                            }
                            else
                            {
                                SelectedOrder = initData as SMSOrder;
                            }

                            // When IsCyreBex is set, the previous location is the device's own
                            // location, or null when no loaded location has that ID.
                            if (IsCyreBex)
                            {
                                PreviousLocation = PalletLocations.Where(x => x.PalletLocationID == AppSettings.Instance.MyLocationID).FirstOrDefault();
                            }
                            else
                            {
                                SetNonTraceableLocation();
                            }

                            LockAll();

                            // Looked up once here and then written into every transaction row
                            // ScanChild creates.
                            m_lngSoldStateID = DBSQLTransactionState.GetID(scConnection, "sold");

                            await SetOrderDetails(scConnection);

                            // The first line is selected only after SetOrderDetails has loaded the
                            // order lines.
                            SelectFirstIndex();
                        }
                        finally
                        {
                            scConnection.Close();
                        }
                    }

                    // Attachments and carton totals are loaded after the database connection is
                    // closed.
                    if (IsOrderAttachments)
                    {
                        await GetAttachments();
                    }

                    TotalCartonCount();
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Handles data returned from a page this one opened. A returned ProductFamily is picked
        /// child by child through ProcessMultiple. Any other returned data is ignored apart from
        /// showing and ending the loading state.
        /// </summary>
        public async override void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);

            try
            {
                await ScreenLoading("Loading...");

                if (returnedData is ProductFamily pfFamily)
                {
                    await ProcessMultiple(pfFamily);
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion
    }
}
