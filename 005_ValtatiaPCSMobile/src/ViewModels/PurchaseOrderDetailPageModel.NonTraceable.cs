/*
 * Receives scanned non-traceable products against the selected purchase order, working from page
 * state such as OrderDetailList, BatchNo, ProdDate, ExpDate and Temperature. ProcessNonTraceable
 * handles one scan: it checks the batch and temperature and works out the production and expiry
 * dates. It then writes one transaction through NonTraceable.ReceiveTransaction and lets
 * DBSQLOrder.ReceieveCarton return the updated order line. ProcessNonTraceablePerTransaction
 * instead fills in-memory DataTables with one row per unit and bulk-inserts them, using the
 * transaction IDs returned by the first insert to key the stock, receive-order, kill, additional
 * and pallet rows. Both clear the batch and expiry fields after success unless the order is
 * locked, and a PurchaseOrderException offers a Yes/No prompt that reopens a popup.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.DataSource;
using Syncfusion.SfDataGrid.XForms;
using ZXing;
using AppSettings = Valtatia.PCS.Mobile.Helpers.AppSettings;
using NonTraceable = Valtatia.PCS.Mobile.Helpers.NonTraceable;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Receives one scan as a single transaction whose quantity is decQty, which overrides any
        /// quantity on the barcode. The scan is abandoned without a message when
        /// CheckOrderDetailAsync returns false.
        /// </summary>
        public async Task ProcessNonTraceable(ProductBarcodeEntity barcode, decimal decQty)
        {
            // Paired with ScreenFinished in the finally block, so the loading screen is cleared on
            // every exit path, including the early return after CheckOrderDetailAsync.
            await ScreenLoading("Please wait");

            using (var scConnection = new SqlConnection(Helpers.AppSettings.Instance.SQLConnectionString))
            {
                try
                {
                    await scConnection.OpenAsync();

                    barcode.ProductQty = decQty;

                    var strProductCode = barcode.ProductCode;
                    // Both dates start from the page fields and are overwritten further down from
                    // barcode dates, the order line offset or the page ProdDate.
                    var dtProductionDate = this.ProdDate;
                    var dtExpiryDate = this.ExpDate;
                    var intExpiryOffset = 0;
                    // The temperature is converted here but only validated at the blank check
                    // below, and it is only used to decide freshness.
                    var decTemp = Helpers.Converters.ConvertToDecimal(this.Temperature);
                    bool blnProductWeightBase = false;

                    // The price is looked up with the barcode here, whereas the per-transaction
                    // path passes null.
                    decimal decPrice = this.GetPrice(strProductCode, barcode);

                    // When IsMelrelin is set the weight is always forced to zero. Otherwise a
                    // missing or non-positive weight is worked out from the fixed weight, for
                    // example 2.5 fixed weight × 4 qty = 10. If there is no fixed weight either,
                    // the weight stays as scanned.
                    if (!this.IsMelrelin)
                    {
                        if (barcode.ProductWeight <= Decimal.Zero)
                        {
                            if (barcode.ProductFixedWeight.HasValue)
                            {
                                barcode.ProductWeight = barcode.ProductFixedWeight.Value * barcode.ProductQty;
                            }
                        }
                    }
                    else
                    {
                        barcode.ProductWeight = 0;
                    }

                    // A null weight-base flag on the barcode is treated as false.
                    if (barcode.ProductWeightBase.HasValue) { blnProductWeightBase = barcode.ProductWeightBase.Value; }

                    this.CheckExpProdDate();

                    // Throwing PurchaseOrderException sends control to the catch that asks Yes/No
                    // and opens popup 1 on Yes.
                    if (String.IsNullOrWhiteSpace(this.BatchNo))
                    {
                        throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");
                    }

                    // Runs only once a batch number is known, because the check above throws first
                    // when it is blank.
                    await CheckNewBatch(scConnection, strProductCode);

                    if (String.IsNullOrWhiteSpace(this.Temperature))
                    {
                        throw new AlertException("Order Temperature Invalid!");
                    }

                    // Fresh means strictly above -5 degrees, so -4 gives fresh and -5 gives not
                    // fresh. GetFresh may later replace this with the order line's own setting.
                    bool blnTransactionFresh = (decTemp > -5);

                    // When no order line has received anything yet, the order's received date is
                    // stamped now. This happens before the product lookup below, so a scan that
                    // later fails can still have recorded the date.
                    if (this.OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault() == null)
                    {
                        DBSQLOrder.UpdateRecievedDate(scConnection, this.SelectedPurchaseOrder.OrderID, DateTime.Now);
                    }

                    this.CheckOrderDetailNoPO(scConnection, barcode.ProductCode, blnProductWeightBase, barcode.ProductQty, barcode.ProductWeight);

                    // Case-insensitive match on product code; when nothing matches, FirstOrDefault
                    // yields null and IndexOf returns -1, which the range check below turns into
                    // an alert.
                    int index = this.OrderDetailList.IndexOf(OrderDetailList.Where(i => i.ProductCode.Equals(barcode.ProductCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault());

                    if (index < 0 || index >= this.OrderDetailList.Count)
                    {
                        throw new AlertException("The Product (" + barcode.ProductCode + ") could not be found in the Purchase Order!");
                    }

                    // One clock reading supplies the time of day for whichever date source is
                    // chosen.
                    DateTime tempTime = DateTime.Now;

                    // The production date comes from the packed date first, then the barcode
                    // production date, then the page ProdDate. Only the calendar day is taken from
                    // the source, so a packed date at midnight scanned at 14:20:05 becomes that
                    // day at 14:20:05.
                    if (barcode.PackedDate.HasValue)
                    {
                        dtProductionDate = new DateTime(barcode.PackedDate.Value.Year, barcode.PackedDate.Value.Month,  barcode.PackedDate.Value.Day, tempTime.Hour, tempTime.Minute, tempTime.Second);
                    }
                    else if (barcode.ProductionDate.HasValue)
                    {
                        dtProductionDate = new DateTime(barcode.ProductionDate.Value.Year, barcode.ProductionDate.Value.Month, barcode.ProductionDate.Value.Day, tempTime.Hour, tempTime.Minute, tempTime.Second);
                    }
                    else
                    {
                        dtProductionDate = new DateTime(this.ProdDate.Year, this.ProdDate.Month, this.ProdDate.Day, tempTime.Hour, tempTime.Minute, tempTime.Second);
                    }

                    // A use-by date on the barcode wins. Otherwise the order line's offset in days
                    // is added to the production date, and when the offset is zero or less the
                    // expiry stays at the page ExpDate.
                    if (barcode.UseBy.HasValue)
                    {
                        dtExpiryDate = barcode.UseBy.Value;
                    }
                    else
                    {
                        intExpiryOffset = await this.GetOffset(this.OrderDetailList[index], this.IsFrozen, scConnection);
                        if (intExpiryOffset > 0)
                        {
                            dtExpiryDate = dtProductionDate.AddDays(intExpiryOffset);
                        }
                    }

                    // The offset stored with the transaction is recomputed from the final dates as
                    // absolute whole days, truncated. A gap of 10 days 6 hours gives 10, and an
                    // expiry before production still gives a positive count.
                    var diff = dtExpiryDate - dtProductionDate;
                    intExpiryOffset = (int)Math.Abs(diff.TotalDays);

                    // These page fields hold the resolved dates while the receipt is written and
                    // are reset to default after success. They are left set if an exception is
                    // thrown.
                    this.ExpiryDate = dtExpiryDate;
                    this.PackingDate = dtProductionDate;

                    // Writes the resolved expiry back onto the barcode, so the barcode passed to
                    // ReceiveTransaction and ReceieveCarton carries it.
                    barcode.UseBy = dtExpiryDate;

                    // A false result ends the method here. The finally block still runs, and the
                    // using block disposes the connection even though the explicit Close is
                    // skipped.
                    if (!await this.CheckOrderDetailAsync(this.OrderDetailList[index], barcode.ProductQty, barcode.ProductWeight)) { return; }

                    long lngLocationID = this.GetLocationID(barcode.ProductCategoryDescription, barcode.ProductCode);

                    // The package and freshness flag may be replaced by values taken from the
                    // matching order line before the transaction is written.
                    barcode.ProductPackage = this.GetPackage(this.OrderDetailList[index], barcode.ProductPackage);
                    blnTransactionFresh = this.GetFresh(this.OrderDetailList[index], blnTransactionFresh);

                    // This single call writes the receipt transaction and returns its serial,
                    // which is used both as the barcode's serial and for label printing.
                    long transactionSerial = NonTraceable.ReceiveTransaction(scConnection, barcode, this.SelectedPurchaseOrder, lngLocationID, dtExpiryDate, intExpiryOffset, dtProductionDate, barcode.Pieces, blnTransactionFresh, this.m_lngStateID, this.m_lngKillStartvalue, this.m_lngSizeID, this.lngBatchInID, this.lngBatchOutID, decPrice);

                    // Stored on the barcode before ReceieveCarton is called, so the carton call
                    // receives a barcode already carrying the new serial.
                    barcode.ProductSerialNo = transactionSerial.ToString();

                    // The returned order detail replaces the list entry. The quantity is cast to
                    // int, so 2.5 is passed as 2.
                    this.OrderDetailList[index] = DBSQLOrder.ReceieveCarton(scConnection, barcode, this.SelectedPurchaseOrder, this.OrderDetailList[index], this.SelectedBatch, dtExpiryDate, -1, (int)barcode.ProductQty, this.DefaultPalletMix);

                    // A label is printed only when print-on-scan is on and IsCyreBex is off.
                    if (this.IsPrintOnScan && !IsCyreBex)
                    {
                        this.PrintLabel(transactionSerial);
                    }

                    // On an unlocked order the expiry is reset to yesterday and the batch is
                    // cleared, so the next scan must enter a batch again or the batch check
                    // throws. A locked order keeps them for repeated scans.
                    if (!this.IsOrderLocked)
                    {
                        this.ExpDate = DateTime.Now.AddDays(-1);
                        this.BatchNo = null;
                        this.SelectedBatch = null;
                    }

                    this.SetAsChanged(this.OrderDetailList[index]);

                    this.ExpiryDate = default(DateTime);
                    this.PackingDate = default(DateTime);

                    // Resets the manual quantity field to one for the next entry.
                    this.EANQty = "1";

                    this.IsPopup = false;

                    EmitSuccess();
                }
                catch (ProductWeightException ex)
                {
                    if (await Error("Error", ex.Message, "Yes", "No"))
                    {
                        this.PopupShow(4);
                    }
                }
                catch (PurchaseOrderException ex)
                {
                    if (await Error("Error", ex.Message, "Yes", "No"))
                    {
                        this.PopupShow(1);
                    }
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured processing non-traceable barcode!", true);
                }
                finally
                {
                    ScreenFinished();
                }

                // Reached only when the try completes or a catch finishes normally; the early
                // return skips it, but the using block still disposes the connection.
                scConnection.Close();
            }
        }

        /// <summary>
        /// Receives a manually entered quantity as one transaction row per unit, bulk-inserting all
        /// related rows at once. The quantity comes from EANQty rather than from a parameter, and
        /// the dates come only from page fields.
        /// </summary>
        private async Task ProcessNonTraceablePerTransaction(ProductBarcodeEntity barcode)
        {
            // Opened before the try, so a failure to connect propagates out of the method instead
            // of reaching ManageExceptions.
            using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                try
                {
                    decimal decProductQty = Helpers.Converters.ConvertToDecimal(this.EANQty);

                    // Zero or negative quantities are rejected, which also keeps the weight
                    // division below from dividing by zero.
                    if (decProductQty <= 0)
                    {
                        throw new AlertException("Quantity is invalid!");
                    }

                    barcode.ProductQty = decProductQty;

                    // A pallet location is required only when additional transaction rows are
                    // being written.
                    if (this.IsTransactionAdditional && this.SelectedPalletLocation == null)
                    {
                        throw new AlertException("Location has not been selected!");
                    }

                    this.CheckExpProdDate();

                    // Only null or empty is rejected here, so a whitespace-only batch number
                    // passes, unlike in ProcessNonTraceable.
                    if (BatchNo == null || BatchNo == "")
                    {
                        throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");
                    }

                    decimal decProductWeight = barcode.ProductWeight;
                    decimal decTransactionQty = barcode.ProductQty;
                    int intPieces = barcode.Pieces;

                    // Pieces are floored at 1, so the per-piece weight division below never
                    // divides by zero.
                    if (intPieces < 1) { intPieces = 1; }

                    bool blnProductWeightBase = false;

                    if (barcode.ProductWeightBase.HasValue) { blnProductWeightBase = barcode.ProductWeightBase.Value; }

                    var tempTime = DateTime.Now;

                    // The transaction date is always the page ProdDate with the current time of
                    // day; barcode dates are not consulted in this path.
                    var tempTransactionDate = new DateTime(this.ProdDate.Year, this.ProdDate.Month, this.ProdDate.Day, tempTime.Hour, tempTime.Minute, tempTime.Second);
                    var tempExpiryDate = this.ExpDate;

                    // Converted before the blank check, as in ProcessNonTraceable.
                    decimal decTemp = Helpers.Converters.ConvertToDecimal(this.Temperature);

                    if (String.IsNullOrWhiteSpace(this.Temperature))
                    {
                        throw new AlertException("Order Temperature Invalid!");
                    }

                    bool blnTransactionFresh = (decTemp > -5);

                    int intTransactionExpiryOffset = 0;

                    if (this.OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault() == null)
                    {
                        DBSQLOrder.UpdateRecievedDate(scConnection, this.SelectedPurchaseOrder.OrderID, DateTime.Now);
                    }

                    this.CheckOrderDetailNoPO(scConnection, barcode.ProductCode, blnProductWeightBase, decTransactionQty, decProductWeight);

                    // The index is kept in the ItemIndex page field rather than a local, so later
                    // steps and the write-back use the same line.
                    this.ItemIndex = this.OrderDetailList.IndexOf(this.OrderDetailList.Where(i => i.ProductCode.Equals(barcode.ProductCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault());

                    if (ItemIndex < 0 || ItemIndex >= this.OrderDetailList.Count)
                    {
                        throw new AlertException("The Product (" + barcode.ProductCode + ") could not be found in the Purchase Order!");
                    }

                    // The price is looked up by the order line's product code with no barcode.
                    decimal decPrice = this.GetPrice(this.OrderDetailList[ItemIndex].ProductCode, null);

                    // The expiry offset comes only from the order line. When it is zero or less
                    // the expiry stays at the page ExpDate, and the stored offset is then
                    // recomputed as absolute whole days.
                    intTransactionExpiryOffset = await this.GetOffset(this.OrderDetailList[this.ItemIndex], this.IsFrozen, scConnection);
                    if (intTransactionExpiryOffset > 0)
                    {
                        tempExpiryDate = tempTransactionDate.AddDays(intTransactionExpiryOffset);
                    }

                    var diff = tempExpiryDate - tempTransactionDate;
                    intTransactionExpiryOffset = (int)Math.Abs(diff.TotalDays);

                    // With divide-on-manual set, the total weight is split across units, so weight
                    // 12 with quantity 4 gives 3 per row. Without it, every row carries the full
                    // weight.
                    decimal decDividedWeight = decProductWeight;

                    if (m_blnIsDivideWeightOnManual)
                    {
                        decDividedWeight = decProductWeight / decTransactionQty;
                    }

                    // Truncated to whole rows, so a quantity of 2.5 creates 2 rows while the order
                    // line is later credited with 2.5.
                    int intTransactionCount = (int)decTransactionQty;

                    // When cartons are converted to pieces, each carton becomes one row per piece.
                    // For example, 3 cartons of 4 pieces make 12 rows, with a weight of 12 divided
                    // to 1 per row, and each row records 1 piece.
                    if (AppSettings.Instance.NonTraceableCartonToPieces && !barcode.ProductTraceble && barcode.PiecesDependant)
                    {
                        intTransactionCount = intTransactionCount * intPieces;
                        if (m_blnIsDivideWeightOnManual) { decDividedWeight = decDividedWeight / intPieces; }
                        intPieces = 1;
                    }

                    // Nothing is inserted unless this check passes, and a false result ends the
                    // method without a message.
                    if (await this.CheckOrderDetailAsync(this.OrderDetailList[this.ItemIndex], decTransactionQty, decProductWeight))
                    {
                        // Works on a clone, so the list entry only changes at the write-back after
                        // the order detail row has been saved.
                        var tempOrderDetail = this.OrderDetailList[ItemIndex].Clone();

                        await CheckNewBatch(tempOrderDetail.ProductCode);

                        var product = DBSQLProduct.GetProduct(scConnection, tempOrderDetail.ProductCode);

                        // The product row supplies the product code, grade, package, export flag,
                        // EAN, category and species for every row built below.
                        if (product.Rows.Count < 1)
                        {
                            throw new AlertException("Product could not be found!");
                        }

                        // The grade string is left empty for DBNull and is used on kill rows.
                        // Transaction rows copy the raw column value instead.
                        string strGradeCode = "";

                        if (product.Rows[0]["fldProductGrade"] != DBNull.Value)
                        {
                            strGradeCode = product.Rows[0]["fldProductGrade"].ToString();
                        }

                        long lngLocationID = this.GetLocationID(product.Rows[0]["fldProductCategoryDescription"].ToString(), barcode.ProductCode);

                        int intBatchSpeciesCode = Helpers.Converters.ConvertToInteger(product.Rows[0]["fldSpecieCode"].ToString());

                        // The species update is given the connection string rather than the open
                        // connection.
                        DBSQLBatch.UpdateSpeciesCode(MyDeclaration.SQLConnectionString, this.lngBatchInID, intBatchSpeciesCode);

                        // The shared DataTables still hold rows from the previous call, and
                        // clearing them keeps those rows from being inserted again.
                        this.m_dtTransactions.Clear();
                        this.m_dtXStock.Clear();
                        this.m_dtReceiveOrder.Clear();
                        this.m_dtMobilePrinting.Clear();
                        this.m_dtTransactionAdditional.Clear();
                        this.m_dtPalletDetails.Clear();
                        this.m_dtKills.Clear();

                        // Kill numbers are assigned only when a start value is configured,
                        // continuing from GetIncrementedStartKillNo and rising by one per row. A
                        // start of 500 with 3 rows gives 500, 501 and 502.
                        long lngStartKillNo = -1;

                        if (this.m_lngKillStartvalue > -1)
                        {
                            lngStartKillNo = DBSQLKill.GetIncrementedStartKillNo(scConnection);
                        }

                        blnTransactionFresh = this.GetFresh(this.OrderDetailList[ItemIndex], blnTransactionFresh);

                        // Builds one transaction row per unit. All rows share the same dates,
                        // price, batch-out ID and divided weight.
                        for (int i = 0; i < intTransactionCount; i++)
                        {
                            DataRow drTransaction = this.m_dtTransactions.NewRow();
                            drTransaction["fldProductCode"] = product.Rows[0]["fldProductCode"];
                            drTransaction["fldGradeCode"] = product.Rows[0]["fldProductGrade"];
                            drTransaction["fldTransactionFresh"] = blnTransactionFresh;
                            drTransaction["fldPackageCode"] = this.GetPackage(this.OrderDetailList[ItemIndex], product.Rows[0]["fldProductPackage"].ToString());
                            drTransaction["fldTransactionDateTime"] = tempTransactionDate;
                            drTransaction["fldTransactionExpiryOffset"] = intTransactionExpiryOffset;
                            drTransaction["fldTransactionExpiryDate"] = tempExpiryDate;
                            drTransaction["fldTransactionPieces"] = intPieces;
                            drTransaction["fldTransactionExport"] = product.Rows[0]["fldProductExport"];
                            drTransaction["fldTransactionCarton"] = true;
                            drTransaction["fldProductEAN"] = product.Rows[0]["fldProductEANBarcode"];
                            drTransaction["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                            drTransaction["fldTransactionNetWeight"] = decDividedWeight;
                            drTransaction["fldTransactionPC"] = AppSettings.Instance.DeviceName;
                            drTransaction["fldBatchID"] = this.lngBatchOutID;
                            drTransaction["fldTransactionSold"] = false;
                            drTransaction["fldExternalSerial"] = "";
                            drTransaction["fldTransactionCustomer"] = "";
                            drTransaction["fldTransactionTareWeight"] = 0;
                            drTransaction["fldTrasnactionNote"] = "";
                            drTransaction["fldTransactionStateID"] = this.m_lngStateID;
                            drTransaction["fldTransactionPrice"] = decPrice;
                            // The supplier is recorded as the supplier name followed by the order
                            // number in brackets.
                            drTransaction["fldTransactionSupplier"] = this.SelectedPurchaseOrder.SupplierName + "(" + this.SelectedPurchaseOrder.OrderNumber + ")";
                            this.m_dtTransactions.Rows.Add(drTransaction);
                        }

                        // The transaction rows are inserted first because the returned IDs are
                        // needed to key every other table.
                        var newestTransactionIds = SqlBulkOperations.BulkInsert(scConnection, "TRANSACTION", new string[] { "fldTransactionID" }, new string[] { "fldTransactionID" }, m_dtTransactions, false);

                        long lngTransactionID;

                        // For each new transaction ID, one row is built per related table. Stock
                        // and receive-order rows each count a quantity of 1 with the divided
                        // weight.
                        foreach (DataRow transaction in newestTransactionIds.Rows)
                        {
                            lngTransactionID = Helpers.Converters.ConvertToLong(transaction["fldTransactionID"].ToString());

                            if (this.IsTransactionAdditional)
                            {
                                DataRow drTransactionAdditional = this.m_dtTransactionAdditional.NewRow();
                                drTransactionAdditional["fldTransactionID"] = lngTransactionID;
                                drTransactionAdditional["fldPalletLocationID"] = lngLocationID;
                                // The current and previous location are both set to the resolved
                                // location, since this is the row's first placement.
                                drTransactionAdditional["CreatedDateTime"] = DateTime.Now;
                                drTransactionAdditional["ModifiedDateTime"] = DateTime.Now;
                                drTransactionAdditional["fldPreviousLocationID"] = lngLocationID;
                                drTransactionAdditional["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                                drTransactionAdditional["TransactionAdditionalStatus"] = "Created";
                                this.m_dtTransactionAdditional.Rows.Add(drTransactionAdditional);
                            }

                            DataRow drXStock = this.m_dtXStock.NewRow();
                            drXStock["StockID"] = Guid.NewGuid();
                            drXStock["StockDate"] = DateTime.Now;
                            drXStock["StockReceivedDate"] = this.SelectedPurchaseOrder.OrderReceivedDate;
                            drXStock["StockPurchaseOrderNumber"] = this.SelectedPurchaseOrder.OrderNumber;
                            drXStock["StockBatch"] = this.BatchNo;
                            drXStock["ProductCode"] = product.Rows[0]["fldProductCode"];
                            drXStock["StockQty"] = 1;
                            drXStock["StockWeight"] = decDividedWeight;
                            drXStock["StockQtyUsed"] = 0.0;
                            drXStock["StockWeightUsed"] = 0.0;
                            // The transaction ID as text links the stock row back to its
                            // transaction.
                            drXStock["StockScannedCode"] = lngTransactionID.ToString();
                            this.m_dtXStock.Rows.Add(drXStock);

                            DataRow drReceiveOrder = this.m_dtReceiveOrder.NewRow();
                            drReceiveOrder["ReceiveOrderID"] = Guid.NewGuid();
                            drReceiveOrder["OrderID"] = this.SelectedPurchaseOrder.OrderID;
                            drReceiveOrder["ReceiveOrderDate"] = this.SelectedPurchaseOrder.OrderReceivedDate;
                            drReceiveOrder["ProductCode"] = product.Rows[0]["fldProductCode"];
                            drReceiveOrder["ReceiveOrderQty"] = 1;
                            drReceiveOrder["ReceiveOrderWeight"] = decDividedWeight;
                            // The receive-order row records the batch-in ID, while the transaction
                            // rows above use the batch-out ID.
                            drReceiveOrder["ReceiveOrderBatchNumber"] = this.lngBatchInID.ToString(); ;
                            drReceiveOrder["ReceiveOrderUsedBy"] = tempExpiryDate;
                            drReceiveOrder["ReceiveOrderType"] = tempOrderDetail.OrderDetailItemType;
                            drReceiveOrder["ReceiveOrderNote"] = lngTransactionID.ToString() + ":Saved";
                            drReceiveOrder["ReceiveOrderSerial"] = lngTransactionID.ToString();
                            this.m_dtReceiveOrder.Rows.Add(drReceiveOrder);

                            DataRow drKill = this.m_dtKills.NewRow();
                            drKill["fldKillNLISNo"] = "";
                            drKill["fldKillDate"] = DateTime.Now;
                            drKill["fldKillWeight"] = decDividedWeight;
                            drKill["fldKillFatScore"] = 0;
                            drKill["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                            drKill["fldKillNLISExported"] = false;
                            // The kill row's RFID field carries the transaction ID, which ties the
                            // kill record to its transaction.
                            drKill["fldRFID"] = lngTransactionID.ToString();
                            drKill["fldGradeCode"] = strGradeCode;
                            drKill["fldBruiseRight"] = "";
                            drKill["fldBruiseLeft"] = "";
                            drKill["fldBodyNo"] = 0;
                            drKill["fldMSAOSS"] = 0;
                            drKill["fldMSAFatDist"] = false;
                            drKill["fldMSAHumpHeight"] = 0;
                            drKill["fldMSADNABarcode"] = "";
                            drKill["fldMSAMeatColour"] = "";
                            drKill["fldMSAPHU"] = 0;
                            drKill["fldMSAAUSMB"] = 0;
                            drKill["fldMSAMB"] = 0;
                            drKill["fldKillTrim"] = 0;
                            drKill["fldKillDentition"] = 0;
                            drKill["fldKillNote"] = "Transaction";
                            drKill["fldPriceAdjust"] = 0;
                            drKill["fldMuscleScore"] = "";
                            drKill["fldLotID"] = 0;
                            drKill["fldKillRightSideWeight"] = 0;
                            drKill["fldKillLeftSideWeight"] = 0;
                            drKill["fldMSABoningGroup"] = "";
                            drKill["fldEarTag"] = "";
                            drKill["fldKillNLISUploadNo"] = "";
                            drKill["fldKillLeftCondemedReason"] = "";
                            drKill["fldKillLeftCondemed"] = "";
                            drKill["fldKillRightCondemedReason"] = "";
                            drKill["fldKillRightCondemed"] = "";
                            drKill["fldKillTailtag"] = "";
                            drKill["fldKillTareWeight"] = 0;
                            drKill["fldKillDataModified"] = false;
                            drKill["fldMSAGradeCode"] = 0;
                            drKill["fldMSARib"] = 0;
                            drKill["fldMSARibFat"] = 0;
                            drKill["fldMSAEMA"] = 0;
                            drKill["fldMSAFatColour"] = 0;
                            drKill["fldMSALoinTemp"] = 0;
                            drKill["fldMSAGrader"] = "";
                            drKill["fldKillSex"] = "";
                            drKill["fldMSAChainNo"] = 0;
                            drKill["fldMSAHidePullerDamage"] = 0;
                            drKill["fldMSAFailMisc"] = 0;
                            drKill["fldMSAButtShape"] = "";
                            drKill["fldMSAWeightClass"] = 0;
                            drKill["fldMSAIndex"] = 0;
                            drKill["fldMSAFatClass"] = "";
                            drKill["fldKillDamageNote"] = "";
                            drKill["fldKillDestinationID"] = 0;
                            drKill["fldKillLiveWgt"] = 0;
                            drKill["KillRFIDRight"] = "";
                            drKill["KillRFIDLeft"] = "";

                            // Without a configured start value the kill number is left unset, and
                            // the bulk insert below is called with its flag false.
                            if (this.m_lngKillStartvalue > -1)
                            {
                                drKill["fldKillNumber"] = lngStartKillNo;
                                lngStartKillNo += 1;
                            }

                            this.m_dtKills.Rows.Add(drKill);

                            if (this.PalletCreated)
                            {
                                DataRow drPalletDetails = this.m_dtPalletDetails.NewRow();
                                drPalletDetails["fldPalletID"] = this.CurrentPallet.PalletID;
                                drPalletDetails["fldTransactionID"] = lngTransactionID;
                                drPalletDetails["fldPalletCartonSold"] = false;
                                drPalletDetails["PalletDetailDatetime"] = DateTime.Now;
                                drPalletDetails["PalletDetailNote"] = barcode.PalletNo;
                                this.m_dtPalletDetails.Rows.Add(drPalletDetails);
                            }
                        }

                        // The final argument is true only when kill numbers were assigned in the
                        // loop.
                        SqlBulkOperations.BulkInsert(scConnection, "KILL", new string[] { "fldKillNumber" }, new string[] { "fldKillNumber" }, m_dtKills, (m_lngKillStartvalue > -1));

                        if (this.IsTransactionAdditional)
                        {
                            SqlBulkOperations.BulkInsert(scConnection, "TransactionAdditional", new string[] { "TransactionAdditionalID" }, new string[] { "TransactionAdditionalID" }, m_dtTransactionAdditional, false);
                        }

                        SqlBulkOperations.BulkInsert(scConnection, "xStock", new string[] { "StockID" }, new string[] { "StockID" }, m_dtXStock, false);

                        SqlBulkOperations.BulkInsert(scConnection, "ReceiveOrder", new string[] { "ReceiveOrderID" }, new string[] { "ReceiveOrderID" }, m_dtReceiveOrder, false);

                        // Pallet details are inserted and the pallet row is updated. The pallet is
                        // then reloaded by PalletNo, its description is rebuilt and it is saved
                        // again. CurrentPallet is replaced only after that save reports at least
                        // one row.
                        if (this.PalletCreated)
                        {
                            var tempPallet = this.CurrentPallet.Clone();
                            SqlBulkOperations.BulkInsert(scConnection, "PalletDetails", new string[] { "fldPalletID" }, new string[] { "fldPalletID" }, m_dtPalletDetails, true);
                            DBSQLPallet.UpdatePallet(scConnection, tempPallet.PalletID);
                            tempPallet = await DBSQLPallet.GetPalletAsync(scConnection, this.PalletNo);
                            DBSQLPallet.GetPalletDescription(scConnection, tempPallet, this.DefaultPalletMix);
                            if (await DBSQLPallet.UpdatePalletAsync(scConnection, tempPallet) < 1)
                            {
                                throw new AlertException("Unable to update Pallet row!");
                            }
                            CurrentPallet = tempPallet;
                        }

                        // The order line is credited with the entered quantity and total weight,
                        // not the row count. In the 3 cartons of 4 pieces case, it gains 3
                        // although 12 rows were written.
                        tempOrderDetail.OrderDetailQtyReceived += decTransactionQty;
                        tempOrderDetail.OrderDetailQtyWeightReceived += decProductWeight;

                        // The cached copy is updated only when an entry with the same order and
                        // detail IDs exists. This runs before the order detail row is saved below.
                        if (m_blnCacheScans)
                        {
                            var savedOrderDetail = this.m_lstCacheOrderDetails
                            .FirstOrDefault(o => o.OrderID == tempOrderDetail.OrderID && o.OrderDetailID == tempOrderDetail.OrderDetailID);
                            if (savedOrderDetail != null)
                            {
                                savedOrderDetail.OrderDetailQty = tempOrderDetail.OrderDetailQty;
                                savedOrderDetail.OrderDetailQtyReceived = tempOrderDetail.OrderDetailQtyReceived;
                                savedOrderDetail.OrderDetailQtyWeightReceived = tempOrderDetail.OrderDetailQtyWeightReceived;
                                await App.Database.CacheOrderDetail(savedOrderDetail);
                            }
                        }

                        // Zero rows updated raises an alert. The rows already bulk-inserted above
                        // are not removed by this method.
                        if (DBSQLOrderDetail.UpdateOrderDetail(scConnection, tempOrderDetail) < 1)
                        {
                            throw new AlertException("Unable to update OrderDetail row!");
                        }

                        // The received totals are shown as text on the page.
                        this.ReceivedQty = tempOrderDetail.OrderDetailQtyReceived.ToString();
                        this.ReceivedWeight = tempOrderDetail.OrderDetailQtyWeightReceived.ToString();

                        // The clone replaces the list entry only after the database update
                        // succeeded.
                        this.OrderDetailList[this.ItemIndex] = tempOrderDetail;

                        // As in ProcessNonTraceable, an unlocked order has its expiry reset to
                        // yesterday and its batch cleared, forcing a new batch on the next entry.
                        if (!this.IsOrderLocked)
                        {
                            this.ExpDate = DateTime.Now.AddDays(-1);
                            this.BatchNo = null;
                            this.SelectedBatch = null;
                        }

                        this.SetAsChanged(this.OrderDetailList[this.ItemIndex]);

                        tempOrderDetail = null;

                        this.EmitSuccess();
                    }
                }
                catch (PurchaseOrderException ex)
                {
                    if (await Error("Error", ex.Message, "Yes", "No"))
                    {
                        this.PopupShow(1);
                    }
                    // Returning from the catch still runs the finally block, which closes the
                    // connection.
                    return;
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured inserting new cartons!", true);
                    return;
                }
                finally
                {
                    scConnection.Close();
                }
            }
        }
    }
}
