/*
 * Reads orders from the Orders table into SMSOrder models and resets their line carton counts.
 * Every order read goes through ReadOrders, which appends the caller's WHERE (and ORDER BY) text
 * to the shared SELECT_ORDER column list, runs it and maps each row. The string-connection
 * overloads open a connection, delegate and dispose it. The picking lookups get their extra
 * conditions from PickFilters, which adds each SQL fragment and its parameter to one list so the
 * two stay paired. Date ranges become half-open day ranges, from the start date's midnight up to
 * the midnight after the end date.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// The single-order reads, order lists and count resets the screens call (SMS database). The
    /// orders are read with the same columns as GetPickOrdersBetweenDates.
    /// </summary>
    public partial class DBSQLSMSOrder
    {
        #region Reading orders

        /// <summary>
        /// The LEFT JOINs keep an order that has no company or employee, with those columns read as
        /// NULL. Employee is joined twice: e on EmployeeID supplies EmployeeCode, and s on
        /// SalesRepID supplies the first and last names. The text ends with a space so a "WHERE
        /// ..." clause can be appended directly. Product and OrdersDetails are not joined here, so
        /// conditions on lines must use EXISTS subqueries, while the aliases o, c, e and s can be
        /// used in the appended text.
        /// </summary>
        const string SELECT_ORDER = "SELECT o.[OrderID], o.[OrderedDate], c.[CompanyName], o.[OrderInstructions], o.[CompanyID], o.[OrderCheckoutDate], o.[OrderInactive], o.[OrderNo], o.[OrderNote], "
            + "ISNULL(o.[OrderCartonCount], 0) AS [OrderCartonCount], ISNULL(o.[OrderHookCount], 0) AS [OrderHookCount], ISNULL(o.[OrderFreshCarton], 0) AS [OrderFreshCarton], "
            + "ISNULL(o.[OrderFrozenCarton], 0) AS [OrderFrozenCarton], ISNULL(o.[OrderPalletCount], 0) AS [OrderPalletCount], o.[OrderHalfPackaged], "
            + "s.[EmployeeFirstName], s.[EmployeeLastName], c.[CompanyCode], e.[EmployeeCode], o.[OrderSource] "
            + "FROM [Orders] o LEFT JOIN Company c ON c.CompanyID = o.CompanyID LEFT JOIN Employee e ON e.EmployeeID = o.EmployeeID LEFT JOIN Employee s ON s.EmployeeID = o.SalesRepID ";

        /// <summary>
        /// One SMSOrder per row of a SELECT_ORDER query, mapped as GetPickOrdersBetweenDates maps them.
        /// </summary>
        static List<SMSOrder> ReadOrders(SqlConnection scConnection, string strWhere, params SqlParameter[] aspParams)
        {
            // The list is filled from the reader before it is returned, so the caller gets
            // complete objects even after the connection is closed.
            List<SMSOrder> lstOrders = new List<SMSOrder>();
            using (SqlCommand scCommand = new SqlCommand(SELECT_ORDER + strWhere, scConnection))
            {
                // The caller's parameters must match the @names used in strWhere. A parameter that
                // is present but unused is harmless, while a missing one makes the command fail.
                scCommand.Parameters.AddRange(aspParams);
                using (SqlDataReader reader = scCommand.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        lstOrders.Add(new SMSOrder()
                        {
                            OrderID = Converters.ConvertToInteger(reader["OrderID"].ToString()),
                            CompanyID = Converters.ConvertToInteger(reader["CompanyID"].ToString()),
                            OrderedDate = Convert.ToDateTime(reader["OrderedDate"]),
                            CompanyName = reader["CompanyName"].ToString(),
                            Orderinstructions = reader["OrderInstructions"].ToString(),
                            OrderCheckoutDate = Convert.ToDateTime(reader["OrderCheckoutDate"]),
                            OrderInactive = Converters.ConvertToBoolean(reader["OrderInactive"].ToString()),
                            OrderNo = reader["OrderNo"].ToString(),
                            OrderNote = reader["OrderNote"].ToString(),
                            OrderCartonCount = Converters.ConvertToInteger(reader["OrderCartonCount"].ToString()),
                            OrderHookCount = Converters.ConvertToInteger(reader["OrderHookCount"].ToString()),
                            OrderFreshCount = Converters.ConvertToInteger(reader["OrderFreshCarton"].ToString()),
                            OrderFrozenCount = Converters.ConvertToInteger(reader["OrderFrozenCarton"].ToString()),
                            OrderPalletCount = Converters.ConvertToInteger(reader["OrderPalletCount"].ToString()),
                            OrderSource = reader["OrderSource"].ToString(),
                            EmployeeFirstName = reader["EmployeeFirstName"].ToString(),
                            EmployeeLastName = reader["EmployeeLastName"].ToString(),
                            EmployeeCode = Converters.ConvertToInteger(reader["EmployeeCode"].ToString()),
                            CompanyCode = reader["CompanyCode"].ToString(),
                            ShowOrderNo = AppSettings.Instance.DefaultCustomerCustomization == "Melrelin" || AppSettings.Instance.DefaultCustomerCustomization == "CyreBex"
                        });
                    }
                }
            }
            return lstOrders;
        }

        /// <summary>
        /// The connection stays open only while ReadOrders runs. By the time the using block
        /// disposes it, the list has already been built.
        /// </summary>
        static List<SMSOrder> ReadOrders(string strConnection, string strWhere, params SqlParameter[] aspParams)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return ReadOrders(scConnection, strWhere, aspParams);
            }
        }

        static SqlParameter OrderParam(string strName, SqlDbType sdtType, object objValue)
        {
            // ADO.NET treats a parameter whose Value is null as not supplied, so null is sent as
            // DBNull.Value to become SQL NULL.
            return new SqlParameter(strName, sdtType) { Value = objValue ?? DBNull.Value };
        }

        /// <summary>
        /// The order with this ID, active or not, or null.
        /// </summary>
        public static SMSOrder GetPickOrder(SqlConnection scConnection, int intOrderID)
        {
            // FirstOrDefault gives null when no row matches. Inactive orders are not excluded
            // here.
            return ReadOrders(scConnection, "WHERE o.[OrderID] = @OrderID;", OrderParam("@OrderID", SqlDbType.Int, intOrderID)).FirstOrDefault();
        }

        public static SMSOrder GetPickOrder(int intOrderID)
        {
            return ReadOrders(MyDeclaration.SQLSMSConnectionString, "WHERE o.[OrderID] = @OrderID;", OrderParam("@OrderID", SqlDbType.Int, intOrderID)).FirstOrDefault();
        }

        /// <summary>
        /// The active order with this order number (the newest when several have it), or null.
        /// </summary>
        public static SMSOrder GetPickOrder(SqlConnection scConnection, string strOrderNo)
        {
            // A null order number is sent as an empty string, so it matches active orders whose
            // OrderNo is empty rather than none. The descending sort makes FirstOrDefault take the
            // highest OrderID.
            return ReadOrders(scConnection, "WHERE o.[OrderNo] = @OrderNo AND o.[OrderInactive] = 0 ORDER BY o.[OrderID] DESC;", OrderParam("@OrderNo", SqlDbType.NVarChar, strOrderNo ?? string.Empty)).FirstOrDefault();
        }

        public static SMSOrder GetPickOrder(string strConnection, string strOrderNo)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return GetPickOrder(scConnection, strOrderNo);
            }
        }

        /// <summary>
        /// The order with this ID when it has a line for the product (PLU code), or null.
        /// </summary>
        public static SMSOrder GetPickOrder(int intOrderID, string strProductCode)
        {
            return ReadOrders(MyDeclaration.SQLSMSConnectionString,
                "WHERE o.[OrderID] = @OrderID AND EXISTS (SELECT 1 FROM OrdersDetails od INNER JOIN Product p ON p.ProductID = od.ProductID WHERE od.OrderID = o.OrderID AND p.ProductPLUCode = @ProductCode);",
                OrderParam("@OrderID", SqlDbType.Int, intOrderID), OrderParam("@ProductCode", SqlDbType.NVarChar, strProductCode ?? string.Empty)).FirstOrDefault();
        }

        /// <summary>
        /// The credit made for an order by the order adjustment screen: the newest order whose
        /// CreditInvoiceNum holds the order's ID. Null when the order has no credit yet.
        /// </summary>
        public static SMSOrder GetCreditOrder(int intOrderID)
        {
            // CreditInvoiceNum is compared as text, so the ID is sent as its decimal string, for
            // example 42 as "42".
            return ReadOrders(MyDeclaration.SQLSMSConnectionString, "WHERE o.[CreditInvoiceNum] = @OrderID ORDER BY o.[OrderID] DESC;",
                OrderParam("@OrderID", SqlDbType.NVarChar, intOrderID.ToString())).FirstOrDefault();
        }

        /// <summary>
        /// The customer's active orders checked out on the day of dtCheckoutDate.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersByCheckoutDate(SqlConnection scConnection, int intCompanyID, DateTime dtCheckoutDate)
        {
            // Any time on the day picks the whole day. For a checkout of 14:30, StartDate is that
            // day's 00:00 and EndDate is the next day's 00:00, and EndDate itself is excluded.
            return ReadOrders(scConnection, "WHERE o.[CompanyID] = @CompanyID AND o.[OrderInactive] = 0 AND o.[OrderCheckoutDate] >= @StartDate AND o.[OrderCheckoutDate] < @EndDate ORDER BY o.[OrderID];",
                OrderParam("@CompanyID", SqlDbType.Int, intCompanyID),
                OrderParam("@StartDate", SqlDbType.DateTime, dtCheckoutDate.Date),
                OrderParam("@EndDate", SqlDbType.DateTime, dtCheckoutDate.Date.AddDays(1)));
        }

        /// <summary>
        /// Active orders ordered (OrderedDate) on any day from startDate through endDate, oldest
        /// first. The order lock time is not used by the query.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersBetweenOrderDates(string strConnection, DateTime startDate, DateTime endDate, double dblDefaultOrderLockSeconds)
        {
            // Both ends are whole days: endDate.Date.AddDays(1) with "<" includes every time on
            // endDate.
            return ReadOrders(strConnection, "WHERE o.[OrderInactive] = 0 AND o.[OrderedDate] >= @StartDate AND o.[OrderedDate] < @EndDate ORDER BY o.[OrderedDate];",
                OrderParam("@StartDate", SqlDbType.DateTime, startDate.Date),
                OrderParam("@EndDate", SqlDbType.DateTime, endDate.Date.AddDays(1)));
        }

        /// <summary>
        /// As above, for the orders of one orders location only.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersBetweenOrderDates(string strConnection, DateTime startDate, DateTime endDate, double dblDefaultOrderLockSeconds, long lngLocationID)
        {
            // The location is compared on o.OrdersLocationID directly, so no OrdersLocation join
            // is needed.
            return ReadOrders(strConnection, "WHERE o.[OrderInactive] = 0 AND o.[OrderedDate] >= @StartDate AND o.[OrderedDate] < @EndDate AND o.[OrdersLocationID] = @LocationID ORDER BY o.[OrderedDate];",
                OrderParam("@StartDate", SqlDbType.DateTime, startDate.Date),
                OrderParam("@EndDate", SqlDbType.DateTime, endDate.Date.AddDays(1)),
                OrderParam("@LocationID", SqlDbType.BigInt, lngLocationID));
        }

        /// <summary>
        /// Active orders checked out on any day from startDate through endDate, of one truck run
        /// (0 for every run), by run.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersBetweenDates(string strConnection, DateTime startDate, DateTime endDate, int intRunNo, double dblDefaultOrderLockSeconds)
        {
            // "@TruckNo = 0 OR ..." switches the run filter off for 0. A nonzero run also drops
            // orders without a company, because c.CompanyTruckRunNo is then NULL.
            return ReadOrders(strConnection, "WHERE o.[OrderInactive] = 0 AND o.[OrderCheckoutDate] >= @StartDate AND o.[OrderCheckoutDate] < @EndDate AND (@TruckNo = 0 OR c.CompanyTruckRunNo = @TruckNo) ORDER BY c.CompanyTruckRunNo, o.[OrderID];",
                OrderParam("@StartDate", SqlDbType.DateTime, startDate.Date),
                OrderParam("@EndDate", SqlDbType.DateTime, endDate.Date.AddDays(1)),
                OrderParam("@TruckNo", SqlDbType.Int, intRunNo));
        }

        /// <summary>
        /// The fragment ends with a space so callers can append "AND ..." or "ORDER BY".
        /// ProductPick = 0 keeps only unpicked lines. Because LIKE is used, any % or _ inside the
        /// code also acts as a wildcard.
        /// </summary>
        const string BY_PRODUCT = "WHERE o.[OrderInactive] = 0 AND EXISTS (SELECT 1 FROM OrdersDetails od INNER JOIN Product p ON p.ProductID = od.ProductID WHERE od.OrderID = o.OrderID AND od.ProductPick = 0 AND p.ProductPLUCode LIKE @ProductCode) ";

        /// <summary>
        /// Active orders with an unpicked line of a product whose PLU code contains strProductCode,
        /// oldest first, with no date limit.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersByProductCode(string strConnection, double dblDefaultOrderLockSeconds, string strProductCode)
        {
            // The code is wrapped in % signs, so "12" matches PLU codes such as "120" or "A12".
            return ReadOrders(strConnection, BY_PRODUCT + "ORDER BY o.[OrderedDate];",
                OrderParam("@ProductCode", SqlDbType.NVarChar, "%" + strProductCode + "%"));
        }

        /// <summary>
        /// As above, for the orders of one orders location only.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersByProductCode(string strConnection, double dblDefaultOrderLockSeconds, string strProductCode, long lngLocationID)
        {
            return ReadOrders(strConnection, BY_PRODUCT + "AND o.[OrdersLocationID] = @LocationID ORDER BY o.[OrderedDate];",
                OrderParam("@ProductCode", SqlDbType.NVarChar, "%" + strProductCode + "%"),
                OrderParam("@LocationID", SqlDbType.BigInt, lngLocationID));
        }

        /// <summary>
        /// GetPalletSummary on a connection of its own.
        /// </summary>
        public static List<Dictionary<string, Object>> GetPalletSummary(string strConnection, long lngPalletNo)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // The connection is disposed when the using block ends, after the summary has been
                // returned.
                return GetPalletSummary(scConnection, lngPalletNo);
            }
        }

        #endregion Reading orders

        #region Filtered by the picking screens' choices

        /// <summary>
        /// The WHERE conditions the picking lists share (after "WHERE o.OrderInactive = 0"): the
        /// product or order location, the default site, the customer subgroup and the truck run, as
        /// GetPickOrdersBetweenDates builds them. Adds the parameters they use.
        /// </summary>
        static string PickFilters(List<SqlParameter> lstParams, ProductLocation objLocation, OrdersLocation olLocation, int intRunNo, string strSubGroup, string strSubGroupText, bool blnBoningRoomUseSubGroup)
        {
            // Each fragment starts with "AND" and ends with a space, so the result must follow an
            // existing WHERE condition. It uses the aliases c, p and ol, which the calling query
            // must provide. An empty string means no extra filter.
            string strSQL = "";
            if (blnBoningRoomUseSubGroup)
            {
                // A column name cannot be a SQL parameter, so the subgroup column suffix is put
                // into the text through SafeColumnSuffix while the value is bound as @SubGroup.
                // ISNULL makes a NULL custom text match an empty subgroup.
                strSQL += "AND (ISNULL(c.CompanyCustomText" + SafeColumnSuffix(strSubGroupText) + ", '') = @SubGroup) ";
                lstParams.Add(OrderParam("@SubGroup", SqlDbType.NVarChar, strSubGroup ?? string.Empty));
            }
            // With product locations on, the order location choice is ignored. An ID of 0 or a
            // description of "ALL" or "N/A" in any letter case means no location filter.
            if (AppSettings.Instance.UseProductLocation)
            {
                if (objLocation != null && objLocation.ProductLocationID != 0
                    && objLocation.ProductLocationDescription.ToUpper() != "ALL" && objLocation.ProductLocationDescription.ToUpper() != "N/A")
                {
                    strSQL += "AND (p.ProductLocationID = @LocationID) ";
                    lstParams.Add(OrderParam("@LocationID", SqlDbType.Int, objLocation.ProductLocationID));
                }
            }
            else if (string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite) && olLocation != null && olLocation.OrdersLocationID != 0
                && olLocation.OrdersLocationDescription.ToUpper() != "ALL" && olLocation.OrdersLocationDescription.ToUpper() != "N/A")
            {
                strSQL += "AND (ol.[OrdersLocationID] = @OrderLocationID) ";
                lstParams.Add(OrderParam("@OrderLocationID", SqlDbType.Int, olLocation.OrdersLocationID));
            }
            // This applies whatever the location mode, so with product locations on, a default
            // site adds a second, order-location condition.
            if (!string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite))
            {
                strSQL += "AND (ol.[OrdersLocationDescription] = @DefaultSite) ";
                lstParams.Add(OrderParam("@DefaultSite", SqlDbType.NVarChar, AppSettings.Instance.DefaultSite));
            }
            // Run 0 means every truck run, as in GetPickOrdersBetweenDates.
            if (intRunNo != 0)
            {
                strSQL += "AND (c.CompanyTruckRunNo = @TruckNo) ";
                lstParams.Add(OrderParam("@TruckNo", SqlDbType.Int, intRunNo));
            }
            return strSQL;
        }

        /// <summary>
        /// The inner joins give one row per order line, and the LEFT JOIN keeps orders with no
        /// location unless a filter on ol removes them. The exact text "o.OrderID" and
        /// "o.OrdersLocationID" is rewritten by GetPickOrderByOrderNo.
        /// </summary>
        const string PICK_JOINS = "INNER JOIN OrdersDetails od ON od.OrderID = o.OrderID INNER JOIN Product p ON p.ProductID = od.ProductID LEFT JOIN OrdersLocation ol ON ol.OrdersLocationID = o.OrdersLocationID ";

        /// <summary>
        /// The active order with this ID when it passes the picking filters and still has an
        /// unpicked line, or null.
        /// </summary>
        public static SMSOrder GetPickOrderByOrderNo(string strConnection, int intOrderID, ProductLocation objLocation, OrdersLocation olLocation, int intRunNo, string strSubGroup, string strSubGroupText, double dblDefaultOrderLockSeconds, bool blnBoningRoomUseSubGroup)
        {
            // @OrderID is added first, and PickFilters then appends its own parameters to the same
            // list.
            List<SqlParameter> lstParams = new List<SqlParameter> { OrderParam("@OrderID", SqlDbType.Int, intOrderID) };
            string strFilters = PickFilters(lstParams, objLocation, olLocation, intRunNo, strSubGroup, strSubGroupText, blnBoningRoomUseSubGroup);
            // The subquery joins Orders again as o2, so the joins' o references are renamed, for
            // example "od.OrderID = o.OrderID" becomes "od.OrderID = o2.OrderID". The renaming
            // leaves od. and ol. untouched because they contain no "o." substring. The filters' c
            // alias resolves to the outer query's Company join. A line qualifies only when
            // ItemQuantity is greater than OrderItemQuantity and ProductPick is 0.
            return ReadOrders(strConnection, "WHERE o.[OrderID] = @OrderID AND o.[OrderInactive] = 0 AND EXISTS (SELECT 1 FROM [Orders] o2 "
                + PICK_JOINS.Replace("o.OrderID", "o2.OrderID").Replace("o.OrdersLocationID", "o2.OrdersLocationID")
                + "WHERE o2.OrderID = o.OrderID AND od.ItemQuantity > od.OrderItemQuantity AND od.ProductPick = 0 " + strFilters + ");",
                lstParams.ToArray()).FirstOrDefault();
        }

        /// <summary>
        /// The products (PLU code and description) on the orders GetPickOrdersBetweenDates would
        /// list for the same choices, once each, by code.
        /// </summary>
        public static async Task<List<Product>> GetProductOrdersBetweenDates(SqlConnection scConnection, DateTime startDate, DateTime endDate, ProductLocation objLocation, OrdersLocation olLocation, int intRunNo, string strSubGroup, string strSubGroupText, double dblDefaultOrderLockSeconds, bool blnBoningRoomUseSubGroup, Vehicle vVehicle, bool blnFilterByVehicle, bool blnShowAllOrders = false)
        {
            List<SqlParameter> lstParams = new List<SqlParameter>
            {
                OrderParam("@StartDate", SqlDbType.DateTime, startDate.Date),
                OrderParam("@EndDate", SqlDbType.DateTime, endDate.Date.AddDays(1))
            };
            // Company is an inner join here, unlike SELECT_ORDER, so orders without a company add
            // no products. DISTINCT lists each code and description pair once.
            string strSQL = "SELECT DISTINCT p.ProductPLUCode, p.ProductDescription FROM [Orders] o INNER JOIN Company c ON c.CompanyID = o.CompanyID " + PICK_JOINS;
            // The delivery tables are joined only when the vehicle filter is on. An order can then
            // repeat across deliveries, which DISTINCT absorbs.
            if (blnFilterByVehicle)
                strSQL += "LEFT JOIN DeliveryDetails dd ON dd.OrderID = o.OrderID LEFT JOIN Delivery d ON d.DeliveryID = dd.DeliveryID ";
            // With blnShowAllOrders, inactive orders and finished or picked lines count as well. A
            // NULL OrderInactive matches neither branch.
            strSQL += blnShowAllOrders ? "WHERE (o.OrderInactive = 0 OR o.OrderInactive = 1) " : "WHERE (o.OrderInactive = 0) AND (od.ItemQuantity > od.OrderItemQuantity) AND od.ProductPick = 0 ";
            strSQL += PickFilters(lstParams, objLocation, olLocation, intRunNo, strSubGroup, strSubGroupText, blnBoningRoomUseSubGroup);
            // A vehicle whose CarPlate is "All" in any letter case means no vehicle filter. The
            // d.VehicleID condition then drops orders with no delivery despite the LEFT JOIN.
            if (blnFilterByVehicle && vVehicle != null && !vVehicle.CarPlate.Equals("All", StringComparison.OrdinalIgnoreCase))
            {
                strSQL += "AND (d.VehicleID = @VehicleID) ";
                lstParams.Add(OrderParam("@VehicleID", SqlDbType.Int, vVehicle.VehicleID));
            }
            // The same half-open day range as the other date lookups, so every time on endDate is
            // included.
            strSQL += "AND (o.OrderCheckoutDate >= @StartDate AND o.OrderCheckoutDate < @EndDate) ORDER BY p.ProductPLUCode;";

            List<Product> lstProducts = new List<Product>();
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.AddRange(lstParams.ToArray());
                // The caller must pass an open connection, because it is neither opened nor closed
                // here.
                using (SqlDataReader reader = await scCommand.ExecuteReaderAsync())
                {
                    while (await reader.ReadAsync())
                    {
                        lstProducts.Add(new Product
                        {
                            ProductCode = reader["ProductPLUCode"].ToString(),
                            ProductDescription = reader["ProductDescription"].ToString()
                        });
                    }
                }
            }
            return lstProducts;
        }

        #endregion Filtered by the picking screens' choices

        #region Counts

        /// <summary>
        /// Reads the order's carton, fresh, frozen and pallet counts (NULL as 0) into the variables
        /// given. Returns 1 when the order was found; otherwise the variables are left as they are.
        /// </summary>
        public static int GetCartonCounts(SqlConnection scConnection, int intOrderID, ref int intCartonCount, ref int intFreshCarton, ref int intFrozenCarton, ref int intPalletCount)
        {
            // ISNULL returns NULL columns as 0, so the Convert calls below always get numbers. The
            // hook count is not read.
            using (SqlCommand scCommand = new SqlCommand("SELECT ISNULL([OrderCartonCount], 0), ISNULL([OrderFreshCarton], 0), ISNULL([OrderFrozenCarton], 0), ISNULL([OrderPalletCount], 0) FROM [Orders] WHERE [OrderID] = @OrderID;", scConnection))
            {
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    // Leaving before any assignment keeps the caller's variables unchanged when
                    // the order is missing.
                    if (!sdrReader.Read())
                        return 0;
                    intCartonCount = Convert.ToInt32(sdrReader.GetValue(0));
                    intFreshCarton = Convert.ToInt32(sdrReader.GetValue(1));
                    intFrozenCarton = Convert.ToInt32(sdrReader.GetValue(2));
                    intPalletCount = Convert.ToInt32(sdrReader.GetValue(3));
                    return 1;
                }
            }
        }

        /// <summary>
        /// Sets the carton count of every line of the order to 0 (as the screen then does with its
        /// own lines). Returns the number of lines changed.
        /// </summary>
        public static int ResetOrderDetailCounts(string strConnection, int intOrderID)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // Only the line carton counts are cleared. The Orders row totals that
                // UpdateCartonCounts writes stay as they are.
                using (SqlCommand scCommand = new SqlCommand("UPDATE [OrdersDetails] SET [OrdersDetailCartonCount] = 0 WHERE [OrderID] = @OrderID;", scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                    return scCommand.ExecuteNonQuery();
                }
            }
        }

        #endregion Counts
    }
}
