/*
 * Handles a scanned pallet barcode during order picking by checking the barcode, opening
 * connections to the PCS and SMS SQL Server databases, and passing both to PickPallet. PickPallet
 * loads the pallet's cartons, asks the operator about sold cartons and products missing from the
 * order, and adds each carton to the matching line in OrderDetailList. It then writes transaction,
 * pallet, order-line and order rows back through four bulk updates. The rest of the class shares
 * state with it through SelectedOrder, OrderDetailList, m_blnIsNoSO, m_blnCartonCountIncrement and
 * m_lngSoldStateID.
 */
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Linq;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Both connections are opened before the barcode is checked, so a bad barcode still opens
        /// and closes them. ScreenFinished in the outer finally runs whether the pick succeeded,
        /// was rejected or threw.
        /// </summary>
        private async Task ProcessPallet(ProductBarcodeEntity barcodeEntity)
        {
            try
            {
                using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    // The PCS connection stays open for the whole of PickPallet, which reads
                    // pallet cartons from it and later bulk-updates it.
                    await scConnectionPCS.OpenAsync();

                    try
                    {
                        using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                        {
                            // The SMS connection is needed by PickPallet to insert appended order
                            // lines, lock line items and bulk-update the order tables.
                            await scConnectionSMS.OpenAsync();

                            try
                            {
                                // Checks run in order: not a pallet barcode, then a pallet number
                                // of zero or below, then a false result from PickPallet.
                                // PickPallet returns false when no cartons load, when the operator
                                // declines to append products, or when no carton matched an order
                                // line.
                                if (!barcodeEntity.IsPallet)
                                    throw new AlertException("Pallet Barcode Invalid!");

                                if (barcodeEntity.PalletNo < 1)
                                    throw new AlertException("Pallet ID Invalid!");

                                if (!await PickPallet(scConnectionPCS, scConnectionSMS, barcodeEntity.PalletNo))
                                    throw new AlertException("Pallet (" + barcodeEntity.PalletNo.ToString() + ") has no valid cartons to pick!");
                            }
                            finally { scConnectionSMS.Close(); }
                        }
                    }
                    finally { scConnectionPCS.Close(); }
                }
            }
            catch (Exception e)
            {
                // Every failure lands here, including the AlertExceptions thrown above and
                // anything PickPallet rethrows, so this catch does not pass them on to the caller.
                await ManageExceptions(e, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Returns true only after every write has run. The early false returns happen before
        /// anything is written to either database.
        /// </summary>
        private async Task<bool> PickPallet(SqlConnection scConnectionPCS, SqlConnection scConnectionSMS, long lngPalletID)
        {
            int intIndex;

            try
            {
                // Each carton's own note gets this text appended. For order 1234 for customer
                // Acme, a carton noted "Chilled" becomes "Chilled, Order No: 1234 / Customer:
                // Acme".
                string strTransactionNote = "Order No: " + SelectedOrder.OrderID + " / Customer: " + SelectedOrder.CompanyName;
                string strTransactionCustomer = SelectedOrder.CompanyName;

                // An index of -1 means no order line was found for the current product.
                intIndex = -1;
                string strProductCode = string.Empty;
                string strTransactionsNote = string.Empty;
                long lngTransactionID = -1;
                bool blnWeightBased = false;
                string strPalletNo = lngPalletID.ToString();
                string strSQLCommand;
                bool blnAppendToOrder = false;
                List<string> lstNotInOrder = new List<string>();
                List<SMSOrderDetail> lstOrderDetails = new List<SMSOrderDetail>();
                SMSProduct lclSMSProduct = null;
                Product lclProduct = null;

                // Holds the values written back to TRANSACTION, one row per picked carton, keyed
                // on fldTransactionID. Column names are spelled as the pallet queries select them,
                // fldTrasnactionNote included.
                DataTable dtTransactions = new DataTable("TRANSACTION");
                dtTransactions.Columns.Add("fldTransactionID", typeof(long));
                dtTransactions.Columns.Add("fldTransactionSold", typeof(bool));
                dtTransactions.Columns.Add("fldTransactionCustomer", typeof(string));
                dtTransactions.Columns.Add("fldTrasnactionNote", typeof(string));
                dtTransactions.Columns.Add("fldTransactionStateID", typeof(long));
                dtTransactions.Columns.Add("fldTransactionOrderID", typeof(int));
                dtTransactions.Columns.Add("fldTransactionPickedDateTime", typeof(DateTime));
                dtTransactions.Columns.Add("fldTransactionPickedDevice", typeof(string));
                dtTransactions.Columns.Add("fldTransactionPickedOperatorCode", typeof(int));

                // One row per picked carton, keyed on the pallet and transaction ID pair, to set
                // fldPalletCartonSold on that carton.
                DataTable dtPalletDetails = new DataTable("PalletDetails");
                dtPalletDetails.Columns.Add("fldPalletID", typeof(long));
                dtPalletDetails.Columns.Add("fldTransactionID", typeof(long));
                dtPalletDetails.Columns.Add("fldPalletCartonSold", typeof(bool));

                // One row per distinct order line touched by this pallet, keyed on OrderID and
                // ProductID.
                DataTable dtOrdersDetails = new DataTable("OrdersDetails");
                dtOrdersDetails.Columns.Add("OrderID", typeof(int));
                dtOrdersDetails.Columns.Add("ProductID", typeof(int));
                dtOrdersDetails.Columns.Add("ItemQuantity", typeof(decimal));
                dtOrdersDetails.Columns.Add("OrderItemWeight", typeof(decimal));
                dtOrdersDetails.Columns.Add("OrderItemQuantity", typeof(decimal));
                dtOrdersDetails.Columns.Add("OrderItemNote", typeof(string));
                dtOrdersDetails.Columns.Add("OrdersDetailCartonCount", typeof(int));
                dtOrdersDetails.Columns.Add("OrdersDetailCartonPicked", typeof(int));

                // A single row carrying the order's updated carton and pallet totals and its note.
                DataTable dtOrder = new DataTable("Orders");
                dtOrder.Columns.Add("OrderID", typeof(int));
                dtOrder.Columns.Add("OrderCartonCount", typeof(int));
                dtOrder.Columns.Add("OrderPalletCount", typeof(int));
                dtOrder.Columns.Add("OrderNote", typeof(string));

                DataTable dtPallet;
                // With PickSoldTransactions on, every carton on the pallet is loaded first, sold
                // or not. If any has fldTransactionSold set, the operator is asked. Answering No
                // reloads only cartons whose pallet entry has fldPalletCartonSold = 0. Answering
                // Yes keeps the full set, so sold cartons are picked as well.
                if(AppSettings.Instance.PickSoldTransactions)
                {
                    bool blnHasSold = false;
                    string strMessage = string.Format("Pallet ID: ({0}) has sold cartons. Do you wish to continue.\n\n", lngPalletID);

                    strSQLCommand = "SELECT t.[fldTransactionID], t.[fldProductCode], t.[fldTransactionPieces], " +
                                    "t.[fldTransactionNetWeight], t.[fldTrasnactionNote], t.[fldTransactionSold] " +
                                    "FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = " +
                                    "pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID;";

                    dtPallet = SQLHelper.GetDataTable(scConnectionPCS, strSQLCommand,
                        new SqlParameter[] { new SqlParameter("@PalletID", lngPalletID) });

                    foreach (DataRow row in dtPallet.Rows)
                    {
                        string strTransactionID = row["fldTransactionID"].ToString();
                        bool blnSold = Converters.ConvertToBoolean(row["fldTransactionSold"].ToString());
                        string strNote = row["fldTrasnactionNote"].ToString();

                        if (blnSold)
                        {
                            // Each sold carton adds a line giving its serial number (the
                            // transaction ID) and its note to the prompt.
                            strMessage += "Serial No: " + strTransactionID + " sold, " + strNote + "\n";
                            blnHasSold = true;
                        }
                    }

                    if (blnHasSold)
                    {
                        if (!await YesNoMessage(String.Format("Pallet ID: {0}",  lngPalletID), strMessage))
                        {
                            strSQLCommand = "SELECT t.[fldTransactionID], t.[fldProductCode], t.[fldTransactionPieces], " +
                                "t.[fldTransactionNetWeight], t.[fldTrasnactionNote] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON " +
                                "t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0;";

                            dtPallet = SQLHelper.GetDataTable(scConnectionPCS, strSQLCommand,
                                new SqlParameter[] { new SqlParameter("@PalletID", lngPalletID) });
                        }
                    }
                }
                else
                {
                     // With the setting off, only cartons not marked sold on the pallet are
                     // loaded, and the operator is not asked.
                     strSQLCommand = "SELECT t.[fldTransactionID], t.[fldProductCode], t.[fldTransactionPieces], " +
                        "t.[fldTransactionNetWeight], t.[fldTrasnactionNote] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON " +
                        "t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0;";

                    dtPallet = SQLHelper.GetDataTable(scConnectionPCS, strSQLCommand,
                        new SqlParameter[] { new SqlParameter("@PalletID", lngPalletID) });
                }

                // No cartons, whether the pallet is empty or every carton is already sold, gives
                // the "no valid cartons" alert in ProcessPallet.
                if (dtPallet.Rows.Count < 1)
                    return false;

                // When picking against a sales order, each product code with no order line is
                // collected once. If any are found, the operator must agree to append them, or the
                // method returns before changing anything. In no-SO mode this check is skipped
                // because every product is added or incremented below.
                if (!m_blnIsNoSO)
                {
                    foreach (DataRow row in dtPallet.Rows)
                    {
                        if (FindProduct(row["fldProductCode"].ToString()) < 0)
                        {
                            if (!lstNotInOrder.Contains(row["fldProductCode"].ToString()))
                                lstNotInOrder.Add(row["fldProductCode"].ToString());
                        }
                    }

                    if (lstNotInOrder.Count > 0)
                    {
                        blnAppendToOrder = await Alert("Pallet", "Products (" + string.Join(", ", lstNotInOrder) + 
                            ") not in order, do you wish to append them?", "Yes", "No");
                        if (!blnAppendToOrder)
                            return false;
                    }
                }

                // Each carton is handled on its own. Order-line totals build up in memory, and
                // rows are queued in the DataTables for the bulk writes after the loop.
                foreach (DataRow row in dtPallet.Rows)
                {
                    strProductCode = row["fldProductCode"].ToString();

                    // A carton counts as one unit unless its line is a PCS item, which is handled
                    // further down.
                    decimal decQuantity = decimal.One;
                    decimal decWeight = Converters.ConvertToDecimal(row["fldTransactionNetWeight"].ToString());
                    decimal decPieces = Converters.ConvertToDecimal(row["fldTransactionPieces"].ToString());

                    lngTransactionID = Converters.ConvertToLong(row["fldTransactionID"].ToString());
                    strTransactionsNote = row["fldTrasnactionNote"].ToString();

                    if (string.IsNullOrWhiteSpace(strTransactionsNote))
                        strTransactionsNote = strTransactionNote;
                    else
                        strTransactionsNote = strTransactionsNote + ", " + strTransactionNote;

                    intIndex = FindProduct(strProductCode);

                    // In no-SO mode, or after agreeing to append, a product with no line gets a
                    // new line from DBSQLSMSOrderDetail.InsertOrUpdate with quantity 1. It is
                    // added to OrderDetailList and found again to get its index. Later cartons of
                    // that product find the line and raise ItemQuantity by one each. Otherwise
                    // ItemQuantity is left alone here.
                    if (m_blnIsNoSO || blnAppendToOrder)
                    {
                        lclProduct = App.Database.GetProduct(strProductCode, true);
                        // A null ProductWeightBase is treated as not weight-based.
                        blnWeightBased = lclProduct.ProductWeightBase != null && (bool)lclProduct.ProductWeightBase;

                        lclSMSProduct = App.Database.GetSMSProduct(strProductCode, true);
                        if (intIndex < 0)
                        {
                            SMSOrderDetail OSODTemp = await DBSQLSMSOrderDetail.InsertOrUpdate(scConnectionSMS, SelectedOrder.OrderID,
                                lclSMSProduct.ProductID, lclSMSProduct.ProductPrice, decWeight, blnWeightBased, "", decQuantity,
                                lclSMSProduct.ProductTypeOrder, null);
                            OrderDetailList.Add(OSODTemp);
                            intIndex = FindProduct(strProductCode);
                        }
                        else
                            OrderDetailList[intIndex].ItemQuantity += decQuantity;

                    }

                    // A carton whose product still has no order line is skipped and produces no
                    // rows.
                    if (intIndex > -1)
                    {
                        // The pallet number is written to a line's note only once, so LockLineItem
                        // runs only for the first carton of this pallet on that line. If the
                        // scanned code is one of the line's replacement codes, the tag gets an "S"
                        // prefix, so pallet 57 becomes "S57".
                        if (!CheckExistsInNote("PALLET NO", OrderDetailList[intIndex].OrderItemNote, strPalletNo))
                        {
                            string strPalletTag = strPalletNo;
                            if (OrderDetailList[intIndex].ProductReplacementCodes.Contains(strProductCode))
                                strPalletTag = "S" + strPalletNo;

                            OrderDetailList[intIndex].OrderItemNote = AppendSerialNoteByKey("PALLET NO:",
                                OrderDetailList[intIndex].OrderItemNote, strPalletTag);

                            OrderDetailList[intIndex].Changed();
                            OrderDetailList[intIndex].SetDescription();

                            LockLineItem(scConnectionSMS, OrderDetailList[intIndex], null);
                        }

                        string strItemType = ReturnItemType(OrderDetailList[intIndex]);

                        // For a PCS line with a positive piece count, the quantity becomes the
                        // piece count. A carton of 12 pieces adds 12 to OrderItemQuantity, and any
                        // other carton adds 1. Weight always adds the carton's net weight.
                        if (strItemType == "PCS" && decPieces > decimal.Zero)
                            decQuantity *= decPieces;

                        OrderDetailList[intIndex].OrderItemQuantity += decQuantity;
                        OrderDetailList[intIndex].OrderItemWeight += decWeight;

                        // Carton counts change only when PCSOrderPickingAutoCartonCount is on, and
                        // then only for non-PCS lines or when m_blnCartonCountIncrement is set.
                        // They grow by the truncated quantity, so a PCS carton of 12 pieces adds
                        // 12 in that case.
                        if (strItemType != "PCS" || m_blnCartonCountIncrement)
                        {
                            if (AppSettings.Instance.PCSOrderPickingAutoCartonCount)
                            {
                                OrderDetailList[intIndex].OrdersDetailCartonCount += (int)decQuantity;
                                OrderDetailList[intIndex].OrdersDetailCartonPicked += (int)decQuantity;
                                SelectedOrder.OrderCartonCount += (int)decQuantity;
                            }
                        }

                        // Marks the carton sold under m_lngSoldStateID and stamps the customer,
                        // the combined note, the order, the current local time, the device name
                        // and the operator code.
                        DataRow drTransaction = dtTransactions.NewRow();
                        drTransaction["fldTransactionID"] = lngTransactionID;
                        drTransaction["fldTransactionSold"] = true;
                        drTransaction["fldTransactionCustomer"] = strTransactionCustomer;
                        drTransaction["fldTrasnactionNote"] = strTransactionsNote;
                        drTransaction["fldTransactionStateID"] = m_lngSoldStateID;
                        drTransaction["fldTransactionOrderID"] = SelectedOrder.OrderID;
                        drTransaction["fldTransactionPickedDateTime"] = DateTime.Now;
                        drTransaction["fldTransactionPickedDevice"] = AppSettings.Instance.DeviceName;
                        drTransaction["fldTransactionPickedOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;

                        dtTransactions.Rows.Add(drTransaction);

                        DataRow drPalletDetails = dtPalletDetails.NewRow();
                        drPalletDetails["fldPalletID"] = lngPalletID;
                        drPalletDetails["fldTransactionID"] = lngTransactionID;
                        drPalletDetails["fldPalletCartonSold"] = true;

                        dtPalletDetails.Rows.Add(drPalletDetails);

                        // Keeps one entry per OrderID and ProductID, so several cartons on the
                        // same line yield a single OrdersDetails row holding that line's final
                        // totals.
                        int intListIndex = lstOrderDetails.IndexOf(lstOrderDetails.FirstOrDefault(
                            o => o.OrderID == OrderDetailList[intIndex].OrderID &&
                            o.ProductID == OrderDetailList[intIndex].ProductID));

                        if (intListIndex < 0)
                            lstOrderDetails.Add(OrderDetailList[intIndex]);
                        else
                            lstOrderDetails[intListIndex] = OrderDetailList[intIndex];
                    }
                }

                // If no carton matched a line, nothing is written and the pallet count is left
                // unchanged.
                if (lstOrderDetails.Count < 1)
                    return false;

                // Each pallet that reaches this point adds one to the order's pallet count.
                SelectedOrder.OrderPalletCount++;

                foreach (SMSOrderDetail od in lstOrderDetails)
                {
                    DataRow drOrdersDetails = dtOrdersDetails.NewRow();
                    drOrdersDetails["OrderID"] = od.OrderID;
                    drOrdersDetails["ProductID"] = od.ProductID;
                    drOrdersDetails["ItemQuantity"] = od.ItemQuantity;
                    drOrdersDetails["OrderItemWeight"] = od.OrderItemWeight;
                    drOrdersDetails["OrderItemQuantity"] = od.OrderItemQuantity;
                    drOrdersDetails["OrderItemNote"] = od.OrderItemNote;
                    drOrdersDetails["OrdersDetailCartonCount"] = od.OrdersDetailCartonCount;
                    drOrdersDetails["OrdersDetailCartonPicked"] = od.OrdersDetailCartonPicked;

                    dtOrdersDetails.Rows.Add(drOrdersDetails);
                }

                DataRow drOrder = dtOrder.NewRow();
                drOrder["OrderID"] = SelectedOrder.OrderID;
                drOrder["OrderCartonCount"] = SelectedOrder.OrderCartonCount;
                drOrder["OrderPalletCount"] = SelectedOrder.OrderPalletCount;
                drOrder["OrderNote"] = SelectedOrder.OrderNote;

                dtOrder.Rows.Add(drOrder);

                // The PCS tables (TRANSACTION, then PalletDetails) are written first, then the SMS
                // tables (OrdersDetails, then Orders). After that, the pallet's location is marked
                // sold on the PCS connection.
                SqlBulkOperations.BulkUpdate(scConnectionPCS, "TRANSACTION", new string[] { "fldTransactionID" }, dtTransactions);
                SqlBulkOperations.BulkUpdate(scConnectionPCS, "PalletDetails", new string[] { "fldPalletID", "fldTransactionID" }, dtPalletDetails);
                SqlBulkOperations.BulkUpdate(scConnectionSMS, "OrdersDetails", new string[] { "OrderID", "ProductID" }, dtOrdersDetails);
                SqlBulkOperations.BulkUpdate(scConnectionSMS, "Orders", new string[] { "OrderID" }, dtOrder);

                DBSQLPallet.MarkPalletLocationSold(scConnectionPCS, lngPalletID);

                // Loops over a copy of OrderDetailList, so changes to the list during the loop do
                // not affect it. Every order line is checked, not just those touched. When
                // products were appended, the list of appended codes is passed too.
                foreach (SMSOrderDetail order in OrderDetailList.ToList())
                {
                    if (blnAppendToOrder)
                        CheckOrderPicked(order, lstNotInOrder);
                    else
                        CheckOrderPicked(order);
                }

                // Success is signalled only after all the database writes and picked-state checks
                // have completed.
                EmitSuccess();
            }
            catch (Exception e)
            {
                // Any failure goes back to ProcessPallet, whose catch hands it to
                // ManageExceptions.
                throw e;
            }

            // Reached only after the writes and EmitSuccess, which ProcessPallet reads as a valid
            // pick.
            return true;
        }
    }
}
