/*
 * Reads and writes rows of the Orders table on SQL Server, joining OrdersDetails, Company and
 * Product where a query needs them. Each method is static and keeps no state between calls.
 * InsertOrder and the two OrderExists overloads that take a SqlConnection run on a connection the
 * caller owns and must already have opened. The other methods open and close their own connection,
 * and two OrderExists overloads take it from MyDeclaration.SQLSMSConnectionString. Every value
 * reaches SQL as a named parameter except the order ID list in the per-product carton total, which
 * is joined into the statement text, and the four asynchronous total methods turn a NULL aggregate
 * into zero.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLSMSOrder
    {
        /// <summary>
        /// Insert new order
        /// </summary>
        /// <param name="scConnection"></param>
        /// <param name="intEmployeeID"></param>
        /// <param name="dtOrderedDate"></param>
        /// <param name="strOrderInstructions"></param>
        /// <param name="blnOrderPackaged"></param>
        /// <param name="blnOrderPickup"></param>
        /// <param name="dtOrderCheckoutDate"></param>
        /// <param name="blnOrderInactive"></param>
        /// <param name="strOrderNo"></param>
        /// <param name="blnOrderHalfPackaged"></param>
        /// <param name="intCompanyID"></param>
        /// <param name="strOrderNote"></param>
        /// <param name="blnOrderDelivery"></param>
        /// <param name="blnOrderReady"></param>
        /// <param name="blnOrderExported"></param>
        /// <param name="intOrderHookCount"></param>
        /// <param name="intOrderCartonCount"></param>
        /// <param name="strOrderAccountID"></param>
        /// <param name="blnOrderSlip"></param>
        /// <param name="dtOrderLockDateTime"></param>
        /// <param name="blnOrderLocked"></param>
        /// <param name="intOrdersLocationID"></param>
        /// <param name="blnOrderPrinted"></param>
        /// <param name="strCreditInvoiceNum"></param>
        /// <param name="strCreditNote"></param>
        /// <param name="intCreditReasonID"></param>
        /// <param name="intSalesRepID"></param>
        /// <param name="intFreightCompanyID"></param>
        /// <param name="blnOrderUploaded"></param>
        /// <param name="decOrderDiscount"></param>
        /// <param name="dtOrderUpdatePackedDate"></param>
        /// <param name="decOrderItemsOrdered"></param>
        /// <param name="decOrderItemsPicked"></param>
        /// <param name="decOrderTotal"></param>
        /// <param name="dtOrderExportedDate"></param>
        /// <param name="strOrderSource"></param>
        /// <param name="decOrderTotalInc"></param>
        /// <param name="decOrderCreditID"></param>
        /// <param name="intOrderFreshCarton"></param>
        /// <param name="intOrderFrozenCarton"></param>
        /// <param name="intOrderPalletCount"></param>
        /// <returns></returns>
        public static int InsertOrder(SqlConnection scConnection, int intEmployeeID, DateTime dtOrderedDate, string strOrderInstructions, bool blnOrderPackaged, bool blnOrderPickup, DateTime dtOrderCheckoutDate, bool blnOrderInactive, string strOrderNo, bool blnOrderHalfPackaged, Int32?  intCompanyID, string strOrderNote, bool blnOrderDelivery, Boolean? blnOrderReady, Boolean? blnOrderExported, Int32? intOrderHookCount, Int32? intOrderCartonCount, String strOrderAccountID, Boolean? blnOrderSlip, DateTime? dtOrderLockDateTime, Boolean? blnOrderLocked, Int32? intOrdersLocationID, Boolean? blnOrderPrinted, String strCreditInvoiceNum, String strCreditNote, Int32? intCreditReasonID, Int32? intSalesRepID, Int32? intFreightCompanyID, Boolean? blnOrderUploaded, Decimal? decOrderDiscount, DateTime? dtOrderUpdatePackedDate, Decimal? decOrderItemsOrdered, Decimal? decOrderItemsPicked, Decimal? decOrderTotal, DateTime? dtOrderExportedDate, String strOrderSource, Decimal? decOrderTotalInc, Decimal? decOrderCreditID, Int32? intOrderFreshCarton, Int32? intOrderFrozenCarton, Int32? intOrderPalletCount)
        {
            // Writes one Orders row from the arguments and returns the identity SQL Server
            // assigned to it. The connection is neither opened nor closed here, so it must be open
            // before the call and stays open afterwards for the caller's next command.
            try
            {
                // Assigned only from the scalar result of the batch below; a failure anywhere
                // before that throws, so this starting 0 is never what a successful call returns.
                int intOrderID = 0;

                // The batch runs the INSERT and then SELECT SCOPE_IDENTITY(), which yields the
                // identity created by this INSERT in this scope, not one made by another session
                // or by a trigger. The column list and the VALUES list must stay in the same order
                // with one parameter each, so adding a column means editing both lists and adding
                // a matching Parameters.Add below. The $ prefix holds no placeholders, so the text
                // never changes.
                using (SqlCommand scCommand = new SqlCommand($@"INSERT INTO [Orders] ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderUploaded], [OrderDiscount], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount]) VALUES (@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, @OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, @OrderNote, @OrderDelivery, @OrderReady, @OrderExported, @OrderHookCount, @OrderCartonCount, @OrderAccountID, @OrderSlip, @OrderLockDateTime, @OrderLocked, @OrdersLocationID, @OrderPrinted, @CreditInvoiceNum, @CreditNote, @CreditReasonID, @SalesRepID, @FreightCompanyID, @OrderUploaded, @OrderDiscount, @OrderUpdatePackedDate, @OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @OrderExportedDate, @OrderSource, @OrderTotalInc, @OrderCreditID, @OrderFreshCarton, @OrderFrozenCarton, @OrderPalletCount); SELECT SCOPE_IDENTITY();", scConnection))
                {
                    // The nine values up to OrderHalfPackaged have no null branch and are bound
                    // directly. For the strings among them, a null argument leaves the parameter
                    // Value null rather than DBNull.Value, which ADO.NET treats as a parameter
                    // that was not supplied, so the statement fails; callers pass a string,
                    // possibly empty.
                    scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = intEmployeeID;
                    // SqlDbType.DateTime only holds dates from the year 1753 onward, so passing
                    // DateTime.MinValue for OrderedDate or OrderCheckoutDate makes the command
                    // throw instead of storing that value.
                    scCommand.Parameters.Add("@OrderedDate", SqlDbType.DateTime).Value = dtOrderedDate;
                    // No size is given for NVarChar parameters, so the provider sizes each one
                    // from the string it carries.
                    scCommand.Parameters.Add("@OrderInstructions", SqlDbType.NVarChar).Value = strOrderInstructions;
                    scCommand.Parameters.Add("@OrderPackaged", SqlDbType.Bit).Value = blnOrderPackaged;
                    scCommand.Parameters.Add("@OrderPickup", SqlDbType.Bit).Value = blnOrderPickup;
                    scCommand.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime).Value = dtOrderCheckoutDate;
                    scCommand.Parameters.Add("@OrderInactive", SqlDbType.Bit).Value = blnOrderInactive;
                    scCommand.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;
                    scCommand.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit).Value = blnOrderHalfPackaged;

                    // Nullable arguments from here on use this if/else shape: null becomes
                    // DBNull.Value so the column is written as SQL NULL, otherwise the value is
                    // bound with the same SqlDbType. Both branches add the same name, so exactly
                    // one @CompanyID exists whichever way the test goes.
                    if (intCompanyID == null)
                    {
                        scCommand.Parameters.Add("@CompanyID", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID;
                    }

                    // Bound directly like the first nine values, so a null OrderNote counts as an
                    // unsupplied parameter and the insert fails.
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

                    // Strings such as the account ID use the same null test as the nullable value
                    // types; an empty string is not null, so it is stored as an empty value rather
                    // than as NULL.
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

                    // A non-null lock time falls under the same 1753 lower limit as the ordered
                    // date; null writes NULL.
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

                    // OrderDiscount is the only value sent as SqlDbType.Money; every other amount
                    // in this insert is sent as Decimal.
                    if (decOrderDiscount == null)
                    {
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

                    // Decimal parameters carry no precision or scale here, so both are taken from
                    // each value as it is sent, for example 12.50m goes with scale 2.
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

                    // OrderCreditID is bound as Decimal to match its decimal? argument, while
                    // every other ID column in this insert is bound as Int.
                    if (decOrderCreditID == null)
                    {
                        scCommand.Parameters.Add("@OrderCreditID", SqlDbType.Decimal).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@OrderCreditID", SqlDbType.Decimal).Value = decOrderCreditID;
                    }

                    // The fresh, frozen and pallet counts are plain ints; null writes NULL, while
                    // 0 stores an actual zero.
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

                    // The INSERT returns no result set, so ExecuteScalar reads the first column of
                    // the first row of the SELECT, the SCOPE_IDENTITY value, which SQL Server
                    // returns as a numeric. ToString turns it into text such as "1057", and
                    // Converters.ConvertToInteger produces the int order ID from that text.
                    intOrderID = Converters.ConvertToInteger(scCommand.ExecuteScalar().ToString());
                }

                return intOrderID;
            }
            catch (Exception ex)
            {
                // Any failure while binding, inserting or converting reaches the caller as an
                // exception, and no order ID is returned.
                throw ex;
            }
        }

        /// <summary>
        /// Lists every order of one company whose checkout falls on the calendar day of
        /// dtCheckoutDate, inactive orders included. Each SMSOrder carries only its ID, order
        /// number and inactive flag. The method opens and closes its own connection.
        /// </summary>
        public static List<SMSOrder> CheckCustomerOrders(string strConnection, Int64 lngCompanyID, DateTime dtCheckoutDate)
        {
            // Created before the try, so a query with no matching rows returns an empty list and
            // never null.
            List<SMSOrder> lstSMSOrder = new List<SMSOrder>();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The day is a half-open range from midnight of the given date up to, but not
                    // including, midnight of the next day. A checkout at 23:59:59 on that day
                    // matches, one at 00:00 the next day does not, and the time part of
                    // dtCheckoutDate plays no role.
                    using (SqlCommand scCommand = new SqlCommand($@"SELECT [OrderID],[OrderNo],[OrderInactive] FROM [Orders] WHERE (CompanyID = @CompanyID) AND (OrderCheckoutDate >= @StartDate AND OrderCheckoutDate < @EndDate);", scConnection))
                    {
                        // Sent as BigInt because the argument is Int64, while InsertOrder writes
                        // the same column as Int.
                        scCommand.Parameters.Add("@CompanyID", SqlDbType.BigInt).Value = lngCompanyID;
                        scCommand.Parameters.Add("@StartDate", SqlDbType.Date).Value = dtCheckoutDate.Date;
                        // AddDays(1) comes before .Date, so the end is always the following
                        // midnight, including across month and year ends; SqlDbType.Date sends the
                        // date alone.
                        scCommand.Parameters.Add("@EndDate", SqlDbType.Date).Value = dtCheckoutDate.AddDays(1).Date;

                        using (SqlDataReader rdr = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (rdr.HasRows)
                                {
                                    while (rdr.Read())
                                    {
                                        // Values are read as text and passed through Converters
                                        // instead of typed getters; a NULL OrderNo becomes an
                                        // empty string, because DBNull.ToString returns an empty
                                        // string.
                                        SMSOrder objSMSOrder = new SMSOrder
                                        {
                                            OrderID = Converters.ConvertToInteger(rdr["OrderID"].ToString()),
                                            OrderNo = rdr["OrderNo"].ToString(),
                                            OrderInactive = Converters.ConvertToBoolean(rdr["OrderInactive"].ToString())
                                        };

                                        lstSMSOrder.Add(objSMSOrder);
                                    }
                                }
                            }
                            finally
                            {
                                // Always call Close when done reading.
                                rdr.Close();
                            }
                        }
                    }
                    // The explicit Close runs before the using block disposes the connection;
                    // disposal closes it as well, so the connection is also released when the
                    // query throws.
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // Holds one entry per matching order in the order the server returned them, with no
            // ORDER BY applied.
            return lstSMSOrder;
        }

        /// <summary>
        /// Get Orders Data
        /// </summary>
        /// <param name="strConnection"></param>
        /// <param name="lngProductID"></param>
        /// <param name="lngOrderID"></param>
        /// <returns></returns>
        public static Dictionary<string, object> GetOrdersData(string strConnection, Int64 lngProductID, Int64 lngOrderID)
        {
            // Keys are the selected column names. The dictionary stays empty when the order has no
            // line for that product, or when its company or product row is missing, because every
            // join is an inner join.
            Dictionary<string, object> keyValuePairs = new Dictionary<string, object>();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Inner joins run from the order to its company, to its detail lines and to
                    // each line's product, filtered to one order and one product. If the order
                    // holds several lines for the same product, several rows come back, and only
                    // the first row the server returns is copied.
                    using (SqlCommand scCommand = new SqlCommand($@"SELECT dbo.Orders.OrderID, dbo.Orders.OrderCheckoutDate, dbo.Company.CompanyName, dbo.Company.CompanyTel, dbo.Product.ProductID, dbo.Product.ProductPLUCode, dbo.Product.ProductDescription, dbo.OrdersDetails.ItemUnitPrice, dbo.OrdersDetails.ItemQuantity, dbo.OrdersDetails.OrderItemWeight, dbo.OrdersDetails.OrderItemQuantity, dbo.OrdersDetails.OrderItemType, dbo.OrdersDetails.OrderItemNote FROM dbo.Orders INNER JOIN dbo.Company ON dbo.Orders.CompanyID = dbo.Company.CompanyID INNER JOIN dbo.OrdersDetails ON dbo.Orders.OrderID = dbo.OrdersDetails.OrderID INNER JOIN dbo.Product ON dbo.OrdersDetails.ProductID = dbo.Product.ProductID WHERE (dbo.OrdersDetails.ProductID = @ProductID) AND (dbo.Orders.OrderID = @OrderID)", scConnection))
                    {
                        scCommand.Parameters.Add("@ProductID", SqlDbType.BigInt).Value = lngProductID;
                        scCommand.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;

                        using (SqlDataReader rdr = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // Read is called once, so at most one row fills the dictionary.
                                // Each value is stored as the reader returns it, boxed in its
                                // database type, for example OrderCheckoutDate as a DateTime, so
                                // callers cast each entry to that type.
                                if (rdr.HasRows && rdr.Read())
                                {
                                    keyValuePairs.Add("OrderID", rdr["OrderID"] ?? "");
                                    keyValuePairs.Add("OrderCheckoutDate", rdr["OrderCheckoutDate"] ?? "");
                                    keyValuePairs.Add("CompanyName", rdr["CompanyName"] ?? "");
                                    keyValuePairs.Add("CompanyTel", rdr["CompanyTel"] ?? "");
                                    keyValuePairs.Add("ProductID", rdr["ProductID"] ?? "");
                                    keyValuePairs.Add("ProductPLUCode", rdr["ProductPLUCode"] ?? "");
                                    keyValuePairs.Add("ProductDescription", rdr["ProductDescription"] ?? "");
                                    keyValuePairs.Add("ItemUnitPrice", rdr["ItemUnitPrice"] ?? "");
                                    keyValuePairs.Add("ItemQuantity", rdr["ItemQuantity"] ?? "");
                                    keyValuePairs.Add("OrderItemWeight", rdr["OrderItemWeight"] ?? "");
                                    keyValuePairs.Add("OrderItemQuantity", rdr["OrderItemQuantity"] ?? "");
                                    keyValuePairs.Add("OrderItemType", rdr["OrderItemType"] ?? "");
                                    keyValuePairs.Add("OrderItemNote", rdr["OrderItemNote"] ?? "");
                                }
                            }
                            finally
                            {
                                // Always call Close when done reading.
                                rdr.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception rdr)
            {
                throw rdr;
            }

            // Empty when nothing matched, so callers test Count or ContainsKey before reading an
            // entry.
            return keyValuePairs;
        }

        /// <summary>
        /// Check order exist or not
        /// </summary>
        /// <param name="scConnection"></param>
        /// <param name="strOrderNo"></param>
        /// <returns></returns>
        public static bool OrderExists(SqlConnection scConnection, string strOrderNo)
        {
            // Tells whether any Orders row carries this order number, active or inactive, on the
            // caller's open connection, which stays open afterwards.
            bool blnOrderExists = false;

            try
            {
                // TOP(1) stops the server at the first match, and HasRows answers without a Read,
                // so duplicate order numbers still give a plain true.
                using (SqlCommand scCommand = new SqlCommand("SELECT TOP(1) [OrderNo] FROM [Orders] WHERE [OrderNo] = @OrderNo;", scConnection))
                {
                    // A null strOrderNo leaves the parameter unsupplied, so the command throws
                    // instead of returning false.
                    scCommand.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;

                    using (SqlDataReader srReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blnOrderExists = srReader.HasRows;

                        }
                        finally
                        {
                            // Closing the reader frees the caller's connection for its next
                            // command; without MARS a connection allows only one open reader. The
                            // using block would close it as well.
                            srReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return blnOrderExists;
        }

        /// <summary>
        /// Check order exist or not
        /// </summary>
        /// <param name="strOrderNo"></param>
        /// <returns></returns>
        public static bool OrderExists(string strOrderNo)
        {
            // Opens its own connection from MyDeclaration.SQLSMSConnectionString instead of using
            // one from the caller, and counts active orders only.
            bool blnOrderExists = false;
            // [OrderInactive] = 0 excludes inactive orders, so a number found only on inactive
            // orders gives false; a row whose OrderInactive is NULL also fails this test.
            string strSql = "SELECT TOP(1) [OrderNo] FROM [Orders] WHERE [OrderNo] = @OrderNo AND [OrderInactive] = 0;";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    scConnection.Open();

                    // This inner try/finally closes the connection before the using block disposes
                    // it, on both the success and the exception path.
                    try
                    {
                        using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                        {
                            scCommand.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;

                            using (SqlDataReader srReader = scCommand.ExecuteReader())
                            {
                                try
                                {
                                    blnOrderExists = srReader.HasRows;

                                }
                                finally
                                {
                                    srReader.Close();
                                }
                            }
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return blnOrderExists;
        }

        /// <summary>
        /// Check order exist or not
        /// </summary>
        /// <param name="strOrderNo"></param>
        /// <param name="strProductCode"></param>
        /// <returns></returns>
        public static bool OrderExists(string strOrderNo, string strProductCode)
        {
            bool blnOrderExists = false;
            // An order counts only when it is active, has a detail line for a product with this
            // PLU code, and that line's ItemQuantity is above zero. For example, an active order
            // holding lines of quantity 0 and 3 for the code gives true because of the second
            // line, while lines of quantity 0 or NULL alone give false.
            string strSql = @"SELECT TOP(1) [OrderNo] FROM [Orders] o INNER JOIN [OrdersDetails] od ON od.[OrderID] = o.[OrderID] INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] WHERE o.[OrderNo] = @OrderNo AND p.[ProductPLUCode] = @ProductCode AND o.[OrderInactive] = 0 AND od.[ItemQuantity] > 0;";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    scConnection.Open();

                    try
                    {
                        using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                        {
                            scCommand.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;
                            // Both values are NVarChar parameters; if either is null it counts as
                            // unsupplied and the command throws.
                            scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                            using (SqlDataReader srReader = scCommand.ExecuteReader())
                            {
                                try
                                {
                                    blnOrderExists = srReader.HasRows;

                                }
                                finally
                                {
                                    srReader.Close();
                                }
                            }
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return blnOrderExists;
        }

        /// <summary>
        /// Same check as the order-number overload on a caller's open connection, but keyed on
        /// OrderID and again counting inactive orders.
        /// </summary>
        public static bool OrderExists(SqlConnection scConnection, int intOrderID)
        {
            bool blnOrderExists = false;

            try
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT TOP(1) [OrderID] FROM [Orders] WHERE [OrderID] = @OrderID;", scConnection))
                {
                    // Sent as Int from an int, while the total methods below send OrderID as
                    // BigInt from an Int64.
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;

                    using (SqlDataReader srReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blnOrderExists = srReader.HasRows;

                        }
                        finally
                        {
                            srReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return blnOrderExists;
        }

        /// <summary>
        /// Get total carton count of an order
        /// </summary>
        /// <param name="strConnection"></param>
        /// <param name="lngOrderID"></param>
        /// <returns></returns>
        public static async Task<int> GetTotalCartonCount(string strConnection, Int64 lngOrderID)
        {
            // Starts at 0 so that an order with no detail lines, for which SUM returns NULL,
            // reports 0.
            int intTotal = 0;

            // There is no try/catch in the total methods: exceptions from opening or querying
            // surface through the returned Task, and the using blocks still dispose the reader and
            // connection.
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                // SUM covers every detail line of the order and skips NULL carton counts, so lines
                // holding 2, NULL and 5 cartons give 7.
                string strSql = $@"SELECT SUM([OrdersDetailCartonCount]) FROM [OrdersDetails] WHERE [OrderID] = @OrderID;";
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;

                    using (SqlDataReader rdr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (rdr.HasRows)
                            {
                                if (rdr.Read())
                                {
                                    // IsDBNull guards the no-lines case; if the summed value is a
                                    // decimal, Convert.ToInt32 rounds it to the nearest integer,
                                    // with halves going to the even one.
                                    if (!rdr.IsDBNull(0))
                                    {
                                        intTotal = Convert.ToInt32(rdr[0]);
                                    }
                                }
                            }
                        }
                        finally
                        {
                            rdr.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return intTotal;
        }

        /// <summary>
        /// Returns three figures for one order: Item1 is the summed detail carton count, Item2 the
        /// summed detail weight, and Item3 the carton count stored on the order row itself.
        /// </summary>
        public static async Task<Tuple<int, decimal, int>> GetTotalCartonCountWgt(string strConnection, Int64 lngOrderID)
        {
            int intTotal = 0;
            decimal decTotal = 0;
            int intCartonCount = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                // The inner join drops an order with no detail lines, so no row returns and the
                // tuple stays (0, 0, 0), even when the order row holds a carton count. Grouping by
                // the order's own carton count lets it sit beside the two sums, and only the first
                // row is read. Example: lines with cartons 3 and 2 and weights 1.5 and 2.25, on an
                // order whose OrderCartonCount is 4, give (5, 3.75, 4).
                string strSql = $@"SELECT SUM(od.[OrdersDetailCartonCount]), SUM(od.[OrderItemWeight]), o.[OrderCartonCount] FROM [Orders] o INNER JOIN [OrdersDetails] od ON od.[OrderID] = o.[OrderID] WHERE o.[OrderID] = @OrderID GROUP BY o.[OrderCartonCount];";

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;

                    using (SqlDataReader rdr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (rdr.HasRows)
                            {
                                if (rdr.Read())
                                {
                                    // Each column is tested on its own, so a NULL in one of them,
                                    // such as a NULL order carton count, leaves only that item at
                                    // 0.
                                    if (!rdr.IsDBNull(0))
                                    {
                                        intTotal = Convert.ToInt32(rdr[0]);
                                    }

                                    if (!rdr.IsDBNull(1))
                                    {
                                        decTotal = Convert.ToDecimal(rdr[1]);
                                    }

                                    if (!rdr.IsDBNull(2))
                                    {
                                        intCartonCount = Convert.ToInt32(rdr[2]);
                                    }
                                }
                            }
                        }
                        finally
                        {
                            rdr.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            // Built even when no row came back, so callers always receive a tuple and never null.
            return new Tuple<int, decimal, int>(intTotal, decTotal, intCartonCount);
        }

        /// <summary>
        /// Get total picked count of an order
        /// </summary>
        /// <param name="strConnection"></param>
        /// <param name="lngOrderID"></param>
        /// <returns></returns>
        public static async Task<int> GetTotalPickedCount(string strConnection, Int64 lngOrderID)
        {
            // Same pattern as GetTotalCartonCount, but summing OrderItemQuantity, a separate
            // column from ItemQuantity; lines of 4 and 6 give 10, and no lines give 0.
            int intTotal = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                string strSql = $@"SELECT SUM([OrderItemQuantity]) FROM [OrdersDetails] WHERE [OrderID] = @OrderID;";
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;

                    using (SqlDataReader rdr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (rdr.HasRows)
                            {
                                if (rdr.Read())
                                {
                                    if (!rdr.IsDBNull(0))
                                    {
                                        // If OrderItemQuantity holds fractional values,
                                        // Convert.ToInt32 rounds the sum, for example 2.5 becomes
                                        // 2 and 3.5 becomes 4.
                                        intTotal = Convert.ToInt32(rdr[0]);
                                    }
                                }
                            }
                        }
                        finally
                        {
                            rdr.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return intTotal;
        }

        /// <summary>
        /// Sums the carton counts of one product code across several orders in a single query,
        /// opening its own connection.
        /// </summary>
        public static async Task<int> GetTotalCartonCount(string strConnection, List<int> lstOrderIDs, string strProductCode)
        {
            // Also the result when none of the listed orders has a line for this product.
            int intTotal = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                // The int IDs are written into the text as a comma list, so [12, 15, 20] becomes
                // IN (12,15,20), while the product code stays a parameter. At least one ID is
                // required: an empty list gives IN (), which SQL Server rejects, so the call
                // throws.
                string strSql = $@"SELECT SUM(od.[OrdersDetailCartonCount]) FROM [OrdersDetails] od INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] WHERE p.[ProductPLUCode] = @ProductCode AND [OrderID] IN ({string.Join(",", lstOrderIDs)});";

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    // Matching is on the product's PLU code, so detail lines for every product row
                    // carrying that code are summed together.
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    using (SqlDataReader rdr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (rdr.HasRows)
                            {
                                if (rdr.Read())
                                {
                                    if (!rdr.IsDBNull(0))
                                    {
                                        intTotal = Convert.ToInt32(rdr[0]);
                                    }
                                }
                            }
                        }
                        finally
                        {
                            rdr.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            // 0 covers both an empty match and a SUM that returned NULL.
            return intTotal;
        }
    }
}
