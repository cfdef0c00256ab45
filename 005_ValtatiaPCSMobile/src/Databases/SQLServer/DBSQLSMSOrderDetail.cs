/*
 * Reads and writes order detail lines in the SQL Server OrdersDetails table and turns each joined
 * OrdersDetails/Product row into an SMSOrderDetail. Most operations come in pairs: one overload
 * takes a connection string and opens and closes its own SqlConnection, and the other takes an
 * already open SqlConnection owned by the caller, sometimes with a transaction, and leaves it
 * open. The pick-list readers return only lines with ProductPick = 0, so Complete and UnComplete,
 * which flip that flag, decide whether a line appears in the next pick read. Lock stamps a flag,
 * time and device onto a line, and CheckOrderLocks reads them back through ProcessLock. Most
 * writes key on OrderID plus ProductID; a few match a product by its PLU code instead.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Stateless collection of static data-access methods; nothing is cached between calls, so
    /// every method goes to the database each time it runs. Apart from the shared lock check in
    /// ProcessLock, each method builds its own command and parameters. A caller who passes a
    /// SqlConnection must open it first and remains responsible for closing it.
    /// </summary>
    public class DBSQLSMSOrderDetail
    {
        /// <summary>
        /// Returns the still-unpicked lines of one order. It opens a connection from the given
        /// string, runs the pick query, and maps each row into an SMSOrderDetail in the order the
        /// server returns them, since there is no ORDER BY. If the order has no unpicked lines, the
        /// result is an empty list, not null.
        /// </summary>
        public static System.Collections.Generic.List<SMSOrderDetail> GetPickOrderDetailsByID(string strConnection, int OrderID)
        {
            // Created before the query runs so that an order with no matching rows still yields an
            // empty list.
            System.Collections.Generic.List<SMSOrderDetail> listOrderDetails = new System.Collections.Generic.List<SMSOrderDetail>();
            // Any failure while opening, querying or mapping goes back to the caller, and no
            // partial list is returned.
            try
            {
                // This overload owns its connection; the using block disposes it even when an
                // exception leaves the method early.
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();
                    // The INNER JOIN drops any detail row whose ProductID has no Product row.
                    // ISNULL turns a missing lock machine into an empty string and missing carton
                    // counts into 0 before they reach the converters. ProductPick = 0 keeps only
                    // lines not yet marked complete by Complete.
                    using (SqlCommand cm = new SqlCommand("SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID = @OrderID AND ProductPick = 0 ", cn))
                    {
                        // OrderID is bound as a typed int parameter rather than pasted into the
                        // SQL text.
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                // HasRows only guards the loop; the while on Read alone would also
                                // stop at once on an empty result.
                                if (dr.HasRows)
                                {
                                    while (dr.Read())
                                    {
                                        // Every column is read as a string through ToString and
                                        // then passed to the Converters helpers, so the
                                        // SqlDataReader's native types are not used directly. The
                                        // column names here must match the aliases in the SELECT,
                                        // including the ISNULL aliases.
                                        SMSOrderDetail objOrderDetail = new SMSOrderDetail
                                        {
                                            OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                            ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                            ProductDescription = dr["ProductDescription"].ToString(),
                                            ProductCode = dr["ProductPLUCode"].ToString(),
                                            OrderItemType = dr["OrderItemType"].ToString(),
                                            ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                            ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                            OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                            ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                            OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                            OrderItemNote = dr["OrderItemNote"].ToString(),
                                            OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                            OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                            OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                            OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                            OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString())
                                        };
                                        // Replacement codes are added in a fixed order, code 1
                                        // before code 2, so any consumer that indexes
                                        // ProductReplacementCodes sees them in that order.
                                        if(dr["ProductReplacementCode1"] != null)
                                        {
                                            objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                        }
                                        if (dr["ProductReplacementCode2"] != null)
                                        {
                                            objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                        }
                                        // SetDescription runs only after all fields and
                                        // replacement codes are filled, so it works on the
                                        // complete object.
                                        objOrderDetail.SetDescription();
                                        listOrderDetails.Add(objOrderDetail);
                                    }
                                }
                            }
                            finally
                            {
                                // The reader is closed explicitly in the finally block, so it is
                                // released even if mapping a row throws partway through the loop.
                                dr.Close();
                            }
                        }
                    }
                    // Closing before the using block ends is redundant with Dispose but returns
                    // the connection to the pool without waiting for scope exit.
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Reached only on success. The list holds one entry per unpicked detail row of the
            // order.
            return listOrderDetails;
        }

        /// <summary>
        /// Same pick query and mapping as the string overload, but it runs on a connection the
        /// caller has already opened. It neither opens nor closes that connection, so several calls
        /// can share one session.
        /// </summary>
        public static System.Collections.Generic.List<SMSOrderDetail> GetPickOrderDetailsByID(SqlConnection scConnection, int OrderID)
        {
            System.Collections.Generic.List<SMSOrderDetail> listOrderDetails = new System.Collections.Generic.List<SMSOrderDetail>();
            try
            {
                // The text matches the string overload's pick query, including the ProductPick = 0
                // filter. An edit to one of these queries needs the same edit in the other.
                using (SqlCommand cm = new SqlCommand("SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID = @OrderID AND ProductPick = 0 ", scConnection))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            // With no unpicked lines the loop never runs and the empty list
                            // created above is returned.
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    // Field-for-field the same mapping as the other pick readers,
                                    // so objects from either overload are interchangeable.
                                    SMSOrderDetail objOrderDetail = new SMSOrderDetail
                                    {
                                        OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                        ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                        ProductDescription = dr["ProductDescription"].ToString(),
                                        ProductCode = dr["ProductPLUCode"].ToString(),
                                        OrderItemType = dr["OrderItemType"].ToString(),
                                        ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                        ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                        OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                        ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                        OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                        OrderItemNote = dr["OrderItemNote"].ToString(),
                                        OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                        OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                        OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                        OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                        OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString()),

                                    };

                                    // As in the other readers, code 1 is added before code 2.
                                    if (dr["ProductReplacementCode1"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                    }
                                    if (dr["ProductReplacementCode2"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                    }
                                    // Called last, after the replacement codes are attached.
                                    objOrderDetail.SetDescription();

                                    listOrderDetails.Add(objOrderDetail);
                                }
                            }
                        }
                        finally
                        {
                            // The reader must be closed before the caller issues another command
                            // on the shared connection, unless the connection allows multiple
                            // active result sets.
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return listOrderDetails;
        }

        /// <summary>
        /// Looks up one line of an order by the product's PLU code rather than by ProductID. It
        /// returns null when no line of that order carries that code.
        /// </summary>
        public static SMSOrderDetail GetPickOrderDetailByID(string strConnection, int OrderID, string strProductCode)
        {
            // Stays null unless a row is read; callers must check for null before use.
            SMSOrderDetail objOrderDetail = null;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();
                    // Unlike the pick-list query, there is no ProductPick filter, so a line
                    // already marked picked is still found. The PLU code is matched exactly
                    // through the join to Product.
                    using (SqlCommand cm = new SqlCommand("SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID = @OrderID AND p.[ProductPLUCode] = @ProductCode ", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                        // NVarChar is bound without a size, so the provider infers the length from
                        // the string value.
                        cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                // Only the first row is mapped. If two lines of the same order
                                // share a PLU code, the rest are ignored, and which one is first
                                // is up to the server since there is no ORDER BY.
                                if (dr.HasRows && dr.Read())
                                {
                                    // Same column-to-property mapping as the list readers, so a
                                    // single-line fetch and a list fetch give equivalent objects.
                                    objOrderDetail = new SMSOrderDetail
                                    {
                                        OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                        ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                        ProductDescription = dr["ProductDescription"].ToString(),
                                        ProductCode = dr["ProductPLUCode"].ToString(),
                                        OrderItemType = dr["OrderItemType"].ToString(),
                                        ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                        ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                        OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                        ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                        OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                        OrderItemNote = dr["OrderItemNote"].ToString(),
                                        OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                        OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                        OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                        OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                        OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString())
                                    };
                                    // Replacement codes are attached only inside the read branch,
                                    // after the object exists.
                                    if (dr["ProductReplacementCode1"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                    }
                                    if (dr["ProductReplacementCode2"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                    }
                                    // Description is set last, once the replacement codes are
                                    // present.
                                    objOrderDetail.SetDescription();
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Null when the order has no line for the code; otherwise the mapped first match.
            return objOrderDetail;
        }
        
        /// <summary>
        /// Connection-owning-caller twin of the single-line lookup by PLU code. It returns null
        /// when nothing matches and leaves the connection open.
        /// </summary>
        public static SMSOrderDetail GetPickOrderDetailByID(SqlConnection scConnection, int OrderID, string strProductCode)
        {
            SMSOrderDetail objOrderDetail = null;
            try
            {
                // Same query as the string overload, with no filter on ProductPick.
                using (SqlCommand cm = new SqlCommand("SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID = @OrderID AND p.[ProductPLUCode] = @ProductCode ", scConnection))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                    cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            // First matching row only, because of the if rather than a loop.
                            if (dr.HasRows && dr.Read())
                            {
                                objOrderDetail = new SMSOrderDetail
                                {
                                    OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                    ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                    ProductDescription = dr["ProductDescription"].ToString(),
                                    ProductCode = dr["ProductPLUCode"].ToString(),
                                    OrderItemType = dr["OrderItemType"].ToString(),
                                    ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                    ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                    OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                    ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                    OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                    OrderItemNote = dr["OrderItemNote"].ToString(),
                                    OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                    OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                    OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                    OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                    OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString())
                                };
                                if (dr["ProductReplacementCode1"] != null)
                                {
                                    objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                }
                                if (dr["ProductReplacementCode2"] != null)
                                {
                                    objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                }

                                // As elsewhere, SetDescription is the final step before the object
                                // is returned.
                                objOrderDetail.SetDescription();
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Null signals that the order has no line with this PLU code.
            return objOrderDetail;
        }


        /// <summary>
        /// Reads only the note of one order line, found by OrderID and PLU code, on a caller-owned
        /// connection. There is no try/catch, so database errors reach the caller unchanged.
        /// </summary>
        public static string GetNote(SqlConnection scConnection, int OrderID, string strProductCode)
        {
            // Null means no matching line was found, which is different from an empty note.
            string strNote = null;

            // The join to Product lets the caller identify the line by PLU code instead of
            // ProductID.
            using (SqlCommand cm = new SqlCommand("SELECT [OrderItemNote] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE od.[OrderID] = @OrderID AND p.[ProductPLUCode] = @ProductCode ", scConnection))
            {
                cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                using (SqlDataReader dr = cm.ExecuteReader())
                {
                    try
                    {
                        // Takes only the first row when the code matches more than one line of the
                        // order.
                        if (dr.HasRows && dr.Read())
                        {
                            // A NULL OrderItemNote comes back as DBNull, whose ToString is an
                            // empty string, so an existing line with no note yields "" rather than
                            // null.
                            strNote = dr["OrderItemNote"].ToString();
                        }
                    }
                    finally
                    {
                        dr.Close();
                    }
                }
            }

            // Null only when no row matched; otherwise the note text, possibly empty.
            return strNote;
        }

        /// <summary>
        /// Returns every line of an order, picked or not. It is used where the full order is needed
        /// rather than the remaining pick list.
        /// </summary>
        public static System.Collections.Generic.List<SMSOrderDetail> GetOrderDetailsByID(string strConnection, int OrderID)
        {
            System.Collections.Generic.List<SMSOrderDetail> listOrderDetails = new System.Collections.Generic.List<SMSOrderDetail>();
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();
                    // Same columns as the pick queries, but the WHERE has no ProductPick
                    // condition, so completed lines are included.
                    using (SqlCommand cm = new SqlCommand("SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID = @OrderID ", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                if (dr.HasRows)
                                {
                                    // One SMSOrderDetail per row. Row order is whatever the server
                                    // returns, since there is no ORDER BY.
                                    while (dr.Read())
                                    {
                                        SMSOrderDetail objOrderDetail = new SMSOrderDetail
                                        {
                                            OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                            ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                            ProductDescription = dr["ProductDescription"].ToString(),
                                            ProductCode = dr["ProductPLUCode"].ToString(),
                                            OrderItemType = dr["OrderItemType"].ToString(),
                                            ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                            ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                            OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                            ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                            OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                            OrderItemNote = dr["OrderItemNote"].ToString(),
                                            OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                            OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                            OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                            OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                            OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString())
                                        };
                                        if (dr["ProductReplacementCode1"] != null)
                                        {
                                            objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                        }
                                        if (dr["ProductReplacementCode2"] != null)
                                        {
                                            objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                        }
                                        // Description is built after the replacement codes, as in
                                        // every reader here.
                                        objOrderDetail.SetDescription();
                                        listOrderDetails.Add(objOrderDetail);
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return listOrderDetails;
        }
        /// <summary>
        /// Async pick-list read limited to one product location. It opens its own connection,
        /// builds the SQL with an optional location filter, and also copies two flags from a
        /// locally looked-up Product. Only unpicked lines (ProductPick = 0) are returned.
        /// </summary>
        public static async Task<System.Collections.Generic.List<SMSOrderDetail>> GetPickOrderDetailsByID(string strConnection, int OrderID, ProductLocation objProductLocation)
        {
            System.Collections.Generic.List<SMSOrderDetail> listOrderDetails = new System.Collections.Generic.List<SMSOrderDetail>();
            // The default filter narrows the lines to products stored at the given location; it is
            // removed just below for the catch-all locations.
            string strFilter = "AND p.ProductLocationID = @ProductLocationID";

            // A location of ID 0, or whose description is "ALL" or "N/A" in any letter case, means
            // no location filter. For example, a description of "all" becomes "ALL" after ToUpper
            // and clears the filter. ProductLocationDescription must not be null, or ToUpper
            // throws before the query is built.
            if(objProductLocation.ProductLocationID == 0 || objProductLocation.ProductLocationDescription.ToUpper() == "ALL" || objProductLocation.ProductLocationDescription.ToUpper() == "N/A")
            {
                // With the filter blank, lines from every location are returned.
                strFilter = "";
            }


            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // Only the fixed filter text is interpolated into the SQL; the location ID
                    // itself stays a parameter. The trailing space keeps the statement well formed
                    // whether or not the filter is present.
                    string strSql = $@"SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID = @OrderID AND ProductPick = 0 {strFilter} ";
                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                        // Bound even when the filter was removed; the statement then simply does
                        // not refer to @ProductLocationID. BigInt matches the long-sized location
                        // ID.
                        scCommand.Parameters.Add("@ProductLocationID", SqlDbType.BigInt).Value = objProductLocation.ProductLocationID;

                        // Only execution is awaited; the rows below are fetched with the
                        // synchronous Read.
                        using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                        {
                            try
                            {
                                if (dr.HasRows)
                                {
                                    // Read is synchronous here even though the reader was opened
                                    // asynchronously, so fetching rows can still block the calling
                                    // thread.
                                    while (dr.Read())
                                    {
                                        SMSOrderDetail objOrderDetail = new SMSOrderDetail
                                        {
                                            OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                            ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                            ProductDescription = dr["ProductDescription"].ToString(),
                                            ProductCode = dr["ProductPLUCode"].ToString(),
                                            OrderItemType = dr["OrderItemType"].ToString(),
                                            ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                            ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                            OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                            ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                            OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                            OrderItemNote = dr["OrderItemNote"].ToString(),
                                            OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                            OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                            OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                            OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                            OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString()),

                                        };

                                        if (dr["ProductReplacementCode1"] != null)
                                        {
                                            objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                        }
                                        if (dr["ProductReplacementCode2"] != null)
                                        {
                                            objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                        }

                                        // Enriches the server row with flags from the product
                                        // record returned by App.Database.GetProduct, looked up by
                                        // the PLU code just read.
                                        Product product = App.Database.GetProduct(objOrderDetail.ProductCode, true);
                                        if(product != null)
                                        {
                                            // When no product is found, ProductPiecesDependant and
                                            // ProductTraceable keep whatever values SMSOrderDetail
                                            // starts with.
                                            objOrderDetail.ProductPiecesDependant = product.ProductPiecesDependent;
                                            objOrderDetail.ProductTraceable = product.ProductTraceble;
                                        }

                                        // SetDescription runs after the product flags are copied,
                                        // so it sees the enriched object.
                                        objOrderDetail.SetDescription();
                                        listOrderDetails.Add(objOrderDetail);
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return listOrderDetails;
        }
        /// <summary>
        /// The most flexible single-order pick read. It runs on a caller-owned connection, takes an
        /// optional location filter, and can include lines already picked when blnShowPickedItems
        /// is true. It also reads OrderDetailPackageSize and returns rows in a defined order.
        /// </summary>
        public static async Task<System.Collections.Generic.List<SMSOrderDetail>> GetPickOrderDetailsByID(SqlConnection scConnection, int OrderID, ProductLocation objProductLocation, bool blnShowPickedItems = false)
        {
            System.Collections.Generic.List<SMSOrderDetail> listOrderDetails = new System.Collections.Generic.List<SMSOrderDetail>();
            // Starts with the location restriction, which the test below may clear.
            string strLocationFilter = "AND p.ProductLocationID = @ProductLocationID";

            // Same catch-all rule as the other location-aware readers: ID 0, "ALL" or "N/A"
            // (case-insensitive) means every location.
            if (objProductLocation.ProductLocationID == 0 || objProductLocation.ProductLocationDescription.ToUpper() == "ALL" || objProductLocation.ProductLocationDescription.ToUpper() == "N/A")
            {
                strLocationFilter = "";
            }

            // By default only unpicked lines are returned, as in the other pick readers.
            string strPickedFilter = "AND ProductPick = 0";
            // When true, the ProductPick condition is dropped, so picked and unpicked lines come
            // back together.
            if (blnShowPickedItems)
            {
                strPickedFilter = "";
            }

            try
            {
                // Both filters are fixed strings chosen above, so only known text enters the SQL.
                // ISNULL(od.OrderDetailsID, 99) sorts lines without an OrderDetailsID as if
                // numbered 99; for example IDs 1, 2, NULL and 120 come back as 1, 2, NULL, 120.
                string strSql = $@"SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2],[OrderDetailPackageSize] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID = @OrderID {strPickedFilter} {strLocationFilter} ORDER BY ISNULL(od.OrderDetailsID, 99) ASC;";
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                    // Always bound, whether or not the location filter is present in the
                    // statement.
                    scCommand.Parameters.Add("@ProductLocationID", SqlDbType.BigInt).Value = objProductLocation.ProductLocationID;

                    // Execution is awaited; row fetching below is synchronous.
                    using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    SMSOrderDetail objOrderDetail = new SMSOrderDetail
                                    {
                                        OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                        ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                        ProductDescription = dr["ProductDescription"].ToString(),
                                        ProductCode = dr["ProductPLUCode"].ToString(),
                                        OrderItemType = dr["OrderItemType"].ToString(),
                                        ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                        ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                        OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                        ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                        OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                        OrderItemNote = dr["OrderItemNote"].ToString(),
                                        OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                        OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                        OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                        OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                        OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString()),
                                        OrderDetailPackageSize = Converters.ConvertToDecimal(dr["OrderDetailPackageSize"].ToString())

                                    };

                                    // Replacement codes are added in column order, code 1 then
                                    // code 2.
                                    if (dr["ProductReplacementCode1"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                    }
                                    if (dr["ProductReplacementCode2"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                    }

                                    // Same local product lookup by PLU code as in the other
                                    // enriching readers.
                                    Product product = App.Database.GetProduct(objOrderDetail.ProductCode, true);
                                    if (product != null)
                                    {
                                        objOrderDetail.ProductPiecesDependant = product.ProductPiecesDependent;
                                        objOrderDetail.ProductTraceable = product.ProductTraceble;
                                    }

                                    objOrderDetail.SetDescription();

                                    // Lines are appended in the ORDER BY sequence from the query.
                                    listOrderDetails.Add(objOrderDetail);
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return listOrderDetails;
        }



        /// <summary>
        /// Reads the lines for one product across several orders at once. The order IDs come from
        /// poOrders.Orders and the PLU code from poOrders.ProductCode. Each line is tagged with its
        /// order's company name from poOrders.OrderLookUp. Location and picked-item filters work as
        /// in the single-order reader.
        /// </summary>
        public static async Task<System.Collections.Generic.List<SMSOrderDetail>> GetPickOrderDetails(SqlConnection scConnection, ProductOrders poOrders, ProductLocation objProductLocation, bool blnShowPickedItems = false)
        {
            System.Collections.Generic.List<SMSOrderDetail> listOrderDetails = new System.Collections.Generic.List<SMSOrderDetail>();
            // Optional location restriction, cleared below for the catch-all locations.
            string strLocationFilter = "AND p.ProductLocationID = @ProductLocationID";

            if (objProductLocation.ProductLocationID == 0 || objProductLocation.ProductLocationDescription.ToUpper() == "ALL" || objProductLocation.ProductLocationDescription.ToUpper() == "N/A")
            {
                strLocationFilter = "";
            }

            // Default is unpicked lines only; blnShowPickedItems removes this condition.
            string strPickedFilter = "AND ProductPick = 0";
            if (blnShowPickedItems)
            {
                strPickedFilter = "";
            }

            try
            {
                // The IN list is built as quoted text from the OrderIDs. For orders 5 and 8,
                // string.Join produces 5','8, which becomes IN ('5','8') and is compared with the
                // numeric OrderID column. Sorting uses ISNULL(od.OrderDetailsID, 99), as in the
                // single-order reader.
                string strSql = $@"SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2],[OrderDetailPackageSize] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID IN ('{string.Join("','", poOrders.Orders.Select(o => o.OrderID).ToList())}') AND p.[ProductPLUCode] = @ProductCode {strPickedFilter} {strLocationFilter} ORDER BY ISNULL(od.OrderDetailsID, 99) ASC;";
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    // The product filter comes from the ProductOrders object, not from a separate
                    // argument.
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = poOrders.ProductCode;
                    scCommand.Parameters.Add("@ProductLocationID", SqlDbType.BigInt).Value = objProductLocation.ProductLocationID;

                    using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    // Mapping matches the single-order reader, including
                                    // OrderDetailPackageSize.
                                    SMSOrderDetail objOrderDetail = new SMSOrderDetail
                                    {
                                        OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                        ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                        ProductDescription = dr["ProductDescription"].ToString(),
                                        ProductCode = dr["ProductPLUCode"].ToString(),
                                        OrderItemType = dr["OrderItemType"].ToString(),
                                        ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                        ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                        OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                        ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                        OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                        OrderItemNote = dr["OrderItemNote"].ToString(),
                                        OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                        OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                        OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                        OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                        OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString()),
                                        OrderDetailPackageSize = Converters.ConvertToDecimal(dr["OrderDetailPackageSize"].ToString())

                                    };

                                    if (dr["ProductReplacementCode1"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                    }
                                    if (dr["ProductReplacementCode2"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                    }

                                    // Product flags are copied from the local lookup when a
                                    // product record is found.
                                    Product product = App.Database.GetProduct(objOrderDetail.ProductCode, true);
                                    if (product != null)
                                    {
                                        objOrderDetail.ProductPiecesDependant = product.ProductPiecesDependent;
                                        objOrderDetail.ProductTraceable = product.ProductTraceble;
                                    }

                                    objOrderDetail.SetDescription();

                                    // Each line's company name is looked up by the OrderID read
                                    // from the row, so every result line is attributed to its own
                                    // order.
                                    SMSOrder smsOrder = poOrders.OrderLookUp[objOrderDetail.OrderID];
                                    if(smsOrder != null)
                                    {
                                        // CustomerName is set only when the lookup gives a
                                        // non-null order; otherwise it keeps its default.
                                        objOrderDetail.CustomerName = smsOrder.CompanyName;
                                    }

                                    // Lines from all the listed orders go into one list, in the
                                    // query's ORDER BY sequence.
                                    listOrderDetails.Add(objOrderDetail);
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return listOrderDetails;
        }

        /// <summary>
        /// Writes only weight and picked quantity for one line, found by OrderID and ProductID, on
        /// its own connection. It returns the number of rows updated.
        /// </summary>
        public static int AdjustValues(string strConnection, SMSOrderDetail objOrderDetail)
        {
            int intResult;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // Note, cartons and pick flag are left untouched; only these two columns
                    // change.
                    using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [OrderItemWeight] = @ItemWeight, [OrderItemQuantity] = @ItemQuantity WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;
                        cm.Parameters.Add("@ItemWeight", SqlDbType.Decimal).Value = objOrderDetail.OrderItemWeight;
                        cm.Parameters.Add("@ItemQuantity", SqlDbType.Decimal).Value = objOrderDetail.OrderItemQuantity;

                        // The affected-row count is 0 when no line matches the order and product
                        // pair, so callers can detect a missing line.
                        intResult = cm.ExecuteNonQuery();
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Reached only when the update ran without an exception.
            return intResult;
        }

        /// <summary>
        /// Writes the picking values of one line: weight, picked quantity, note, carton count and
        /// cartons picked. It opens its own connection and returns the affected-row count.
        /// </summary>
        public static int UpdateOrderDetail(string strConnection, SMSOrderDetail objOrderDetail)
        {
            int intResult;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // Matches on OrderID and ProductID. If an order held the same product on two
                    // rows, both would receive these values.
                    using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [OrderItemWeight] = @ItemWeight, [OrderItemQuantity] = @ItemQuantity, [OrderItemNote] = @ItemNote, [OrdersDetailCartonCount] = @OrdersDetailCartonCount, [OrdersDetailCartonPicked] = @OrdersDetailCartonPicked WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;
                        cm.Parameters.Add("@ItemWeight", SqlDbType.Decimal).Value = objOrderDetail.OrderItemWeight;
                        cm.Parameters.Add("@ItemQuantity", SqlDbType.Decimal).Value = objOrderDetail.OrderItemQuantity;
                        // The note is written whatever its value, so the object's current note
                        // replaces the stored one.
                        cm.Parameters.Add("@ItemNote", SqlDbType.NVarChar).Value = objOrderDetail.OrderItemNote;
                        cm.Parameters.Add("@OrdersDetailCartonCount", SqlDbType.Int).Value = objOrderDetail.OrdersDetailCartonCount;
                        cm.Parameters.Add("@OrdersDetailCartonPicked", SqlDbType.Int).Value = objOrderDetail.OrdersDetailCartonPicked;

                        // 0 means no row matched the order and product.
                        intResult = cm.ExecuteNonQuery();
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Same full picking update as the string overload, but on a caller-owned connection. The
        /// optional transaction lets the caller group it with other writes.
        /// </summary>
        public static int UpdateOrderDetail(SqlConnection scConnection, SMSOrderDetail objOrderDetail, SqlTransaction stTransaction = null)
        {
            int intResult;
            try
            {
                // The transaction, which may be null, is passed to the command so the update joins
                // it.
                using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [OrderItemWeight] = @ItemWeight, [OrderItemQuantity] = @ItemQuantity, [OrderItemNote] = @ItemNote, [OrdersDetailCartonCount] = @OrdersDetailCartonCount, [OrdersDetailCartonPicked] = @OrdersDetailCartonPicked WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", scConnection, stTransaction))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;
                    cm.Parameters.Add("@ItemWeight", SqlDbType.Decimal).Value = objOrderDetail.OrderItemWeight;
                    cm.Parameters.Add("@ItemQuantity", SqlDbType.Decimal).Value = objOrderDetail.OrderItemQuantity;
                    cm.Parameters.Add("@ItemNote", SqlDbType.NVarChar).Value = objOrderDetail.OrderItemNote;
                    cm.Parameters.Add("@OrdersDetailCartonCount", SqlDbType.Int).Value = objOrderDetail.OrdersDetailCartonCount;
                    cm.Parameters.Add("@OrdersDetailCartonPicked", SqlDbType.Int).Value = objOrderDetail.OrdersDetailCartonPicked;

                    intResult = cm.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Async form of the picking update on a caller-owned connection, without a transaction
        /// argument. It resolves to the number of rows changed.
        /// </summary>
        public static async Task<int> UpdateOrderDetailAsync(SqlConnection scConnection, SMSOrderDetail objOrderDetail)
        {
            try
            {
                // Same columns and key as the synchronous UpdateOrderDetail overloads; keep them
                // in step.
                string strSql = "UPDATE [OrdersDetails] SET [OrderItemWeight] = @ItemWeight, [OrderItemQuantity] = @ItemQuantity, [OrderItemNote] = @ItemNote, [OrdersDetailCartonCount] = @OrdersDetailCartonCount, [OrdersDetailCartonPicked] = @OrdersDetailCartonPicked WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;";
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                    scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;
                    scCommand.Parameters.Add("@ItemWeight", SqlDbType.Decimal).Value = objOrderDetail.OrderItemWeight;
                    scCommand.Parameters.Add("@ItemQuantity", SqlDbType.Decimal).Value = objOrderDetail.OrderItemQuantity;
                    scCommand.Parameters.Add("@ItemNote", SqlDbType.NVarChar).Value = objOrderDetail.OrderItemNote;
                    scCommand.Parameters.Add("@OrdersDetailCartonCount", SqlDbType.Int).Value = objOrderDetail.OrdersDetailCartonCount;
                    scCommand.Parameters.Add("@OrdersDetailCartonPicked", SqlDbType.Int).Value = objOrderDetail.OrdersDetailCartonPicked;

                    // The affected-row count is returned directly from inside the using block.
                    return await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Replaces the note of one line, found by OrderID and ProductID, using its own connection.
        /// It returns the affected-row count.
        /// </summary>
        public static int UpdateNote(string strConnection, SMSOrderDetail objOrderDetail)
        {
            int intResult;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // Only OrderItemNote changes; quantities and flags are left as they are.
                    using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [OrderItemNote] = @ItemNote WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;
                        cm.Parameters.Add("@ItemNote", SqlDbType.NVarChar).Value = objOrderDetail.OrderItemNote;

                        intResult = cm.ExecuteNonQuery();
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Note-only update on a caller-owned connection. It has no try/catch, so errors go
        /// straight to the caller.
        /// </summary>
        public static int UpdateNote(SqlConnection scConnection, SMSOrderDetail objOrderDetail)
        {
            int intResult;

            using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [OrderItemNote] = @ItemNote WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", scConnection))
            {
                cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;
                cm.Parameters.Add("@ItemNote", SqlDbType.NVarChar).Value = objOrderDetail.OrderItemNote;

                intResult = cm.ExecuteNonQuery();
            }

            return intResult;
        }

        /// <summary>
        /// Note update that finds the line by PLU code instead of ProductID, for callers that only
        /// have the scanned code.
        /// </summary>
        public static int UpdateNote(SqlConnection scConnection, int intOrderID, string strProductCode, string strOrderItemNote)
        {
            int intResult;

            // The UPDATE ... FROM join with Product resolves the PLU code to the line. A code not
            // found in that order updates nothing and returns 0.
            using (SqlCommand cm = new SqlCommand("UPDATE od SET [OrderItemNote] = @ItemNote FROM [OrdersDetails] od INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] WHERE od.[OrderID] = @OrderID AND p.[ProductPLUCode] = @ProductPLUCode;", scConnection))
            {
                cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                cm.Parameters.Add("@ProductPLUCode", SqlDbType.NVarChar).Value = strProductCode;
                cm.Parameters.Add("@ItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;

                intResult = cm.ExecuteNonQuery();
            }

            return intResult;
        }

        /// <summary>
        /// Marks one line as picked by setting ProductPick to 1. After this the line no longer
        /// appears in the pick-list readers that filter on ProductPick = 0.
        /// </summary>
        public static int Complete(string strConnection, int intOrderID, int intProductID, SqlTransaction stTransaction = null)
        {
            int intResult;
            using (SqlConnection cn = new SqlConnection(strConnection))
            {
                cn.Open();

                // Keyed on OrderID and ProductID; returns how many rows changed, normally 1.
                using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [ProductPick] = 1 WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", cn, stTransaction))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;

                    intResult = cm.ExecuteNonQuery();
                }
                cn.Close();
            }
            // There is no try/catch, so open or execute failures reach the caller directly.
            return intResult;
        }

        /// <summary>
        /// Reverses Complete by setting ProductPick back to 0, which makes the line reappear in the
        /// pick lists. It opens its own connection.
        /// </summary>
        public static int UnComplete(string strConnection, int intOrderID, int intProductID)
        {
            int intResult;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // Same key as Complete, so a Complete followed by UnComplete leaves the flag
                    // as it was before picking.
                    using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [ProductPick] = 0 WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;

                        intResult = cm.ExecuteNonQuery();
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// UnComplete on a caller-owned connection, without exception wrapping.
        /// </summary>
        public static int UnComplete(SqlConnection scConnection, int intOrderID, int intProductID)
        {
            int intResult;
            using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [ProductPick] = 0 WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", scConnection))
            {
                cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;

                intResult = cm.ExecuteNonQuery();
            }
            return intResult;
        }

        /// <summary>
        /// Marks a line picked and replaces its note in one statement, so the flag and note change
        /// together.
        /// </summary>
        public static int Complete(string strConnection, int intOrderID, int intProductID, string strOrderItemNote)
        {
            int intResult;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // Both columns are set by one UPDATE, so a reader never sees the flag without
                    // the new note.
                    using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [ProductPick] = 1, [OrderItemNote] = @ItemNote WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                        cm.Parameters.Add("@ItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;

                        intResult = cm.ExecuteNonQuery();
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Returns the pieces count recorded in the TRANSACTION table for a serial number and
        /// product code, using its own connection.
        /// </summary>
        public static int TransactionPieces(string strConnection, string strProductCode, long lngSerialNo)
        {
            // Defaults to 1 when no matching transaction row exists, so callers always receive a
            // usable count.
            int intTransactionPieces = 1;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // The serial number is matched against fldTransactionID, and the product code
                    // must match as well.
                    using (SqlCommand cm = new SqlCommand("SELECT [fldTransactionPieces] FROM [TRANSACTION] WHERE [fldTransactionID] = @SerialNo AND [fldProductCode] = @ProductCode;", cn))
                    {
                        cm.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;
                        cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                // The first matching row wins if there is more than one.
                                if (dr.HasRows && dr.Read())
                                {
                                    // The stored value goes through the integer converter;
                                    // whatever it returns for an empty or NULL value replaces the
                                    // default 1.
                                    intTransactionPieces = Converters.ConvertToInteger(dr["fldTransactionPieces"].ToString());
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intTransactionPieces;
        }

        /// <summary>
        /// Pieces lookup on a caller-owned connection. It falls back to 1 in the same way when no
        /// row matches.
        /// </summary>
        public static int TransactionPieces(SqlConnection scConnection, string strProductCode, long lngSerialNo)
        {
            int intTransactionPieces = 1;
            try
            {
                using (SqlCommand cm = new SqlCommand("SELECT [fldTransactionPieces] FROM [TRANSACTION] WHERE [fldTransactionID] = @SerialNo AND [fldProductCode] = @ProductCode;", scConnection))
                {
                    cm.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;
                    cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows && dr.Read())
                            {
                                intTransactionPieces = Converters.ConvertToInteger(dr["fldTransactionPieces"].ToString());
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intTransactionPieces;
        }

        /// <summary>
        /// Async pieces lookup on a caller-owned connection; returns 1 when the serial and code
        /// pair is not found.
        /// </summary>
        public static async Task<int> TransactionPiecesAsync(SqlConnection scConnection, string strProductCode, long lngSerialNo)
        {
            int intTransactionPieces = 1;
            try
            {
                // Same statement as the synchronous overloads; the $@ prefix adds nothing, since
                // there are no placeholders.
                string strSql = $@"SELECT [fldTransactionPieces] FROM [TRANSACTION] WHERE [fldTransactionID] = @SerialNo AND [fldProductCode] = @ProductCode;";
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (dr.HasRows && dr.Read())
                            {
                                intTransactionPieces = Converters.ConvertToInteger(dr["fldTransactionPieces"].ToString());
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intTransactionPieces;
        }

        /// <summary>
        /// Writes the lock state of one line from the object: flag, lock time and device name. The
        /// same method sets or clears a lock depending on OrdersDetailLock. CheckOrderLocks and
        /// ProcessLock later read these three columns back.
        /// </summary>
        public static int Lock(string strConnection, SMSOrderDetail objOrderDetail)
        {
            int intResult;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // All three lock columns are written together, so the time and device always
                    // match the flag just written.
                    using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [OrdersDetailLock] = @Lock, [OrdersDetailLockDate] = @LockDate, [OrdersDetailLockMachine] = @MachineName WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;
                        // Bit maps the boolean; false clears the lock, but the date and machine
                        // are still overwritten with the object's values.
                        cm.Parameters.Add("@Lock", SqlDbType.Bit).Value = objOrderDetail.OrdersDetailLock;
                        cm.Parameters.Add("@LockDate", SqlDbType.DateTime).Value = objOrderDetail.OrdersDetailLockDate;
                        cm.Parameters.Add("@MachineName", SqlDbType.NVarChar).Value = objOrderDetail.OrdersDetailLockMachine;

                        // 0 means no line matched the order and product.
                        intResult = cm.ExecuteNonQuery();
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Permanently removes one line, identified by OrderID and ProductID, using its own
        /// connection. It returns the number of rows deleted.
        /// </summary>
        public static int Delete(string strConnection, SMSOrderDetail objOrderDetail)
        {
            int intResult;
            using (SqlConnection cn = new SqlConnection(strConnection))
            {
                cn.Open();

                // Every row with this order and product pair is deleted, with no check on pick or
                // lock state.
                using (SqlCommand cm = new SqlCommand("DELETE FROM [OrdersDetails] WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", cn))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;

                    intResult = cm.ExecuteNonQuery();
                }
                cn.Close();
            }
            return intResult;
        }

        /// <summary>
        /// Reports which device holds the lock on a line that is already picked. It returns an
        /// empty string when the line is not picked or does not exist.
        /// </summary>
        public static string IsPickedBy(string strConnection, SMSOrderDetail objOrderDetail)
        {
            // Empty string, not null, is the "no result" value here.
            string strResult = "";

            using (SqlConnection cn = new SqlConnection(strConnection))
            {
                cn.Open();

                // The ProductPick = 1 condition means unpicked lines return no row, so their lock
                // machine is never reported. ISNULL gives "" when a picked line has no machine
                // recorded.
                using (SqlCommand cm = new SqlCommand("SELECT ISNULL(OrdersDetailLockMachine, '') AS OrdersDetailLockMachine FROM OrdersDetails WHERE (OrderID = @OrderID AND ProductID = @ProductID) AND (ProductPick = 1);", cn))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows && dr.Read())
                            {
                                // Only the first row is read.
                                strResult = dr["OrdersDetailLockMachine"].ToString();
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
                cn.Close();
            }

            return strResult;
        }

        /// <summary>
        /// Returns true when the order has no line with ProductPick = 0, that is, when every line
        /// has been marked complete.
        /// </summary>
        public static bool CheckOrderPicked(string strConnection, int intOrderID)
        {
            // Starts true, so an order with no detail lines at all also counts as picked.
            bool blnSuccess = true;

            using (SqlConnection cn = new SqlConnection(strConnection))
            {
                cn.Open();
                // Any single unpicked row is enough to answer the question, so the rows themselves
                // are never read.
                using (SqlCommand cm = new SqlCommand("SELECT OrderID FROM OrdersDetails WHERE (OrderID = @OrderID) AND (ProductPick = 0)", cn))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            // The existence of a row, not its contents, decides the result.
                            if (dr.HasRows)
                            {
                                blnSuccess = false;
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
                cn.Close();
            }

            return blnSuccess;
        }

        /// <summary>
        /// Checks quantities rather than flags. It returns false if any line's picked quantity
        /// (OrderItemQuantity) is below its ordered quantity (ItemQuantity).
        /// </summary>
        public static bool CheckOrderFullyPicked(string strConnection, int intOrderID)
        {
            bool blnSuccess = true;

            try
            {

                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // A line with ItemQuantity 10 and OrderItemQuantity 7 makes the order not
                    // fully picked. A NULL OrderItemQuantity makes the comparison unknown in SQL,
                    // so that line does not count against the order.
                    using (SqlCommand cm = new SqlCommand("SELECT OrderID FROM OrdersDetails WHERE (OrderID = @OrderID) AND (OrderItemQuantity < ItemQuantity)", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                // HasRows alone decides the result; no rows means every line
                                // reached its ordered quantity.
                                if (dr.HasRows)
                                {
                                    blnSuccess = false;
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return blnSuccess;
        }

        /// <summary>
        /// Looks for any line of the order locked by a different device and returns a message
        /// naming that device and user, or null. It opens its own connection.
        /// </summary>
        public static string CheckOrderLocks(string strConnection, int intOrderID)
        {
            using (SqlConnection cn = new SqlConnection(strConnection))
            {
                cn.Open();
                // Rows locked by this device are excluded, so a device never blocks itself. A NULL
                // lock machine makes the != test unknown, so such rows are excluded as well.
                // ISNULL on the date turns a missing date into '', which SQL Server converts to
                // 1900-01-01 because the column is datetime.
                using (SqlCommand cm = new SqlCommand("SELECT od.[OrdersDetailLock], ISNULL(od.[OrdersDetailLockDate], '') AS OrdersDetailLockDate, ISNULL(od.[OrdersDetailLockMachine], '') AS OrdersDetailLockMachine, ISNULL(od.[OrdersDetailLockBy], '') AS OrdersDetailLockBy FROM OrdersDetails od WHERE od.OrderID = @OrderID AND od.[OrdersDetailLock] = 1 AND OrdersDetailLockMachine != @MachineName;", cn))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    // The current device's name comes from AppSettings; it must match what Lock
                    // writes as the machine name for the self-exclusion to work.
                    cm.Parameters.Add("@MachineName", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            // Only the first foreign lock is examined. Even if ProcessLock decides
                            // it is stale, other locked rows are not checked.
                            if (dr.HasRows && dr.Read())
                            {
                                // Returning from inside the try still runs the finally block, so
                                // the reader is closed.
                                return ProcessLock(dr);
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
                cn.Close();
            }
            // Null means no lock by another device is still active.
            return null;
        }

        /// <summary>
        /// Order-wide lock check on a caller-owned connection. It has the same exclusion of this
        /// device and the same first-row-only rule.
        /// </summary>
        public static string CheckOrderLocks(SqlConnection scConnection, int intOrderID)
        {
            using (SqlCommand cm = new SqlCommand("SELECT od.[OrdersDetailLock],ISNULL(od.[OrdersDetailLockDate], '') AS OrdersDetailLockDate, ISNULL(od.[OrdersDetailLockMachine], '') AS OrdersDetailLockMachine, ISNULL(od.[OrdersDetailLockBy], '') AS OrdersDetailLockBy FROM OrdersDetails od WHERE od.OrderID = @OrderID AND od.[OrdersDetailLock] = 1 AND OrdersDetailLockMachine != @MachineName;", scConnection))
            {
                cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                cm.Parameters.Add("@MachineName", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;

                using (SqlDataReader dr = cm.ExecuteReader())
                {
                    try
                    {
                        if (dr.HasRows && dr.Read())
                        {
                            return ProcessLock(dr);
                        }
                    }
                    finally
                    {
                        dr.Close();
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Lock check narrowed to one line of the order, identified by ProductID, using its own
        /// connection.
        /// </summary>
        public static string CheckOrderLocks(string strConnection, int intOrderID, int intProductID)
        {
            using (SqlConnection cn = new SqlConnection(strConnection))
            {
                cn.Open();
                // Same lock conditions as the order-wide query, plus ProductID, so locks on other
                // lines of the order are ignored.
                using (SqlCommand cm = new SqlCommand("SELECT od.[OrdersDetailLock],ISNULL(od.[OrdersDetailLockDate], '') AS OrdersDetailLockDate, ISNULL(od.[OrdersDetailLockMachine], '') AS OrdersDetailLockMachine, ISNULL(od.[OrdersDetailLockBy], '') AS OrdersDetailLockBy FROM OrdersDetails od WHERE (od.OrderID = @OrderID AND od.ProductID = @ProductID) AND od.[OrdersDetailLock] = 1 AND OrdersDetailLockMachine != @MachineName;", cn))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                    cm.Parameters.Add("@MachineName", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows && dr.Read())
                            {
                                return ProcessLock(dr);
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
                cn.Close();
            }
            return null;
        }

        /// <summary>
        /// Returns true when the order has at least one line for the given ProductID, using its own
        /// connection.
        /// </summary>
        public static bool CheckProductInOrder(string strConnection, int intOrderID, int intProductID)
        {
            bool blnSuccess = false;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // Only existence matters; the selected OrderID column is never read.
                    using (SqlCommand cm = new SqlCommand("SELECT OrderID FROM OrdersDetails WHERE (OrderID = @OrderID) And (ProductID = @ProductID)", cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                // False stays the answer when no row matches.
                                if (dr.HasRows)
                                {
                                    blnSuccess = true;
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return blnSuccess;
        }

        /// <summary>
        /// Existence check on a caller-owned connection, with the same result rules.
        /// </summary>
        public static bool CheckProductInOrder(SqlConnection scConnection, int intOrderID, int intProductID)
        {
            bool blnSuccess = false;
            try
            {
                using (SqlCommand cm = new SqlCommand("SELECT OrderID FROM OrdersDetails WHERE (OrderID = @OrderID) And (ProductID = @ProductID)", scConnection))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                blnSuccess = true;
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return blnSuccess;
        }

        /// <summary>
        /// Rewrites item type, ordered quantity, weight, note and picked quantity of one line,
        /// using its own connection. A null decOrderItemQuantity is stored as SQL NULL.
        /// </summary>
        public static int Update(string strConnection, int intOrderID, int intProductID, string strOrderItemType, decimal decItemUnitPrice, decimal decItemQuantity, decimal decOrderItemWeight, decimal? decOrderItemQuantity, string strOrderItemNote)
        {
            string sqlCmd;
            int intResult = 0;

            try
            {
                // The SET list names the columns this method changes; ItemUnitPrice is not among
                // them.
                sqlCmd = "UPDATE [OrdersDetails] SET [OrderItemType] = @OrderItemType, [ItemQuantity] = @ItemQuantity, [OrderItemWeight] = @OrderItemWeight, [OrderItemNote] = @OrderItemNote, [OrderItemQuantity] = @OrderItemQuantity WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;";

                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    using (SqlCommand cm = new SqlCommand(sqlCmd, cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                        cm.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType;
                        cm.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice;
                        cm.Parameters.Add("@ItemQuantity", SqlDbType.Money).Value = decItemQuantity;
                        cm.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight;
                        cm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;

                        // A nullable decimal cannot be sent as a null parameter value, so null is
                        // mapped to DBNull.Value to store a database NULL.
                        if(decOrderItemQuantity == null)
                        {
                            cm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity;
                        }
                        // Returns the number of rows changed, 0 when no line matches the order and
                        // product.
                        intResult = cm.ExecuteNonQuery();
                    }
                    cn.Close();
                }
                return intResult;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Same line rewrite on a caller-owned connection; the SQL text is inline here instead of
        /// in a local variable.
        /// </summary>
        public static int Update(SqlConnection scConnection, int intOrderID, int intProductID, string strOrderItemType, decimal decItemUnitPrice, decimal decItemQuantity, decimal decOrderItemWeight, decimal? decOrderItemQuantity, string strOrderItemNote)
        {
            int intResult = 0;

            try
            {
                using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [OrderItemType] = @OrderItemType, [ItemQuantity] = @ItemQuantity, [OrderItemWeight] = @OrderItemWeight, [OrderItemNote] = @OrderItemNote, [OrderItemQuantity] = @OrderItemQuantity WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", scConnection))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                    cm.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType;
                    cm.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice;
                    cm.Parameters.Add("@ItemQuantity", SqlDbType.Money).Value = decItemQuantity;
                    cm.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight;
                    cm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;

                    // Null picked quantity becomes a database NULL, as in the string overload.
                    if (decOrderItemQuantity == null)
                    {
                        cm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity;
                    }
                    intResult = cm.ExecuteNonQuery();
                }
                return intResult;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Inserts a complete new line with all 21 columns, using its own connection. For each
        /// nullable argument, null is stored as a database NULL.
        /// </summary>
        public static int Insert(string strConnection, int intOrderID, int intProductID, string strOrderItemType, decimal decItemUnitPrice, decimal decItemQuantity, decimal decOrderItemWeight, bool blnProductPick, string strPriceChangeReason, bool blnOrderItemWeightBased, bool? blnInPickingList, string strOrderItemNote, decimal? decOrderItemQuantity, int? intOrderDetailsID, string strOrderItemPickInfo, string strOrderItemStatusCode, bool? blnOrderItemReady, decimal? decOrderItemCost, bool? blnOrderItemIsProduced, DateTime? dtOrdersDetailMinBBD, DateTime? dtOrdersDetailMaxBBD, string strOrdersDetailBatchNo)
        {
            string sqlCmd;
            int intResult = 0;

            try
            {
                // Column and value lists are in the same order; any change must keep the two lists
                // aligned.
                sqlCmd = "INSERT INTO [OrdersDetails] ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote], [OrderItemQuantity], [OrderDetailsID], [OrderItemPickInfo], [OrderItemStatusCode], [OrderItemReady], [OrderItemCost], [OrderItemIsProduced], [OrdersDetailMinBBD], [OrdersDetailMaxBBD], [OrdersDetailBatchNo]) VALUES (@OrderID, @ProductID, @OrderItemType, @ItemUnitPrice, @ItemQuantity, @OrderItemWeight, @ProductPick, @PriceChangeReason, @OrderItemWeightBased, @InPickingList, @OrderItemNote, @OrderItemQuantity, @OrderDetailsID, @OrderItemPickInfo, @OrderItemStatusCode, @OrderItemReady, @OrderItemCost, @OrderItemIsProduced, @OrdersDetailMinBBD, @OrdersDetailMaxBBD, @OrdersDetailBatchNo); ";

                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    using (SqlCommand cm = new SqlCommand(sqlCmd, cn))
                    {
                        cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                        cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                        cm.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType;
                        cm.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice;
                        cm.Parameters.Add("@ItemQuantity", SqlDbType.Money).Value = decItemQuantity;
                        cm.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight;
                        cm.Parameters.Add("@ProductPick", SqlDbType.Bit).Value = blnProductPick;
                        cm.Parameters.Add("@PriceChangeReason", SqlDbType.NVarChar).Value = strPriceChangeReason;
                        cm.Parameters.Add("@OrderItemWeightBased", SqlDbType.Bit).Value = blnOrderItemWeightBased;
                        cm.Parameters.Add("@InPickingList", SqlDbType.Bit).Value = blnInPickingList;
                        cm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;

                        // Each nullable argument is tested in turn and replaced with DBNull.Value
                        // when null, because a plain null parameter value is not sent as SQL NULL.
                        if (decOrderItemQuantity == null)
                        {
                            cm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity;
                        }
                        // OrderDetailsID is the value the pick readers sort on; inserting NULL
                        // here makes the line sort as if its ID were 99.
                        if (intOrderDetailsID == null)
                        {
                            cm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = intOrderDetailsID;
                        }
                        if (strOrderItemPickInfo == null)
                        {
                            cm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = strOrderItemPickInfo;
                        }
                        if (strOrderItemStatusCode == null)
                        {
                            cm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = strOrderItemStatusCode;
                        }
                        if (blnOrderItemReady == null)
                        {
                            cm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = blnOrderItemReady;
                        }
                        if (decOrderItemCost == null)
                        {
                            cm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = decOrderItemCost;
                        }
                        if (blnOrderItemIsProduced == null)
                        {
                            cm.Parameters.Add("@OrderItemIsProduced", SqlDbType.Bit).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrderItemIsProduced", SqlDbType.Bit).Value = blnOrderItemIsProduced;
                        }
                        if (dtOrdersDetailMinBBD == null)
                        {
                            cm.Parameters.Add("@OrdersDetailMinBBD", SqlDbType.DateTime).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrdersDetailMinBBD", SqlDbType.DateTime).Value = dtOrdersDetailMinBBD;
                        }
                        if (dtOrdersDetailMaxBBD == null)
                        {
                            cm.Parameters.Add("@OrdersDetailMaxBBD", SqlDbType.DateTime).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrdersDetailMaxBBD", SqlDbType.DateTime).Value = dtOrdersDetailMaxBBD;
                        }
                        if (strOrdersDetailBatchNo == null)
                        {
                            cm.Parameters.Add("@OrdersDetailBatchNo", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            cm.Parameters.Add("@OrdersDetailBatchNo", SqlDbType.NVarChar).Value = strOrdersDetailBatchNo;
                        }

                        // Returns the inserted row count, normally 1.
                        intResult = cm.ExecuteNonQuery();
                    }
                    cn.Close();
                }
                return intResult;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Full-row insert on a caller-owned connection, with the same null-to-DBNull handling as
        /// the string overload.
        /// </summary>
        public static int Insert(SqlConnection scConnection, int intOrderID, int intProductID, string strOrderItemType, decimal decItemUnitPrice, decimal decItemQuantity, decimal decOrderItemWeight, bool blnProductPick, string strPriceChangeReason, bool blnOrderItemWeightBased, bool? blnInPickingList, string strOrderItemNote, decimal? decOrderItemQuantity, int? intOrderDetailsID, string strOrderItemPickInfo, string strOrderItemStatusCode, bool? blnOrderItemReady, decimal? decOrderItemCost, bool? blnOrderItemIsProduced, DateTime? dtOrdersDetailMinBBD, DateTime? dtOrdersDetailMaxBBD, string strOrdersDetailBatchNo)
        {
            int intResult = 0;

            try
            {
                // The statement must stay identical to the other Insert overloads' column list.
                using (SqlCommand cm = new SqlCommand("INSERT INTO [OrdersDetails] ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote], [OrderItemQuantity], [OrderDetailsID], [OrderItemPickInfo], [OrderItemStatusCode], [OrderItemReady], [OrderItemCost], [OrderItemIsProduced], [OrdersDetailMinBBD], [OrdersDetailMaxBBD], [OrdersDetailBatchNo]) VALUES (@OrderID, @ProductID, @OrderItemType, @ItemUnitPrice, @ItemQuantity, @OrderItemWeight, @ProductPick, @PriceChangeReason, @OrderItemWeightBased, @InPickingList, @OrderItemNote, @OrderItemQuantity, @OrderDetailsID, @OrderItemPickInfo, @OrderItemStatusCode, @OrderItemReady, @OrderItemCost, @OrderItemIsProduced, @OrdersDetailMinBBD, @OrdersDetailMaxBBD, @OrdersDetailBatchNo); ", scConnection))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                    cm.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType;
                    cm.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice;
                    cm.Parameters.Add("@ItemQuantity", SqlDbType.Money).Value = decItemQuantity;
                    cm.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight;
                    cm.Parameters.Add("@ProductPick", SqlDbType.Bit).Value = blnProductPick;
                    cm.Parameters.Add("@PriceChangeReason", SqlDbType.NVarChar).Value = strPriceChangeReason;
                    cm.Parameters.Add("@OrderItemWeightBased", SqlDbType.Bit).Value = blnOrderItemWeightBased;
                    cm.Parameters.Add("@InPickingList", SqlDbType.Bit).Value = blnInPickingList;
                    cm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;

                    if (decOrderItemQuantity == null)
                    {
                        cm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity;
                    }
                    if (intOrderDetailsID == null)
                    {
                        cm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = intOrderDetailsID;
                    }
                    if (strOrderItemPickInfo == null)
                    {
                        cm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = strOrderItemPickInfo;
                    }
                    if (strOrderItemStatusCode == null)
                    {
                        cm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = strOrderItemStatusCode;
                    }
                    if (blnOrderItemReady == null)
                    {
                        cm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = blnOrderItemReady;
                    }
                    if (decOrderItemCost == null)
                    {
                        cm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = decOrderItemCost;
                    }
                    if (blnOrderItemIsProduced == null)
                    {
                        cm.Parameters.Add("@OrderItemIsProduced", SqlDbType.Bit).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrderItemIsProduced", SqlDbType.Bit).Value = blnOrderItemIsProduced;
                    }
                    if (dtOrdersDetailMinBBD == null)
                    {
                        cm.Parameters.Add("@OrdersDetailMinBBD", SqlDbType.DateTime).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrdersDetailMinBBD", SqlDbType.DateTime).Value = dtOrdersDetailMinBBD;
                    }
                    if (dtOrdersDetailMaxBBD == null)
                    {
                        cm.Parameters.Add("@OrdersDetailMaxBBD", SqlDbType.DateTime).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrdersDetailMaxBBD", SqlDbType.DateTime).Value = dtOrdersDetailMaxBBD;
                    }
                    if (strOrdersDetailBatchNo == null)
                    {
                        cm.Parameters.Add("@OrdersDetailBatchNo", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        cm.Parameters.Add("@OrdersDetailBatchNo", SqlDbType.NVarChar).Value = strOrdersDetailBatchNo;
                    }

                    intResult = cm.ExecuteNonQuery();
                }
                return intResult;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Async full-row insert. It takes both a caller-owned connection and a transaction so the
        /// new line can be committed or rolled back with related writes.
        /// </summary>
        public static async Task<int> InsertAsync(SqlConnection scConnection, SqlTransaction stTransaction, int intOrderID, int intProductID, string strOrderItemType, decimal decItemUnitPrice, decimal decItemQuantity, decimal decOrderItemWeight, bool blnProductPick, string strPriceChangeReason, bool blnOrderItemWeightBased, bool? blnInPickingList, string strOrderItemNote, decimal? decOrderItemQuantity, int? intOrderDetailsID, string strOrderItemPickInfo, string strOrderItemStatusCode, bool? blnOrderItemReady, decimal? decOrderItemCost, bool? blnOrderItemIsProduced, DateTime? dtOrdersDetailMinBBD, DateTime? dtOrdersDetailMaxBBD, string strOrdersDetailBatchNo)
        {
            int intResult = 0;

            string strSql = $@"INSERT INTO [OrdersDetails] ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote], [OrderItemQuantity], [OrderDetailsID], [OrderItemPickInfo], [OrderItemStatusCode], [OrderItemReady], [OrderItemCost], [OrderItemIsProduced], [OrdersDetailMinBBD], [OrdersDetailMaxBBD], [OrdersDetailBatchNo]) VALUES (@OrderID, @ProductID, @OrderItemType, @ItemUnitPrice, @ItemQuantity, @OrderItemWeight, @ProductPick, @PriceChangeReason, @OrderItemWeightBased, @InPickingList, @OrderItemNote, @OrderItemQuantity, @OrderDetailsID, @OrderItemPickInfo, @OrderItemStatusCode, @OrderItemReady, @OrderItemCost, @OrderItemIsProduced, @OrdersDetailMinBBD, @OrdersDetailMaxBBD, @OrdersDetailBatchNo); ";
            // The transaction is attached to the command; it must belong to the same connection.
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                scCommand.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType;
                scCommand.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice;
                scCommand.Parameters.Add("@ItemQuantity", SqlDbType.Money).Value = decItemQuantity;
                scCommand.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight;
                scCommand.Parameters.Add("@ProductPick", SqlDbType.Bit).Value = blnProductPick;
                scCommand.Parameters.Add("@PriceChangeReason", SqlDbType.NVarChar).Value = strPriceChangeReason;
                scCommand.Parameters.Add("@OrderItemWeightBased", SqlDbType.Bit).Value = blnOrderItemWeightBased;
                scCommand.Parameters.Add("@InPickingList", SqlDbType.Bit).Value = blnInPickingList;
                scCommand.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;

                // Nullable arguments are mapped to DBNull.Value as in the synchronous inserts.
                if (decOrderItemQuantity == null)
                {
                    scCommand.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity;
                }
                if (intOrderDetailsID == null)
                {
                    scCommand.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = intOrderDetailsID;
                }
                if (strOrderItemPickInfo == null)
                {
                    scCommand.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = strOrderItemPickInfo;
                }
                if (strOrderItemStatusCode == null)
                {
                    scCommand.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = strOrderItemStatusCode;
                }
                if (blnOrderItemReady == null)
                {
                    scCommand.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = blnOrderItemReady;
                }
                if (decOrderItemCost == null)
                {
                    scCommand.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = decOrderItemCost;
                }
                if (blnOrderItemIsProduced == null)
                {
                    scCommand.Parameters.Add("@OrderItemIsProduced", SqlDbType.Bit).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrderItemIsProduced", SqlDbType.Bit).Value = blnOrderItemIsProduced;
                }
                if (dtOrdersDetailMinBBD == null)
                {
                    scCommand.Parameters.Add("@OrdersDetailMinBBD", SqlDbType.DateTime).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrdersDetailMinBBD", SqlDbType.DateTime).Value = dtOrdersDetailMinBBD;
                }
                if (dtOrdersDetailMaxBBD == null)
                {
                    scCommand.Parameters.Add("@OrdersDetailMaxBBD", SqlDbType.DateTime).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrdersDetailMaxBBD", SqlDbType.DateTime).Value = dtOrdersDetailMaxBBD;
                }
                if (strOrdersDetailBatchNo == null)
                {
                    scCommand.Parameters.Add("@OrdersDetailBatchNo", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@OrdersDetailBatchNo", SqlDbType.NVarChar).Value = strOrdersDetailBatchNo;
                }

                // Resolves to the inserted row count once the server has run the statement.
                intResult = await scCommand.ExecuteNonQueryAsync();
            }
            return intResult;
        }

        public static async Task<int> UpdateAsync(SqlConnection scConnection, SqlTransaction stTransaction, int intOrderID, int intProductID, params SqlParameter[] aspParams)
        {
            int intResult = 0;

            // Collects one "[column] = @param" fragment per supplied parameter, in the order the
            // parameters were passed.
            System.Collections.Generic.List<string> lstSetClauses = new System.Collections.Generic.List<string>();
            foreach (SqlParameter spParam in aspParams)
            {
                // Names without a leading @ are rejected with an AlertException before any SQL is
                // built, since the column name is taken from the text after the @.
                if (!spParam.ParameterName.StartsWith("@"))
                {
                    throw new Exceptions.AlertException("Parameter name missing leading '@'. Parameter: " + spParam.ParameterName);
                }
                // TrimStart removes every leading @, then the remaining name is wrapped in
                // brackets as the column identifier.
                lstSetClauses.Add($"[{spParam.ParameterName.TrimStart('@')}] = {spParam.ParameterName}");
            }

            // The key columns come from @OrderID and @ProductID, which are added separately.
            // Callers must therefore not also pass parameters with those names.
            string strSql = $"UPDATE [OrdersDetails] SET " + string.Join(", ", lstSetClauses.ToArray()) + " WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID";
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                // The caller's parameters are added as they are, keeping their own types and
                // values.
                scCommand.Parameters.AddRange(aspParams);

                // Returns the number of rows matched by OrderID and ProductID.
                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }

        /// <summary>
        /// Inserts or updates a line by running the SQL stored in the app's
        /// "InsertOrUpdateSMSOrderDetail" resource. It maps the row that statement returns, adds
        /// local product flags, and returns the object. It returns null if the statement yields no
        /// row.
        /// </summary>
        public static async Task<SMSOrderDetail> InsertOrUpdate(SqlConnection scConnection, int intOrderID, int intProductID, decimal decItemUnitPrice, decimal decOrderItemWeight, Boolean blnOrderItemWeightBased, string strOrderItemNote, decimal decOrderItemQuantity, string strOrderItemType, SqlTransaction stTransaction = null)
        {
            SMSOrderDetail objOrderDetail = null;

            try
            {
                // The SQL text is not in code; it is read from Xamarin.Forms application
                // resources, so that resource must exist and return the columns mapped below.
                string strSql = Application.Current.Resources["InsertOrUpdateSMSOrderDetail"].ToString();
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                    // The weight-based flag is bound as @ProductWeightBase, the name the resource
                    // SQL must use.
                    scCommand.Parameters.Add("@ProductWeightBase", SqlDbType.Bit).Value = blnOrderItemWeightBased;
                    scCommand.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice;
                    scCommand.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity;
                    scCommand.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight;
                    scCommand.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;
                    scCommand.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType;

                    // The statement is run as a reader because it must end by returning the
                    // affected line.
                    using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            // Only the first returned row is mapped.
                            if (dr.HasRows && dr.Read())
                            {
                                objOrderDetail = new SMSOrderDetail
                                {
                                    OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                    ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                    ProductDescription = dr["ProductDescription"].ToString(),
                                    ProductCode = dr["ProductPLUCode"].ToString(),
                                    OrderItemType = dr["OrderItemType"].ToString(),
                                    ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                    ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                    OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                    ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                    OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                    OrderItemNote = dr["OrderItemNote"].ToString(),
                                    OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                    OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                    OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                    OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                    OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString())
                                };
                                if (dr["ProductReplacementCode1"] != null)
                                {
                                    objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                }
                                if (dr["ProductReplacementCode2"] != null)
                                {
                                    objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                }

                                // As in the enriching pick readers, pieces-dependent and traceable
                                // flags come from the local product record when it exists.
                                Product product = App.Database.GetProduct(objOrderDetail.ProductCode, true);
                                if (product != null)
                                {
                                    objOrderDetail.ProductPiecesDependant = product.ProductPiecesDependent;
                                    objOrderDetail.ProductTraceable = product.ProductTraceble;
                                }

                                objOrderDetail.SetDescription();

                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }

                // Null when the resource statement returned no row.
                return objOrderDetail;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Synchronous twin of the connection-based InsertOrUpdate, using the same resource SQL and
        /// parameters. It has no try/catch, so errors propagate directly.
        /// </summary>
        public static SMSOrderDetail InsertOrAdd(SqlConnection scConnection, int intOrderID, int intProductID, decimal decItemUnitPrice, decimal decOrderItemWeight, Boolean blnOrderItemWeightBased, string strOrderItemNote, decimal decOrderItemQuantity, string strOrderItemType, SqlTransaction stTransaction = null)
        {
            SMSOrderDetail objOrderDetail = null;

            // The resource key is the same one InsertOrUpdate uses, so both methods run identical
            // SQL.
            using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["InsertOrUpdateSMSOrderDetail"].ToString(), scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID;
                scCommand.Parameters.Add("@ProductWeightBase", SqlDbType.Bit).Value = blnOrderItemWeightBased;
                scCommand.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice;
                scCommand.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity;
                scCommand.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight;
                scCommand.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote;
                scCommand.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType;

                // Executed synchronously; the mapping below matches InsertOrUpdate field for
                // field.
                using (SqlDataReader dr = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (dr.HasRows && dr.Read())
                        {
                            objOrderDetail = new SMSOrderDetail
                            {
                                OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                ProductDescription = dr["ProductDescription"].ToString(),
                                ProductCode = dr["ProductPLUCode"].ToString(),
                                OrderItemType = dr["OrderItemType"].ToString(),
                                ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                OrderItemNote = dr["OrderItemNote"].ToString(),
                                OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString())
                            };
                            if (dr["ProductReplacementCode1"] != null)
                            {
                                objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                            }
                            if (dr["ProductReplacementCode2"] != null)
                            {
                                objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                            }

                            Product product = App.Database.GetProduct(objOrderDetail.ProductCode, true);
                            if (product != null)
                            {
                                objOrderDetail.ProductPiecesDependant = product.ProductPiecesDependent;
                                objOrderDetail.ProductTraceable = product.ProductTraceble;
                            }

                            objOrderDetail.SetDescription();
                        }
                    }
                    finally
                    {
                        dr.Close();
                    }
                }
            }

            return objOrderDetail;
        }

        /// <summary>
        /// Convenience overload that opens its own connection asynchronously and delegates to the
        /// connection-based InsertOrUpdate without a transaction.
        /// </summary>
        public static async Task<SMSOrderDetail> InsertOrUpdate(string strConnection, int intOrderID, int intProductID, decimal decItemUnitPrice, decimal decOrderItemWeight, Boolean blnOrderItemWeightBased, string strOrderItemNote, decimal decOrderItemQuantity, string strOrderItemType)
        {
            SMSOrderDetail objOrderDetail = null;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                // Opened here so the delegated method receives a ready connection.
                await scConnection.OpenAsync();
                // The optional transaction argument is omitted, so the statement runs outside any
                // caller transaction.
                objOrderDetail = await InsertOrUpdate(scConnection, intOrderID, intProductID, decItemUnitPrice, decOrderItemWeight, blnOrderItemWeightBased, strOrderItemNote, decOrderItemQuantity, strOrderItemType);
                scConnection.Close();
            }

            return objOrderDetail;
        }

        /// <summary>
        /// Builds a new, unsaved SMSOrderDetail from a product's defaults for a given PLU code. It
        /// then applies the company's exception price when one is positive. It returns null when
        /// the product code is not found and uses the global MyDeclaration connection string.
        /// </summary>
        public static SMSOrderDetail CreateOrderDetail(string strProductCode, int intCompanyID)
        {
            SMSOrderDetail objOrderDetail = null;

            try
            {
                // Uses the app-wide connection string rather than a parameter, so this always
                // reads the default database.
                using (SqlConnection cn = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    cn.Open();
                    // Reads the product's default price, weight, weight-based flag, order type and
                    // cost; no OrdersDetails row is involved.
                    using (SqlCommand cm = new SqlCommand("SELECT [ProductID],[ProductPLUCode],[ProductDescription],[ProductPrice],[ProductWeightBased],[ProductWeight],[ProductTypeOrder], [ProductCost] FROM [Product] WHERE [ProductPLUCode] = @ProductCode;", cn))
                    {
                        cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                // First product with this exact PLU code only.
                                if (dr.HasRows && dr.Read())
                                {
                                    // OrderID is not set, so the caller must assign it before the
                                    // object is saved. Price, type, weight and cost are copied
                                    // from the product defaults.
                                    objOrderDetail = new SMSOrderDetail
                                    {
                                        ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                        ProductCode = dr["ProductPLUCode"].ToString(),
                                        ProductDescription = dr["ProductDescription"].ToString(),
                                        ItemUnitPrice = Converters.ConvertToDecimal(dr["ProductPrice"].ToString()),
                                        OrderItemType = dr["ProductTypeOrder"].ToString(),
                                        OrderItemWeight = Converters.ConvertToDecimal(dr["ProductWeight"].ToString()),
                                        OrderItemWeightBased = Converters.ConvertToBoolean(dr["ProductWeightBased"].ToString()),
                                        OrderItemCost = Converters.ConvertToDecimal(dr["ProductCost"].ToString())
                                    };
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cn.Close();
                }

                // The price-exception lookup runs only when the product exists, and on a second
                // connection.
                if (objOrderDetail != null)
                {
                    using (SqlConnection cn = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                    {
                        cn.Open();
                        // TOP (1) with ascending ORDER BY picks the lowest exception price for
                        // this company and product. LIKE without wildcards behaves as an equality
                        // test unless the code itself contains % or _.
                        using (SqlCommand cm = new SqlCommand("SELECT TOP (1) ProductException.ExceptionPrice FROM ProductException INNER JOIN Product ON ProductException.ProductID = Product.ProductID WHERE (ProductException.CompanyID = @CompanyID) And (Product.ProductPLUCode Like @ProductCode) ORDER BY ProductException.ExceptionPrice", cn))
                        {

                            cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                            cm.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID;

                            using (SqlDataReader dr = cm.ExecuteReader())
                            {
                                try
                                {
                                    // When the company has no exception row, the list price from
                                    // the product stays.
                                    if (dr.HasRows && dr.Read())
                                    {
                                        // The lowest exception price for the company, converted
                                        // from its string form.
                                        decimal decExceptionPrice = Converters.ConvertToDecimal(dr["ExceptionPrice"].ToString());
                                        // Only a positive price replaces the list price. With
                                        // exception rows of 0 and 4.50, the lowest is 0, so the
                                        // list price is kept, even though 4.50 exists.
                                        if (decExceptionPrice > 0)
                                        {
                                            objOrderDetail.ItemUnitPrice = decExceptionPrice;
                                        }
                                    }
                                }
                                finally
                                {
                                    dr.Close();
                                }
                            }
                        }
                        cn.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return objOrderDetail;
        }

        /// <summary>
        /// Same product-defaults and exception-price logic as the string overload, but on a
        /// caller-owned connection.
        /// </summary>
        public static SMSOrderDetail CreateOrderDetail(SqlConnection scConnection, string strProductCode, int intCompanyID)
        {
            SMSOrderDetail objOrderDetail = null;

            try
            {
                using (SqlCommand cm = new SqlCommand("SELECT [ProductID],[ProductPLUCode],[ProductDescription],[ProductPrice],[ProductWeightBased],[ProductWeight],[ProductTypeOrder], [ProductCost] FROM [Product] WHERE [ProductPLUCode] = @ProductCode;", scConnection))
                {
                    cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows && dr.Read())
                            {
                                // Unlike the string overload, OrderItemWeight is not copied from
                                // ProductWeight here.
                                objOrderDetail = new SMSOrderDetail
                                {
                                    ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                    ProductCode = dr["ProductPLUCode"].ToString(),
                                    ProductDescription = dr["ProductDescription"].ToString(),
                                    ItemUnitPrice = Converters.ConvertToDecimal(dr["ProductPrice"].ToString()),
                                    OrderItemType = dr["ProductTypeOrder"].ToString(),
                                    OrderItemWeightBased = Converters.ConvertToBoolean(dr["ProductWeightBased"].ToString()),
                                    OrderItemCost = Converters.ConvertToDecimal(dr["ProductCost"].ToString())
                                };
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }

                // Skips the exception lookup when the product was not found, returning null.
                if (objOrderDetail != null)
                {
                    // Lowest exception price for the company, as in the string overload.
                    using (SqlCommand cm = new SqlCommand("SELECT TOP (1) ProductException.ExceptionPrice FROM ProductException INNER JOIN Product ON ProductException.ProductID = Product.ProductID WHERE (ProductException.CompanyID = @CompanyID) And (Product.ProductPLUCode Like @ProductCode) ORDER BY ProductException.ExceptionPrice", scConnection))
                    {

                        cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        cm.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID;

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                if (dr.HasRows && dr.Read())
                                {
                                    decimal decExceptionPrice = Converters.ConvertToDecimal(dr["ExceptionPrice"].ToString());
                                    if (decExceptionPrice > 0)
                                    {
                                        objOrderDetail.ItemUnitPrice = decExceptionPrice;
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return objOrderDetail;
        }



        /// <summary>
        /// Finds the most recent order from the last year whose line for the product has a note
        /// containing the serial number. It returns -1 when none matches and uses its own
        /// connection.
        /// </summary>
        public static long GetOrderIDBySerialNo(string strConnection, string strProductCode, string strSerialNo)
        {
            // -1 is the not-found value, since valid order IDs are looked up from the database.
            long lngResult = -1;
            try
            {
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    cn.Open();

                    // The date window is built from the device clock. Run on day D, it covers D
                    // minus one year at 00:00:00 through D at 23:59:59. Style 102 tells CONVERT to
                    // read the date text as year-month-day. ORDER BY OrderID DESC with TOP (1)
                    // returns the highest matching order ID.
                    using (SqlCommand cm = new SqlCommand("SELECT TOP (1) OrdersDetails.OrderID FROM OrdersDetails INNER JOIN Orders ON OrdersDetails.OrderID = Orders.OrderID INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID WHERE (Orders.OrderedDate BETWEEN CONVERT(DATETIME, '" + DateTime.Now.AddYears(-1).ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + DateTime.Now.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (Product.ProductPLUCode LIKE @ProductCode) AND (OrderItemNote Like @OrderItemNote)ORDER BY OrdersDetails.OrderID DESC", cn))
                    {
                        cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        // The serial is wrapped in % wildcards, so it matches anywhere in the
                        // note; serial 123 would also match a note containing 41234.
                        cm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = "%" + strSerialNo + "%";

                        using (SqlDataReader dr = cm.ExecuteReader())
                        {
                            try
                            {
                                // Only the top row is read, which is the highest order ID in the
                                // window.
                                if (dr.HasRows && dr.Read())
                                {
                                    lngResult = Converters.ConvertToLong(dr["OrderID"].ToString());
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngResult;
        }

        /// <summary>
        /// Serial-number lookup on a caller-owned connection, with the same one-year window and -1
        /// fallback.
        /// </summary>
        public static long GetOrderIDBySerialNo(SqlConnection scConnection, string strProductCode, string strSerialNo)
        {
            long lngResult = -1;
            try
            {
                using (SqlCommand cm = new SqlCommand("SELECT TOP (1) OrdersDetails.OrderID FROM OrdersDetails INNER JOIN Orders ON OrdersDetails.OrderID = Orders.OrderID INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID WHERE (Orders.OrderedDate BETWEEN CONVERT(DATETIME, '" + DateTime.Now.AddYears(-1).ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + DateTime.Now.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (Product.ProductPLUCode LIKE @ProductCode) AND (OrderItemNote Like @OrderItemNote)ORDER BY OrdersDetails.OrderID DESC", scConnection))
                {
                    cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    cm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = "%" + strSerialNo + "%";

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows && dr.Read())
                            {
                                lngResult = Converters.ConvertToLong(dr["OrderID"].ToString());
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngResult;
        }


        /// <summary>
        /// Adds a picked amount to a line's OrderItemQuantity, matched by order and PLU code, on a
        /// caller-owned connection. It increments rather than overwrites, so repeated calls
        /// accumulate.
        /// </summary>
        public static int UpdateQty(SqlConnection scConnection, string strOrderNo, string strProductCode, decimal decPickQty)
        {
            int intResult = 0;
            try
            {
                // The increment happens on the server in one statement: a line at 3 with @PickQty
                // 2 becomes 5. If OrderItemQuantity is NULL, adding to it keeps it NULL. Here
                // @OrderNo is compared with od.OrderID.
                using (SqlCommand cm = new SqlCommand("UPDATE od SET [OrderItemQuantity] = [OrderItemQuantity] + @PickQty FROM [OrdersDetails] od INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] WHERE od.[OrderID] = @OrderNo AND p.ProductPLUCode = @ProductCode;", scConnection))
                {
                    // The order value is sent as text and compared against OrderID, so it must
                    // hold the numeric order ID.
                    cm.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;
                    cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    cm.Parameters.Add("@PickQty", SqlDbType.Decimal).Value = decPickQty;

                    intResult = cm.ExecuteNonQuery();
                }
                return intResult;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Same increment as the connection overload, but it opens a connection from the global
        /// MyDeclaration connection string.
        /// </summary>
        public static int UpdateQty(string strOrderNo, string strProductCode, decimal decPickQty)
        {
            int intResult = 0;
            try
            {
                string strSql = "UPDATE od SET [OrderItemQuantity] = [OrderItemQuantity] + @PickQty FROM [OrdersDetails] od INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] WHERE od.[OrderID] = @OrderNo AND p.ProductPLUCode = @ProductCode;";
                // Like CreateOrderDetail, this uses the app-wide connection string.
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    scConnection.Open();
                    // The inner finally closes the connection even when the update throws, before
                    // the outer catch rethrows.
                    try
                    {
                        using (SqlCommand cm = new SqlCommand(strSql, scConnection))
                        {
                            cm.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;
                            cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                            cm.Parameters.Add("@PickQty", SqlDbType.Decimal).Value = decPickQty;

                            intResult = cm.ExecuteNonQuery();
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
                return intResult;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Async increment of a line's picked quantity that identifies the order by its OrderNo
        /// through a join to Orders. The synchronous UpdateQty overloads instead compare the value
        /// with OrderID.
        /// </summary>
        public static async Task<int> UpdateQtyAsync(string strOrderNo, string strProductCode, decimal decPickQty)
        {
            int intResult = 0;
            try
            {
                // The join to Orders lets the caller pass the order number. The parentheses group
                // the addition, and the result is the same as in the synchronous forms.
                string strSql = "UPDATE od SET od.[OrderItemQuantity] = (od.[OrderItemQuantity] + @PickQty) FROM [OrdersDetails] od INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] INNER JOIN [Orders] o ON o.[OrderID] = od.[OrderID] WHERE o.[OrderNo] = @OrderNo AND p.ProductPLUCode = @ProductCode;";

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    // Opened asynchronously on the global connection string; the command below
                    // passes null as its transaction.
                    await scConnection.OpenAsync();
                    try
                    {
                        using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, null))
                        {
                            scCommand.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;
                            scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                            scCommand.Parameters.Add("@PickQty", SqlDbType.Decimal).Value = decPickQty;
                            intResult = await scCommand.ExecuteNonQueryAsync();
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
                return intResult;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Turns one lock row into a message naming the locking device and user, or null when the
        /// lock should be ignored. Null is returned when the override setting is on or the lock is
        /// older than DefaultOrderLockSeconds.
        /// </summary>
        private static string ProcessLock(SqlDataReader dr)
        {
            // All four columns are read before the override check, so a row with a bad date can
            // still throw even when the override is on. A date that came through ISNULL as
            // 1900-01-01 converts normally.
            DateTime dtLockDate = Convert.ToDateTime(dr["OrdersDetailLockDate"]);
            bool blnLocked = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString());
            string strDevice = dr["OrdersDetailLockMachine"].ToString();
            string strUsername = dr["OrdersDetailLockBy"].ToString();

            // With the PC override setting enabled, every lock is ignored.
            if (AppSettings.Instance.TransactionPCOverideLock)
            {
                return null;
            }

            // The calling queries already require OrdersDetailLock = 1, so this is true for every
            // row they pass in.
            if (blnLocked)
            {
                // Lock age in device time. For a lock stamped 40 seconds ago, TotalSeconds is
                // about 40.
                var result = DateTime.Now - dtLockDate;
                // Only a lock younger than the configured window blocks. With a 60-second window,
                // a 40-second-old lock blocks and a 90-second-old one is treated as stale and
                // returns null. A 1900 placeholder date is always stale.
                if (result.TotalSeconds < AppSettings.Instance.DefaultOrderLockSeconds)
                {
                    // Two-line text meant for display, naming the device and user that hold the
                    // lock.
                    return $"Device: {strDevice}\nUser: {strUsername}";
                }
            }

            // Reached for an unlocked row or a stale lock.
            return null;
        }

        /// <summary>
        /// Writes the credit value of one line, found by OrderID and ProductID, on a caller-owned
        /// connection. The optional transaction lets it commit together with other writes.
        /// </summary>
        public static int UpdateCredit(SqlConnection scConnection, SMSOrderDetail objOrderDetail, SqlTransaction stTransaction = null)
        {
            int intResult;
            try
            {
                using (SqlCommand cm = new SqlCommand("UPDATE [OrdersDetails] SET [OrdersDetailCredit] = @OrdersDetailCredit WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", scConnection, stTransaction))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrderDetail.OrderID;
                    cm.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrderDetail.ProductID;
                    // Credit is stored as an integer column.
                    cm.Parameters.Add("@OrdersDetailCredit", SqlDbType.Int).Value = objOrderDetail.Credit;

                    intResult = cm.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

        /// <summary>
        /// Returns every line of an order together with its credit value, using its own connection.
        /// Picked lines are included, and errors propagate without a catch.
        /// </summary>
        public static System.Collections.Generic.List<SMSOrderDetail> GetOrderDetailsWithCredit(string strConnection, int OrderID)
        {
            System.Collections.Generic.List<SMSOrderDetail> listOrderDetails = new System.Collections.Generic.List<SMSOrderDetail>();

            using (SqlConnection cn = new SqlConnection(strConnection))
            {
                cn.Open();
                // ISNULL turns a missing credit into 0, and the column is aliased to its own name
                // so the reader can find it by OrdersDetailCredit. There is no ProductPick filter.
                using (SqlCommand cm = new SqlCommand("SELECT [OrderID],od.ProductID,p.[ProductPLUCode],p.[ProductDescription],[OrderItemType],[ItemUnitPrice],[ItemQuantity],[OrderItemWeight],[ProductPick],[OrderItemWeightBased],[OrderItemNote],[OrdersDetailLock],ISNULL([OrdersDetailLockMachine], '') AS OrdersDetailLockMachine,[OrderItemQuantity],ISNULL([OrdersDetailCartonCount], 0) AS OrdersDetailCartonCount,ISNULL([OrdersDetailCartonPicked], 0) AS OrdersDetailCartonPicked,p.[ProductReplacementCode1],p.[ProductReplacementCode2], ISNULL([OrdersDetailCredit], 0) AS [OrdersDetailCredit] FROM [OrdersDetails] od INNER JOIN [Product] p ON p.ProductID = od.ProductID WHERE OrderID = @OrderID ", cn))
                {
                    cm.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;

                    using (SqlDataReader dr = cm.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    SMSOrderDetail objOrderDetail = new SMSOrderDetail
                                    {
                                        OrderID = Converters.ConvertToInteger(dr["OrderID"].ToString()),
                                        ProductID = Converters.ConvertToInteger(dr["ProductID"].ToString()),
                                        ProductDescription = dr["ProductDescription"].ToString(),
                                        ProductCode = dr["ProductPLUCode"].ToString(),
                                        OrderItemType = dr["OrderItemType"].ToString(),
                                        ItemUnitPrice = Converters.ConvertToDecimal(dr["ItemUnitPrice"].ToString()),
                                        ItemQuantity = Converters.ConvertToDecimal(dr["ItemQuantity"].ToString()),
                                        OrderItemWeight = Converters.ConvertToDecimal(dr["OrderItemWeight"].ToString()),
                                        ProductPick = Converters.ConvertToBoolean(dr["ProductPick"].ToString()),
                                        OrderItemWeightBased = Converters.ConvertToBoolean(dr["OrderItemWeightBased"].ToString()),
                                        OrderItemNote = dr["OrderItemNote"].ToString(),
                                        OrderItemQuantity = Converters.ConvertToDecimal(dr["OrderItemQuantity"].ToString()),
                                        OrdersDetailLock = Converters.ConvertToBoolean(dr["OrdersDetailLock"].ToString()),
                                        OrdersDetailLockMachine = dr["OrdersDetailLockMachine"].ToString(),
                                        OrdersDetailCartonCount = Converters.ConvertToInteger(dr["OrdersDetailCartonCount"].ToString()),
                                        OrdersDetailCartonPicked = Converters.ConvertToInteger(dr["OrdersDetailCartonPicked"].ToString()),
                                        Credit = Converters.ConvertToInteger(dr["OrdersDetailCredit"].ToString()),
                                    };

                                    if (dr.IsDBNull(dr.GetOrdinal("OrdersDetailCredit")))
                                    {
                                        objOrderDetail.Credit = Converters.ConvertToInteger(dr["OrdersDetailCredit"].ToString());
                                    }
                                    else
                                    {
                                        objOrderDetail.Credit = Converters.ConvertToInteger(dr["OrdersDetailCredit"].ToString());
                                    }

                                    if (dr["ProductReplacementCode1"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode1"].ToString());
                                    }
                                    if (dr["ProductReplacementCode2"] != null)
                                    {
                                        objOrderDetail.ProductReplacementCodes.Add(dr["ProductReplacementCode2"].ToString());
                                    }
                                    // Built after the credit and replacement codes are set, as in
                                    // the other readers.
                                    objOrderDetail.SetDescription();

                                    listOrderDetails.Add(objOrderDetail);
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
                cn.Close();
            }

            return listOrderDetails;
        }
    }
}
