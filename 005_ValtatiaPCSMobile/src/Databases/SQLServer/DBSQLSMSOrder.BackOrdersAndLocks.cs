/*
 * Reads pallet contents, finds or builds back orders by copying rows of Orders and OrdersDetails,
 * and sets or clears per-line lock flags on OrdersDetails stamped with the device name and
 * operator from AppSettings.Instance. Methods taking a connection string open and close their own
 * connection, while those taking a SqlConnection expect it open and leave it open.
 * CheckForBackOrder yields -1 or the ID of another active order with the same number checked out
 * that day, the kind of ID AppendToBackOrder takes as its target; CreateNewBackOrder makes a fresh
 * copy instead. IsLocked reports locks held by other devices, Lock and LockAll take locks, and
 * Unlock and UnlockAll release only this device's.
 */
using Valtatia.Common;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;

#nullable enable

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLSMSOrder
    {
        /// <summary>
        /// Lists the unsold cartons of one pallet, one dictionary per group, over a connection the
        /// caller has already opened and still owns. It is neither opened nor closed here. An
        /// unknown pallet or a pallet with every carton sold gives an empty list, not null.
        /// </summary>
        public static List<Dictionary<string, Object>> GetPalletSummary(SqlConnection scConnection, long lngPalletNo)
        {
            var lstData = new List<Dictionary<string, Object>>();

            try
            {
                // fldTransactionID is among the grouping columns, so each group covers a single
                // transaction. ProductQuantity therefore counts that transaction's PalletDetails
                // rows on this pallet, and ProductWeight sums its net weight over those rows. The
                // filter fldPalletCartonSold = 0 keeps only cartons not yet sold.
                var strQuery = "SELECT PALLET.fldPalletID, [TRANSACTION].fldProductCode, "
                    + "COUNT([TRANSACTION].fldProductCode) as ProductQuantity, SUM([TRANSACTION].fldTransactionNetWeight) as ProductWeight, "
                    + "[TRANSACTION].fldTransactionPieces, [TRANSACTION].fldTransactionID "
                    + "FROM PALLET INNER JOIN "
                    + "PalletDetails ON PALLET.fldPalletID = PalletDetails.fldPalletID INNER JOIN "
                    + "[TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID "
                    + "WHERE (PalletDetails.fldPalletCartonSold = 0) AND (PALLET.fldPalletID = @PalletNo) "
                    + "GROUP BY [TRANSACTION].fldProductCode, PALLET.fldPalletID, [TRANSACTION].fldTransactionPieces, [TRANSACTION].fldTransactionID";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    // The pallet number is bound as BigInt to match the long argument; the query
                    // text itself never changes.
                    scCommand.Parameters.Add("@PalletNo", System.Data.SqlDbType.BigInt).Value = lngPalletNo;
                    using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                    {
                        if (sdrReader.HasRows)
                        {
                            while (sdrReader.Read())
                            {
                                // Each row becomes a dictionary whose keys are the only contract
                                // with callers: ProductCode as a string, ProductQuantity,
                                // ProductWeight and TransactionPieces as decimals, and
                                // TransactionID as a long. Values pass through their string form
                                // before conversion, so a database NULL reaches Converters as an
                                // empty string.
                                var lstRow = new Dictionary<string, Object>() { { "ProductCode", sdrReader["fldProductCode"].ToString() },
                                { "ProductQuantity", Converters.ConvertToDecimal(sdrReader["ProductQuantity"].ToString()) },
                                { "ProductWeight", Converters.ConvertToDecimal(sdrReader["ProductWeight"].ToString()) },
                                { "TransactionPieces", Converters.ConvertToDecimal(sdrReader["fldTransactionPieces"].ToString()) },
                                { "TransactionID", Converters.ConvertToLong(sdrReader["fldTransactionID"].ToString()) } };

                                lstData.Add(lstRow);
                            }
                        }

                        // Closing the reader lets the connection run further commands at once; the
                        // using block would also dispose it.
                        sdrReader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstData;
        }

        /// <summary>
        /// Same shape and keys as GetPalletSummary, but on its own connection and without the sold
        /// filter. Every carton on the pallet is counted, whether sold or not.
        /// </summary>
        public static List<Dictionary<string, Object>> GetSoldPalletSummary(string strConnection, long lngPalletNo)
        {
            var lstData = new List<Dictionary<string, Object>>();

            try
            {
                // The connection lives only for this call and is disposed by the using block, even
                // when the query throws.
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // This text differs from the GetPalletSummary query only in the WHERE clause,
                    // which tests the pallet ID alone and not fldPalletCartonSold.
                    var strQuery = "SELECT PALLET.fldPalletID, [TRANSACTION].fldProductCode, "
                    + "COUNT([TRANSACTION].fldProductCode) as ProductQuantity, SUM([TRANSACTION].fldTransactionNetWeight) as ProductWeight, "
                    + "[TRANSACTION].fldTransactionPieces, [TRANSACTION].fldTransactionID "
                    + "FROM PALLET INNER JOIN "
                    + "PalletDetails ON PALLET.fldPalletID = PalletDetails.fldPalletID INNER JOIN "
                    + "[TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID "
                    + "WHERE (PALLET.fldPalletID = @PalletNo) "
                    + "GROUP BY [TRANSACTION].fldProductCode, PALLET.fldPalletID, [TRANSACTION].fldTransactionPieces, [TRANSACTION].fldTransactionID";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@PalletNo", System.Data.SqlDbType.BigInt).Value = lngPalletNo;
                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            if (sdrReader.HasRows)
                            {
                                while (sdrReader.Read())
                                {
                                    var lstRow = new Dictionary<string, Object>() { { "ProductCode", sdrReader["fldProductCode"].ToString() },
                                { "ProductQuantity", Converters.ConvertToDecimal(sdrReader["ProductQuantity"].ToString()) },
                                { "ProductWeight", Converters.ConvertToDecimal(sdrReader["ProductWeight"].ToString()) },
                                { "TransactionPieces", Converters.ConvertToDecimal(sdrReader["fldTransactionPieces"].ToString()) },
                                { "TransactionID", Converters.ConvertToLong(sdrReader["fldTransactionID"].ToString()) } };

                                    lstData.Add(lstRow);
                                }
                            }

                            sdrReader.Close();
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstData;
        }

        /// <summary>
        /// Totals the unsold cartons of a pallet per product code, one dictionary with ProductCode,
        /// TotalQuantity and TotalWeight for each product.
        /// </summary>
        public static List<Dictionary<string, Object>> GetPalletTotals(string strConnection, long lngPalletNo)
        {
            var lstData = new List<Dictionary<string, Object>>();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Grouping only by product code and pallet merges all transactions of a
                    // product. For example, three unsold cartons of one product with net weights
                    // 10, 12 and 8 give TotalQuantity 3 and TotalWeight 30. The missing spaces in
                    // "AND(" and "BY[" are still valid T-SQL.
                    var strQuery = "SELECT PALLET.fldPalletID, [TRANSACTION].fldProductCode, "
                    + "COUNT([TRANSACTION].fldProductCode) as TotalQuantity, SUM([TRANSACTION].fldTransactionNetWeight) as TotalWeight FROM PALLET INNER JOIN "
                    + "PalletDetails ON PALLET.fldPalletID = PalletDetails.fldPalletID INNER JOIN "
                    + "[TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID "
                    + "WHERE (PalletDetails.fldPalletCartonSold = 0) AND(PALLET.fldPalletID = @PalletNo) "
                    + "GROUP BY[TRANSACTION].fldProductCode, PALLET.fldPalletID";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@PalletNo", System.Data.SqlDbType.BigInt).Value = lngPalletNo;
                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            if (sdrReader.HasRows)
                            {
                                while (sdrReader.Read())
                                {
                                    // Only product code and the two totals are kept; the pallet ID
                                    // from the SELECT is not placed in the dictionary.
                                    var lstRow = new Dictionary<string, Object>() { { "ProductCode", sdrReader["fldProductCode"].ToString() }, { "TotalQuantity", Converters.ConvertToDecimal(sdrReader["TotalQuantity"].ToString()) }, { "TotalWeight", Converters.ConvertToDecimal(sdrReader["TotalWeight"].ToString()) } };

                                    lstData.Add(lstRow);
                                }
                            }

                            sdrReader.Close();
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstData;
        }

        /// <summary>
        /// Looks for another active order of the same company whose trimmed order number equals
        /// strOrderNo and whose checkout falls on the same calendar day as dteCheckoutDate. It
        /// returns that order's ID, or -1 when none matches.
        /// </summary>
        public static int CheckForBackOrder(string strConnection, int intOrderID, int intCompanyID, string strOrderNo, DateTime dteCheckoutDate)
        {
            // -1 is the "no match" result and survives when the reader yields no row.
            var intResult = -1;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // OrderID <> @OrderID keeps the order itself out of the search, and
                    // OrderInactive = 0 skips inactive orders. LTRIM strips only leading spaces
                    // from the stored number, so strOrderNo must have none of its own to match.
                    var strQuery = "SELECT [OrderID] FROM [Orders] WHERE [OrderCheckoutDate] BETWEEN @StartDate AND @EndDate AND (OrderInactive = 0) And (CompanyID = @CompanyID) AND (OrderID <> @OrderID) AND (LTRIM(OrderNo) = @OrderNo)";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = intOrderID;
                        scCommand.Parameters.Add("@CompanyID", System.Data.SqlDbType.Int).Value = intCompanyID;
                        scCommand.Parameters.Add("@OrderNo", System.Data.SqlDbType.NVarChar).Value = strOrderNo;
                        // The window runs from midnight of the given day to midnight of the next.
                        // A checkout at 14:30 searches from 00:00 that day through 00:00 the next,
                        // and BETWEEN includes both ends.
                        scCommand.Parameters.Add("@StartDate", System.Data.SqlDbType.DateTime).Value = dteCheckoutDate.Date;
                        scCommand.Parameters.Add("@EndDate", System.Data.SqlDbType.DateTime).Value = dteCheckoutDate.Date.AddDays(1);
                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            if (sdrReader.HasRows)
                            {
                                // Only the first row is read. If several orders qualify, which one
                                // is returned depends on the order the server yields rows, as the
                                // query has no ORDER BY.
                                if (sdrReader.Read())
                                {
                                    intResult = Converters.ConvertToInteger(sdrReader["OrderID"].ToString());
                                }
                            }

                            sdrReader.Close();
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Copies order intOrderID into a new Orders row and copies that order's line for
        /// intProductID into the new order, carrying only the outstanding quantity. It returns the
        /// total number of rows the batch inserted.
        /// </summary>
        public static int CreateNewBackOrder(string strConnection, int intOrderID, int intProductID, string strOrderNote, string strOrderItemNote, DateTime dteCheckoutDate, decimal decQuantityDifference)
        {
            var intResult = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Both INSERTs run in one batch on one command. That lets SCOPE_IDENTITY() in
                    // the second statement pick up the identity of the order row inserted by the
                    // first. The copy gets a fresh OrderedDate, the given checkout date, the note
                    // appended to both OrderInstructions and OrderNote, and a NULL OrderAccountID.
                    // The copied line carries the difference as ItemQuantity, with weight and
                    // OrderItemQuantity set to zero.
                    var strQuery = "INSERT INTO [Orders] ([EmployeeID],[OrderedDate],[OrderInstructions],[OrderPackaged],[OrderPickup],[OrderCheckoutDate],[OrderInactive],[OrderNo],[OrderHalfPackaged],[CompanyID],[OrderNote],[OrderDelivery],[OrderReady],[OrderExported],[OrderHookCount],[OrderCartonCount],[OrderAccountID],[OrderSlip],[OrderLockDateTime],[OrderLocked],[OrdersLocationID],[OrderPrinted],[CreditInvoiceNum],[CreditNote],[CreditReasonID],[SalesRepID],[FreightCompanyID],[OrderUploaded],[OrderDiscount],[OrderUpdatePackedDate],[OrderItemsOrdered],[OrderItemsPicked],[OrderTotal],[OrderExportedDate],[OrderSource],[OrderTotalInc],[OrderCreditID],[OrderFreshCarton],[OrderFrozenCarton],[OrderPalletCount],[OrderIsFromStore]) "
                        + "SELECT [EmployeeID],CURRENT_TIMESTAMP,CONCAT([OrderInstructions],@OrderNote),[OrderPackaged],[OrderPickup],@OrderCheckoutDate,[OrderInactive],[OrderNo],[OrderHalfPackaged],[CompanyID],CONCAT([OrderNote],@OrderNote),[OrderDelivery],[OrderReady],[OrderExported],[OrderHookCount],[OrderCartonCount],NULL,[OrderSlip],[OrderLockDateTime],[OrderLocked],[OrdersLocationID],[OrderPrinted],[CreditInvoiceNum],[CreditNote],[CreditReasonID],[SalesRepID],[FreightCompanyID],[OrderUploaded],[OrderDiscount],[OrderUpdatePackedDate],[OrderItemsOrdered],[OrderItemsPicked],[OrderTotal],[OrderExportedDate],[OrderSource],[OrderTotalInc],[OrderCreditID],[OrderFreshCarton],[OrderFrozenCarton],[OrderPalletCount],[OrderIsFromStore] "
                        + "FROM [Orders] WHERE [OrderID] = @OrderID; "
                        + "INSERT INTO [OrdersDetails] ([OrderID],[ProductID],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[PriceChangeReason],[OrderItemWeightBased],[InPickingList],[OrderItemNote],[OrderItemQuantity],[OrderDetailsID],[OrderItemPickInfo],[OrderItemStatusCode],[OrderItemReady],[OrderItemCost],[OrderItemIsProduced],[OrdersDetailMinBBD],[OrdersDetailMaxBBD],[OrdersDetailBatchNo],[OrdersDetailLock],[OrdersDetailLockDate],[OrdersDetailLockMachine],[OrdersDetailLevelUpdated],[OrdersDetailCartonCount],[OrdersDetailCartonPicked]) "
                        + "SELECT SCOPE_IDENTITY(),[ProductID],[OrderItemType],[ItemUnitPrice],@QuantityDifference,0.0000,[ProductPick],[PriceChangeReason],[OrderItemWeightBased],[InPickingList],CONCAT([OrderItemNote],@OrderItemNote),0.0000,[OrderDetailsID],[OrderItemPickInfo],[OrderItemStatusCode],[OrderItemReady],[OrderItemCost],[OrderItemIsProduced],[OrdersDetailMinBBD],[OrdersDetailMaxBBD],[OrdersDetailBatchNo],[OrdersDetailLock],[OrdersDetailLockDate],[OrdersDetailLockMachine],[OrdersDetailLevelUpdated],[OrdersDetailCartonCount],[OrdersDetailCartonPicked]"
                        + "FROM [OrdersDetails] WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = intOrderID;
                        scCommand.Parameters.Add("@ProductID", System.Data.SqlDbType.Int).Value = intProductID;
                        scCommand.Parameters.Add("@QuantityDifference", System.Data.SqlDbType.Decimal).Value = decQuantityDifference;
                        // The leading space separates the appended text from any existing note.
                        // CONCAT treats a NULL existing note as empty, so the result then starts
                        // with that space.
                        scCommand.Parameters.Add("@OrderNote", System.Data.SqlDbType.NVarChar).Value = " " + strOrderNote;
                        scCommand.Parameters.Add("@OrderItemNote", System.Data.SqlDbType.NVarChar).Value = " " + strOrderItemNote;
                        scCommand.Parameters.Add("@OrderCheckoutDate", System.Data.SqlDbType.DateTime).Value = dteCheckoutDate;
                        // ExecuteNonQuery sums the rows affected by both statements: 2 when the
                        // order and its product line are copied, and 1 when the source order has
                        // no line for that product.
                        intResult = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Adds the outstanding quantity of one product from order intOrderID to the existing back
        /// order intBackOrderID. The IF EXISTS batch decides on the server whether to raise an
        /// existing line or copy a new one.
        /// </summary>
        public static int AppendToBackOrder(string strConnection, int intBackOrderID, int intOrderID, int intProductID, string strItemNote, DateTime dteCheckoutDate, decimal decQuantityDifference)
        {
            var intResult = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // When a line already exists, the quantity is added to its ItemQuantity. A
                    // newly copied line gets the quantity in ItemQuantity and 0 in
                    // OrderItemQuantity. Both branches append the item note with a leading space.
                    var strQuery = "IF EXISTS (SELECT * FROM [OrdersDetails] WHERE [OrderID] = @BackOrderID AND [ProductID] = @ProductID) "
                        + "UPDATE [OrdersDetails] SET [ItemQuantity] = ([ItemQuantity] + @QuantityDifference), [OrderItemNote] = CONCAT([OrderItemNote],@OrderItemNote) WHERE [OrderID] = @BackOrderID AND [ProductID] = @ProductID; "
                        + "ELSE INSERT INTO [OrdersDetails] ([OrderID],[ProductID],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[PriceChangeReason],[OrderItemWeightBased],[InPickingList],[OrderItemNote],[OrderItemQuantity],[OrderDetailsID],[OrderItemPickInfo],[OrderItemStatusCode],[OrderItemReady],[OrderItemCost],[OrderItemIsProduced],[OrdersDetailMinBBD],[OrdersDetailMaxBBD],[OrdersDetailBatchNo],[OrdersDetailLock],[OrdersDetailLockDate],[OrdersDetailLockMachine],[OrdersDetailLevelUpdated],[OrdersDetailCartonCount],[OrdersDetailCartonPicked]) "
                        + "SELECT @BackOrderID,[ProductID],[OrderItemType],[ItemUnitPrice],@QuantityDifference,0.0000,[ProductPick],[PriceChangeReason],[OrderItemWeightBased],[InPickingList],CONCAT([OrderItemNote],@OrderItemNote),0.0000,[OrderDetailsID],[OrderItemPickInfo],[OrderItemStatusCode],[OrderItemReady],[OrderItemCost],[OrderItemIsProduced],[OrdersDetailMinBBD],[OrdersDetailMaxBBD],[OrdersDetailBatchNo],[OrdersDetailLock],[OrdersDetailLockDate],[OrdersDetailLockMachine],[OrdersDetailLevelUpdated],[OrdersDetailCartonCount],[OrdersDetailCartonPicked]"
                        + "FROM [OrdersDetails] WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;";

                    // The inserted copy is read from the original order's line (@OrderID), not
                    // from the back order. If the original has no line for the product, nothing is
                    // inserted and the result is 0.
                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@BackOrderID", System.Data.SqlDbType.Int).Value = intBackOrderID;
                        scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = intOrderID;
                        scCommand.Parameters.Add("@ProductID", System.Data.SqlDbType.Int).Value = intProductID;
                        scCommand.Parameters.Add("@QuantityDifference", System.Data.SqlDbType.Decimal).Value = decQuantityDifference;
                        scCommand.Parameters.Add("@OrderItemNote", System.Data.SqlDbType.NVarChar).Value = " " + strItemNote;
                        scCommand.Parameters.Add("@OrderCheckoutDate", System.Data.SqlDbType.DateTime).Value = dteCheckoutDate;
                        // Returns the rows affected by whichever branch ran, normally 1.
                        intResult = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Clears the lock flag on every line of one order, but only on lines whose lock machine is
        /// this device. Lines locked elsewhere are left alone, and the return value counts only the
        /// lines cleared. The lock date and machine columns keep their values; only the flag
        /// changes.
        /// </summary>
        public static int UnlockAll(string strConnection, int intOrderID)
        {
            int intResult = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 0 WHERE [OrderID] = @OrderID AND [OrdersDetailLockMachine] = @MachineName;";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = intOrderID;
                    // The device name must match exactly what LockAll or Lock stored, or no row is
                    // released.
                    scCommand.Parameters.Add("@MachineName", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    intResult = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// List form of UnlockAll, releasing this device's locks across several orders in one
        /// statement.
        /// </summary>
        public static int UnlockAll(string strConnection, List<int> lstOrderIDs)
        {
            int intResult = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                // The IDs are ints joined into the IN list as text, e.g. [4, 9] gives "IN (4,9)",
                // so no parameter is needed for them.
                var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 0 WHERE [OrderID] IN (" + string.Join(",", lstOrderIDs) + ") AND [OrdersDetailLockMachine] = @MachineName;";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@MachineName", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    intResult = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Works on a connection the caller owns and has opened. The optional transaction lets the
        /// release join the caller's unit of work and roll back with it.
        /// </summary>
        public static int UnlockAll(SqlConnection scConnection, int intOrderID, SqlTransaction? stTransaction = null)
        {
            var intResult = 0;

            var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 0 WHERE [OrderID] = @OrderID AND [OrdersDetailLockMachine] = @MachineName;";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = intOrderID;
                scCommand.Parameters.Add("@MachineName", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                intResult = scCommand.ExecuteNonQuery();
            }

            return intResult;
        }

        /// <summary>
        /// Releases this device's lock on a single order line identified by the detail's OrderID
        /// and ProductID.
        /// </summary>
        public static int Unlock(SqlConnection scConnection, SMSOrderDetail sodOrderDetail)
        {
            var intResult = 0;

            var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 0 WHERE ([OrderID] = @OrderID AND [ProductID] = @ProductID) AND [OrdersDetailLockMachine] = @MachineName;";

            // The command is built without a transaction. If the caller's connection has a pending
            // local transaction, SqlClient rejects the command, so this overload must be used
            // outside one.
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = sodOrderDetail.OrderID;
                scCommand.Parameters.Add("@ProductID", System.Data.SqlDbType.Int).Value = sodOrderDetail.ProductID;
                scCommand.Parameters.Add("@MachineName", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                intResult = scCommand.ExecuteNonQuery();
            }

            return intResult;
        }

        /// <summary>
        /// Locks every line of an order for this device, stamping the lock date, the device name
        /// and the operator's name. The UPDATE has no condition on an existing lock, so it
        /// overwrites a lock held by another device; checking first is left to IsLocked.
        /// </summary>
        public static int LockAll(string strConnection, int intOrderID)
        {
            int intResult = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 1, [OrdersDetailLockDate] = CURRENT_TIMESTAMP, [OrdersDetailLockMachine] = @Machine, [OrdersDetailLockBy] = @OrdersDetailLockBy WHERE [OrderID] = @OrderID;";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = intOrderID;
                    scCommand.Parameters.Add("@Machine", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    // The operator is read from AppSettings.Instance.Operator, so it must be set
                    // before any lock call.
                    scCommand.Parameters.Add("@OrdersDetailLockBy", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.Operator.OperatorName;
                    intResult = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// List form of LockAll, locking every line of several orders in one statement; the IN list
        /// is built from the ints as in the list form of UnlockAll.
        /// </summary>
        public static int LockAll(string strConnection, List<int> lstOrderIDs)
        {
            int intResult = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 1, [OrdersDetailLockDate] = CURRENT_TIMESTAMP, [OrdersDetailLockMachine] = @Machine, [OrdersDetailLockBy] = @OrdersDetailLockBy WHERE [OrderID] IN (" + string.Join(",", lstOrderIDs) + ");";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@Machine", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    scCommand.Parameters.Add("@OrdersDetailLockBy", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.Operator.OperatorName;
                    intResult = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Same update as LockAll on a connection the caller has opened and keeps, without any
        /// transaction.
        /// </summary>
        public static int LockAll(SqlConnection scConnection, int intOrderID)
        {
            var intResult = 0;

            var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 1, [OrdersDetailLockDate] = CURRENT_TIMESTAMP, [OrdersDetailLockMachine] = @Machine, [OrdersDetailLockBy] = @OrdersDetailLockBy WHERE [OrderID] = @OrderID;";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = intOrderID;
                scCommand.Parameters.Add("@Machine", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                scCommand.Parameters.Add("@OrdersDetailLockBy", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.Operator.OperatorName;
                intResult = scCommand.ExecuteNonQuery();
            }

            return intResult;
        }

        /// <summary>
        /// Locks a single line, matched by OrderID and ProductID, on its own connection. Like
        /// LockAll, it takes the lock regardless of who holds it.
        /// </summary>
        public static int Lock(string strConnection, SMSOrderDetail sodOrderDetail)
        {
            int intResult = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 1, [OrdersDetailLockDate] = CURRENT_TIMESTAMP, [OrdersDetailLockMachine] = @Machine, [OrdersDetailLockBy] = @OrdersDetailLockBy WHERE ([OrderID] = @OrderID AND [ProductID] = @ProductID);";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = sodOrderDetail.OrderID;
                    scCommand.Parameters.Add("@ProductID", System.Data.SqlDbType.Int).Value = sodOrderDetail.ProductID;
                    scCommand.Parameters.Add("@Machine", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    scCommand.Parameters.Add("@OrdersDetailLockBy", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.Operator.OperatorName;
                    intResult = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Single-line lock on the caller's open connection. The optional transaction ties the lock
        /// to the caller's unit of work, pairing with the transactional UnlockAll.
        /// </summary>
        public static int Lock(SqlConnection scConnection, SMSOrderDetail sodOrderDetail, SqlTransaction? stTransaction = null)
        {
            int intResult = 0;

            var strQuery = "UPDATE [OrdersDetails] SET [OrdersDetailLock] = 1, [OrdersDetailLockDate] = CURRENT_TIMESTAMP, [OrdersDetailLockMachine] = @Machine, [OrdersDetailLockBy] = @OrdersDetailLockBy WHERE ([OrderID] = @OrderID AND [ProductID] = @ProductID);";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = sodOrderDetail.OrderID;
                scCommand.Parameters.Add("@ProductID", System.Data.SqlDbType.Int).Value = sodOrderDetail.ProductID;
                scCommand.Parameters.Add("@Machine", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                scCommand.Parameters.Add("@OrdersDetailLockBy", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.Operator.OperatorName;
                intResult = scCommand.ExecuteNonQuery();
            }

            return intResult;
        }

        /// <summary>
        /// Reports whether another device holds the lock on one order line. It returns that
        /// device's name when it does, and null when the line is unlocked, is locked by this device
        /// or does not exist.
        /// </summary>
        public static string IsLocked(string strConnection, SMSOrderDetail sodOrderDetail)
        {
            string? strResult = null;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                // Lines locked by this device are excluded by the <> @Machine test, so a device
                // never sees its own lock as blocking.
                var strQuery = "SELECT [OrdersDetailLockMachine] FROM [OrdersDetails] WHERE ([OrderID] = @OrderID AND [ProductID] = @ProductID) AND ([OrdersDetailLock] = 1 AND [OrdersDetailLockMachine] <> @Machine);";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = sodOrderDetail.OrderID;
                    scCommand.Parameters.Add("@ProductID", System.Data.SqlDbType.Int).Value = sodOrderDetail.ProductID;
                    scCommand.Parameters.Add("@Machine", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    // ExecuteScalar gives the first column of the first row, or null when no row
                    // matches; the null-conditional keeps that null.
                    strResult = scCommand.ExecuteScalar()?.ToString();
                }

                scConnection.Close();

            }

            // The declared non-null return type does not stop a null result, so callers must test
            // for null before using the name.
            return strResult!;
        }
    }
}
