/*
 * Reads and writes purchase orders in SQL Server: list queries find open orders by required date,
 * order date, search text or product code, some narrowed to one ship-to location, and lookups
 * return one Order or null. Other methods change status flags, received date and location, insert
 * orders, and run goods-receipt and pallet scripts whose SQL text is stored in the Xamarin.Forms
 * application resources. Methods given a connection string open and close their own connection,
 * while those given a SqlConnection use the caller's open one, and those also given a
 * SqlTransaction enlist in it. Order numbers come from a [CONFIG] serial or from the nested
 * parser.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Holds no fields, so calls share no state. Every method of this class outside the nested
    /// parser is static and works only on the connection, transaction and values passed in, plus
    /// AppSettings and the application resources where a method reads them.
    /// </summary>
    public class DBSQLOrder
    {
        /// <summary>
        /// Get Orders Between Dates
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="startDate">DateTime</param>
        /// <param name="endDate">DateTime</param>
        /// <returns></returns>
        public static System.Collections.Generic.List<Order> GetOrdersBetweenDates(string strConnection, System.DateTime startDate, System.DateTime endDate)
        {
            // Starts empty and is returned unchanged when no row matches, so the caller gets an
            // empty list rather than null. An exception leaves the method before the return, and
            // the partly filled list is dropped.
            System.Collections.Generic.List<Order> colOrder = new System.Collections.Generic.List<Order>();
            try
            {
                // The using block disposes the connection on every exit path, so a failure while
                // opening, querying or mapping a row still releases it. The explicit Close further
                // down is reached only on success.
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    // Open has to come before ExecuteReader, which throws
                    // InvalidOperationException on a closed connection. A bad connection string or
                    // an unreachable server throws here and travels out through the catch below.
                    conn.Open();
                    // Lists open orders (not inactive, not completed) whose required date falls in
                    // the range, newest required date first. OperatorCode falls back to -1 when
                    // null, as in the other lookups.
                    using (SqlCommand comm = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND [Order].OrderRequiredDate >= @StartDate AND [Order].OrderRequiredDate < @EndDate ORDER BY [Order].OrderRequiredDate DESC", conn))
                    {
                        // Truncating to midnight makes the lower bound take in the whole first
                        // day, whatever time of day the caller passed.
                        comm.Parameters.Add("@StartDate", System.Data.SqlDbType.DateTime).Value = startDate.Date;
                        // The upper bound is the midnight after endDate and is compared with <, so
                        // the last day counts in full. A start of 14:20 on day D and an end of
                        // 09:00 on day D+2 give bounds of D 00:00 and D+3 00:00, matching required
                        // dates from D 00:00 up to just before D+3. An endDate on an earlier day
                        // than startDate gives an empty range and an empty list.
                        comm.Parameters.Add("@EndDate", System.Data.SqlDbType.DateTime).Value = endDate.Date.AddDays(1);
                        // The reader streams rows one at a time from the server, and each Read
                        // advances to the next row in the order set by the SQL.
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                // HasRows lets an empty result skip the loop. The loop also ends
                                // at the first Read that returns false, so the outcome for an
                                // empty result is the same either way.
                                if (datReader.HasRows == true)
                                {
                                    while ((datReader.Read() == true))
                                    {
                                        // Each row becomes one Order, and dates and numbers pass
                                        // through string conversion. A NULL OrderRequiredDate or
                                        // OrderReceivedDate turns into an empty string, so
                                        // Convert.ToDateTime throws FormatException and the whole
                                        // call fails. Temperature and the halal flag cannot be
                                        // NULL here because ISNULL in the SQL maps them to 0 and
                                        // false. OrderName receives the order number a second
                                        // time.
                                        Order objOrder = new Order() 
                                        { 
                                            OrderID = new System.Guid(datReader["OrderID"].ToString()), 
                                            OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), 
                                            OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), 
                                            OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), 
                                            OrderNumber = datReader["OrderNumber"].ToString(), 
                                            OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), 
                                            OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), 
                                            OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), 
                                            SupplierCode = datReader["SupplierCode"].ToString(), 
                                            SupplierName = datReader["SupplierName"].ToString(), 
                                            OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), 
                                            OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), 
                                            OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), 
                                            OrderInternalNote = datReader["OrderInternalNote"].ToString(),
                                            OrderName = datReader["OrderNumber"].ToString() 
                                        };
                                        // Rows are appended in reader order, so the list keeps the
                                        // SQL's newest-required-date-first order.
                                        colOrder.Add(objOrder);
                                    }
                                }
                            }
                            finally
                            {
                                // Closing in finally frees the connection for later commands even
                                // when mapping a row throws partway through the loop.
                                datReader.Close();
                            }
                        }
                    }
                    // Closes the connection on the success path. The surrounding using would also
                    // close it when disposing.
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                // Rethrows to the caller without wrapping or logging, so callers see the original
                // exception type, such as SqlException or FormatException.
                throw ex;
            }
            return colOrder;
        }

        /// <summary>
        /// Get Orders By Search
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="strSearch">string</param>
        /// <returns></returns>
        public static System.Collections.Generic.List<Order> GetOrdersBySearch(string strConnection, string strSearch)
        {
            // Follows the same empty-list contract as the required-date query.
            System.Collections.Generic.List<Order> colOrder = new System.Collections.Generic.List<Order>();
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Matches open orders whose order number or internal note contains the search
                    // text, newest order date first. A row with both columns NULL never matches,
                    // because LIKE against NULL is not true.
                    using (SqlCommand comm = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND ([OrderNumber] LIKE @SearchText OR [OrderInternalNote] LIKE @SearchText) ORDER BY [Order].OrderDate DESC", conn))
                    {
                        // Wrapping the text in % turns it into a contains test: "123" becomes
                        // "%123%" and matches "PO01234" as well as a note that mentions 123. An
                        // empty or null strSearch gives "%%", which matches every open order with
                        // a non-null number or note.
                        comm.Parameters.Add("@SearchText", System.Data.SqlDbType.NVarChar).Value = "%" + strSearch + "%";
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                if (datReader.HasRows == true)
                                {
                                    while ((datReader.Read() == true))
                                    {
                                        // Maps each row exactly as the required-date query does,
                                        // including OrderName copied from the order number.
                                        Order objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), OrderInternalNote = datReader["OrderInternalNote"].ToString(),OrderName = datReader["OrderNumber"].ToString() };
                                        // Appended in the SQL's newest-order-date-first order.
                                        colOrder.Add(objOrder);
                                    }
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return colOrder;
        }

        /// <summary>
        /// Get Orders By Search
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="strSearch">string</param>
        /// <param name="strLocation">string</param>
        /// <returns></returns>
        public static System.Collections.Generic.List<Order> GetOrdersBySearch(string strConnection, string strSearch, string strLocation)
        {
            System.Collections.Generic.List<Order> colOrder = new System.Collections.Generic.List<Order>();
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Same as the two-argument search, plus an exact match on [OrderShipTo1]. No
                    // wildcards are added to the location, so it must equal the stored value.
                    using (SqlCommand comm = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND ([OrderNumber] LIKE @SearchText OR [OrderInternalNote] LIKE @SearchText) AND [OrderShipTo1] = @Location ORDER BY [Order].OrderDate DESC", conn))
                    {
                        comm.Parameters.Add("@SearchText", System.Data.SqlDbType.NVarChar).Value = "%" + strSearch + "%";
                        // strLocation is bound as given. An empty string matches only orders whose
                        // OrderShipTo1 is stored empty, such as those created by NewOrder.
                        comm.Parameters.Add("@Location", System.Data.SqlDbType.NVarChar).Value = strLocation;
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                if (datReader.HasRows == true)
                                {
                                    while ((datReader.Read() == true))
                                    {
                                        // Uses the same row mapping as the other list queries, so
                                        // the same NULL-date failure applies.
                                        Order objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), OrderInternalNote = datReader["OrderInternalNote"].ToString(), OrderName = datReader["OrderNumber"].ToString() };
                                        colOrder.Add(objOrder);
                                    }
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return colOrder;
        }

        /// <summary>
        /// Get Orders Between Dates
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="startDate">DateTime</param>
        /// <param name="endDate">DateTime</param>
        /// <returns></returns>
        public static System.Collections.Generic.List<Order> GetOrdersBetweenOrderDates(string strConnection, System.DateTime startDate, System.DateTime endDate)
        {
            System.Collections.Generic.List<Order> colOrder = new System.Collections.Generic.List<Order>();
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Uses the same filters as GetOrdersBetweenDates, but the window applies to
                    // [OrderDate] and results are sorted newest order date first.
                    using (SqlCommand comm = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND [Order].OrderDate >= @StartDate AND [Order].OrderDate < @EndDate ORDER BY [Order].OrderDate DESC", conn))
                    {
                        // The same midnight truncation as the required-date query, here bounding
                        // OrderDate.
                        comm.Parameters.Add("@StartDate", System.Data.SqlDbType.DateTime).Value = startDate.Date;
                        // The bound is the next midnight and is exclusive, so passing the same day
                        // for both arguments returns orders dated anywhere within that single day.
                        comm.Parameters.Add("@EndDate", System.Data.SqlDbType.DateTime).Value = endDate.Date.AddDays(1);
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                if (datReader.HasRows == true)
                                {
                                    while ((datReader.Read() == true))
                                    {
                                        // Maps rows the same way as the other lists, so a NULL
                                        // OrderReceivedDate throws here too.
                                        Order objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), OrderInternalNote = datReader["OrderInternalNote"].ToString(), OrderName = datReader["OrderNumber"].ToString() };
                                        colOrder.Add(objOrder);
                                    }
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return colOrder;
        }

        /// <summary>
        /// Get Orders Between Dates
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="startDate">DateTime</param>
        /// <param name="endDate">DateTime</param>
        /// <param name="strLocation">string</param>
        /// <returns></returns>
        public static System.Collections.Generic.List<Order> GetOrdersBetweenOrderDates(string strConnection, System.DateTime startDate, System.DateTime endDate, string strLocation)
        {
            System.Collections.Generic.List<Order> colOrder = new System.Collections.Generic.List<Order>();
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Combines the OrderShipTo1 location match with the order-date window. Both
                    // must hold for a row to be returned.
                    using (SqlCommand comm = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND [OrderShipTo1] = @Location AND [Order].OrderDate >= @StartDate AND [Order].OrderDate < @EndDate ORDER BY [Order].OrderDate DESC", conn))
                    {
                        comm.Parameters.Add("@StartDate", System.Data.SqlDbType.DateTime).Value = startDate.Date;
                        comm.Parameters.Add("@EndDate", System.Data.SqlDbType.DateTime).Value = endDate.Date.AddDays(1);
                        // SqlClient matches parameters by name, so the order in which @StartDate,
                        // @EndDate and @Location are added need not follow their order in the SQL.
                        comm.Parameters.Add("@Location", System.Data.SqlDbType.NVarChar).Value = strLocation;
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                if (datReader.HasRows == true)
                                {
                                    while ((datReader.Read() == true))
                                    {
                                        // Maps rows the same way as the other list queries.
                                        Order objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), OrderInternalNote = datReader["OrderInternalNote"].ToString(), OrderName = datReader["OrderNumber"].ToString() };
                                        colOrder.Add(objOrder);
                                    }
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return colOrder;
        }

        /// <summary>
        /// Get Orders By Product Code
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="strProductCode">string</param>
        /// <returns></returns>
        public static System.Collections.Generic.List<Order> GetOrdersByProductCode(string strConnection, string strProductCode)
        {
            // Stays empty when no open order has a detail line for the product.
            System.Collections.Generic.List<Order> colOrder = new System.Collections.Generic.List<Order>();
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Joining [OrderDetail] keeps only orders that have at least one line for the
                    // product. An order holding two such lines yields two identical rows and so
                    // two Order objects in the list. [Order].[OrderID] is qualified because both
                    // joined tables have an OrderID column, and an unqualified name would be
                    // ambiguous.
                    using (SqlCommand comm = new SqlCommand("SELECT [Order].[OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [OrderDetail] ON [Order].OrderID = [OrderDetail].OrderID INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND [OrderDetail].ProductCode = @ProductCode ORDER BY [OrderDate] DESC", conn))
                    {
                        // The product code is matched exactly. Unlike the search queries, no
                        // wildcard is added.
                        comm.Parameters.Add("@ProductCode", System.Data.SqlDbType.NVarChar).Value = strProductCode;
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                if (datReader.HasRows == true)
                                {
                                    while ((datReader.Read() == true))
                                    {
                                        // Each joined row is mapped into its own Order, so a
                                        // repeated order appears as separate objects with equal
                                        // values.
                                        Order objOrder = new Order() 
                                        { 
                                            OrderID = new System.Guid(datReader["OrderID"].ToString()), 
                                            OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), 
                                            OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), 
                                            OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), 
                                            OrderNumber = datReader["OrderNumber"].ToString(), 
                                            OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), 
                                            OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), 
                                            OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), 
                                            SupplierCode = datReader["SupplierCode"].ToString(), 
                                            SupplierName = datReader["SupplierName"].ToString(), 
                                            OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), 
                                            OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), 
                                            OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), 
                                            OrderInternalNote = datReader["OrderInternalNote"].ToString(), 
                                            OrderName = datReader["OrderNumber"].ToString() 
                                        };
                                        colOrder.Add(objOrder);
                                    }
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return colOrder;
        }

        /// <summary>
        /// Get Orders By Product Code
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="strProductCode">string</param>
        /// <param name="strLocation">string</param>
        /// <returns></returns>
        public static System.Collections.Generic.List<Order> GetOrdersByProductCode(string strConnection, string strProductCode, string strLocation)
        {
            System.Collections.Generic.List<Order> colOrder = new System.Collections.Generic.List<Order>();
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Adds the OrderShipTo1 location match to the product-code join. One Order per
                    // matching detail line can still appear.
                    using (SqlCommand comm = new SqlCommand("SELECT [Order].[OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [OrderDetail] ON [Order].OrderID = [OrderDetail].OrderID INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND [OrderShipTo1] = @Location AND [OrderDetail].ProductCode = @ProductCode ORDER BY [OrderDate] DESC", conn))
                    {
                        comm.Parameters.Add("@ProductCode", System.Data.SqlDbType.NVarChar).Value = strProductCode;
                        comm.Parameters.Add("@Location", System.Data.SqlDbType.NVarChar).Value = strLocation;
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                if (datReader.HasRows == true)
                                {
                                    while ((datReader.Read() == true))
                                    {
                                        // Uses the same mapping as the other list queries.
                                        Order objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), OrderInternalNote = datReader["OrderInternalNote"].ToString(), OrderName = datReader["OrderNumber"].ToString() };
                                        colOrder.Add(objOrder);
                                    }
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return colOrder;
        }

        /// <summary>
        /// Get Order
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="strOrderNo">string</param>
        /// <returns></returns>
        public static Order GetOrder(string strConnection, string strOrderNo)
        {
            // Stays null when no open order carries the number, which is how callers tell a miss
            // from a hit.
            Order objOrder = null;
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Looks up the exact order number, but only among orders that are neither
                    // inactive nor completed, so a completed order's number returns null even
                    // though its row exists. The inner join also drops an order whose supplier
                    // code has no [Supplier] row.
                    using (SqlCommand comm = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND [OrderNumber] = @OrderNo ", conn))
                    {
                        comm.Parameters.Add("@OrderNo", System.Data.SqlDbType.NVarChar).Value = strOrderNo;
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                // Only the first row is read. With no ORDER BY, if two open orders
                                // share a number, which one comes back is left to the server.
                                if ((datReader.HasRows == true) && (datReader.Read() == true))
                                {
                                    // Sets the same fields as the list queries, except that
                                    // OrderName is not assigned here.
                                    objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), OrderInternalNote = datReader["OrderInternalNote"].ToString() };
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return objOrder;
        }

        /// <summary>
        /// Get Order
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="strOrderNo">string</param>
        /// <param name="strLocation">string</param>
        /// <returns></returns>
        public static Order GetOrder(string strConnection, string strOrderNo, string strLocation)
        {
            Order objOrder = null;
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Performs the same single-order lookup with an extra condition that
                    // OrderShipTo1 equals the location, so a matching number at another location
                    // returns null.
                    using (SqlCommand comm = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderInternalNote] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 AND [OrderShipTo1] = @Location AND [OrderNumber] = @OrderNo ", conn))
                    {
                        comm.Parameters.Add("@OrderNo", System.Data.SqlDbType.NVarChar).Value = strOrderNo;
                        comm.Parameters.Add("@Location", System.Data.SqlDbType.NVarChar).Value = strLocation;
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                // Reads only the first row, with the same tie rule as the lookup
                                // without a location.
                                if ((datReader.HasRows == true) && (datReader.Read() == true))
                                {
                                    objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString(), OrderInternalNote = datReader["OrderInternalNote"].ToString() };
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return objOrder;
        }

        /// <summary>
        /// Update Order
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="objOrder">Order</param>
        /// <returns></returns>
        public static int UpdateOrder(string strConnection, Order objOrder)
        {
            int intResult;
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Overwrites only temperature, the halal flag, invoice number and condition
                    // for one OrderID, leaving dates, status flags and the rest of the row as they
                    // are. It does not test the active or completed flags, so it changes closed
                    // orders as well.
                    using (SqlCommand comm = new SqlCommand("UPDATE [Order] SET [OrderTemperature] = @OrderTemperature, [OrderIsHalal] = @OrderIsHalal, [OrderInvoiceNumber] = @OrderInvoiceNumber, [OrderCondition] = @OrderCondition WHERE [OrderID] = @OrderID;", conn))
                    {
                        comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = objOrder.OrderID;
                        comm.Parameters.Add("@OrderTemperature", System.Data.SqlDbType.Decimal).Value = objOrder.OrderTemperature;
                        comm.Parameters.Add("@OrderIsHalal", System.Data.SqlDbType.Bit).Value = objOrder.OrderIsHalal;
                        comm.Parameters.Add("@OrderInvoiceNumber", System.Data.SqlDbType.NVarChar).Value = objOrder.OrderInvoiceNumber;
                        comm.Parameters.Add("@OrderCondition", System.Data.SqlDbType.Bit).Value = objOrder.OrderCondition;
                        // Returns the affected row count: 1 for an existing OrderID and 0 when no
                        // row matches.
                        intResult = comm.ExecuteNonQuery();
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Complete
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <returns></returns>
        public static int Complete(SqlConnection scConnection, System.Guid guidOrderID)
        {
            int intResult;
            try
            {
                // Sets both OrderIsCompleted and OrderIsInactive, which removes the order from
                // every list query and from the number lookups, since those need both flags at 0.
                // The command is created without a transaction, so SqlClient throws
                // InvalidOperationException if the caller's connection has a pending local
                // transaction.
                using (SqlCommand comm = new SqlCommand("UPDATE [Order] SET [OrderIsCompleted] = 1, [OrderIsInactive] = 1 WHERE [OrderID] = @OrderID;", scConnection))
                {

                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;

                    // Returns 1 when the order was updated and 0 for an unknown id.
                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Update Order Received Location
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <param name="strLocation">string</param>
        /// <returns></returns>
        public static int UpdateReceivedLocation(SqlConnection scConnection, System.Guid guidOrderID, string strLocation)
        {
            int intResult;
            try
            {
                // Writes the received location into OrderShipTo2. The location filters in this
                // class read OrderShipTo1, so this call does not change which location's lists
                // show the order.
                using (SqlCommand comm = new SqlCommand("UPDATE [Order] SET [OrderShipTo2] = @Location WHERE [OrderID] = @OrderID;", scConnection))
                {

                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                    comm.Parameters.Add("@Location", System.Data.SqlDbType.NVarChar).Value = strLocation;

                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Order Location
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <returns></returns>
        public static string GetOrderLocation(SqlConnection scConnection, System.Guid guidOrderID)
        {
            // Returned unchanged when no row matches. Because DBNull.ToString gives an empty
            // string, an unknown id and an order with a NULL location both produce "".
            string strLocation = "";
            // Reads OrderShipTo1 without testing the status flags, so inactive and completed
            // orders still report their location. There is no try/catch, so errors reach the
            // caller directly.
            using (SqlCommand comm = new SqlCommand("SELECT [OrderShipTo1] FROM [Order] WHERE [OrderID] = @OrderID", scConnection))
            {
                comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;

                using (SqlDataReader datReader = comm.ExecuteReader())
                {
                    try
                    {
                        if ((datReader.HasRows == true) && (datReader.Read() == true))
                        {
                            strLocation = datReader["OrderShipTo1"].ToString();
                        }
                    }
                    finally
                    {
                        datReader.Close();
                    }
                }
            }
            return strLocation;
        }

        /// <summary>
        /// Update Recieved Date
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="guidOrderID">Guid</param>
        /// <param name="dteDate">DateTime</param>
        /// <returns></returns>
        public static int UpdateRecievedDate(string strConnection, System.Guid guidOrderID, System.DateTime dteDate)
        {
            int intResult;
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Sets only OrderReceivedDate, on any order whatever its flags. This overload
                    // opens and closes its own connection, so it cannot share a transaction with
                    // other work.
                    using (SqlCommand comm = new SqlCommand("UPDATE [Order] SET [OrderReceivedDate] = @OrderRecievedDate WHERE [OrderID] = @OrderID;", conn))
                    {
                        comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                        // The value is stored as given, time of day included. No truncation to
                        // midnight is applied, unlike the range queries.
                        comm.Parameters.Add("@OrderRecievedDate", System.Data.SqlDbType.DateTime).Value = dteDate;
                        // Returns 1 when a row was updated and 0 when no order has the id.
                        intResult = comm.ExecuteNonQuery();
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Update Recieved Date
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <param name="dteDate">DateTime</param>
        /// <returns></returns>
        public static int UpdateRecievedDate(SqlConnection scConnection, System.Guid guidOrderID, System.DateTime dteDate)
        {
            int intResult;
            try
            {
                // Runs the same statement on the caller's open connection. When that connection
                // has a transaction in progress, use the overload that takes the SqlTransaction.
                using (SqlCommand comm = new SqlCommand("UPDATE [Order] SET [OrderReceivedDate] = @OrderRecievedDate WHERE [OrderID] = @OrderID;", scConnection))
                {
                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                    comm.Parameters.Add("@OrderRecievedDate", System.Data.SqlDbType.DateTime).Value = dteDate;
                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Update Recieved Date
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="stTransaction">SqlTransaction</param>
        /// <param name="guidOrderID">Guid</param>
        /// <param name="dteDate">DateTime</param>
        /// <returns></returns>
        public static int UpdateRecievedDate(SqlConnection scConnection, SqlTransaction stTransaction, System.Guid guidOrderID, System.DateTime dteDate)
        {
            int intResult;
            try
            {
                // Passing stTransaction enlists the command. SqlClient rejects a command without
                // one on a connection that has a pending local transaction, so this overload is
                // the one to use inside a caller's transaction.
                using (SqlCommand comm = new SqlCommand("UPDATE [Order] SET [OrderReceivedDate] = @OrderRecievedDate WHERE [OrderID] = @OrderID;", scConnection, stTransaction))
                {
                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                    comm.Parameters.Add("@OrderRecievedDate", System.Data.SqlDbType.DateTime).Value = dteDate;
                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Get Lock Machine
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="guidOrderID">Guid</param>
        /// <returns></returns>
        public static string GetLockMachine(string strConnection, System.Guid guidOrderID)
        {
            // null means no detail line of the order carries a lock machine, so callers must test
            // for null rather than for an empty string.
            string strMachine = null;
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Reads [OrdersDetails], skips NULL and empty lock-machine values, and returns
                    // the first remaining one. Without ORDER BY, which machine comes back is not
                    // fixed when several lines are locked by different machines.
                    using (SqlCommand comm = new SqlCommand("SELECT TOP (1) [OrdersDetailLockMachine] FROM [OrdersDetails] WHERE [OrderID] = @OrderID AND [OrdersDetailLockMachine] IS NOT NULL AND [OrdersDetailLockMachine] != '';", conn))
                    {
                        comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                if ((datReader.HasRows == true) && (datReader.Read() == true))
                                {
                                    strMachine = datReader["OrdersDetailLockMachine"].ToString();
                                }
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return strMachine;
        }

        /// <summary>
        /// Check Transaction PC
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="strMachine">string</param>
        /// <returns></returns>
        public static bool CheckTransactionPC(string strConnection, string strMachine)
        {
            // On success this true is always overwritten by HasRows, and failures are rethrown, so
            // the initial value never reaches the caller.
            bool blnResult = true;
            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    // Looks for any transaction PC other than strMachine whose override-lock flag
                    // is NULL or 0. TOP (1) is enough because only existence matters.
                    using (SqlCommand comm = new SqlCommand("SELECT TOP (1) [fldTransactionPC] FROM [TransactionPC] WHERE [fldTransactionPC] != @Machine AND ([TransactionPCOverideLock] IS NULL OR [TransactionPCOverideLock] = 0); ", conn))
                    {
                        comm.Parameters.Add("@Machine", System.Data.SqlDbType.NVarChar).Value = strMachine;
                        using (SqlDataReader datReader = comm.ExecuteReader())
                        {
                            try
                            {
                                // Existence alone decides the result, so no Read is needed. With
                                // this device and one other PC flagged 0, the result is true. If
                                // every other PC has the flag at 1, or there are no others, it is
                                // false.
                                blnResult = datReader.HasRows;
                            }
                            finally
                            {
                                datReader.Close();
                            }
                        }
                    }
                    conn.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// Receive Transaction
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="pbeBarcode">ProductBarcodeEntity</param>
        /// <param name="oPurchaseOrder">Order</param>
        /// <param name="lngLocationID">long</param>
        /// <param name="dtExpiryDate">DateTime</param>
        /// <param name="intOffset">int</param>
        /// <param name="dtProductionDate">DateTime</param>
        /// <param name="intPieces">int</param>
        /// <param name="blnFresh">bool</param>
        /// <param name="lngTransactionStateID">long</param>
        /// <param name="lngKillNoStartValue">long</param>
        /// <param name="lngSizeID">long</param>
        /// <param name="lngBatchIn">long</param>
        /// <param name="lngBatchOut">long</param>
        /// <param name="decPrice">decimal</param>
        /// <returns></returns>
        public static long ReceiveTransaction(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, Order oPurchaseOrder, long lngLocationID, System.DateTime dtExpiryDate, int intOffset, System.DateTime dtProductionDate, int intPieces, bool blnFresh, long lngTransactionStateID, long lngKillNoStartValue ,long lngSizeID, long lngBatchIn, long lngBatchOut ,decimal decPrice)
        {
            // The scalar result overwrites this value on every successful path and failures are
            // rethrown, so callers never receive this initial -1.
            long lngTransID = -1;
            try
            {
                // The SQL text is the resource named "ReceiveTransaction3". This method only binds
                // parameters and reads back a scalar, so a parameter the text refers to but this
                // method does not add makes the command fail. There is no transaction argument, so
                // the connection must have no pending local transaction.
                using (SqlCommand comm = new SqlCommand(Application.Current.Resources["ReceiveTransaction3"].ToString(), scConnection))
                {
                    comm.Parameters.Add("@ProductCode", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                    comm.Parameters.Add("@GradeCode", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.GradeCode;
                    comm.Parameters.Add("@fldProductPackage", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.ProductPackage;
                    comm.Parameters.Add("@fldProductExport", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.ProductExport;
                    // Every record written through this method is flagged as a carton.
                    comm.Parameters.Add("@fldTransactionCarton", System.Data.SqlDbType.Bit).Value = true;
                    comm.Parameters.Add("@fldProductEANBarcode", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.ProductEANBarcode;
                    comm.Parameters.Add("@fldSpecieCode", System.Data.SqlDbType.Int).Value = pbeBarcode.ProductSpeciesCode;
                    // The price comes from the decPrice argument, not from the barcode entity.
                    comm.Parameters.Add("@fldProductPrice", System.Data.SqlDbType.Decimal).Value = decPrice;
                    comm.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngSizeID;
                    comm.Parameters.Add("@fldTransactionStateID", System.Data.SqlDbType.BigInt).Value = lngTransactionStateID;
                    comm.Parameters.Add("@KillNoStartValue", System.Data.SqlDbType.BigInt).Value = lngKillNoStartValue;
                    comm.Parameters.Add("@ExpiryDate", System.Data.SqlDbType.DateTime).Value = dtExpiryDate;
                    comm.Parameters.Add("@ExpiryOffset", System.Data.SqlDbType.Int).Value = intOffset;
                    comm.Parameters.Add("@ProductionDate", System.Data.SqlDbType.DateTime).Value = dtProductionDate;
                    // Operator code and device name come from the AppSettings singleton, so both
                    // must be set before calling. A null Operator throws NullReferenceException on
                    // this line.
                    comm.Parameters.Add("@OperatorCode", System.Data.SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;
                    comm.Parameters.Add("@Weight", System.Data.SqlDbType.Money).Value = pbeBarcode.ProductWeight;
                    comm.Parameters.Add("@TransactionPC", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    comm.Parameters.Add("@Pieces", System.Data.SqlDbType.Int).Value = intPieces;
                    comm.Parameters.Add("@Fresh", System.Data.SqlDbType.Bit).Value = blnFresh;
                    // Combines supplier name and order number with no space before the
                    // parenthesis: name "North Farm" and number "PCS1042" give "North
                    // Farm(PCS1042)".
                    comm.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = oPurchaseOrder.SupplierName + "(" + oPurchaseOrder.OrderNumber + ")";
                    comm.Parameters.Add("@fldPalletLocationID", System.Data.SqlDbType.BigInt).Value = lngLocationID;
                    // The whole scanned barcode is stored as the external serial.
                    comm.Parameters.Add("@ExternalSerial", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                    comm.Parameters.Add("@BatchInID", System.Data.SqlDbType.BigInt).Value = lngBatchIn;
                    comm.Parameters.Add("@BatchOutID", System.Data.SqlDbType.BigInt).Value = lngBatchOut;                        
                    
                    // ExecuteScalar returns the first column of the first row. If the script
                    // returns no row, it yields null and ToString throws NullReferenceException,
                    // which is rethrown below. A DBNull value becomes "" before conversion.
                    lngTransID = Converters.ConvertToLong(comm.ExecuteScalar().ToString());
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return lngTransID;
        }

        private static void SetProductPriceFromBarcode(ProductBarcodeEntity pbeBarcode, SqlCommand scCommand)
        {
            if (pbeBarcode.ProductPrice.HasValue)
            {
                scCommand.Parameters.Add("@fldProductPrice", System.Data.SqlDbType.Decimal).Value = pbeBarcode.ProductPrice.Value;
            }
            else
            {
                scCommand.Parameters.Add("@fldProductPrice", System.Data.SqlDbType.Decimal).Value = 0;
            }
        }

        /// <summary>
        /// Recieve Carton
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="stTransaction">SqlTransaction</param>
        /// <param name="pbeBarcode">ProductBarcodeEntity</param>
        /// <param name="oPurchaseOrder">Order</param>
        /// <param name="odOrderDetail">OrderDetail</param>
        /// <param name="bBatch">Batch</param>
        /// <param name="dtExpiryDate">DateTime</param>
        /// <param name="lngPalletID">long</param>
        /// <param name="intStockQty">int</param>
        /// <param name="strPalletMix">string</param>
        /// <returns></returns>
        public static OrderDetail ReceieveCarton(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode, Order oPurchaseOrder, OrderDetail odOrderDetail, Batch bBatch, System.DateTime dtExpiryDate, long lngPalletID, int intStockQty, string strPalletMix)
        {
            // Stays null when the script returns no row.
            OrderDetail objResult = null;

            try
            {
                // Runs the "ReceiveCarton" resource script inside the caller's transaction, so
                // whatever it writes commits or rolls back together with the caller's other
                // statements.
                using (SqlCommand comm = new SqlCommand(Application.Current.Resources["ReceiveCarton"].ToString(), scConnection, stTransaction))
                {
                    comm.Parameters.Add("@FullBarcode", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                    comm.Parameters.Add("@ProductCode", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                    // The barcode serial is text and is converted through Converters.ConvertToLong
                    // for the BigInt parameter.
                    comm.Parameters.Add("@SerialNo", System.Data.SqlDbType.BigInt).Value = Converters.ConvertToLong(pbeBarcode.ProductSerialNo);
                    comm.Parameters.Add("@ExpiryDate", System.Data.SqlDbType.DateTime).Value = dtExpiryDate;
                    comm.Parameters.Add("@OperatorCode", System.Data.SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;
                    comm.Parameters.Add("@Weight", System.Data.SqlDbType.Money).Value = pbeBarcode.ProductWeight;
                    // Qty is also typed Money, so fractional quantities are passed on rather than
                    // cut to whole units.
                    comm.Parameters.Add("@Qty", System.Data.SqlDbType.Money).Value = pbeBarcode.ProductQty;
                    // BatchNo is sent as text through ToString, whatever its own type.
                    comm.Parameters.Add("@BatchNumber", System.Data.SqlDbType.NVarChar).Value = bBatch.BatchNo.ToString();
                    comm.Parameters.Add("@PurchaseNo", System.Data.SqlDbType.NVarChar).Value = oPurchaseOrder.OrderNumber;
                    // The received date is the device's own clock at call time, not the server's
                    // time and not a date supplied by the caller.
                    comm.Parameters.Add("@ReceivedDate", System.Data.SqlDbType.DateTime).Value = System.DateTime.Now;
                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = oPurchaseOrder.OrderID;
                    comm.Parameters.Add("@OrderDetailID", System.Data.SqlDbType.UniqueIdentifier).Value = odOrderDetail.OrderDetailID;
                    comm.Parameters.Add("@OrderDetailType", System.Data.SqlDbType.NVarChar).Value = odOrderDetail.OrderDetailItemType;
                    comm.Parameters.Add("@CurrentPalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    comm.Parameters.Add("@StockQty", System.Data.SqlDbType.Int).Value = intStockQty;
                    comm.Parameters.Add("@PalletMix", System.Data.SqlDbType.NVarChar).Value = strPalletMix;

                    using (SqlDataReader datReader = comm.ExecuteReader())
                    {
                        try
                        {
                            // Only the first row of the script's first result set is read.
                            if ((datReader.HasRows == true) && (datReader.Read() == true))
                            {
                                // The row is mapped into a fresh OrderDetail.
                                // OrderDetailPromptedExceed is not in the result, so it is copied
                                // from the detail passed in to keep the caller's prompt state
                                // across the round trip. Price and quantities are parsed from
                                // strings, so a NULL in any of those columns throws
                                // FormatException.
                                objResult = new OrderDetail() 
                                { 
                                    OrderDetailID = new System.Guid(datReader["OrderDetailID"].ToString()), 
                                    OrderID = new System.Guid(datReader["OrderID"].ToString()), 
                                    ProductCode = datReader["ProductCode"].ToString(), 
                                    ProductDescription = datReader["fldProductDescription"].ToString(), 
                                    OrderDetailUnitPrice = System.Convert.ToDecimal(datReader["OrderDetailsUnitPrice"].ToString()), 
                                    OrderDetailQty = System.Convert.ToDecimal(datReader["OrderDetailsQTY"].ToString()), 
                                    OrderDetailQtyReceived = System.Convert.ToDecimal(datReader["OrderDetailsQTYReceived"].ToString()), 
                                    OrderDetailQtyWeightReceived = System.Convert.ToDecimal(datReader["OrderDetailsQTYWeightReceived"].ToString()), 
                                    OrderDetailItemType = datReader["OrderDetailsItemType"].ToString(), 
                                    OrderDetailWeightBase = System.Convert.ToBoolean(datReader["OrderDetailsItemWeightBase"].ToString()), 
                                    OrderDetailComplete = System.Convert.ToBoolean(datReader["OrderDetailComplete"].ToString()), 
                                    SaleOrderID = Converters.ConvertToLong(datReader["SaleOrderID"].ToString()), 
                                    OrderDetailPromptedExceed = odOrderDetail.OrderDetailPromptedExceed
                                };
                            }
                        }
                        finally
                        {
                            datReader.Close();
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return objResult;
        }

        /// <summary>
        /// Recieved Carton
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="pbeBarcode">ProductBarcodeEntity</param>
        /// <param name="oPurchaseOrder">Order</param>
        /// <param name="odOrderDetail">OrderDetail</param>
        /// <param name="bBatch">Batch</param>
        /// <param name="dtExpiryDate">DateTime</param>
        /// <param name="lngPalletID">long</param>
        /// <param name="intStockQty">int</param>
        /// <param name="strPalletMix">string</param>
        /// <returns></returns>
        public static OrderDetail ReceieveCarton(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, Order oPurchaseOrder, OrderDetail odOrderDetail, Batch bBatch, System.DateTime dtExpiryDate, long lngPalletID, int intStockQty, string strPalletMix)
        {
            OrderDetail objResult = null;

            try
            {
                // Same as the transactional overload but without a transaction, so the statements
                // in the script run under the connection's default commit behaviour. The
                // connection must have no pending local transaction.
                using (SqlCommand comm = new SqlCommand(Application.Current.Resources["ReceiveCarton"].ToString(), scConnection))
                {
                    comm.Parameters.Add("@FullBarcode", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                    comm.Parameters.Add("@ProductCode", System.Data.SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                    comm.Parameters.Add("@SerialNo", System.Data.SqlDbType.BigInt).Value = Converters.ConvertToLong(pbeBarcode.ProductSerialNo);
                    comm.Parameters.Add("@ExpiryDate", System.Data.SqlDbType.DateTime).Value = dtExpiryDate;
                    comm.Parameters.Add("@OperatorCode", System.Data.SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;
                    comm.Parameters.Add("@Weight", System.Data.SqlDbType.Money).Value = pbeBarcode.ProductWeight;
                    comm.Parameters.Add("@Qty", System.Data.SqlDbType.Money).Value = pbeBarcode.ProductQty;
                    comm.Parameters.Add("@BatchNumber", System.Data.SqlDbType.NVarChar).Value = bBatch.BatchNo.ToString();
                    comm.Parameters.Add("@PurchaseNo", System.Data.SqlDbType.NVarChar).Value = oPurchaseOrder.OrderNumber;
                    comm.Parameters.Add("@ReceivedDate", System.Data.SqlDbType.DateTime).Value = System.DateTime.Now;
                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = oPurchaseOrder.OrderID;
                    comm.Parameters.Add("@OrderDetailID", System.Data.SqlDbType.UniqueIdentifier).Value = odOrderDetail.OrderDetailID;
                    comm.Parameters.Add("@OrderDetailType", System.Data.SqlDbType.NVarChar).Value = odOrderDetail.OrderDetailItemType;
                    comm.Parameters.Add("@CurrentPalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    comm.Parameters.Add("@StockQty", System.Data.SqlDbType.Int).Value = intStockQty;
                    comm.Parameters.Add("@PalletMix", System.Data.SqlDbType.NVarChar).Value = strPalletMix;

                    using (SqlDataReader datReader = comm.ExecuteReader())
                    {
                        try
                        {
                            if ((datReader.HasRows == true) && (datReader.Read() == true))
                            {
                                // Mapped the same way as in the transactional overload, including
                                // the copied PromptedExceed flag and the FormatException on NULL
                                // numeric columns.
                                objResult = new OrderDetail() 
                                { 
                                    OrderDetailID = new System.Guid(datReader["OrderDetailID"].ToString()), 
                                    OrderID = new System.Guid(datReader["OrderID"].ToString()), 
                                    ProductCode = datReader["ProductCode"].ToString(), 
                                    ProductDescription = datReader["fldProductDescription"].ToString(), 
                                    OrderDetailUnitPrice = System.Convert.ToDecimal(datReader["OrderDetailsUnitPrice"].ToString()), 
                                    OrderDetailQty = System.Convert.ToDecimal(datReader["OrderDetailsQTY"].ToString()), 
                                    OrderDetailQtyReceived = System.Convert.ToDecimal(datReader["OrderDetailsQTYReceived"].ToString()), 
                                    OrderDetailQtyWeightReceived = System.Convert.ToDecimal(datReader["OrderDetailsQTYWeightReceived"].ToString()), 
                                    OrderDetailItemType = datReader["OrderDetailsItemType"].ToString(), 
                                    OrderDetailWeightBase = System.Convert.ToBoolean(datReader["OrderDetailsItemWeightBase"].ToString()), 
                                    OrderDetailComplete = System.Convert.ToBoolean(datReader["OrderDetailComplete"].ToString()), 
                                    SaleOrderID = Converters.ConvertToLong(datReader["SaleOrderID"].ToString()), 
                                    OrderDetailPromptedExceed = odOrderDetail.OrderDetailPromptedExceed
                                };
                            }
                        }
                        finally
                        {
                            datReader.Close();
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return objResult;
        }

        /// <summary>
        /// Clear Receival Item
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="stTransaction">SqlTransaction</param>
        /// <param name="oPurchaseOrder">Order</param>
        /// <param name="odOrderDetail">OrderDetail</param>
        /// <param name="blnDeleteTransaction">bool</param>
        /// <returns></returns>
        public static OrderDetail ClearReceivalItem(SqlConnection scConnection, SqlTransaction stTransaction, Order oPurchaseOrder, OrderDetail odOrderDetail, bool blnDeleteTransaction)
        {
            string strSQLCommand;
            OrderDetail objResult = null;
            try
            {
                // The flag only chooses between two resource scripts: "ClearReceivalItemLog" when
                // true and "ClearReceivalItemLogNoDelete" when false. Both receive the same six
                // parameters bound below.
                if (blnDeleteTransaction)
                {
                    strSQLCommand = Application.Current.Resources["ClearReceivalItemLog"].ToString();
                }
                else
                {
                    strSQLCommand = Application.Current.Resources["ClearReceivalItemLogNoDelete"].ToString();
                }

                // Bound to the caller's transaction, so the clearing and any later statements of
                // the caller commit or roll back together.
                using (SqlCommand comm = new SqlCommand(strSQLCommand, scConnection, stTransaction))
                {
                    comm.Parameters.Add("@ProductCode", System.Data.SqlDbType.NVarChar).Value = odOrderDetail.ProductCode;
                    comm.Parameters.Add("@PurchaseOrderNo", System.Data.SqlDbType.NVarChar).Value = oPurchaseOrder.OrderNumber;
                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = oPurchaseOrder.OrderID;
                    comm.Parameters.Add("@OrderDetailID", System.Data.SqlDbType.UniqueIdentifier).Value = odOrderDetail.OrderDetailID;
                    comm.Parameters.Add("@OperatorCode", System.Data.SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;
                    // Tags the machine name with the screen it came from: device "HH-07" is sent
                    // as "HH-07 / Goods Received".
                    comm.Parameters.Add("@MachineName", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName + " / Goods Received";

                    using (SqlDataReader datReader = comm.ExecuteReader())
                    {
                        try
                        {
                            // Reads only the first row of the script's first result set. With no
                            // row, the method returns null.
                            if ((datReader.HasRows == true) && (datReader.Read() == true))
                            {
                                // Unlike the carton mapping, SaleOrderID and
                                // OrderDetailPromptedExceed are not set on this result.
                                objResult = new OrderDetail() 
                                { 
                                    OrderDetailID = new System.Guid(datReader["OrderDetailID"].ToString()), 
                                    OrderID = new System.Guid(datReader["OrderID"].ToString()), 
                                    ProductCode = datReader["ProductCode"].ToString(), 
                                    ProductDescription = datReader["fldProductDescription"].ToString(), 
                                    OrderDetailUnitPrice = System.Convert.ToDecimal(datReader["OrderDetailsUnitPrice"].ToString()), 
                                    OrderDetailQty = System.Convert.ToDecimal(datReader["OrderDetailsQTY"].ToString()), 
                                    OrderDetailQtyReceived = System.Convert.ToDecimal(datReader["OrderDetailsQTYReceived"].ToString()), 
                                    OrderDetailQtyWeightReceived = System.Convert.ToDecimal(datReader["OrderDetailsQTYWeightReceived"].ToString()), 
                                    OrderDetailItemType = datReader["OrderDetailsItemType"].ToString(), 
                                    OrderDetailWeightBase = System.Convert.ToBoolean(datReader["OrderDetailsItemWeightBase"].ToString()), 
                                    OrderDetailComplete = System.Convert.ToBoolean(datReader["OrderDetailComplete"].ToString())
                                };
                            }
                        }
                        finally
                        {
                            datReader.Close();
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return objResult;
        }

        /// <summary>
        /// Insert Order
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="gOrderID">Guid</param>
        /// <param name="dtOrderDate">DateTime</param>
        /// <param name="dtRequiredDate">DateTime</param>
        /// <param name="dtReceivedDate">DateTime</param>
        /// <param name="lngOperatorCode">long</param>
        /// <param name="blnCompleted">bool</param>
        /// <param name="strOrderNote">string</param>
        /// <param name="blnIsExported">bool</param>
        /// <param name="blnIsLocked">bool</param>
        /// <param name="dtLockDateTime">DateTime</param>
        /// <param name="blnIsInactive">bool</param>
        /// <param name="strSupplierCode">string</param>
        /// <param name="strOrderNumber">string</param>
        /// <param name="strInvoiceNumber">string</param>
        /// <param name="strBillTo">string</param>
        /// <param name="strShipTo">string</param>
        /// <param name="decShippingCost">decimal</param>
        /// <param name="decOtherCost">decimal</param>
        /// <param name="strInternalNote">string</param>
        /// <param name="strShipTo1">string</param>
        /// <param name="strShipTo2">string</param>
        /// <param name="strShipTo3">string</param>
        /// <param name="blnIsCollect">bool</param>
        /// <param name="decTemperature">decimal</param>
        /// <param name="blnIsCredit">bool</param>
        /// <param name="gParentID">Guid</param>
        /// <param name="blnIsHalal">bool</param>
        /// <param name="strBatchDescription">string</param>
        /// <param name="strBatchComment">string</param>
        /// <param name="blnCondition">bool</param>
        /// <returns></returns>
        public static System.Guid Insert(SqlConnection scConnection, System.Guid gOrderID, System.DateTime dtOrderDate, System.DateTime dtRequiredDate, System.DateTime dtReceivedDate, long lngOperatorCode, bool blnCompleted, string strOrderNote, bool blnIsExported, bool blnIsLocked, System.DateTime dtLockDateTime, bool blnIsInactive, string strSupplierCode, string strOrderNumber, string strInvoiceNumber, string strBillTo, string strShipTo, decimal decShippingCost, decimal decOtherCost, string strInternalNote, string strShipTo1, string strShipTo2, string strShipTo3, bool blnIsCollect, decimal decTemperature, bool blnIsCredit, System.Guid gParentID, bool blnIsHalal, string strBatchDescription, string strBatchComment, bool blnCondition)
        {
            // Inserts one row with all thirty listed columns, taken from the arguments in the same
            // order as the parameters. There is no try/catch, so any constraint the table enforces
            // throws straight to the caller.
            using (SqlCommand comm = new SqlCommand("INSERT INTO [Order] ([OrderID],[OrderDate],[OrderRequiredDate],[OrderReceivedDate],[OperatorCode] ,[OrderIsCompleted],[OrderNote],[OrderIsExported],[OrderIsLocked],[OrderLockDatetime] ,[OrderIsInactive],[SupplierCode],[OrderNumber],[OrderInvoiceNumber],[OrderBillTo] ,[OrderShipTo],[OrderShippingCost],[OrderOtherCost],[OrderInternalNote],[OrderShipTo1] ,[OrderShipTo2],[OrderShipTo3],[OrderIsCollect],[OrderTemperature],[OrderIsCredit] ,[OrderParentID],[OrderIsHalal],[OrderBatchDescription],[OrderBatchComment],[OrderCondition]) VALUES(@OrderID, @OrderDate, @OrderRequiredDate, @OrderReceivedDate, @OperatorCode, @OrderIsCompleted, @OrderNote ,@OrderIsExported, @OrderIsLocked, @OrderLockDatetime, @OrderIsInactive, @SupplierCode, @OrderNumber ,@OrderInvoiceNumber, @OrderBillTo, @OrderShipTo, @OrderShippingCost, @OrderOtherCost, @OrderInternalNote ,@OrderShipTo1, @OrderShipTo2, @OrderShipTo3, @OrderIsCollect, @OrderTemperature, @OrderIsCredit, @OrderParentID ,@OrderIsHalal, @OrderBatchDescription, @OrderBatchComment, @OrderCondition);", scConnection))
            {
                comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = gOrderID;
                comm.Parameters.Add("@OrderDate", System.Data.SqlDbType.DateTime).Value = dtOrderDate;
                comm.Parameters.Add("@OrderRequiredDate", System.Data.SqlDbType.DateTime).Value = dtRequiredDate;
                comm.Parameters.Add("@OrderReceivedDate", System.Data.SqlDbType.DateTime).Value = dtReceivedDate;
                comm.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = lngOperatorCode;
                comm.Parameters.Add("@OrderIsCompleted", System.Data.SqlDbType.Bit).Value = blnCompleted;
                comm.Parameters.Add("@OrderNote", System.Data.SqlDbType.NVarChar).Value = strOrderNote;
                comm.Parameters.Add("@OrderIsExported", System.Data.SqlDbType.Bit).Value = blnIsExported;
                comm.Parameters.Add("@OrderIsLocked", System.Data.SqlDbType.Bit).Value = blnIsLocked;
                comm.Parameters.Add("@OrderLockDatetime", System.Data.SqlDbType.DateTime).Value = dtLockDateTime;
                comm.Parameters.Add("@OrderIsInactive", System.Data.SqlDbType.Bit).Value = blnIsInactive;
                comm.Parameters.Add("@SupplierCode", System.Data.SqlDbType.NVarChar).Value = strSupplierCode;
                comm.Parameters.Add("@OrderNumber", System.Data.SqlDbType.NVarChar).Value = strOrderNumber;
                comm.Parameters.Add("@OrderInvoiceNumber", System.Data.SqlDbType.NVarChar).Value = strInvoiceNumber;
                comm.Parameters.Add("@OrderBillTo", System.Data.SqlDbType.NVarChar).Value = strBillTo;
                comm.Parameters.Add("@OrderShipTo", System.Data.SqlDbType.NVarChar).Value = strShipTo;
                comm.Parameters.Add("@OrderShippingCost", System.Data.SqlDbType.Decimal).Value = decShippingCost;
                comm.Parameters.Add("@OrderOtherCost", System.Data.SqlDbType.Decimal).Value = decOtherCost;
                comm.Parameters.Add("@OrderInternalNote", System.Data.SqlDbType.NVarChar).Value = strInternalNote;
                comm.Parameters.Add("@OrderShipTo1", System.Data.SqlDbType.NVarChar).Value = strShipTo1;
                comm.Parameters.Add("@OrderShipTo2", System.Data.SqlDbType.NVarChar).Value = strShipTo2;
                comm.Parameters.Add("@OrderShipTo3", System.Data.SqlDbType.NVarChar).Value = strShipTo3;
                comm.Parameters.Add("@OrderIsCollect", System.Data.SqlDbType.Bit).Value = blnIsCollect;
                comm.Parameters.Add("@OrderTemperature", System.Data.SqlDbType.Decimal).Value = decTemperature;
                comm.Parameters.Add("@OrderIsCredit", System.Data.SqlDbType.Bit).Value = blnIsCredit;
                comm.Parameters.Add("@OrderParentID", System.Data.SqlDbType.UniqueIdentifier).Value = gParentID;
                comm.Parameters.Add("@OrderIsHalal", System.Data.SqlDbType.Bit).Value = blnIsHalal;
                comm.Parameters.Add("@OrderBatchDescription", System.Data.SqlDbType.NVarChar).Value = strBatchDescription;
                comm.Parameters.Add("@OrderBatchComment", System.Data.SqlDbType.NVarChar).Value = strBatchComment;
                comm.Parameters.Add("@OrderCondition", System.Data.SqlDbType.Bit).Value = blnCondition;
                // The affected-row count is discarded. Success is signalled only by returning the
                // id, and failure only by an exception.
                comm.ExecuteNonQuery();
            }
            // The returned id is the one the caller supplied, not one generated by the server, so
            // the caller knows it before the insert runs.
            return gOrderID;
        }

        /// <summary>
        /// New Order
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="strOrderNumber">string</param>
        /// <param name="strInvoiceNumber">string</param>
        /// <param name="strSupplierCode">string</param>
        /// <param name="lngOperatorCode">long</param>
        /// <param name="strBillTo">string</param>
        /// <param name="strShipTo">string</param>
        /// <param name="decTemp">decimal</param>
        /// <returns></returns>
        public static System.Guid NewOrder(SqlConnection scConnection, string strOrderNumber, string strInvoiceNumber, string strSupplierCode, long lngOperatorCode, string strBillTo, string strShipTo, decimal decTemp)
        {
            // Creates an open, unlocked, active order with a fresh Guid and zero shipping and
            // other costs. Order, required, received and lock dates each read DateTime.Now
            // separately, so they may differ by milliseconds. Notes, ShipTo1 to ShipTo3 and batch
            // texts are empty, the parent is Guid.Empty, halal, collect and credit are false, and
            // condition is true. Because OrderShipTo1 is empty, location-filtered queries find the
            // order only when given an empty location.
            return (DBSQLOrder.Insert(scConnection, System.Guid.NewGuid(), System.DateTime.Now, System.DateTime.Now, System.DateTime.Now, lngOperatorCode, false, "", false, false, System.DateTime.Now, false, strSupplierCode, strOrderNumber, strInvoiceNumber, strBillTo, strShipTo, decimal.Zero, decimal.Zero, "", "", "", "", false, decTemp, false, System.Guid.Empty, false, "", "", true));
        }

        /// <summary>
        /// Get Order
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="gOrderID">Guid</param>
        /// <returns></returns>
        public static Order GetOrder(SqlConnection scConnection, System.Guid gOrderID)
        {
            // null when no order has that id or when its supplier code matches no [Supplier] row.
            Order objOrder = null;
            try
            {
                // Unlike the number lookups, this one ignores the inactive and completed flags, so
                // it returns closed orders too.
                using (SqlCommand comm = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber], [OrderCondition] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [OrderID] = @OrderID;", scConnection))
                {
                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = gOrderID;

                    using (SqlDataReader datReader = comm.ExecuteReader())
                    {
                        try
                        {
                            if ((datReader.HasRows == true) && (datReader.Read() == true))
                            {
                                // Maps the same fields as the number lookups, but sets neither
                                // OrderInternalNote nor OrderName.
                                objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString() };
                            }
                        }
                        finally
                        {
                            datReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return objOrder;
        }

        /// <summary>
        /// Get Orders No PO
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="strSupplierCode">string</param>
        /// <param name="strNoPOPrefix">string</param>
        /// <returns></returns>
        public static List<Order> GetOrdersNoPO(SqlConnection scConnection, string strSupplierCode, string strNoPOPrefix = "(NP)")
        {
            System.Collections.Generic.List<Order> colOrder = new System.Collections.Generic.List<Order>();
            // Returns the supplier's orders whose number starts with the prefix. Completed ones
            // are included because only OrderIsInactive is tested. There is no ORDER BY, so the
            // list order is left to the server.
            using (SqlCommand scCommand = new SqlCommand("SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, [OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], [OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, [OrderInvoiceNumber] FROM [Order] INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode WHERE [Order].SupplierCode = @SupplierCode AND [OrderNumber] LIKE @NoPOPrefix AND [OrderIsInactive] = 0;", scConnection))
            {
                scCommand.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = strSupplierCode;
                // Only a trailing % is added, so the number must begin with the prefix: with the
                // default "(NP)", "(NP)0042" matches and "X(NP)1" does not. Parentheses have no
                // special meaning in LIKE and match literally.
                scCommand.Parameters.Add("@NoPOPrefix", SqlDbType.NVarChar).Value = strNoPOPrefix + "%";
                using (SqlDataReader datReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (datReader.HasRows == true)
                        {
                            while ((datReader.Read() == true))
                            {
                                // Maps rows like the other lists, except that OrderInternalNote
                                // and OrderName are not set.
                                Order objOrder = new Order() { OrderID = new System.Guid(datReader["OrderID"].ToString()), OrderDate = System.Convert.ToDateTime(datReader["OrderDate"]), OrderRequiredDate = System.Convert.ToDateTime(datReader["OrderRequiredDate"].ToString()), OrderReceivedDate = System.Convert.ToDateTime(datReader["OrderReceivedDate"].ToString()), OrderNumber = datReader["OrderNumber"].ToString(), OrderTemperature = System.Convert.ToDecimal(datReader["OrderTemperature"].ToString()), OperatorCode = System.Convert.ToDecimal(datReader["OperatorCode"].ToString()), OrderIsComplete = System.Convert.ToBoolean(datReader["OrderIsCompleted"].ToString()), SupplierCode = datReader["SupplierCode"].ToString(), SupplierName = datReader["SupplierName"].ToString(), OrderIsLocked = System.Convert.ToBoolean(datReader["OrderIsLocked"]), OrderIsHalal = System.Convert.ToBoolean(datReader["OrderIsHalal"]), OrderInvoiceNumber = datReader["OrderInvoiceNumber"].ToString() };
                                colOrder.Add(objOrder);
                            }
                        }
                    }
                    finally
                    {
                        datReader.Close();
                    }
                }
            }
            return colOrder;
        }

        /// <summary>
        /// Get Next Order Number
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <returns></returns>
        public static string GetNextOrderNumber (SqlConnection scConnection)
        {
            // Returned only if the batch produces no row.
            string strResult = "PCS00001";

            // One batch reads and advances the serial. The prefix defaults to 'PCS' and the number
            // to 1000, and each is replaced when its [CONFIG] key exists, the number by the stored
            // serial plus one. The new serial is then written back and prefix plus number
            // returned: with a stored serial of 1041 and prefix "PO-", the row becomes 1042 and
            // the result is "PO-1042". Without an OrderNumberSerial row, nothing is updated and
            // every call returns the prefix followed by 1000. A non-numeric stored serial makes
            // CONVERT raise a SqlException.
            using (SqlCommand scCommand = new SqlCommand("DECLARE @Prefix as VARCHAR(100) = 'PCS'; " +
                                                         "DECLARE @NextOrderNumber as bigint = 1000; " +
                                                         "SELECT @Prefix = fldConfigValue FROM [CONFIG] WHERE fldConfigKey = 'PurchaseOrderPrefix'; " +
                                                         "SELECT @NextOrderNumber = (CONVERT(bigint, [fldConfigValue]) + 1) FROM [CONFIG] WHERE [fldConfigKey] = 'OrderNumberSerial'; " +
                                                         "UPDATE [CONFIG] SET [fldConfigValue] = @NextOrderNumber WHERE [fldConfigKey] = 'OrderNumberSerial'; " +
                                                         "SELECT @Prefix + CONVERT(varchar, @NextOrderNumber) AS [NextOrderNumber];", scConnection))
            {
                // Variable assignments and the UPDATE produce no result set, so the reader sees
                // only the final SELECT with its single column.
                using (SqlDataReader datReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if ((datReader.HasRows == true) && (datReader.Read() == true))
                        {
                            strResult = datReader["NextOrderNumber"].ToString();
                        }
                    }
                    finally
                    {
                        datReader.Close();
                    }
                }
            }

            return strResult;
        }

        /// <summary>
        /// Create Pallet Remote
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="stTransaction">SqlTransaction</param>
        /// <param name="lngRemotePalletID">long</param>
        /// <param name="lngCurrentPalletID">long</param>
        /// <param name="strSupplier">string</param>
        /// <param name="strPurchaseNo">string</param>
        /// <param name="lngPalletLocationID">long</param>
        /// <param name="lngBatchID">long</param>
        /// <returns></returns>
        public static int CreatePalletRemote(SqlConnection scConnection, SqlTransaction stTransaction, long lngRemotePalletID, long lngCurrentPalletID, string strSupplier, string strPurchaseNo, long lngPalletLocationID, long lngBatchID)
        {
            int intResult = 0;

            try
            {
                // Runs the "CreatePalletRemote" resource script in the caller's transaction with a
                // single batch id. The count returned is whatever ExecuteNonQuery reports for that
                // script, which is -1 if the script turns row counting off.
                using (SqlCommand comm = new SqlCommand(Application.Current.Resources["CreatePalletRemote"].ToString(), scConnection, stTransaction))
                {
                    // The operator code is sent as BigInt here and as Int by the carton methods;
                    // both come from the same AppSettings value.
                    comm.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    comm.Parameters.Add("@TransactionPC", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    comm.Parameters.Add("@BatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;
                    comm.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngRemotePalletID;
                    comm.Parameters.Add("@fldPalletLocationID", System.Data.SqlDbType.BigInt).Value = lngPalletLocationID;
                    comm.Parameters.Add("@CurrentPalletID", System.Data.SqlDbType.BigInt).Value = lngCurrentPalletID;
                    comm.Parameters.Add("@PurchaseNo", System.Data.SqlDbType.NVarChar).Value = strPurchaseNo;
                    comm.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;
                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Create Pallet Remote
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="stTransaction">SqlTransaction</param>
        /// <param name="lngRemotePalletID">long</param>
        /// <param name="lngCurrentPalletID">long</param>
        /// <param name="strSupplier">string</param>
        /// <param name="strPurchaseNo">string</param>
        /// <param name="lngPalletLocationID">long</param>
        /// <param name="lngBatchInID">long</param>
        /// <param name="lngBatchOutID">long</param>
        /// <returns></returns>
        public static int CreatePalletRemote(SqlConnection scConnection, SqlTransaction stTransaction, long lngRemotePalletID, long lngCurrentPalletID, string strSupplier, string strPurchaseNo, long lngPalletLocationID, long lngBatchInID, long lngBatchOutID)
        {
            int intResult = 0;

            try
            {
                // Same as the single-batch overload, but uses "CreatePalletRemote2" and sends
                // separate in and out batch ids.
                using (SqlCommand comm = new SqlCommand(Application.Current.Resources["CreatePalletRemote2"].ToString(), scConnection, stTransaction))
                {
                    comm.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    comm.Parameters.Add("@TransactionPC", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    comm.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngRemotePalletID;
                    comm.Parameters.Add("@fldPalletLocationID", System.Data.SqlDbType.BigInt).Value = lngPalletLocationID;
                    comm.Parameters.Add("@CurrentPalletID", System.Data.SqlDbType.BigInt).Value = lngCurrentPalletID;
                    comm.Parameters.Add("@PurchaseNo", System.Data.SqlDbType.NVarChar).Value = strPurchaseNo;
                    comm.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;
                    comm.Parameters.Add("@BatchInID", System.Data.SqlDbType.BigInt).Value = lngBatchInID;
                    comm.Parameters.Add("@BatchOutID", System.Data.SqlDbType.BigInt).Value = lngBatchOutID;
                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Create Pallet Remote By Supplier
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="stTransaction">SqlTransaction</param>
        /// <param name="lngRemotePalletID">long</param>
        /// <param name="lngCurrentPalletID">long</param>
        /// <param name="strSupplier">string</param>
        /// <param name="strPurchaseNo">string</param>
        /// <param name="lngPalletLocationID">long</param>
        /// <param name="lngBatchInID">long</param>
        /// <param name="lngBatchOutID">long</param>
        /// <param name="strSupplierCode">supplier</param>
        /// <returns></returns>
        public static int CreatePalletRemoteBySupplier(SqlConnection scConnection, SqlTransaction stTransaction, long lngRemotePalletID, long lngCurrentPalletID, string strSupplier, string strPurchaseNo, long lngPalletLocationID, long lngBatchInID, long lngBatchOutID, string strSupplierCode)
        {
            int intResult = 0;

            try
            {
                // Uses the "CreatePalletRemoteBySupplier" script and passes the supplier code
                // alongside the supplier display text.
                using (SqlCommand comm = new SqlCommand(Application.Current.Resources["CreatePalletRemoteBySupplier"].ToString(), scConnection, stTransaction))
                {
                    comm.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    comm.Parameters.Add("@TransactionPC", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    comm.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngRemotePalletID;
                    comm.Parameters.Add("@fldPalletLocationID", System.Data.SqlDbType.BigInt).Value = lngPalletLocationID;
                    comm.Parameters.Add("@CurrentPalletID", System.Data.SqlDbType.BigInt).Value = lngCurrentPalletID;
                    comm.Parameters.Add("@PurchaseNo", System.Data.SqlDbType.NVarChar).Value = strPurchaseNo;
                    comm.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;
                    comm.Parameters.Add("@SupplierCode", System.Data.SqlDbType.NVarChar).Value = strSupplierCode;
                    comm.Parameters.Add("@BatchInID", System.Data.SqlDbType.BigInt).Value = lngBatchInID;
                    comm.Parameters.Add("@BatchOutID", System.Data.SqlDbType.BigInt).Value = lngBatchOutID;
                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Recieved Pallet Remote
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="stTransaction">SqlTransaction</param>
        /// <param name="lngCurrentPalletID">long</param>
        /// <param name="strBatchNumber">string</param>
        /// <param name="strPurchaseNo">string</param>
        /// <param name="gOrderID">Guid</param>
        /// <returns></returns>
        public static System.Collections.Generic.List<OrderDetail> ReceivePalletRemote(SqlConnection scConnection, SqlTransaction stTransaction, long lngCurrentPalletID, string strBatchNumber, string strPurchaseNo, System.Guid gOrderID)
        {
            // Empty when the script returns no rows; otherwise it holds one OrderDetail per
            // returned row, in reader order.
            System.Collections.Generic.List<OrderDetail> colOrderDetailList = new System.Collections.Generic.List<OrderDetail>();
            
            try
            {
                // The resource key is spelled "RecievePalletRemote" and must match the dictionary
                // entry exactly. The script runs inside the caller's transaction.
                using (SqlCommand comm = new SqlCommand(Application.Current.Resources["RecievePalletRemote"].ToString(), scConnection, stTransaction))
                {
                    comm.Parameters.Add("@BatchNumber", System.Data.SqlDbType.NVarChar).Value = strBatchNumber;
                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = gOrderID;
                    comm.Parameters.Add("@CurrentPalletID", System.Data.SqlDbType.BigInt).Value = lngCurrentPalletID;
                    comm.Parameters.Add("@PurchaseNo", System.Data.SqlDbType.NVarChar).Value = strPurchaseNo;

                    using (SqlDataReader datReader = comm.ExecuteReader())
                    {
                        try
                        {
                            if (datReader.HasRows == true)
                            {
                                while ((datReader.Read() == true))
                                {
                                    // Maps each returned line without SaleOrderID or
                                    // PromptedExceed. NULL numeric columns throw FormatException,
                                    // as in the other detail mappings.
                                    OrderDetail objOrderDetail = new OrderDetail() 
                                    { 
                                        OrderDetailID = new System.Guid(datReader["OrderDetailID"].ToString()), 
                                        OrderID = new Guid(datReader["OrderID"].ToString()), 
                                        ProductCode = datReader["ProductCode"].ToString(), 
                                        ProductDescription = datReader["fldProductDescription"].ToString(), 
                                        OrderDetailUnitPrice = System.Convert.ToDecimal(datReader["OrderDetailsUnitPrice"].ToString()), 
                                        OrderDetailQty = System.Convert.ToDecimal(datReader["OrderDetailsQTY"].ToString()), 
                                        OrderDetailQtyReceived = System.Convert.ToDecimal(datReader["OrderDetailsQTYReceived"].ToString()), 
                                        OrderDetailQtyWeightReceived = System.Convert.ToDecimal(datReader["OrderDetailsQTYWeightReceived"].ToString()), 
                                        OrderDetailItemType = datReader["OrderDetailsItemType"].ToString(), 
                                        OrderDetailWeightBase = System.Convert.ToBoolean(datReader["OrderDetailsItemWeightBase"].ToString()), 
                                        OrderDetailComplete = System.Convert.ToBoolean(datReader["OrderDetailComplete"].ToString()) 
                                    };
                                    colOrderDetailList.Add(objOrderDetail);
                                }
                            }
                        }
                        finally
                        {
                            datReader.Close();
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return colOrderDetailList;
        }

        /// <summary>
        /// Get Order
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="lstPOs">List<string></param>
        /// <returns></returns>
        public static System.Collections.Generic.List<string> GetOrder(SqlConnection scConnection, System.Collections.Generic.List<string> lstPOs)
        {
            System.Collections.Generic.List<string> colOrder = new System.Collections.Generic.List<string>();

            try
            {
                using (SqlCommand comm = new SqlCommand("SELECT [OrderNumber] FROM [Order] WHERE ", scConnection))
                {
                    using (SqlDataReader datReader = comm.ExecuteReader())
                    {
                        try
                        {
                            if (datReader.HasRows == true)
                            {
                                while ((datReader.Read() == true))
                                {
                                    colOrder.Add(datReader["OrderNumber"].ToString());
                                    
                                }
                            }
                        }
                        finally
                        {
                            datReader.Close();
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return colOrder;
        }

        /// <summary>
        /// Complete
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <param name="blnIsComplete">bool</param>
        /// <returns></returns>
        public static int Complete(SqlConnection scConnection, System.Guid guidOrderID, bool blnIsComplete)
        {
            int intResult;
            try
            {
                // Sets only OrderIsCompleted and leaves OrderIsInactive as it was, unlike the
                // two-argument Complete. Passing false for an order that is still active brings it
                // back into the list queries, which need both flags at 0.
                using (SqlCommand comm = new SqlCommand("UPDATE [Order] SET [OrderIsCompleted] = @OrderIsCompleted WHERE [OrderID] = @OrderID;", scConnection))
                {

                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                    comm.Parameters.Add("@OrderIsCompleted", System.Data.SqlDbType.Bit).Value = blnIsComplete;

                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Inactive
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <param name="blnIsInactive">bool</param>
        /// <returns></returns>
        public static int Inactive(SqlConnection scConnection, System.Guid guidOrderID, bool blnIsInactive)
        {
            int intResult;
            try
            {
                // Changes only OrderIsInactive. Setting it to 0 on an order whose OrderIsCompleted
                // is still 1 does not bring it back into the list queries.
                using (SqlCommand comm = new SqlCommand("UPDATE [Order] SET [OrderIsInactive] = @OrderIsInactive WHERE [OrderID] = @OrderID;", scConnection))
                {

                    comm.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                    comm.Parameters.Add("@OrderIsInactive", System.Data.SqlDbType.Bit).Value = blnIsInactive;

                    intResult = comm.ExecuteNonQuery();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Update Recieved Qty Wgt
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <returns></returns>
        public static async Task<int> UpdateRecievedQtyWgt(SqlConnection scConnection, System.Guid guidOrderID)
        {
            // The script comes from the "UpdateRecievedQtyWgt" resource, and only the order id is
            // bound, so what it recalculates is defined entirely by that text.
            string scCommandText = Application.Current.Resources["UpdateRecievedQtyWgt"].ToString();
            using (SqlCommand scCommand = new SqlCommand(scCommandText, scConnection))
            {
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                // Awaiting inside the using keeps the command alive until the asynchronous
                // execution finishes. Returning the task without await would dispose the command
                // while it is still running.
                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Delete
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <returns></returns>
        public static async Task<int> Delete(SqlConnection scConnection, System.Guid guidOrderID)
        {
            // Deletes only the [Order] row with this id; this statement touches no other table. It
            // yields 1 for an existing id and 0 otherwise.
            string scCommandText = "DELETE FROM [Order] WHERE [OrderID] = @OrderID;";
            using (SqlCommand scCommand = new SqlCommand(scCommandText, scConnection))
            {
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Delete
        /// </summary>
        /// <param name="strConnection">string</param>
        /// <param name="guidOrderID">Guid</param>
        /// <returns></returns>
        public static async Task<int> Delete(string strConnection, System.Guid guidOrderID)
        {
            int intResult = 0;
            // Opens its own connection asynchronously and runs the connection-based Delete. The
            // connection is disposed afterwards even if the delete throws.
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                intResult = await DBSQLOrder.Delete(scConnection, guidOrderID);
                scConnection.Close();
            }
            return intResult;
        }

        /// <summary>
        /// Set As No PO
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="guidOrderID">Guid</param>
        /// <returns></returns>
        public static async Task<int> SetAsNoPO(SqlConnection scConnection, System.Guid guidOrderID)
        {
            // Sets only the OrderIsNoPO flag. GetOrdersNoPO selects by order-number prefix rather
            // than this flag, so marking an order here does not add it to that list.
            string scCommandText = "UPDATE [Order] SET [OrderIsNoPO] = 1 WHERE [OrderID] = @OrderID;";
            using (SqlCommand scCommand = new SqlCommand(scCommandText, scConnection))
            {
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = guidOrderID;
                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Update Transaction Prices
        /// </summary>
        /// <param name="scConnection">SqlConnection</param>
        /// <param name="gOrderID">Guid</param>
        /// <param name="stTransaction">SqlTransaction</param>
        /// <returns></returns>
        public static async Task<int> UpdateTransactionPrices(SqlConnection scConnection, System.Guid gOrderID, SqlTransaction stTransaction = null)
        {
            int iResult = 0;
            // For each [ReceiveOrder] row of the order, the [TRANSACTION] row whose id equals
            // ReceiveOrderSerial and whose product matches gets the unit price of the order's
            // detail line for that product. The <> test leaves rows already at that price
            // untouched and uncounted: a transaction at 0 with a detail price of 12.50 becomes
            // 12.50, while one already at 12.50 is skipped. A NULL price on either side also skips
            // the row, because <> with NULL is not true.
            string strUpdate = "update t set t.fldTransactionPrice = od.OrderDetailsUnitPrice " + 
            "from ReceiveOrder ro " + 
            "inner join [TRANSACTION] t on t.fldTransactionID = ro.ReceiveOrderSerial and t.fldProductCode = ro.ProductCode " + 
            "inner join [OrderDetail] od on od.OrderID = ro.OrderID and ro.ProductCode = od.ProductCode " + 
            "where ro.OrderID = @OrderID and t.fldTransactionPrice <> od.OrderDetailsUnitPrice;";
            // stTransaction may be null, which runs the command outside any transaction. Pass the
            // caller's transaction when one is pending on the connection.
            using (SqlCommand scCommand = new SqlCommand(strUpdate, scConnection, stTransaction))
            {
                // This Add overload infers the parameter type from the Guid value, giving
                // UniqueIdentifier, whereas the other methods name the type explicitly.
                scCommand.Parameters.Add("@OrderID", gOrderID);
                // Returns the number of transaction rows whose price actually changed.
                iResult = await scCommand.ExecuteNonQueryAsync();
            }
            return iResult;
        }

        /// <summary>
        /// Reads the same "PurchaseOrderPrefix" key that the GetNextOrderNumber batch reads,
        /// through DBSQLConfig.GetValue.
        /// </summary>
        public static string GetPrefix(SqlConnection conn)
        {
            return DBSQLConfig.GetValue(conn, "PurchaseOrderPrefix");
        }

        /// <summary>
        /// Returns the stored serial as text. Because GetNextOrderNumber writes back the number it
        /// issues, this is the last issued value, not the next one.
        /// </summary>
        public static string GetSerial(SqlConnection conn)
        {
            return DBSQLConfig.GetValue(conn, "OrderNumberSerial");
        }

        /// <summary>
        /// Reads, increments and writes back the serial in two separate calls, so "1041" is stored
        /// back as "1042". If the stored text is not a whole number, TryParse fails and nothing is
        /// written.
        /// </summary>
        public static void IncrementOrderSerial(SqlConnection conn)
        {
            long currentSerial;
            if (long.TryParse(DBSQLOrder.GetSerial(conn), out currentSerial))
            {
                currentSerial++;
                DBSQLConfig.UpdateValue(conn, "OrderNumberSerial", currentSerial.ToString());
            }
        }

        /// <summary>
        /// Splits an order number into the text before the first run of digits, the digits, and
        /// everything after them, so a new number can be formed by raising the digits while keeping
        /// the surrounding text. The instance is mutable: each GetNextOrderNumber call advances
        /// Serial.
        /// </summary>
        public class OrderNumberParser
        {
            /// <summary>
            /// Prefix and Suffix keep the text around the digits unchanged, and Serial holds the
            /// numeric value that GetNextOrderNumber increments.
            /// </summary>
            public string Prefix;
            public long Serial;
            public string Suffix;

            /// <summary>
            /// False until the constructor finds a match. GetNextOrderNumber refuses to run while
            /// it is false.
            /// </summary>
            private bool m_isValid;

            public bool IsValid()
            {
                return m_isValid;
            }

            public OrderNumberParser(string orderNumber)
            {
                // The lazy prefix stops at the first digit, so the first run of digits becomes the
                // serial: "AB12CD34" gives prefix "AB", serial 12 and suffix "CD34". A string with
                // no digit at all does not match and leaves the parser invalid.
                System.Text.RegularExpressions.Regex regex = new Regex(@"(?<prefix>.*?)(?<serial>\d+)(?<suffix>.*)$");
                // A null orderNumber makes Match throw ArgumentNullException, so the constructor
                // fails rather than producing an invalid parser.
                Match m = regex.Match(orderNumber);
                if (m.Success)
                {
                    Prefix = m.Groups["prefix"].Value;
                    // Parsing drops leading zeros, so "PO-0042A" stores 42. A digit run beyond the
                    // Int32 range makes int.Parse throw OverflowException from the constructor.
                    Serial = int.Parse(m.Groups["serial"].Value);
                    Suffix = m.Groups["suffix"].Value;
                    m_isValid = true;
                }
            }

            public string GetNextOrderNumber()
            {
                // A number without digits has nothing to increment, so this throws a plain
                // Exception instead.
                if (!m_isValid) throw new Exception("Order number is not valid");

                // Serial advances on every call, so two calls on a parser built from "PO-0042A"
                // yield "PO-43A" and then "PO-44A".
                Serial++;
                // No zero padding is applied, so the original width of the digits is lost:
                // "PCS00009" becomes "PCS10".
                return string.Format("{0}{1}{2}", Prefix, Serial, Suffix);
            }

            /// <summary>
            /// Keeps advancing until a candidate is not found in [Order], running one query per
            /// candidate. From "PCS1041", with PCS1042 and PCS1043 already used, it returns
            /// "PCS1044" and leaves Serial at 1044. There is no limit on the number of attempts.
            /// </summary>
            public string FindAvailableOrderNumber(SqlConnection conn)
            {
                bool alreadyExists;
                string nextOrderNumber;
                do
                {
                    nextOrderNumber = GetNextOrderNumber();
                    alreadyExists = OrderNumberExists(conn, nextOrderNumber);
                } while (alreadyExists);

                return nextOrderNumber;
            }

            /// <summary>
            /// Checks every order with exactly this number, whether active, inactive or completed,
            /// since no status filter is applied.
            /// </summary>
            public bool OrderNumberExists(SqlConnection conn, string strOrderNumber)
            {
                bool bRtn = false;
                using (var comm =
                    new SqlCommand("SELECT OrderID FROM [Order] WHERE (OrderNumber = @OrderNumber)", conn))
                {
                    // AddWithValue infers NVarChar from the string argument.
                    comm.Parameters.AddWithValue("@OrderNumber", strOrderNumber);

                    using (var datReader = comm.ExecuteReader())
                    {
                        try
                        {
                            // One successful Read answers the question: any matching row means the
                            // number is taken.
                            if (datReader.Read())
                            {
                                bRtn = true;
                            }
                        }
                        finally
                        {
                            // Always call Close when done reading.
                            datReader.Close();
                        }
                    }
                }
                return bRtn;
            }

        }
    }
}
