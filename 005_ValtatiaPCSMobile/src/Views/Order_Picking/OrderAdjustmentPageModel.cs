/*
 * Runs a page where an operator changes what was picked on an order and records credits against
 * it, with SelectedMode switching between the order and its linked credit order. Init loads the
 * order, either passed in or found by a parsed ID, with its lines and any existing credit and its
 * lines, and reads the transaction table schema, a carton-count setting and the "sold" state ID
 * that every later pick reuses. Scans and product families go through ScanQty, which finds or
 * creates the line and then records the units with ManualPick (sold transaction rows plus SMS line
 * updates) or AddCredit (a more negative credit line plus stock put back). A product chosen on the
 * product page only adds a line with zero quantity. Adjust replaces a line's quantity by clearing
 * it and redoing that step, and Sign passes both IDs to the proof-of-delivery page.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using FreshMvvm;
using System.Data;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;

namespace Valtatia.PCS.Mobile.Views.Order_Picking
{
    /// <summary>
    /// Implements IBarcodeListener so scanner input arrives in BarcodeScanned. Most work uses two
    /// connections: the PCS connection string for transactions and stock, and the SMS connection
    /// string for order headers and lines.
    /// </summary>
    public class OrderAdjustmentPageModel : BasePageModel, IBarcodeListener
    {
        private const string CREDIT_KEY = "CREDIT: ";
        private const string ISSUED_KEY = "ISSUED: ";
        /// <summary>
        /// Lines of the picked order, replaced wholesale by GetOrderAndCredit; the setter raises a
        /// change so the view rebinds to the new collection.
        /// </summary>
        private ObservableRangeCollection<SMSOrderDetail> m_lstOrderDetails = new ObservableRangeCollection<SMSOrderDetail>();
        public ObservableRangeCollection<SMSOrderDetail> OrderDetailList { get { return m_lstOrderDetails; } set { m_lstOrderDetails = value; RaisePropertyChanged("OrderDetailList"); } }
        private SMSOrder m_oOrder;
        public SMSOrder SelectedOrder { get { return m_oOrder; } set { m_oOrder = value; RaisePropertyChanged("SelectedOrder"); } }
        /// <summary>
        /// The order line being worked on. NewOrder points it at the line for the scanned product,
        /// and ManualPick, Clear, AdjustPick and Delete all act on it, so it must be set before any
        /// of them run.
        /// </summary>
        private SMSOrderDetail m_odOrderDetail;
        public SMSOrderDetail SelectedOrderDetail { get { return m_odOrderDetail; } set { m_odOrderDetail = value; RaisePropertyChanged("SelectedOrderDetail"); } }
        private ObservableRangeCollection<SMSOrderDetail> m_lstCreditDetails = new ObservableRangeCollection<SMSOrderDetail>();
        public ObservableRangeCollection<SMSOrderDetail> CreditDetailList { get { return m_lstCreditDetails; } set { m_lstCreditDetails = value; RaisePropertyChanged("CreditDetailList"); } }
        /// <summary>
        /// Credit order tied to SelectedOrder; null until GetOrderAndCredit finds one or NewCredit
        /// creates one on the first credit scan.
        /// </summary>
        private SMSOrder m_oCredit;
        public SMSOrder SelectedCredit { get { return m_oCredit; } set { m_oCredit = value; RaisePropertyChanged("SelectedCredit"); } }
        private SMSOrderDetail m_odCreditDetail;
        public SMSOrderDetail SelectedCreditDetail { get { return m_odCreditDetail; } set { m_odCreditDetail = value; RaisePropertyChanged("SelectedCreditDetail"); } }
        /// <summary>
        /// Type abbreviations from the local database, used by ReturnItemType to resolve a line's
        /// unit type and handed to ClearLinePick.
        /// </summary>
        private List<xAbbreviatedType> m_lstAbbreviatedTypes = new List<xAbbreviatedType>();
        private string m_strSelectedMode = "PICKING";
        /// <summary>
        /// Only the exact, case-sensitive value "CREDIT" turns IsCredit on; any other value,
        /// "credit" included, turns it off and puts the page in picking mode.
        /// </summary>
        public string SelectedMode { get { return m_strSelectedMode.ToString(); } set { m_strSelectedMode = value; IsCredit = (m_strSelectedMode == "CREDIT"); RaisePropertyChanged("SelectedMode"); } }
        private bool m_blnIsCredit = false;
        public bool IsCredit { get { return m_blnIsCredit; } set { m_blnIsCredit = value; RaisePropertyChanged("IsCredit"); } }
        /// <summary>
        /// Read in Init from the "CartonCountIncrementEACH" setting, FALSE by default. When true,
        /// ManualPick refreshes carton counts even for lines whose type resolves to PCS.
        /// </summary>
        private bool m_blnCartonCountIncrement = false;
        /// <summary>
        /// State ID for "sold", looked up once in Init and written into every transaction row
        /// ManualPick inserts.
        /// </summary>
        private long m_lngSoldStateID = 0;
        /// <summary>
        /// Location passed to the stock lookups and stock increases made for credits.
        /// </summary>
        private long m_lngLocationID = 0;
        public Command SignCommand { get; }
        public Command AddProductCommand { get; }
        public Command DeleteCommand { get; }
        /// <summary>
        /// Wires the view's commands to their handlers; all three handlers are async void and deal
        /// with their own errors.
        /// </summary>
        public OrderAdjustmentPageModel()
        {
            SignCommand = new Command(Sign);
            AddProductCommand = new Command(AddProduct);
            DeleteCommand = new Command(Delete);
        }
        /// <summary>
        /// async void, so the caller does not wait for loading to finish. initData is either an
        /// SMSOrder or a value whose text parses as an int order ID; any other value loads no order
        /// but still reads the settings below. Errors are shown by ManageExceptions and the loading
        /// screen is always closed.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                if (initData is SMSOrder)
                {
                    SelectedOrder = initData as SMSOrder;
                    GetOrderAndCredit();
                }
                else
                {
                    int nSelectedOrderID = 0;
                    if (int.TryParse(initData.ToString(), out nSelectedOrderID))
                    {
                        SelectedOrder = DBSQLSMSOrder.GetPickOrder(nSelectedOrderID);
                        GetOrderAndCredit();
                    }
                }
                // The schema of the TRANSACTION table becomes the staging table for ManualPick, so
                // picking needs Init to have finished first.
                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    scConnection.Open();
                    m_dtTransactions = DBSQLGeneral.GetTableSchema(scConnection, "TRANSACTION");
                    m_blnCartonCountIncrement = (await GetConfigBoolean(scConnection, "CartonCountIncrementEACH", "FALSE", "CartonCountIncrementEACH: increment carton count on each."));
                    m_lngSoldStateID = DBSQLTransactionState.GetID(scConnection, "sold");
                    scConnection.Close();
                }
                // Loaded last; if anything above throws, the abbreviation list stays empty and
                // ReturnItemType falls back to its fixed spellings.
                m_lstAbbreviatedTypes = await App.Database.GetxAbbreviatedTypes();
            }
            catch (Exception eException)
            {
                await ManageExceptions(eException);
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// A scan is dropped while another is still being processed or while the page is hidden
        /// (ViewIsDisappearing sets the flag). The flag is reset in finally so that a failing scan
        /// does not lock out later ones.
        /// </summary>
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
                    m_blnScannerBusy = false;
                }
            }
        }
        /// <summary>
        /// Turns a scan into a quantity entry. An unparsable barcode becomes an "Invalid barcode!"
        /// alert. With AllowProductFamilyScan on, the barcode's EAN goes to the family selector;
        /// otherwise the operator is asked for a quantity for that single product.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbologyName)
        {
            await ScreenLoading("Loading...");
            try
            {
                ProductBarcodeEntity objBarcode = Helpers.Barcode.BarcodeHelper.ParseBarcode(strBarcode, strSymbologyName, true);
                if (objBarcode == null) throw new AlertException("Invalid barcode!");
                if (AppSettings.Instance.AllowProductFamilyScan)
                {
                    await SelectProductFamilyWithQty(objBarcode.ProductEANBarcode);
                }
                else
                {
                    await ScanBarcode(objBarcode);
                }
            }
            catch (Exception eExcpetion)
            {
                await ManageExceptions(eExcpetion);
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Awaited by ProcessBarcode, whose try/catch shows what fails here (a product SMS lacks)
        /// as an alert. A quantity of 0 or less does nothing.
        /// </summary>
        private async Task ScanBarcode(ProductBarcodeEntity pbeBarcode)
        {
            string strProductCode = pbeBarcode.ProductCode;
            bool blnWeightBased = false;
            // Missing weight-base and fixed-weight values count as false and 0.
            if (pbeBarcode.ProductWeightBase.HasValue) blnWeightBased = pbeBarcode.ProductWeightBase.Value;
            decimal decWeight = 0;
            if (pbeBarcode.ProductFixedWeight.HasValue) decWeight = pbeBarcode.ProductFixedWeight.Value;
            int intPieces = pbeBarcode.Pieces;
            int intQty = await InputNumber(pbeBarcode.ProductCode, "Enter qty...", strOk: "Ok", strCancel: "Cancel");
            if (intQty > 0) await ScanQty(strProductCode, blnWeightBased, intQty, decWeight, intPieces);
        }
        /// <summary>
        /// Records one family member without a prompt: its quantity comes from the family entry,
        /// and weight and pieces come from the local product record rather than from a barcode.
        /// </summary>
        private async Task ScanChild(ProductFamily.ProductChild child)
        {
            Product product = App.Database.GetProduct(child.ProductCode);
            string strProductCode = product.ProductCode;
            int intQty = child.Qty;
            bool blnWeightBased = false;
            if (product.ProductWeightBase.HasValue) blnWeightBased = product.ProductWeightBase.Value;
            decimal decWeight = 0;
            if (product.ProductFixWeight.HasValue) decWeight = product.ProductFixWeight.Value;
            int intPieces = product.ProductPieces;
            await ScanQty(strProductCode, blnWeightBased, intQty, decWeight, intPieces);
        }
        /// <summary>
        /// The mode picks the target document. NewCredit or NewOrder runs first so that
        /// SelectedCreditDetail or SelectedOrderDetail points at the product's line before
        /// ScanCredit or Scan books the units against it.
        /// </summary>
        private async Task ScanQty(string strProductCode, bool blnWeightBased, int intQty, decimal decWeight, int intPieces)
        {
            if (IsCredit)
            {
                NewCredit(strProductCode, blnWeightBased, intQty, decWeight, intPieces);
                await ScanCredit(intQty);
            }
            else
            {
                NewOrder(strProductCode, blnWeightBased, intQty, decWeight, intPieces);
                await Scan(intQty);
            }
        }
        /// <summary>
        /// Exceptions from opening the connection or from ManualPick reach the caller's try/catch.
        /// </summary>
        private async Task Scan(int intQty = 1)
        {
            if (SelectedOrderDetail != null)
            {
                // Both connections stay open across ManualPick, which writes transactions on the
                // first and line and order updates on the second.
                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    using (SqlConnection scConnectionSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
                    {
                        await scConnectionSMS.OpenAsync();
                        ManualPick(scConnection, scConnectionSMS, intQty);
                        scConnectionSMS.Close();
                    }
                    scConnection.Close();
                }
            }
        }
        /// <summary>
        /// Credit version of Scan: with no credit line selected nothing happens, otherwise
        /// AddCredit books the quantity using both connections.
        /// </summary>
        private async Task ScanCredit(int intQty = 1)
        {
            if (SelectedCreditDetail != null)
            {
                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    using (SqlConnection scConnectionSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
                    {
                        await scConnectionSMS.OpenAsync();
                        AddCredit(scConnection, scConnectionSMS, intQty);
                        scConnectionSMS.Close();
                    }
                    scConnection.Close();
                }
            }
        }
        /// <summary>
        /// Replaces the selected line's quantity in the current mode. Both connections are opened
        /// here and shared by the adjust step. A missing selection or a database error becomes an
        /// alert through ManageExceptions.
        /// </summary>
        public async void Adjust()
        {
            await ScreenLoading("Loading...");
            try
            {
                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    using (SqlConnection scConnectionSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
                    {
                        await scConnectionSMS.OpenAsync();
                        if (IsCredit)
                        {
                            await AdjustCredit(scConnection, scConnectionSMS);
                        }
                        else
                        {
                            await AdjustPick(scConnection, scConnectionSMS);
                        }
                        scConnectionSMS.Close();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception eExcpetion)
            {
                await ManageExceptions(eExcpetion);
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// The prompt shows the current picked quantity with no decimals. Any entry of 0 or more
        /// replaces it: for example, with 7 picked, entering 3 clears the line and picks 3 new
        /// units, leaving 3. Entering 0 leaves the line cleared.
        /// </summary>
        private async Task AdjustPick(SqlConnection scConnection, SqlConnection scConnectionSMS)
        {
            if (SelectedOrderDetail == null) throw new AlertException("Invalid item selection!");
            var intQty = await InputNumber("Adjust Pick", $"Do you wish to change the current picked qty ({SelectedOrderDetail.OrderItemQuantity:F0})?", strOk: "Ok", strCancel: "Cancel");
            if (intQty > -1)
            {
                // Clearing first makes ManualPick's additions start from zero, so the entry
                // replaces the old quantity instead of adding to it.
                Clear(scConnection, scConnectionSMS);
                ManualPick(scConnection, scConnectionSMS, intQty);
            }
        }
        private async Task AdjustCredit(SqlConnection scConnection, SqlConnection scConnectionSMS)
        {
            if (SelectedCreditDetail == null) throw new AlertException("Invalid item selection!");
            var intQty = await InputNumber("Credit", $"Do you wish to change the current credit ({SelectedCreditDetail.OrderItemQuantity:F0})?", strOk: "Ok", strCancel: "Cancel");
            if (intQty > -1)
            {
                // Credit quantities are held as negatives. The units the old credit put back (its
                // newest stock rows) are taken out again, then resetting to 0 and subtracting the
                // entered quantity makes the line equal to minus that value, for example 5 gives -5.
                foreach (var tCredited in DBSQLTransaction.GetYoungestTransactions(scConnection, null, SelectedCreditDetail.ProductCode, m_lngLocationID).Take((int)-SelectedCreditDetail.OrderItemQuantity))
                    DBSQLTransaction.SetTransactionSoldState(scConnection, tCredited.TransactionID, SelectedCreditDetail.ProductCode, "sold", true);
                // Only the in-memory quantity is reset; AddCredit's UpdateOrderDetail then saves
                // the final value. For example, an old credit of -4 with 5 entered sets four
                // transactions back to sold, makes the line -5 and puts 5 units back into stock.
                ClearCredit();
                AddCredit(scConnection, scConnectionSMS, intQty);
            }
        }
        /// <summary>
        /// Undoes a line's pick. ClearLinePick runs while the line still holds its old quantities
        /// and notes. The fields are then zeroed, the serial and pallet parts of the note are cut
        /// off, the order's carton counts and the line are saved to SMS, and the picked flag is
        /// written as false.
        /// </summary>
        private void Clear(SqlConnection scConnection, SqlConnection scConnectionSMS)
        {
            SelectedOrderDetail.ClearLinePick(scConnection, SelectedOrder, m_lstAbbreviatedTypes, m_blnCartonCountIncrement);
            SelectedOrderDetail.OrderItemQuantity = 0.0m;
            SelectedOrderDetail.OrderItemWeight = 0.0m;
            SelectedOrderDetail.OrdersDetailCartonCount = 0;
            SelectedOrderDetail.OrdersDetailCartonPicked = 0;
            // Each call cuts the note at the key's first occurrence. "Urgent SERIAL NO: 101, 102"
            // becomes "Urgent". Anything written after the serial list, such as a pallet section,
            // goes with it.
            SelectedOrderDetail.OrderItemNote = ClearNoteByKey(SelectedOrderDetail.OrderItemNote, "SERIAL NO");
            SelectedOrderDetail.OrderItemNote = ClearNoteByKey(SelectedOrderDetail.OrderItemNote, "PALLET NO");
            SelectedOrderDetail.ProductPick = false;
            SelectedOrder.UpdateCartonCounts(scConnectionSMS);
            SelectedOrderDetail.UpdateOrderDetail(scConnectionSMS);
            SelectedOrderDetail.SetPicked(scConnectionSMS);
            SelectedOrderDetail.Changed();
            SelectedOrderDetail.SetDescription();
        }
        /// <summary>
        /// Holds only the TRANSACTION schema between picks. Rows are added per pick and cleared in
        /// ManualPick's finally, so rows from a failed insert are not sent again with the next
        /// pick.
        /// </summary>
        DataTable m_dtTransactions = null;
        /// <summary>
        /// Books intQty units on the selected order line: one sold transaction row per unit is
        /// bulk-inserted, the generated IDs are read back, and the line's quantity, weight, carton
        /// counts and serial note are updated. The IDs are tracked and logged, the line and order
        /// counts are saved to SMS, and the line is marked picked once its quantity is reached.
        /// </summary>
        private void ManualPick(SqlConnection scConnectionPCS, SqlConnection scConnectionSMS, int intQty)
        {
            Product objProduct = App.Database.GetProduct(SelectedOrderDetail.ProductCode);
            try
            {
                string strCode = objProduct.ProductCode;
                int intPieces = objProduct.ProductPieces;
                decimal decCalculatedWeight = 0;
                if (objProduct.ProductFixWeight.HasValue) decCalculatedWeight = objProduct.ProductFixWeight.Value;
                decimal decTransactionNetWeight = 0;
                // The product's fixed weight is split across the units: fixed weight 12 with
                // quantity 4 gives each row 3, while the line weight below grows by the full 12. A
                // quantity of 0 keeps this at 0 and avoids dividing by zero.
                if (intQty > 0) decTransactionNetWeight = decCalculatedWeight / intQty;
                long lngBatchID = 0;
                long lngTransactionID = 0;
                DateTime dtDateTime = DateTime.Now;
                DateTime dtExpiryDate = DateTime.Now;
                bool blnWeightBased = false;
                if (objProduct.ProductWeightBase.HasValue) blnWeightBased = objProduct.ProductWeightBase.Value;
                int intExpiryOffset = 1;
                string strNote = "Order No: " + SelectedOrder.OrderID.ToString() + " / Customer: " + SelectedOrder.CompanyName;
                string strCustomer = SelectedOrder.CompanyName;
                // The batch is looked up by the order number with a transaction ID of 0. All rows
                // share one timestamp and an expiry date that is the product's offset in days
                // after now.
                lngBatchID = DBSQLBatch.CheckForBatchNo(scConnectionPCS, lngTransactionID, SelectedOrder.OrderID.ToString());
                intExpiryOffset = DBSQLProductExpiry.GetOffset(scConnectionPCS, strCode);
                dtExpiryDate = dtDateTime.AddDays(intExpiryOffset);
                // One row per unit, so a quantity of 3 gives three transactions, each marked sold
                // to the order's customer and carrying the order ID and note.
                for (int a = 0; a < intQty; a++)
                {
                    DataRow drTransaction = m_dtTransactions.NewRow();
                    drTransaction["fldProductCode"] = objProduct.ProductCode;
                    drTransaction["fldGradeCode"] = objProduct.ProductGrade;
                    drTransaction["fldTransactionFresh"] = true;
                    drTransaction["fldPackageCode"] = objProduct.ProductPackage ?? "";
                    drTransaction["fldTransactionDateTime"] = dtDateTime;
                    drTransaction["fldTransactionExpiryOffset"] = intExpiryOffset;
                    drTransaction["fldTransactionExpiryDate"] = dtExpiryDate;
                    drTransaction["fldTransactionPieces"] = intPieces;
                    drTransaction["fldTransactionExport"] = objProduct.ProductExport;
                    drTransaction["fldTransactionCarton"] = !objProduct.ProductPiecesDependent;
                    drTransaction["fldProductEAN"] = objProduct.ProductEANBarcode;
                    drTransaction["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                    drTransaction["fldTransactionNetWeight"] = decTransactionNetWeight;
                    drTransaction["fldTransactionPC"] = AppSettings.Instance.DeviceName;
                    drTransaction["fldBatchID"] = lngBatchID;
                    drTransaction["fldTransactionSold"] = true;
                    drTransaction["fldExternalSerial"] = "";
                    drTransaction["fldTransactionCustomer"] = strCustomer;
                    drTransaction["fldTransactionTareWeight"] = 0;
                    drTransaction["fldTrasnactionNote"] = strNote;
                    drTransaction["fldTransactionStateID"] = m_lngSoldStateID;
                    drTransaction["fldTransactionPrice"] = objProduct.ProductPrice;
                    drTransaction["fldTransactionSupplier"] = "";
                    drTransaction["fldTransactionOrderID"] = SelectedOrder.OrderID;
                    m_dtTransactions.Rows.Add(drTransaction);
                }
                // Returns the generated fldTransactionID values of the inserted rows, which the
                // loop below reads back.
                DataTable dtIDs = SqlBulkOperations.BulkInsert(scConnectionPCS, "TRANSACTION", new string[] { "fldTransactionID" }, new string[] { "fldTransactionID" }, m_dtTransactions);
                // On a NoSO order the ordered quantity grows with the picked quantity, so the line
                // never shows as short.
                if (SelectedOrder.IsNoSO) SelectedOrderDetail.ItemQuantity += intQty;
                SelectedOrderDetail.OrderItemQuantity += intQty;
                SelectedOrderDetail.OrderItemWeight += decCalculatedWeight;
                string strActualType = ReturnItemType(SelectedOrderDetail);
                // Carton counts are reloaded from SMS unless the line resolves to PCS and the
                // per-each setting is off. With auto carton counting on, the units are then added
                // on top: picking 3 cartons adds 3 to the line's count and picked count and 3 to
                // the order's count.
                if (strActualType != "PCS" || m_blnCartonCountIncrement)
                {
                    SelectedOrderDetail.GetCartonCounts(scConnectionSMS);
                    SelectedOrder.GetLatestCounts(scConnectionSMS);
                    if (AppSettings.Instance.PCSOrderPickingAutoCartonCount)
                    {
                        SelectedOrderDetail.OrdersDetailCartonCount += intQty;
                        SelectedOrderDetail.OrdersDetailCartonPicked += intQty;
                        SelectedOrder.OrderCartonCount += intQty;
                    }
                }
                List<long> lstAllTransactionIDs = new List<long>();
                foreach (DataRow r in dtIDs.Rows)
                {
                    string strTransID = r["fldTransactionID"].ToString();
                    long lngTransID = Converters.ConvertToLong(strTransID);
                    // When the picked product is one of the line's replacement codes, the note
                    // shows its ID with an "S" prefix; the numeric ID list for tracking and
                    // logging is unchanged.
                    if (SelectedOrderDetail.ProductReplacementCodes.Contains(strCode))
                    {
                        strTransID = "S" + strTransID;
                    }
                    // IDs go in newest first: a note "Urgent SERIAL NO: 101" becomes "Urgent
                    // SERIAL NO: 102, 101" after transaction 102.
                    SelectedOrderDetail.OrderItemNote = AppendSerialNoteByKey("SERIAL NO:", SelectedOrderDetail.OrderItemNote, strTransID);
                    lstAllTransactionIDs.Add(lngTransID);
                }
                DBSQLTransaction.TrackOrderPick(scConnectionPCS, lstAllTransactionIDs);
                DBSQLLog.LogTransaction(scConnectionPCS, string.Join(",", lstAllTransactionIDs.ToArray()), "Manual Pick", $"Manually picked and entered (Qty={intQty}, Wgt={decCalculatedWeight}).");
                SelectedOrderDetail.Changed();
                SelectedOrderDetail.SetDescription();
                SelectedOrderDetail.UpdateOrderDetail(scConnectionSMS);
                SelectedOrder.UpdateCartonCounts(scConnectionSMS);
                // The picked flag is only set here, never cleared; clearing is done by Clear.
                if (SelectedOrderDetail.IsQtyPicked())
                {
                    SelectedOrderDetail.ProductPick = true;
                    SelectedOrderDetail.SetPicked(scConnectionSMS);
                }
            }
            finally
            {
                m_dtTransactions.Clear();
            }
        }

        private void ClearCredit()
        {
            SelectedCreditDetail.OrderItemQuantity = 0.0m;
        }
        /// <summary>
        /// Credit quantities go down, so a line at -2 credited 3 more becomes -5. The line is saved
        /// to SMS before the stock is put back by CreditTransactions, so a stock error leaves the
        /// line already updated. The NoSO check reads the order, not the credit.
        /// </summary>
        private void AddCredit(SqlConnection scConnection, SqlConnection scConnectionSMS, int intQty)
        {
            if (SelectedOrder.IsNoSO) SelectedCreditDetail.ItemQuantity -= intQty;
            SelectedCreditDetail.OrderItemQuantity -= intQty;
            SelectedCreditDetail.Changed();
            SelectedCreditDetail.SetDescription();
            SelectedCreditDetail.UpdateOrderDetail(scConnectionSMS);
            // This checks the order line and not the credit line; in credit mode no order line
            // need be selected (its grid is hidden).
            if (SelectedOrderDetail?.IsQtyPicked() == true)
            {
                SelectedOrderDetail.ProductPick = true;
                SelectedOrderDetail.SetPicked(scConnectionSMS);
            }
            CreditTransactions(scConnection, intQty);
        }
        /// <summary>
        /// Returns intQty units of the credited product to stock at m_lngLocationID, recorded under
        /// the current operator and device name.
        /// </summary>
        private void CreditTransactions(SqlConnection scConnection, int intQty)
        {
            NonTraceable.IncreaseStockByQty(
                scConnection,
                SelectedCreditDetail.ProductCode,
                intQty,
                AppSettings.Instance.Operator.OperatorCode,
                m_lngLocationID,
                AppSettings.Instance.DeviceName);
        }
        /// <summary>
        /// Returns the trimmed text before the first occurrence of strKey, or the whole note
        /// trimmed when the key is absent.
        /// </summary>
        private string ClearNoteByKey(string strNote, string strKey)
        {
            int nIndexOf = strNote.IndexOf(strKey);
            if (strNote.Contains(strKey)) return strNote.Substring(0, nIndexOf).Trim();
            return strNote.Trim();
        }
        /// <summary>
        /// Resolves a line's unit type to "CTN", "KG", "PCS" or the type as found. Carton and kilo
        /// spellings in the upper-cased type win at once. Otherwise an abbreviation whose full or
        /// short text matches supplies its AbbreviatedType, which is checked again against those
        /// spellings as stored. If it is still neither, a pieces-dependent line becomes "PCS". For
        /// example "Box" mapped to "CTN" gives "CTN", and "Each" with no mapping on a
        /// pieces-dependent line gives "PCS".
        /// </summary>
        private string ReturnItemType(SMSOrderDetail objOrderDetail)
        {
            string strType = objOrderDetail.OrderItemType.ToUpper();

            switch (strType)
            {
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    strType = "CTN";
                    break;
                case "KG":
                case "KILO":
                    strType = "KG";
                    break;
            }
            if (strType == "CTN" || strType == "KG") return strType; //no override
            xAbbreviatedType type = m_lstAbbreviatedTypes.FirstOrDefault(c => c.FullString.ToUpper() == strType || c.AbbreviatedString.ToUpper() == strType);
            if (type != null && !string.IsNullOrWhiteSpace(type.AbbreviatedType)) strType = type.AbbreviatedType;
            switch (strType)
            {
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    strType = "CTN";
                    break;
                case "KG":
                case "KILO":
                    strType = "KG";
                    break;
                default:
                    if (objOrderDetail.ProductPiecesDependant) strType = "PCS";
                    break;
            }
            return strType;
        }
        /// <summary>
        /// When the key is present, the value plus ", " is inserted one character past the key,
        /// meaning after "SERIAL NO: ". Otherwise the key and value are appended, with a space
        /// first when the note has text; an empty note gives "SERIAL NO: 101".
        /// </summary>
        private string AppendSerialNoteByKey(string strKey, string strOrderNote, string strValue)
        {
            string strNoteText = strOrderNote;
            var nIndexOfTran = strNoteText.IndexOf(strKey) + (strKey.Length + 1);
            if (strNoteText.Contains(strKey))
            {
                return strNoteText.Insert(nIndexOfTran, strValue + ", ");
            }
            else
            {
                if (strNoteText.Length > 0)
                {
                    return strNoteText + " " + strKey + " " + strValue;
                }
                else
                {
                    return strNoteText + strKey + " " + strValue;
                }
            }
        }
        /// <summary>
        /// Makes SelectedCreditDetail the credit line for the product. On the first credit a new
        /// credit order is created from SelectedOrder and loaded by the number InsertOrder returns.
        /// An existing line for the product is reused; otherwise a new line is inserted at the top
        /// of the list and selected.
        /// </summary>
        private void NewCredit(string strProductCode, bool blnWeightBased, decimal decQty, decimal decWgt, decimal decPieces)
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
            {
                scConnection.Open();
                if (SelectedCredit == null)
                {
                    // The "CR" prefix starts the new credit's invoice number, and the credit takes
                    // its company and reference from SelectedOrder.
                    int intNextInvoiceNo = InsertOrder(scConnection, "CR");
                    SelectedCredit = DBSQLSMSOrder.GetPickOrder(scConnection, intNextInvoiceNo);
                }
                SelectedCreditDetail = CreditDetailList.FirstOrDefault(i => i.ProductCode == strProductCode);
                if (SelectedCreditDetail == null)
                {
                    var newOd = AddCreditDetail(scConnection, SelectedCredit.OrderID, SelectedCredit.CompanyID, strProductCode, blnWeightBased, decQty, decWgt, decPieces);
                    CreditDetailList.Insert(0, newOd);
                    SelectedCreditDetail = CreditDetailList[0];
                }
                scConnection.Close();
            }
        }
        /// <summary>
        /// Adds a credit line priced for the company at today's date, using pricing level -1 when
        /// the company is not in the local database. A product missing from the local SMS product
        /// table stops this with an alert before anything is written.
        /// </summary>
        private SMSOrderDetail AddCreditDetail(SqlConnection scConnection, int intOrderID, int intCompanyID, string strProductCode, bool blnWeightBased, decimal decQty, decimal decWgt, decimal decPieces)
        {
            decimal decPrice = 0;
            int intPricingLevel = -1;
            var company = App.Database.GetCompany(intCompanyID);
            if (company != null) intPricingLevel = company.CompanyPricingLevel;
            SMSProduct objSmsProduct = App.Database.GetSMSProduct(strProductCode);
            if (objSmsProduct == null) throw new AlertException("Product (" + strProductCode + ") does not exist in SMS, Please check data!");
            decPrice = new Common.SMSPricings(AppSettings.Instance.SQLConnectionString, AppSettings.Instance.SQLSMSConnectionString).GetCompanyProductPriceLogic(
               strProductCode,
               intCompanyID,
               DateTime.Now,
               intPricingLevel);



            return DBSQLSMSOrderDetail.InsertOrAdd(
                scConnection,
                intOrderID,
                objSmsProduct.ProductID,
                decPrice, 
                decWgt,
                blnWeightBased,
                "", 
                decQty,
                objSmsProduct.ProductTypeOrder);
        }
        /// <summary>
        /// Order version of NewCredit. It never creates an order, so SelectedOrder must already be
        /// loaded; a product without a line gets a new one at the top of the list.
        /// </summary>
        private void NewOrder(string strProductCode, bool blnWeightBased, decimal decQty, decimal decWgt, decimal decPieces)
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
            {
                scConnection.Open();
                SelectedOrderDetail = OrderDetailList.FirstOrDefault(i => i.ProductCode == strProductCode);
                if (SelectedOrderDetail == null)
                {
                    var newOD = AddOrderDetail(scConnection, SelectedOrder.OrderID, SelectedOrder.CompanyID, strProductCode, blnWeightBased, decQty, decWgt, decPieces);
                    OrderDetailList.Insert(0, newOD);
                    SelectedOrderDetail = OrderDetailList[0];
                }
                scConnection.Close();
            }
        }
        /// <summary>
        /// Same pricing, product check and insert as AddCreditDetail, applied to the picked order.
        /// </summary>
        private SMSOrderDetail AddOrderDetail(SqlConnection scConnection, int intOrderID, int intCompanyID, string strProductCode, bool blnWeightBased, decimal decQty, decimal decWgt, decimal decPieces)
        {
            decimal decPrice = 0;
            int intPricingLevel = -1;
            var company = App.Database.GetCompany(intCompanyID);
            if (company != null) intPricingLevel = company.CompanyPricingLevel;
            SMSProduct objSmsProduct = App.Database.GetSMSProduct(strProductCode);
            if (objSmsProduct == null) throw new AlertException("Product (" + strProductCode + ") does not exist in SMS, Please check data!");
            decPrice = new Common.SMSPricings(AppSettings.Instance.SQLConnectionString, AppSettings.Instance.SQLSMSConnectionString).GetCompanyProductPriceLogic(
                strProductCode,
                intCompanyID,
                DateTime.Now,
                intPricingLevel);



            return DBSQLSMSOrderDetail.InsertOrAdd(
                scConnection,
                intOrderID,
                objSmsProduct.ProductID,
                decPrice, 
                decWgt,
                blnWeightBased,
                "", 
                decQty,
                objSmsProduct.ProductTypeOrder);
        }
        /// <summary>
        /// Creates an order header with fixed defaults and returns what DBSQLSMSOrder.InsertOrder
        /// gives back. The invoice number is the prefix plus the time as HHmmss, so "CR" at
        /// 14:32:05 gives "CR143205". The operator's employee ID is used as both picker and
        /// container, the credit reason and freight company are the "N/A" entries, and the
        /// reference is the picked order's ID.
        /// </summary>
        private int InsertOrder(SqlConnection scConnectionSMS, string strPrefix)
        {
            DateTime dtOrderDate = DateTime.Now;
            string strCustomerOrderNo = "";
            bool blnPicked = false;
            bool blnPacked = false;
            DateTime dtPickingCompleteDate = DateTime.Now;
            bool blnInvoice = false;
            string strInvoiceNo = "";
            bool blnInvoicePrinted = false;
            int intCompanyID = SelectedOrder.CompanyID;
            string strOrdersNote = "Created from " + AppSettings.Instance.DeviceName;
            bool blnNoSO = false;
            bool? blnInquiry = false;
            bool? blnSpecial = false;
            int intContainerID = 0;
            string strOrdersProdExp = "";
            bool? blnAllocationConfirmed = false;
            DateTime? dtConfirmationDate = DateTime.Now;
            bool? blnLTL = true;
            string strOrderReference = SelectedOrder.OrderID.ToString();
            string strTotalSSCCCode = "";
            int intExpiryPeriodFresh = 0;
            int intExpiryPeriodFrozen = 0;
            bool blnExport = false;
            decimal? decSimpleCost = 0;
            int intCreditReasonID = 0;
            int intPickerID = 0;
            int intPackerID = 0;
            int intFreightCompanyID = 0;
            intPickerID = DBSQLEmployee.GetEmployeeID(scConnectionSMS, AppSettings.Instance.Operator);
            dtPickingCompleteDate = DateTime.Now;
            strInvoiceNo = strPrefix + string.Format("{0:HHmmss}", DateTime.Now);
            intCreditReasonID = DBSQLCreditReason.GetCreditReasonID(scConnectionSMS, "N/A");
            intContainerID = intPickerID;
            intFreightCompanyID = DBSQLFreightCompany.GetFreightCompanyID(scConnectionSMS, "N/A");
            return DBSQLSMSOrder.InsertOrder(scConnectionSMS, intPickerID, dtOrderDate, strCustomerOrderNo, blnPicked, blnPacked, dtPickingCompleteDate, blnInvoice, strInvoiceNo, blnInvoicePrinted, intCompanyID, strOrdersNote, blnNoSO, blnInquiry, blnSpecial, 0, intPackerID, strOrdersProdExp, blnAllocationConfirmed, dtConfirmationDate, blnLTL, null, null, strOrderReference, strTotalSSCCCode, intCreditReasonID, intContainerID, intFreightCompanyID, blnExport, decSimpleCost, null, null, null, null, null, null, null, null, intExpiryPeriodFresh, intExpiryPeriodFrozen, 0);
        }
        /// <summary>
        /// Reloads both line lists from SMS. SelectedCredit is set even when no credit exists
        /// (null), and in that case CreditDetailList keeps its earlier contents.
        /// </summary>
        private void GetOrderAndCredit()
        {
            if (SelectedOrder != null)
            {
                var lstOrderDetails = DBSQLSMSOrderDetail.GetOrderDetailsByID(AppSettings.Instance.SQLSMSConnectionString, SelectedOrder.OrderID);
                OrderDetailList = new ObservableRangeCollection<SMSOrderDetail>(lstOrderDetails);
                SelectedCredit = DBSQLSMSOrder.GetCreditOrder(SelectedOrder.OrderID);
                if (SelectedCredit != null)
                {
                    lstOrderDetails = DBSQLSMSOrderDetail.GetOrderDetailsByID(AppSettings.Instance.SQLSMSConnectionString, SelectedCredit.OrderID);
                    CreditDetailList = new ObservableRangeCollection<SMSOrderDetail>(lstOrderDetails);
                }
            }
        }
        /// <summary>
        /// Opens proof of delivery for emailing, with a quick submission that returns to the root
        /// page afterwards. An order or credit ID is only passed when that document is loaded.
        /// </summary>
        private async void Sign()
        {
            try
            {
                EmailOrderCredit eSign = new EmailOrderCredit();
                if (SelectedOrder != null) eSign.OrderID = SelectedOrder.OrderID;
                if (SelectedCredit != null) eSign.CreditID = SelectedCredit.OrderID;
                eSign.Email = true;
                eSign.ReturnToRootAfterSubmission = true;
                eSign.QuickSubmission = true;
                eSign.Reprint = false;
                await CoreMethods.PushPageModel<Proof_Of_Delivery.ProofOfDeliveryPageModel>(eSign, false, true);
            }
            catch (Exception eExcpetion)
            {
                await ManageExceptions(eExcpetion);
            }
        }
        private async void AddProduct()
        {
            await CoreMethods.PushPageModel<ProductPageModel>(true);
        }
        private bool m_blnScannerBusy = false;
        /// <summary>
        /// Records each family member with a positive quantity in turn, waiting for each to finish;
        /// members with 0 are skipped.
        /// </summary>
        public async Task ProcessMultiple(ProductFamily pfFamily)
        {
            foreach (ProductFamily.ProductChild child in pfFamily.Children.Where(c => c.Qty > 0).ToList())
            {
                await ScanChild(child);
            }
        }
        /// <summary>
        /// Deletes the selected line of the current mode from SMS and removes it from the list only
        /// when a row was actually deleted; otherwise the operator gets an alert.
        /// </summary>
        private async void Delete()
        {
            try
            {
                await ScreenLoading("Loading...");
                int intRowsDeleted = 0;
                if (IsCredit)
                {
                    intRowsDeleted = DBSQLSMSOrderDetail.Delete(AppSettings.Instance.SQLSMSConnectionString, SelectedCreditDetail);
                    if (intRowsDeleted > 0) CreditDetailList.Remove(SelectedCreditDetail);
                }
                else
                {
                    intRowsDeleted = DBSQLSMSOrderDetail.Delete(AppSettings.Instance.SQLSMSConnectionString, SelectedOrderDetail);
                    if (intRowsDeleted > 0) OrderDetailList.Remove(SelectedOrderDetail);
                }
                if (intRowsDeleted < 1) throw new AlertException("Unable to remove the line item!");
            }
            catch (Exception eExcpetion)
            {
                await ManageExceptions(eExcpetion);
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Visibility drives the scanner flag: scans are accepted again when the page shows and are
        /// ignored while it is hidden.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = true;
        }
        /// <summary>
        /// Handles data returned from a pushed page. A Product only adds or selects its line with
        /// zero quantity and weight, without picking or moving stock. A ProductFamily is recorded
        /// through ProcessMultiple. Any other value does nothing.
        /// </summary>
        public override async void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);
            try
            {
                await ScreenLoading("Loading...");

                Product objProduct = returnedData as Product;
                if (objProduct != null)
                {
                    string strProductCode = objProduct.ProductCode;
                    bool blnWeightBased = false;
                    if (objProduct.ProductWeightBase.HasValue) blnWeightBased = objProduct.ProductWeightBase.Value;
                    int intPieces = objProduct.ProductPieces;
                    if(IsCredit)
                    {
                        NewCredit(strProductCode, blnWeightBased, 0, 0, intPieces);
                    }
                    else
                    {
                        NewOrder(strProductCode, blnWeightBased, 0, 0, intPieces);
                    }
                }
                else
                {
                    var pfChildFamily = returnedData as ProductFamily;
                    if (pfChildFamily != null)
                    {
                        await ProcessMultiple(pfChildFamily);
                    }
                }
            }
            catch (Exception eExcpetion)
            {
                await ManageExceptions(eExcpetion);
            }
            finally
            {
                ScreenFinished();
            }
        }
    }
}
