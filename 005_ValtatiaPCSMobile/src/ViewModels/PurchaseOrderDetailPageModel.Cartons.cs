/*
 * Receives cartons by hand against a purchase order. It checks the entered quantity, weight,
 * batch, dates and temperature, then bulk-writes transaction, stock, receive-order, kill, pallet,
 * location and print-job rows to SQL Server. When there is no purchase order, CheckOrderDetailNoPO
 * first creates or grows the order line, pricing it from a default, the supplier, a
 * unit-of-measure record or the product. ProcessNonTraceableNoSerial runs that check itself,
 * locates the line, sets m_blnOrderDetailNoPOChecked and calls AddCarton, which reads and clears
 * the flag so the check is not run twice. DoneOrderDetail saves the selected line's batch and
 * temperature before closing the popup.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLite;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Interfaces;
using System;
using System.Data;
using System.Linq;
using Xamarin.CommunityToolkit.ObjectModel;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
        // Set when the caller has already updated the no-PO order line for the carton being added.
        private bool m_blnOrderDetailNoPOChecked = false;

        #region Commands
        /// <summary>
        /// Takes the entered quantity and weight for the current barcode's product, prepares the
        /// order line on its own connection, then hands over to AddCarton to write the carton rows.
        /// Every failure, including missing input or a product not on the order, goes to
        /// ManageExceptions. The popup is closed in the finally block whether or not anything was
        /// added.
        /// </summary>
        public async void ProcessNonTraceableNoSerial()
        {
            // Turns the command off and makes bound controls re-query it; the outer finally turns
            // it back on even when validation throws.
            m_blnProcessNonTraceableNoSerialCommandCanExecute = false;
            ProcessNonTraceableNoSerialCommand.ChangeCanExecute();

            try
            {
                try
                {
                    decimal decQty = 0;
                    decimal decWeight = 0;

                    // Both fields are tested for null and empty only; a missing value raises
                    // AlertException, which the catch below passes to ManageExceptions.
                    if (AddReceivedQty == null || AddReceivedQty == "")
                        throw new AlertException("Received Quantity has not been entered!");

                    if (AddReceivedWeight == null || AddReceivedWeight == "")
                        throw new AlertException("Received Weight has not been entered!");

                    decQty = Converters.ConvertToDecimal(this.AddReceivedQty);
                    decWeight = Converters.ConvertToDecimal(this.AddReceivedWeight);

                    // A null ProductWeightBase counts as not weight-based, so a no-PO line is then
                    // ordered by carton count rather than by weight.
                    bool blnProductWeightBase = false;
                    if (this.CurrentBarcode.ProductWeightBase.HasValue)
                        blnProductWeightBase = this.CurrentBarcode.ProductWeightBase.Value;

                    // This connection serves only CheckOrderDetailNoPO; AddCarton opens its own
                    // connection.
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        try
                        {
                            // For a no-PO order this adds or grows the product's line in
                            // OrderDetailList, so the search below can find it.
                            CheckOrderDetailNoPO(scConnection, this.CurrentBarcode.ProductCode, blnProductWeightBase, decQty, decWeight);

                            // Takes the first line whose product code matches regardless of case;
                            // when none matches, FirstOrDefault yields null and IndexOf gives -1.
                            this.ItemIndex = this.OrderDetailList.IndexOf((from i in this.OrderDetailList
                                                                           where i.ProductCode.Equals(this.CurrentBarcode.ProductCode, StringComparison.OrdinalIgnoreCase)
                                                                           select i).FirstOrDefault());

                            // Catches the -1 case, which for a real purchase order means the
                            // scanned product is not on the order.
                            if (this.ItemIndex < 0 || this.ItemIndex >= this.OrderDetailList.Count)
                                throw new AlertException("The Product (" + this.CurrentBarcode.ProductCode + ") could not be found in the Purchase Order!");

                            // Tells AddCarton the no-PO line already holds this quantity, so
                            // AddCarton does not add it a second time. AddCarton is async void and
                            // is not awaited. It reads the flag before its first await, but this
                            // method's finally can run while AddCarton is still working.
                            m_blnOrderDetailNoPOChecked = true;
                            this.AddCarton();
                        }
                        finally
                        {
                            scConnection.Close();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Also reached when AddCarton throws before its first await, because that part
                    // runs synchronously inside this try.
                    await ManageExceptions(ex, "An error has occured processing traceable!", true);
                }
            }
            finally
            {
                // Runs on every path, so a failed run still leaves the command usable and the
                // popup closed.
                m_blnProcessNonTraceableNoSerialCommandCanExecute = true;
                ProcessNonTraceableNoSerialCommand.ChangeCanExecute();
                this.IsPopup = false;
            }
        }

        /// <summary>
        /// Get-only, so the command object can only be assigned in a constructor.
        /// </summary>
        public global::Xamarin.Forms.Command SelectProductCommand
        {
            get;
        }

        private async void SelectProduct()
        {
            // Navigates to the product selection page, passing true as its init data.
            await CoreMethods.PushPageModel<ProductPageModel>(true);
        }


        public global::Xamarin.Forms.Command DoneOrderDetailCommand
        {
            get;
        }

        /// <summary>
        /// Saves the selected order line's batch when individual batches are enabled, and its
        /// temperature when individual temperatures are enabled. Any failure from either save is
        /// caught and ignored, so the popup still closes afterwards.
        /// </summary>
        private async void DoneOrderDetail()
        {
            m_blnDoneOrderDetailCommandCanExecute = false;
            DoneOrderDetailCommand.ChangeCanExecute();

            try
            {
                try
                {
                    if (this.SelectedOrderDetail != null)
                    {
                        // The batch save is given the purchase order number as well; the
                        // temperature save is given only the connection string.
                        if (this.EnableIndividualBatch)
                            await this.SelectedOrderDetail.SaveBatch(AppSettings.Instance.SQLConnectionString, this.PurchaseOrderNo);

                        if (this.EnableIndividualTemp)
                            await this.SelectedOrderDetail.SaveTemp(AppSettings.Instance.SQLConnectionString);
                    }
                }
                catch (Exception) { }

                // Reached only after both saves have finished or failed; the finally below then
                // re-enables the command.
                this.IsPopup = false;
            }
            finally
            {
                m_blnDoneOrderDetailCommandCanExecute = true;
                DoneOrderDetailCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Does nothing unless m_blnIsNoPO is set. Otherwise it works out an order quantity, unit,
        /// pack quantity and price for the product and records them against the open order. For
        /// example, 4 cartons weighing 52.5 kg of a weight-based product give an order quantity of
        /// 52.5 in KILO; the same cartons of a count-based product give 4 in CARTON.
        /// </summary>
        private void CheckOrderDetailNoPO(SqlConnection scConnection, string strProductCode, bool blnWeightBased,
                                                                                            decimal decQty, decimal decWgt)
        {
            //if no Purchase Order, then remotely add order detail record
            if (m_blnIsNoPO)
            {
                // Pack quantity and unit stay at these defaults unless the unit-of-measure record
                // below replaces them.
                decimal decOrderUnitMesureQty = 1;
                // A default price of zero or more is used as it is; only a negative
                // m_decDefaultOrderDetailsUnitPrice starts the lookups.
                decimal decOrderUnitPrice = 0;

                decimal decOrderQty = decQty;
                string strOrderUnitMeasure = "CARTON";
                if (blnWeightBased)
                {
                    decOrderQty = decWgt;
                    strOrderUnitMeasure = "KILO";
                }
                else
                    strOrderUnitMeasure = "CARTON";

                //get default price from supplier stock
                if (m_decDefaultOrderDetailsUnitPrice > -1)
                    decOrderUnitPrice = m_decDefaultOrderDetailsUnitPrice;
                else
                {
                    // First lookup in the chain: the supplier's price for this product, matched on
                    // the order's supplier name and code; a result of zero or less moves on to the
                    // next source.
                    decOrderUnitPrice = App.Database.GetSupplierPrice(strProductCode, this.SelectedPurchaseOrder.SupplierName, this.SelectedPurchaseOrder.SupplierCode);

                    if (decOrderUnitPrice <= 0)
                    {
                        // Used only when the supplier gives no positive price. A record found here
                        // replaces the pack quantity and unit as well as the price, and keeps them
                        // even if the product price is still needed.
                        xUnitMeasure _xUnitMeasure = App.Database.GetXUnitMeasure(strProductCode);
                        if (_xUnitMeasure != null)
                        {
                            decOrderUnitMesureQty = _xUnitMeasure.UnitMeasureQty;
                            strOrderUnitMeasure = _xUnitMeasure.UnitMeasureParent;
                            decOrderUnitPrice = _xUnitMeasure.UnitMeasureOrder;
                        }

                        // Last fallback; whatever it returns is used, even zero.
                        if (decOrderUnitPrice <= 0)
                            decOrderUnitPrice = App.Database.GetProductPrice(strProductCode);
                    }
                }

                //Check if cache required for scans
                if (m_blnCacheScans)
                {
                    // In cache mode an existing line is grown only in memory, and the database is
                    // touched only for a product that has no line yet.
                    int intOdrDtlIndex = this.OrderDetailList.IndexOf((from od in this.OrderDetailList
                                                                       where od.ProductCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase)
                                                                       select od).FirstOrDefault());

                    if (intOdrDtlIndex < 0)
                    {
                        // Creates or updates the line on the server and adds the returned object
                        // to the local list.
                        OrderDetail tempOrderDetail = DBSQLOrderDetail.UpdateOrCreateOrderDetail(scConnection, this.SelectedPurchaseOrder.OrderID, strProductCode, blnWeightBased,
                                                                strOrderUnitMeasure, decOrderQty, decOrderUnitPrice, decOrderUnitMesureQty);
                        this.OrderDetailList.Add(tempOrderDetail);
                    }
                    else
                    {
                        // Adds to the in-memory ordered quantity only; for example, a line ordered
                        // at 10 that receives 3 more cartons shows 13. AddCarton later copies this
                        // value into the cached order detail.
                        OrderDetailList[intOdrDtlIndex].OrderDetailQty += decOrderQty;
                    }
                }
                else
                {
                    // Without caching the server line is updated on every call, and the returned
                    // object replaces the local entry so both agree.
                    OrderDetail tempOrderDetail = DBSQLOrderDetail.UpdateOrCreateOrderDetail(scConnection, this.SelectedPurchaseOrder.OrderID, strProductCode, blnWeightBased,
                                                                strOrderUnitMeasure, decOrderQty, decOrderUnitPrice, decOrderUnitMesureQty);
                    int intOdrDtlIndex = this.OrderDetailList.IndexOf((from od in this.OrderDetailList
                                                                       where od.ProductCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase)
                                                                       select od).FirstOrDefault());

                    // Appends when the product had no line yet; otherwise replaces the first
                    // matching entry.
                    if (intOdrDtlIndex < 0)
                        this.OrderDetailList.Add(tempOrderDetail);
                    else
                        this.OrderDetailList[intOdrDtlIndex] = tempOrderDetail;
                }
            }
        }

        /// <summary>
        /// Checks the popup's inputs, then writes one transaction per carton, or per piece for
        /// split products, plus the linked stock, receive-order, kill and optional location, pallet
        /// and print rows. It then adds the entered quantity and weight to the order line. A
        /// missing batch number becomes a yes/no prompt that reopens popup 1; other errors go to
        /// ManageExceptions.
        /// </summary>
        private async void AddCarton()
        {
            // Copied and reset before the first await, so a later direct call through
            // AddCartonCommand runs its own no-PO check.
            bool blnOrderDetailChecked = m_blnOrderDetailNoPOChecked;
            m_blnOrderDetailNoPOChecked = false;
            using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                try
                {
                    // Disabled only after the connection opens; the finally re-enables it and
                    // closes the connection on every path.
                    m_blnAddCartonCommandCanExecute = false;
                    AddCartonCommand.ChangeCanExecute();

                    // A location is required only when TransactionAdditional rows will be written,
                    // since those rows carry the location.
                    if (this.IsTransactionAdditional)
                        if (this.SelectedPalletLocation == null)
                            throw new AlertException("Location has not been selected!");

                    CheckExpProdDate();

                    // Raises PurchaseOrderException rather than AlertException so the catch below
                    // can offer to open the batch entry.
                    if (this.BatchNo == null || this.BatchNo == "")
                        throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");

                    if (this.AddReceivedQty == null || this.AddReceivedQty == "")
                        throw new AlertException("Received Quantity has not been entered!");


                    // Weight and pieces may be left blank. Negative weights are raised to 0
                    // further down, and pieces below 1 are replaced with the product's default.
                    decimal productWeight = Converters.ConvertToDecimal(this.AddReceivedWeight);
                    decimal decProductQty = Converters.ConvertToDecimal(this.AddReceivedQty);
                    int intPieces = Converters.ConvertToInteger(this.AddReceivedPieces);

                    DateTime dteCurrentTime = DateTime.Now;
                    // Takes the production date's day with the current time of day; a current time
                    // of 14:05:09 gives the production day at 14:05:09.
                    DateTime dteTransactionDate = new DateTime(this.ProdDate.Year, this.ProdDate.Month, this.ProdDate.Day,
                                                                                dteCurrentTime.Hour, dteCurrentTime.Minute, dteCurrentTime.Second);
                    DateTime dteExpiryDate = this.ExpDate;

                    decimal decProductTemp = Converters.ConvertToDecimal(this.Temperature);

                    // The blank check comes after the conversion, but it still stops the carton
                    // before anything is written.
                    if (string.IsNullOrWhiteSpace(this.Temperature))
                        throw new AlertException("Order Temperature Invalid!");

                    // Strictly above -5 counts as fresh: 2.0 is fresh, while -5.0 and colder are
                    // not. GetFresh may override this result later.
                    bool blnTransactionFresh = decProductTemp > new decimal(-5);
                    int intTransactionExpiryOffset = 0;

                    if (productWeight < 0)
                        productWeight = 0;

                    // When no line has received anything yet, this is the order's first receipt,
                    // so the order's received date is stamped now. This write happens before the
                    // remaining checks.
                    if (OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault() == null)
                        DBSQLOrder.UpdateRecievedDate(scConnection, this.SelectedPurchaseOrder.OrderID, DateTime.Now);

                    // A null entry at ItemIndex is rejected here.
                    if (this.OrderDetailList[this.ItemIndex] == null)
                        throw new AlertException("Order detail to be edited cannot be found!");

                    // The local product record supplies the traceable flag, the pieces-dependent
                    // flag and the default piece count.
                    Product selectedProduct = App.Database.GetProduct(this.OrderDetailList[this.ItemIndex].ProductCode, true);
                    if (selectedProduct == null)
                        throw new AlertException($"Product {this.OrderDetailList[this.ItemIndex].ProductCode} could not found!");

                    bool blnTraceable = selectedProduct.ProductTraceble;
                    bool blnPiecesDependant = selectedProduct.ProductPiecesDependent;
                    decimal decPrice = this.GetPrice(this.OrderDetailList[ItemIndex].ProductCode, null);

                    if (intPieces < 1)
                        intPieces = selectedProduct.ProductPieces;

                    // Needed when AddCarton is called directly; the line's own weight-base flag
                    // decides whether it is ordered by weight or by count.
                    if (!blnOrderDetailChecked)
                        CheckOrderDetailNoPO(scConnection, this.OrderDetailList[ItemIndex].ProductCode
                                                , this.OrderDetailList[this.ItemIndex].OrderDetailWeightBase, decProductQty, productWeight);

                    // A positive offset from GetOffset overrides the entered expiry, setting it
                    // that many days after the transaction date.
                    intTransactionExpiryOffset = await this.GetOffset(OrderDetailList[ItemIndex], this.IsFrozen, scConnection, null);

                    //Check if transaction has a set expiry date
                    if (intTransactionExpiryOffset > 0)
                        dteExpiryDate = dteTransactionDate.AddDays(intTransactionExpiryOffset);

                    // The stored offset is rebuilt from the final dates as whole days, ignoring
                    // direction. An expiry 10 days and 6 hours after the transaction gives
                    // TotalDays 10.25, which becomes 10. An expiry before the transaction date
                    // still gives a positive value.
                    TimeSpan exDays = (dteExpiryDate - dteTransactionDate);
                    intTransactionExpiryOffset = (int)(Math.Abs(exDays.TotalDays));

                    // With divide-on-manual, each row gets a share of the total, so 50 kg over 4
                    // cartons gives 12.5 kg per row. A quantity of 0 raises DivideByZeroException,
                    // which reaches ManageExceptions.
                    decimal decDividedWeight = productWeight;
                    if (this.m_blnIsDivideWeightOnManual)
                        decDividedWeight = productWeight / decProductQty;

                    //Check if order detail product has items which are non-traceable, that must be added as seperate items (cartons into pieces)
                    int intTransactionCount = (int)decProductQty;

                    // The row count is the quantity cut down to a whole number, so 2.7 cartons
                    // give 2 rows. A further split happens only when this setting is on and the
                    // product is non-traceable and pieces-dependent.
                    if (AppSettings.Instance.NonTraceableCartonToPieces)
                    {
                        if (!blnTraceable)
                        {
                            if (blnPiecesDependant)
                            {
                                // Non-traceable, pieces-dependent products are split into one row
                                // per piece. For example, 3 cartons of 6 pieces gives 18 rows of 1
                                // piece each. With divide-on-manual, the per-row weight is
                                // shared out across the pieces.
                                intTransactionCount *= intPieces;
                                // The guard keeps a piece count of 0 from dividing by zero; the
                                // row count is still multiplied by it, which gives no rows.
                                if (this.m_blnIsDivideWeightOnManual && intPieces > 0)
                                    decDividedWeight /= intPieces;
                                intPieces = 1;
                            }
                        }
                    }

                    //check whether the product has any order detail qty remaining, then try to add received cartons to transactions
                    if (await CheckOrderDetailAsync(this.OrderDetailList[this.ItemIndex], decProductQty, productWeight))
                    {
                        OrderDetail tempOrderDetail;
                        // Works on a copy, so the list entry changes only at the end after the
                        // server update succeeds.
                        tempOrderDetail = OrderDetailList[this.ItemIndex].Clone();

                        // Awaited before the product lookup and before the batch IDs below are
                        // read.
                        await this.CheckNewBatch(tempOrderDetail.ProductCode);

                        // Reads the server's product row, which is separate from the local record
                        // above; its columns fill the transaction, stock and kill rows.
                        DataTable dtProduct = DBSQLProduct.GetProduct(scConnection, tempOrderDetail.ProductCode);

                        if (dtProduct.Rows.Count < 1)
                            throw new AlertException("Product could not be found!");

                        // A NULL grade becomes an empty string for the kill rows, while the
                        // transaction rows copy the raw column value, DBNull included.
                        string strCategory = "";
                        if (dtProduct.Rows[0]["fldProductGrade"] != DBNull.Value)
                            strCategory = dtProduct.Rows[0]["fldProductGrade"].ToString();

                        long lngLocationID = this.GetLocationID(dtProduct.Rows[0]["fldProductCategoryDescription"].ToString(), tempOrderDetail.ProductCode);

                        int intSpeciesCode = Converters.ConvertToInteger(dtProduct.Rows[0]["fldSpecieCode"].ToString());
                        // Opens its own connection from the connection string rather than using
                        // scConnection.
                        DBSQLBatch.UpdateSpeciesCode(MyDeclaration.SQLConnectionString, this.lngBatchInID, intSpeciesCode);

                        // These tables are fields shared between calls; clearing them keeps rows
                        // from an earlier carton from being inserted again.
                        m_dtTransactions.Clear();
                        m_dtXStock.Clear();
                        m_dtReceiveOrder.Clear();
                        m_dtMobilePrinting.Clear();
                        m_dtTransactionAdditional.Clear();
                        m_dtPalletDetails.Clear();
                        m_dtKills.Clear();

                        // When kill numbering is on, the next start number is fetched once and
                        // then handed out consecutively; a start of 500 and 3 rows give 500, 501
                        // and 502.
                        long lngKillSartValue = -1;
                        if (m_lngKillStartvalue > -1)
                            lngKillSartValue = DBSQLKill.GetIncrementedStartKillNo(scConnection);

                        blnTransactionFresh = this.GetFresh(this.OrderDetailList[this.ItemIndex], blnTransactionFresh);

                        // Every row gets the same weight, either the divided share or the whole
                        // entered weight. Transactions carry the out-batch ID and a supplier text
                        // of the form name(order number).
                        for (int i = 0; i < intTransactionCount; i++)
                        {
                            DataRow myRow;
                            myRow = m_dtTransactions.NewRow();

                            myRow["fldProductCode"] = dtProduct.Rows[0]["fldProductCode"];
                            myRow["fldGradeCode"] = dtProduct.Rows[0]["fldProductGrade"];
                            myRow["fldTransactionFresh"] = blnTransactionFresh;
                            myRow["fldPackageCode"] = this.GetPackage(this.OrderDetailList[ItemIndex], dtProduct.Rows[0]["fldProductPackage"].ToString());
                            myRow["fldTransactionDateTime"] = dteTransactionDate;
                            myRow["fldTransactionExpiryOffset"] = intTransactionExpiryOffset;
                            myRow["fldTransactionExpiryDate"] = dteExpiryDate;
                            myRow["fldTransactionPieces"] = intPieces;
                            myRow["fldTransactionExport"] = dtProduct.Rows[0]["fldProductExport"];
                            myRow["fldTransactionCarton"] = true;
                            myRow["fldProductEAN"] = dtProduct.Rows[0]["fldProductEANBarcode"];
                            myRow["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                            myRow["fldTransactionNetWeight"] = decDividedWeight;
                            myRow["fldTransactionPC"] = AppSettings.Instance.DeviceName;
                            myRow["fldBatchID"] = this.lngBatchOutID;
                            myRow["fldTransactionSold"] = false;
                            myRow["fldExternalSerial"] = "";
                            myRow["fldTransactionCustomer"] = "";
                            myRow["fldTransactionTareWeight"] = 0;
                            myRow["fldTrasnactionNote"] = "";
                            myRow["fldTransactionStateID"] = m_lngStateID;
                            myRow["fldTransactionPrice"] = decPrice;
                            myRow["fldTransactionSupplier"] = SelectedPurchaseOrder.SupplierName + "(" + SelectedPurchaseOrder.OrderNumber + ")";
                            m_dtTransactions.Rows.Add(myRow);
                        }

                        // The returned rows carry the generated fldTransactionID values. Each one
                        // produces exactly one stock, receive-order and kill row, plus a location,
                        // pallet or print row when those options apply.
                        foreach (DataRow drTransaction in SqlBulkOperations.BulkInsert(scConnection, "TRANSACTION",
                            new string[] { "fldTransactionID" }, new string[] { "fldTransactionID" }, m_dtTransactions).Rows)
                        {
                            long lngTransactionID = Converters.ConvertToLong(drTransaction["fldTransactionID"].ToString());

                            if (this.IsTransactionAdditional)
                            {
                                var drTransactionAdditional = m_dtTransactionAdditional.NewRow();
                                drTransactionAdditional["fldTransactionID"] = lngTransactionID;
                                drTransactionAdditional["fldPalletLocationID"] = lngLocationID;
                                drTransactionAdditional["CreatedDateTime"] = DateTime.Now;
                                drTransactionAdditional["ModifiedDateTime"] = DateTime.Now;
                                drTransactionAdditional["fldPreviousLocationID"] = lngLocationID;
                                drTransactionAdditional["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                                drTransactionAdditional["TransactionAdditionalStatus"] = "Created";
                                m_dtTransactionAdditional.Rows.Add(drTransactionAdditional);
                            }

                            // One stock row per transaction with quantity 1; the transaction ID as
                            // text serves as its scanned code.
                            var myRow = m_dtXStock.NewRow();
                            myRow["StockID"] = Guid.NewGuid();
                            myRow["StockDate"] = DateTime.Now;
                            myRow["StockReceivedDate"] = this.SelectedPurchaseOrder.OrderReceivedDate;
                            myRow["StockPurchaseOrderNumber"] = this.SelectedPurchaseOrder.OrderNumber;
                            myRow["StockBatch"] = this.BatchNo;
                            myRow["ProductCode"] = dtProduct.Rows[0]["fldProductCode"];
                            myRow["StockQty"] = 1;
                            myRow["StockWeight"] = decDividedWeight;
                            myRow["StockQtyUsed"] = 0d;
                            myRow["StockWeightUsed"] = 0d;
                            myRow["StockScannedCode"] = lngTransactionID.ToString();
                            m_dtXStock.Rows.Add(myRow);

                            // The receive-order row stores the in-batch ID as its batch number,
                            // the expiry as its used-by date and "<transactionID>:Saved" as its
                            // note.
                            myRow = m_dtReceiveOrder.NewRow();
                            myRow["ReceiveOrderID"] = Guid.NewGuid();
                            myRow["OrderID"] = this.SelectedPurchaseOrder.OrderID;
                            myRow["ReceiveOrderDate"] = this.SelectedPurchaseOrder.OrderReceivedDate;
                            myRow["ProductCode"] = dtProduct.Rows[0]["fldProductCode"];
                            myRow["ReceiveOrderQty"] = 1;
                            myRow["ReceiveOrderWeight"] = decDividedWeight;
                            myRow["ReceiveOrderBatchNumber"] = this.lngBatchInID.ToString();
                            myRow["ReceiveOrderUsedBy"] = dteExpiryDate;
                            myRow["ReceiveOrderType"] = tempOrderDetail.OrderDetailItemType;
                            myRow["ReceiveOrderNote"] = lngTransactionID.ToString() + ":Saved";
                            myRow["ReceiveOrderSerial"] = lngTransactionID.ToString();
                            m_dtReceiveOrder.Rows.Add(myRow);

                            // Almost every kill column gets a fixed blank value. The transaction
                            // ID goes into the RFID column, and the grade comes from the product
                            // row.
                            myRow = m_dtKills.NewRow();
                            myRow["fldKillNLISNo"] = "";
                            myRow["fldKillDate"] = DateTime.Now;
                            myRow["fldKillWeight"] = decDividedWeight;
                            myRow["fldKillFatScore"] = 0;
                            myRow["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                            myRow["fldKillNLISExported"] = false;
                            myRow["fldRFID"] = lngTransactionID.ToString();
                            myRow["fldGradeCode"] = strCategory;
                            myRow["fldBruiseRight"] = "";
                            myRow["fldBruiseLeft"] = "";
                            myRow["fldBodyNo"] = 0;
                            myRow["fldMSAOSS"] = 0;
                            myRow["fldMSAFatDist"] = false;
                            myRow["fldMSAHumpHeight"] = 0;
                            myRow["fldMSADNABarcode"] = "";
                            myRow["fldMSAMeatColour"] = "";
                            myRow["fldMSAPHU"] = 0;
                            myRow["fldMSAAUSMB"] = 0;
                            myRow["fldMSAMB"] = 0;
                            myRow["fldKillTrim"] = 0;
                            myRow["fldKillDentition"] = 0;
                            myRow["fldKillNote"] = "Transaction";
                            myRow["fldPriceAdjust"] = 0;
                            myRow["fldMuscleScore"] = "";
                            myRow["fldLotID"] = 0;
                            myRow["fldKillRightSideWeight"] = 0;
                            myRow["fldKillLeftSideWeight"] = 0;
                            myRow["fldMSABoningGroup"] = "";
                            myRow["fldEarTag"] = "";
                            myRow["fldKillNLISUploadNo"] = "";
                            myRow["fldKillLeftCondemedReason"] = "";
                            myRow["fldKillLeftCondemed"] = "";
                            myRow["fldKillRightCondemedReason"] = "";
                            myRow["fldKillRightCondemed"] = "";
                            myRow["fldKillTailtag"] = "";
                            myRow["fldKillTareWeight"] = 0;
                            myRow["fldKillDataModified"] = false;
                            myRow["fldMSAGradeCode"] = 0;
                            myRow["fldMSARib"] = 0;
                            myRow["fldMSARibFat"] = 0;
                            myRow["fldMSAEMA"] = 0;
                            myRow["fldMSAFatColour"] = 0;
                            myRow["fldMSALoinTemp"] = 0;
                            myRow["fldMSAGrader"] = "";
                            myRow["fldKillSex"] = "";
                            myRow["fldMSAChainNo"] = 0;
                            myRow["fldMSAHidePullerDamage"] = 0;
                            myRow["fldMSAFailMisc"] = 0;
                            myRow["fldMSAButtShape"] = "";
                            myRow["fldMSAWeightClass"] = 0;
                            myRow["fldMSAIndex"] = 0;
                            myRow["fldMSAFatClass"] = "";
                            myRow["fldKillDamageNote"] = "";
                            myRow["fldKillDestinationID"] = 0;
                            myRow["fldKillLiveWgt"] = 0;
                            myRow["KillRFIDRight"] = "";
                            myRow["KillRFIDLeft"] = "";

                            // Only set when numbering is on; otherwise the column is left unset
                            // for this row.
                            if (m_lngKillStartvalue > -1)
                            {
                                myRow["fldKillNumber"] = lngKillSartValue;
                                lngKillSartValue += 1;
                            }
                            m_dtKills.Rows.Add(myRow);

                            // Links each transaction to the current pallet only when a pallet
                            // exists.
                            if (PalletCreated)
                            {
                                myRow = m_dtPalletDetails.NewRow();
                                myRow["fldPalletID"] = this.CurrentPallet.PalletID;
                                myRow["fldTransactionID"] = lngTransactionID;
                                myRow["fldPalletCartonSold"] = false;
                                myRow["PalletDetailDatetime"] = DateTime.Now;
                                myRow["PalletDetailNote"] = this.PalletNo;
                                m_dtPalletDetails.Rows.Add(myRow);
                            }

                            // A print job is queued only when printing on manual entry is on and
                            // printing is available with a printer present; Copies takes PrintQty.
                            if (PrintOnManual)
                                if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                                {
                                    myRow = m_dtMobilePrinting.NewRow();
                                    myRow["MobileLabelPrinterID"] = AppSettings.Instance.MobileLabelPrinterID;
                                    myRow["MobileLabelTypeID"] = m_lngMobileLabelID;
                                    myRow["PrimaryKey"] = lngTransactionID;
                                    myRow["CreatedDate"] = DateTime.Now;
                                    myRow["PrintedDate"] = DBNull.Value;
                                    myRow["PrintError"] = DBNull.Value;
                                    myRow["Copies"] = PrintQty;
                                    m_dtMobilePrinting.Rows.Add(myRow);
                                }
                        }

                        // The final argument tells BulkInsert whether kill numbers were assigned
                        // above.
                        SqlBulkOperations.BulkInsert(scConnection, "KILL", new string[] { "fldKillNumber" }, new string[] { "fldKillNumber" }, m_dtKills, m_lngKillStartvalue > -1);

                        if (this.IsTransactionAdditional)
                            SqlBulkOperations.BulkInsert(scConnection, "TransactionAdditional", new string[] { "TransactionAdditionalID" }, new string[] { "TransactionAdditionalID" }, m_dtTransactionAdditional);

                        SqlBulkOperations.BulkInsert(scConnection, "xStock", new string[] { "StockID" }, new string[] { "StockID" }, m_dtXStock);
                        SqlBulkOperations.BulkInsert(scConnection, "ReceiveOrder", new string[] { "ReceiveOrderID" }, new string[] { "ReceiveOrderID" }, m_dtReceiveOrder);

                        // Depends only on PrintOnManual, so the table may be empty when printing
                        // is unavailable.
                        if (PrintOnManual)
                            SqlBulkOperations.BulkInsert(scConnection, "MobileLabelPrintJobs", new string[] { "MobileLabelPrintJobID" }, new string[] { "MobileLabelPrintJobID" }, m_dtMobilePrinting);

                        if (PalletCreated)
                        {
                            // The copy supplies only the pallet ID used for the update below.
                            Pallet tempPallet = this.CurrentPallet.Clone();

                            SqlBulkOperations.BulkInsert(scConnection, "PalletDetails", new string[] { "fldPalletID" }, new string[] { "fldPalletID" }, m_dtPalletDetails, true);

                            // The pallet is updated by ID, then reloaded by pallet number and
                            // given a new description from DefaultPalletMix. That reloaded pallet
                            // is saved and replaces CurrentPallet.
                            DBSQLPallet.UpdatePallet(scConnection, tempPallet.PalletID);

                            Valtatia.PCS.Mobile.Databases.Models.Pallet tempPalletbyPalletNo = await DBSQLPallet.GetPalletAsync(scConnection, this.PalletNo);
                            DBSQLPallet.GetPalletDescription(scConnection, tempPalletbyPalletNo, DefaultPalletMix);

                            // If no row was updated this throws, and every row above has already
                            // been inserted by then.
                            if (await DBSQLPallet.UpdatePalletAsync(scConnection, tempPalletbyPalletNo) < 1)
                                throw new AlertException("Unable to update Pallet row!");

                            this.CurrentPallet = tempPalletbyPalletNo;
                        }

                        //add values to local orderDetails
                        tempOrderDetail.OrderDetailQtyReceived = tempOrderDetail.OrderDetailQtyReceived + decProductQty;
                        // Totals grow by the entered quantity and weight, not the split row count;
                        // 5 cartons and 60 kg plus 3 and 36 give 8 and 96.
                        tempOrderDetail.OrderDetailQtyWeightReceived = tempOrderDetail.OrderDetailQtyWeightReceived + productWeight;

                        if (m_blnCacheScans)
                        {
                            // The cache entry is matched on order and line IDs; when none exists,
                            // nothing is cached.
                            CacheOrderDetail co = m_lstCacheOrderDetails.FirstOrDefault(o => o.OrderID == tempOrderDetail.OrderID && o.OrderDetailID == tempOrderDetail.OrderDetailID);

                            if (co != null)
                            {
                                co.OrderDetailQty = tempOrderDetail.OrderDetailQty;
                                co.OrderDetailQtyReceived = tempOrderDetail.OrderDetailQtyReceived;
                                co.OrderDetailQtyWeightReceived = tempOrderDetail.OrderDetailQtyWeightReceived;

                                await App.Database.CacheOrderDetail(co);
                            }
                        }

                        // Writes the copy to the server; zero affected rows raises an alert after
                        // the carton rows are already in.
                        if (DBSQLOrderDetail.UpdateOrderDetail(scConnection, tempOrderDetail) < 1)
                            throw new AlertException("Unable to update OrderDetail row!");

                        await this.Alert("Alert", decProductQty.ToString() + " Carton(s) of " + productWeight.ToString() + "kg has been added to " + tempOrderDetail.ProductDescription, "OK");

                        // Refreshes the received totals shown on screen from the updated copy.
                        ReceivedQty = tempOrderDetail.OrderDetailQtyReceived.ToString();
                        ReceivedWeight = tempOrderDetail.OrderDetailQtyWeightReceived.ToString();

                        // The local list takes the copy only after the server update succeeded.
                        OrderDetailList[this.ItemIndex] = tempOrderDetail;

                        // On an unlocked order the expiry is set to yesterday and the batch is
                        // cleared, so the next carton needs a new batch. A locked order keeps
                        // both.
                        if (!this.IsOrderLocked)
                        {
                            this.ExpDate = DateTime.Now.AddDays(-1);
                            this.BatchNo = null;
                            this.SelectedBatch = null;
                        }
                        SetAsChanged(this.OrderDetailList[ItemIndex]);
                        this.SelectedEntry.Unfocus();
                        tempOrderDetail = null;
                    }

                    // Runs whenever the checks passed, even if CheckOrderDetailAsync refused the
                    // carton; an exception skips straight to the catch and keeps the entries.
                    AddReceivedWeight = null;
                    AddReceivedQty = null;
                    AddReceivedPieces = null;

                    // The popup stays open for more cartons unless this setting closes it.
                    if (AppSettings.Instance.GoodsReceivedCloseOnAddCarton)
                        this.IsPopup = false;
                }
                catch (PurchaseOrderException ex)
                {
                    // Yes reopens the popup at 1 and returns, and the finally still runs; No
                    // simply ends the attempt.
                    if (await this.Error("Error", ex.Message, "Yes", "No"))
                    {
                        PopupShow(1);
                        return;
                    }
                }
                catch (Exception ex)
                {
                    // Handles every other failure, including alerts raised after some rows were
                    // already inserted.
                    await ManageExceptions(ex, "An error has occured inserting new cartons!", true);
                }
                finally
                {
                    // Always re-enables AddCartonCommand and closes the connection, even after the
                    // early return above.
                    m_blnAddCartonCommandCanExecute = true;
                    AddCartonCommand.ChangeCanExecute();

                    scConnection.Close();
                }
            }
        }
        #endregion
    }
}
