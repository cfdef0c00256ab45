/*
 * Writes order state to the Orders and OrdersDetails tables with parameterised SQL. It covers flag
 * updates, an update of checkout date, note and carton and pallet counts, and an insert that
 * returns the new order's identity. Every method except one UpdateOrder overload opens its own
 * connection from a connection string, runs a single command and lets the using blocks dispose
 * both objects; that overload runs on a connection the caller has already opened and keeps.
 * Nothing is shared between calls, so the methods can be called in any order, and any failure
 * reaches the caller as an exception.
 */
using System;
using System.Data;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLSMSOrder
    {
        /// <summary>
        /// Writes only the OrderInactive flag of the order whose OrderID matches, and returns what
        /// ExecuteNonQuery reports for that UPDATE. It has no try/catch, so an open or execute
        /// failure propagates directly, with the using blocks still disposing the command and
        /// connection.
        /// </summary>
        public static int SetOrderInActive(string strConnection, int intOrderID, bool blOrderInactive)
        {
            // Assigned only inside the command block; if any earlier step throws, the method exits
            // by exception and this value is never read.
            int intReturn;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // The WHERE clause limits the change to rows with the given OrderID; an ID that
                // matches nothing changes no rows and raises no error.
                using (SqlCommand scCommand = new SqlCommand("UPDATE [Orders] SET [OrderInactive] = @OrderInactive WHERE [OrderID] = @OrderID;", scConnection))
                {
                    // Parameters are bound by name, so the order of the Add calls need not follow
                    // the order of the placeholders in the SQL text.
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    // A Bit parameter carries the bool, so true and false are stored as 1 and 0 in
                    // the column.
                    scCommand.Parameters.Add("@OrderInactive", SqlDbType.Bit).Value = blOrderInactive;
                    // The UPDATE returns no result set, so ExecuteNonQuery is used and its integer
                    // result becomes the method's return value.
                    intReturn = scCommand.ExecuteNonQuery();
                }
                // The explicit Close runs only when execution succeeds; on an exception the using
                // block's dispose still releases the connection.
                scConnection.Close();
            }
            return intReturn;
        }

        /// <summary>
        /// Sets ProductPick on the OrdersDetails table rather than Orders. Because the filter is
        /// OrderID alone, every detail row of that order receives the same value in one statement;
        /// no single line can be marked here. For example, an order with four detail rows set to
        /// true gets all four rows flagged.
        /// </summary>
        public static int SetOrderPicked(string strConnection, int intOrderID, bool blProductPick)
        {
            int intReturn;
            // The catch below rethrows the same exception object, so callers see the original
            // failure type; by the time it runs, the using blocks have already disposed the
            // command and connection.
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // OrderID here is the detail rows' column, which links them to their order; no
                    // Orders row is read or changed.
                    using (SqlCommand scCommand = new SqlCommand("UPDATE [OrdersDetails] SET [ProductPick] = @ProductPick WHERE [OrderID] = @OrderID;", scConnection))
                    {
                        scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                        scCommand.Parameters.Add("@ProductPick", SqlDbType.Bit).Value = blProductPick;
                        // The returned value is the ExecuteNonQuery result for the detail-table
                        // UPDATE, so for an order with several lines it can be greater than one.
                        intReturn = scCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intReturn;
        }

        /// <summary>
        /// Writes three Orders flags together in one UPDATE: OrderInactive, OrderPackaged and
        /// OrderHalfPackaged, each taken as given. The inactive flag is set to whatever the caller
        /// passes, not forced to any value, so the caller decides all three states. Doing it in a
        /// single statement means the three columns change together on the matched row rather than
        /// through separate round trips.
        /// </summary>
        public static int SetOrderActive(string strConnection, int intOrderID, bool blOrderInactive, bool blOrderPackaged, bool blOrderHalfPackaged)
        {
            int intReturn;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // All three columns are assigned in the same SET list, so no reader of that
                    // row can see one flag updated without the other two.
                    using (SqlCommand scCommand = new SqlCommand("UPDATE [Orders] SET [OrderInactive] = @OrderInactive, [OrderPackaged] = @OrderPackaged, [OrderHalfPackaged] = @OrderHalfPackaged WHERE [OrderID] = @OrderID;", scConnection))
                    {
                        scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                        // The caller's blOrderInactive goes straight into the column; passing
                        // false clears the inactive flag and passing true sets it.
                        scCommand.Parameters.Add("@OrderInactive", SqlDbType.Bit).Value = blOrderInactive;
                        scCommand.Parameters.Add("@OrderPackaged", SqlDbType.Bit).Value = blOrderPackaged;
                        scCommand.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit).Value = blOrderHalfPackaged;

                        // The result is what ExecuteNonQuery reports for this UPDATE, returned
                        // unchanged to the caller.
                        intReturn = scCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Rethrows the caught exception, so this method never returns a value after a
                // failure.
                throw ex;
            }
            return intReturn;
        }

        /// <summary>
        /// Overwrites the checkout date, note and four count columns of one order in a single
        /// UPDATE, opening and disposing its own connection. Every listed column is written on each
        /// call, so a caller that wants to keep a value must pass the current one back; nothing
        /// here reads the row first. Flags such as OrderInactive or OrderPackaged are left
        /// untouched.
        /// </summary>
        public static int UpdateOrder(string strConnection, long lngOrderID, DateTime dteOrderCheckoutDate, string strOrderNote, int intOrderCartonCount, int intOrderFreshCarton, int intOrderFrozenCarton, int intOrderPalletCount)
        {
            int intReturn;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand("UPDATE [Orders] SET [OrderCheckoutDate] = @OrderCheckoutDate, [OrderNote] = @OrderNote, [OrderCartonCount] = @OrderCartonCount, [OrderFreshCarton] = @OrderFreshCarton, [OrderFrozenCarton] = @OrderFrozenCarton, [OrderPalletCount] = @OrderPalletCount WHERE [OrderID] = @OrderID;", scConnection))
                    {
                        // The order ID arrives as a long but is bound to an Int parameter, so it
                        // must fit in the int range for the value to be converted when the command
                        // runs.
                        scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = lngOrderID;
                        scCommand.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime).Value = dteOrderCheckoutDate;
                        // NVarChar is given no size, so the length sent follows the string passed
                        // in.
                        scCommand.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote;

                        // The carton count and the fresh, frozen and pallet counts below are
                        // separate columns; this method writes each value exactly as given and
                        // derives none of them from another.
                        scCommand.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = intOrderCartonCount;

                        scCommand.Parameters.Add("@OrderFreshCarton", SqlDbType.Int).Value = intOrderFreshCarton;
                        scCommand.Parameters.Add("@OrderFrozenCarton", SqlDbType.Int).Value = intOrderFrozenCarton;
                        scCommand.Parameters.Add("@OrderPalletCount", SqlDbType.Int).Value = intOrderPalletCount;

                        // ExecuteNonQuery's result for the UPDATE is what the caller receives.
                        intReturn = scCommand.ExecuteNonQuery();
                    }
                    // On success the connection is closed here; the using block would release it
                    // in any case.
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intReturn;
        }

        /// <summary>
        /// Runs the same UPDATE as the string overload but on a connection supplied by the caller.
        /// The caller owns that connection: it must already be open, since this method never calls
        /// Open, and it is neither closed nor disposed here, so several calls can reuse one
        /// connection. Only the command is created and disposed inside the method.
        /// </summary>
        public static int UpdateOrder(SqlConnection scConnection, long lngOrderID, DateTime dteOrderCheckoutDate, string strOrderNote, int intOrderCartonCount, int intOrderFreshCarton, int intOrderFrozenCarton, int intOrderPalletCount)
        {
            int intReturn;
            try
            {
                // The command is tied to the caller's connection; disposing the command at the end
                // of the using leaves that connection as it was.
                using (SqlCommand scCommand = new SqlCommand("UPDATE [Orders] SET [OrderCheckoutDate] = @OrderCheckoutDate, [OrderNote] = @OrderNote, [OrderCartonCount] = @OrderCartonCount, [OrderFreshCarton] = @OrderFreshCarton, [OrderFrozenCarton] = @OrderFrozenCarton, [OrderPalletCount] = @OrderPalletCount WHERE [OrderID] = @OrderID;", scConnection))
                {
                    // As in the other overload, the long ID goes through an Int parameter and so
                    // must fit in the int range.
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = lngOrderID;
                    scCommand.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime).Value = dteOrderCheckoutDate;
                    scCommand.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote;

                    scCommand.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = intOrderCartonCount;

                    scCommand.Parameters.Add("@OrderFreshCarton", SqlDbType.Int).Value = intOrderFreshCarton;
                    scCommand.Parameters.Add("@OrderFrozenCarton", SqlDbType.Int).Value = intOrderFrozenCarton;
                    scCommand.Parameters.Add("@OrderPalletCount", SqlDbType.Int).Value = intOrderPalletCount;

                    // The ExecuteNonQuery result is returned; the connection remains with the
                    // caller afterwards.
                    intReturn = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // Rethrows without touching the connection, so after a failure the caller decides
                // whether to keep using it.
                throw ex;
            }
            return intReturn;
        }

        /// <summary>
        /// Inserts one Orders row from the given values and returns the identity the database
        /// assigns to it. Each nullable argument that is null is stored as a database NULL, while
        /// the plain bool, int and DateTime arguments are always written as given. The INSERT and
        /// the identity lookup run as one batch on the same connection, which lets the new ID be
        /// read back in the same call.
        /// </summary>
        public static int InsertOrder(string strConnection, int intEmployeeID, DateTime dtOrderedDate, string strOrderInstructions, bool blnOrderPackaged, bool blnOrderPickup, DateTime dtOrderCheckoutDate, bool blnOrderInactive, string strOrderNo, bool blnOrderHalfPackaged, int? intCompanyID, string strOrderNote, bool blnOrderDelivery, bool? blnOrderReady, bool? blnOrderExported, int? intOrderHookCount, int? intOrderCartonCount, string strOrderAccountID, bool? blnOrderSlip, DateTime? dtOrderLockDateTime, bool? blnOrderLocked, int? intOrdersLocationID, bool? blnOrderPrinted, string strCreditInvoiceNum, string strCreditNote, int? intCreditReasonID, int? intSalesRepID, int? intFreightCompanyID, bool? blnOrderUploaded, decimal? decOrderDiscount, DateTime? dtOrderUpdatePackedDate, decimal? decOrderItemsOrdered, decimal? decOrderItemsPicked, decimal? decOrderTotal, DateTime? dtOrderExportedDate, string strOrderSource, decimal? decOrderTotalInc, decimal? decOrderCreditID, int? intOrderFreshCarton, int? intOrderFrozenCarton, int? intOrderPalletCount)
        {
            int intReturn;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // The column list and the VALUES list must stay in the same order, position by
                    // position, because SQL pairs them by position; the @ names only link each
                    // value to its parameter. SELECT SCOPE_IDENTITY() after the INSERT returns the
                    // identity value generated by that insert in the current scope, which is how
                    // the new OrderID comes back.
                    using (SqlCommand scCommand = new SqlCommand("INSERT INTO [Orders] ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderUploaded], [OrderDiscount], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount]) VALUES (@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, @OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, @OrderNote, @OrderDelivery, @OrderReady, @OrderExported, @OrderHookCount, @OrderCartonCount, @OrderAccountID, @OrderSlip, @OrderLockDateTime, @OrderLocked, @OrdersLocationID, @OrderPrinted, @CreditInvoiceNum, @CreditNote, @CreditReasonID, @SalesRepID, @FreightCompanyID, @OrderUploaded, @OrderDiscount, @OrderUpdatePackedDate, @OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @OrderExportedDate, @OrderSource, @OrderTotalInc, @OrderCreditID, @OrderFreshCarton, @OrderFrozenCarton, @OrderPalletCount); SELECT SCOPE_IDENTITY();", scConnection))
                    {
                        // The required arguments are bound directly; only the nullable ones
                        // further down get a null check.
                        scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = intEmployeeID;
                        scCommand.Parameters.Add("@OrderedDate", SqlDbType.DateTime).Value = dtOrderedDate;
                        scCommand.Parameters.Add("@OrderInstructions", SqlDbType.NVarChar).Value = strOrderInstructions;
                        scCommand.Parameters.Add("@OrderPackaged", SqlDbType.Bit).Value = blnOrderPackaged;
                        scCommand.Parameters.Add("@OrderPickup", SqlDbType.Bit).Value = blnOrderPickup;
                        scCommand.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime).Value = dtOrderCheckoutDate;
                        scCommand.Parameters.Add("@OrderInactive", SqlDbType.Bit).Value = blnOrderInactive;
                        scCommand.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;
                        scCommand.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit).Value = blnOrderHalfPackaged;
                        // A null nullable argument is replaced by DBNull.Value so the column
                        // receives a database NULL; the same check repeats for every optional
                        // argument below. For example, passing intCompanyID as null stores NULL in
                        // CompanyID, while passing 7 stores 7.
                        if (intCompanyID == null)
                        {
                            scCommand.Parameters.Add("@CompanyID", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID;
                        }
                        // The note is bound without a null check, unlike the optional strings
                        // further down such as strOrderAccountID.
                        scCommand.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote;
                        scCommand.Parameters.Add("@OrderDelivery", SqlDbType.Bit).Value = blnOrderDelivery;
                        if (blnOrderReady == null)
                        {
                            scCommand.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = blnOrderReady;
                        }
                        if (blnOrderExported == null)
                        {
                            scCommand.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = blnOrderExported;
                        }
                        if (intOrderHookCount == null)
                        {
                            scCommand.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = intOrderHookCount;
                        }
                        if (intOrderCartonCount == null)
                        {
                            scCommand.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = intOrderCartonCount;
                        }
                        // Strings are checked the same way: a null reference becomes DBNull.Value,
                        // whereas an empty string is passed through as an empty value rather than
                        // NULL.
                        if (strOrderAccountID == null)
                        {
                            scCommand.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = strOrderAccountID;
                        }
                        if (blnOrderSlip == null)
                        {
                            scCommand.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = blnOrderSlip;
                        }
                        if (dtOrderLockDateTime == null)
                        {
                            scCommand.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = dtOrderLockDateTime;
                        }
                        if (blnOrderLocked == null)
                        {
                            scCommand.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = blnOrderLocked;
                        }
                        if (intOrdersLocationID == null)
                        {
                            scCommand.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = intOrdersLocationID;
                        }
                        if (blnOrderPrinted == null)
                        {
                            scCommand.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = blnOrderPrinted;
                        }
                        if (strCreditInvoiceNum == null)
                        {
                            scCommand.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = strCreditInvoiceNum;
                        }
                        if (strCreditNote == null)
                        {
                            scCommand.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = strCreditNote;
                        }
                        if (intCreditReasonID == null)
                        {
                            scCommand.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = intCreditReasonID;
                        }
                        if (intSalesRepID == null)
                        {
                            scCommand.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = intSalesRepID;
                        }
                        if (intFreightCompanyID == null)
                        {
                            scCommand.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = intFreightCompanyID;
                        }
                        if (blnOrderUploaded == null)
                        {
                            scCommand.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = blnOrderUploaded;
                        }
                        if (decOrderDiscount == null)
                        {
                            // The discount uses the Money type, while the order totals and item
                            // counts below use Decimal.
                            scCommand.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = decOrderDiscount;
                        }
                        if (dtOrderUpdatePackedDate == null)
                        {
                            scCommand.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = dtOrderUpdatePackedDate;
                        }
                        if (decOrderItemsOrdered == null)
                        {
                            scCommand.Parameters.Add("@OrderItemsOrdered", SqlDbType.Decimal).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderItemsOrdered", SqlDbType.Decimal).Value = decOrderItemsOrdered;
                        }
                        if (decOrderItemsPicked == null)
                        {
                            scCommand.Parameters.Add("@OrderItemsPicked", SqlDbType.Decimal).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderItemsPicked", SqlDbType.Decimal).Value = decOrderItemsPicked;
                        }
                        if (decOrderTotal == null)
                        {
                            scCommand.Parameters.Add("@OrderTotal", SqlDbType.Decimal).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderTotal", SqlDbType.Decimal).Value = decOrderTotal;
                        }
                        if (dtOrderExportedDate == null)
                        {
                            scCommand.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = dtOrderExportedDate;
                        }
                        if (strOrderSource == null)
                        {
                            scCommand.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = strOrderSource;
                        }
                        if (decOrderTotalInc == null)
                        {
                            scCommand.Parameters.Add("@OrderTotalInc", SqlDbType.Decimal).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderTotalInc", SqlDbType.Decimal).Value = decOrderTotalInc;
                        }
                        if (decOrderCreditID == null)
                        {
                            // The credit ID is carried as a decimal and bound with the Decimal
                            // type, matching the decimal? argument it comes from.
                            scCommand.Parameters.Add("@OrderCreditID", SqlDbType.Decimal).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderCreditID", SqlDbType.Decimal).Value = decOrderCreditID;
                        }
                        if (intOrderFreshCarton == null)
                        {
                            scCommand.Parameters.Add("@OrderFreshCarton", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderFreshCarton", SqlDbType.Int).Value = intOrderFreshCarton;
                        }
                        if (intOrderFrozenCarton == null)
                        {
                            scCommand.Parameters.Add("@OrderFrozenCarton", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderFrozenCarton", SqlDbType.Int).Value = intOrderFrozenCarton;
                        }
                        if (intOrderPalletCount == null)
                        {
                            scCommand.Parameters.Add("@OrderPalletCount", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@OrderPalletCount", SqlDbType.Int).Value = intOrderPalletCount;
                        }

                        // ExecuteScalar returns the first column of the first row the batch
                        // produces, which here is the SCOPE_IDENTITY value because the INSERT
                        // itself returns no rows. That value is turned into text and then into an
                        // int through Converters.ConvertToInteger, which becomes the new order's
                        // ID handed back to the caller.
                        intReturn = Converters.ConvertToInteger(scCommand.ExecuteScalar().ToString());
                    }
                    // Closed only after the identity has been read, since the lookup has to run on
                    // the same connection as the insert.
                    scConnection.Close();
                }

            }
            catch (Exception ex)
            {
                // Rethrows, so a failed insert never yields an ID; the caller sees the exception
                // instead.
                throw ex;
            }
            // The returned integer is the new row's identity, not a count of affected rows as in
            // the update methods above.
            return intReturn;
        }
    }
}
