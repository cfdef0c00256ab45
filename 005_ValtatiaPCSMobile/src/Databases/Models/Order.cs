/*
 * Reads order rows, each joined to its supplier's name, from a SQL database and turns them into
 * Order objects. Every query method builds a parameterised SELECT and runs it. It then builds one
 * Ordinals from the reader, so column positions are looked up once per query, and passes that to
 * the reader constructor for each row. Single-order lookups return null when nothing matches, and
 * list lookups return an empty list. Methods that take a connection string open and close their
 * own connection, while the two that take a SqlConnection use the caller's as it is.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Inherits from DBSQLGeneral the GetOrdinal lookups and the typed GetGuid, GetDateTime,
    /// GetString, GetDecimal and GetBoolean readers used by the nested Ordinals class and the row
    /// constructors.
    /// </summary>
    public class Order : DBSQLGeneral
    {
        /// <summary>
        /// Holds the column position of each mapped field, resolved by name from a DataTable or a
        /// reader. Build it once per result set and reuse it for every row, because the row
        /// constructors index by these positions rather than by column name.
        /// </summary>
        public class Ordinals
        {
            public readonly int OrderID;
            public readonly int OrderDate;
            public readonly int OrderRequiredDate;
            public readonly int OrderReceivedDate;
            public readonly int OrderNumber;
            public readonly int OrderTemperature;
            public readonly int OperatorCode;
            public readonly int OrderIsComplete;
            public readonly int SupplierCode;
            public readonly int SupplierName;
            public readonly int OrderIsLocked;
            public readonly int OrderIsHalal;
            public readonly int OrderInvoiceNumber;
            public readonly int OrderInternalNote;
            public readonly int OrderCondition;
            public readonly int OrderName;
            public readonly int OrderShipTo1;

            /// <summary>
            /// Resolves positions from a DataTable's columns, for use with the DataRow constructor.
            /// It maps the same names as the reader overload, so the two paths fill Order
            /// identically.
            /// </summary>
            public Ordinals(DataTable dtTable)
            {
                OrderID = GetOrdinal(dtTable, "OrderID");
                OrderDate = GetOrdinal(dtTable, "OrderDate");
                OrderRequiredDate = GetOrdinal(dtTable, "OrderRequiredDate");
                OrderReceivedDate = GetOrdinal(dtTable, "OrderReceivedDate");
                OrderNumber = GetOrdinal(dtTable, "OrderNumber");
                OrderTemperature = GetOrdinal(dtTable, "OrderTemperature");
                OperatorCode = GetOrdinal(dtTable, "OperatorCode");
                // The property is OrderIsComplete, but the database column it reads is named
                // OrderIsCompleted.
                OrderIsComplete = GetOrdinal(dtTable, "OrderIsCompleted");
                SupplierCode = GetOrdinal(dtTable, "SupplierCode");
                SupplierName = GetOrdinal(dtTable, "SupplierName");
                OrderIsLocked = GetOrdinal(dtTable, "OrderIsLocked");
                OrderIsHalal = GetOrdinal(dtTable, "OrderIsHalal");
                OrderInvoiceNumber = GetOrdinal(dtTable, "OrderInvoiceNumber");
                OrderInternalNote = GetOrdinal(dtTable, "OrderInternalNote");
                OrderCondition = GetOrdinal(dtTable, "OrderCondition");
                OrderShipTo1 = GetOrdinal(dtTable, "OrderShipTo1");
                // OrderName is resolved from the OrderNumber column, so after loading, OrderName
                // and OrderNumber hold the same text.
                OrderName = GetOrdinal(dtTable, "OrderNumber");
            }

            /// <summary>
            /// Resolves positions from an open reader's result set, before any row is read. Every
            /// query method in this class calls it right after ExecuteReader.
            /// </summary>
            public Ordinals(SqlDataReader sdrReader)
            {
                OrderID = GetOrdinal(sdrReader, "OrderID");
                OrderDate = GetOrdinal(sdrReader, "OrderDate");
                OrderRequiredDate = GetOrdinal(sdrReader, "OrderRequiredDate");
                OrderReceivedDate = GetOrdinal(sdrReader, "OrderReceivedDate");
                OrderNumber = GetOrdinal(sdrReader, "OrderNumber");
                OrderTemperature = GetOrdinal(sdrReader, "OrderTemperature");
                OperatorCode = GetOrdinal(sdrReader, "OperatorCode");
                // Same column-name difference as the DataTable overload: the property
                // OrderIsComplete reads the column OrderIsCompleted.
                OrderIsComplete = GetOrdinal(sdrReader, "OrderIsCompleted");
                SupplierCode = GetOrdinal(sdrReader, "SupplierCode");
                SupplierName = GetOrdinal(sdrReader, "SupplierName");
                OrderIsLocked = GetOrdinal(sdrReader, "OrderIsLocked");
                OrderIsHalal = GetOrdinal(sdrReader, "OrderIsHalal");
                OrderInvoiceNumber = GetOrdinal(sdrReader, "OrderInvoiceNumber");
                OrderInternalNote = GetOrdinal(sdrReader, "OrderInternalNote");
                OrderCondition = GetOrdinal(sdrReader, "OrderCondition");
                OrderShipTo1 = GetOrdinal(sdrReader, "OrderShipTo1");
                // As in the DataTable overload, OrderName reuses the OrderNumber column.
                OrderName = GetOrdinal(sdrReader, "OrderNumber");
            }
        }

        public Guid OrderID { get; set; }
        public DateTime OrderDate { get; set; }
        public DateTime OrderRequiredDate { get; set; }
        public DateTime OrderReceivedDate { get; set; }
        public string OrderNumber { get; set; }
        /// <summary>
        /// OrderTemperature is selected as ISNULL(..., 0) by every query here, so a missing
        /// temperature loads as 0.
        /// </summary>
        public decimal OrderTemperature { get; set; }
        /// <summary>
        /// Several queries select OperatorCode as ISNULL(..., -1), so there -1 marks no operator.
        /// GetOrder by ID, GetOrdersNoPO and GetOrdersBetweenDates select the raw column instead.
        /// </summary>
        public decimal OperatorCode { get; set; }
        public bool OrderIsComplete { get; set; }
        public string SupplierCode { get; set; }
        public string SupplierName { get; set; }
        public bool OrderIsLocked { get; set; }
        public bool OrderIsHalal { get; set; }
        public string OrderInvoiceNumber { get; set; }
        public string OrderInternalNote { get; set; }
        /// <summary>
        /// Defaults to true only for orders built with the parameterless constructor. The row
        /// constructors overwrite it with the stored value.
        /// </summary>
        public bool OrderCondition { get; set; } = true;
        public string OrderName { get; set; }
        public string OrderShipTo1 { get; set; }
        /// <summary>
        /// IsNoPO and PromptedTraceableNoSerial are not read from any column. Neither row
        /// constructor sets them, so loaded orders start with both false.
        /// </summary>
        public bool IsNoPO { get; set; }
        public bool PromptedTraceableNoSerial { get; set; }

        /// <summary>
        /// Creates an empty order for callers to fill in. Every property keeps its default except
        /// OrderCondition, which starts true.
        /// </summary>
        public Order()
        {
        }

        /// <summary>
        /// Fills every mapped property from one DataRow, using positions from an Ordinals built on
        /// that row's table. The Ordinals must come from the same column layout, or values land in
        /// the wrong properties.
        /// </summary>
        public Order(DataRow drRow, Ordinals oOrds)
        {
            OrderID = GetGuid(drRow, oOrds.OrderID);
            OrderDate = GetDateTime(drRow, oOrds.OrderDate);
            OrderRequiredDate = GetDateTime(drRow, oOrds.OrderRequiredDate);
            OrderReceivedDate = GetDateTime(drRow, oOrds.OrderReceivedDate);
            OrderNumber = GetString(drRow, oOrds.OrderNumber);
            OrderTemperature = GetDecimal(drRow, oOrds.OrderTemperature);
            OperatorCode = GetDecimal(drRow, oOrds.OperatorCode);
            OrderIsComplete = GetBoolean(drRow, oOrds.OrderIsComplete);
            SupplierCode = GetString(drRow, oOrds.SupplierCode);
            SupplierName = GetString(drRow, oOrds.SupplierName);
            OrderIsLocked = GetBoolean(drRow, oOrds.OrderIsLocked);
            OrderIsHalal = GetBoolean(drRow, oOrds.OrderIsHalal);
            OrderInvoiceNumber = GetString(drRow, oOrds.OrderInvoiceNumber);
            OrderInternalNote = GetString(drRow, oOrds.OrderInternalNote);
            // Overwrites the true default of OrderCondition with whatever the typed reader returns
            // for the row.
            OrderCondition = GetBoolean(drRow, oOrds.OrderCondition);
            OrderName = GetString(drRow, oOrds.OrderName);
            OrderShipTo1 = GetString(drRow, oOrds.OrderShipTo1);
        }

        /// <summary>
        /// Fills every mapped property from the reader's current row. Call it only after Read has
        /// returned true, with Ordinals built from the same reader.
        /// </summary>
        public Order(SqlDataReader sdrReader, Ordinals oOrds)
        {
            OrderID = GetGuid(sdrReader, oOrds.OrderID);
            OrderDate = GetDateTime(sdrReader, oOrds.OrderDate);
            OrderRequiredDate = GetDateTime(sdrReader, oOrds.OrderRequiredDate);
            OrderReceivedDate = GetDateTime(sdrReader, oOrds.OrderReceivedDate);
            OrderNumber = GetString(sdrReader, oOrds.OrderNumber);
            OrderTemperature = GetDecimal(sdrReader, oOrds.OrderTemperature);
            OperatorCode = GetDecimal(sdrReader, oOrds.OperatorCode);
            OrderIsComplete = GetBoolean(sdrReader, oOrds.OrderIsComplete);
            SupplierCode = GetString(sdrReader, oOrds.SupplierCode);
            SupplierName = GetString(sdrReader, oOrds.SupplierName);
            OrderIsLocked = GetBoolean(sdrReader, oOrds.OrderIsLocked);
            OrderIsHalal = GetBoolean(sdrReader, oOrds.OrderIsHalal);
            OrderInvoiceNumber = GetString(sdrReader, oOrds.OrderInvoiceNumber);
            OrderInternalNote = GetString(sdrReader, oOrds.OrderInternalNote);
            OrderCondition = GetBoolean(sdrReader, oOrds.OrderCondition);
            OrderName = GetString(sdrReader, oOrds.OrderName);
            OrderShipTo1 = GetString(sdrReader, oOrds.OrderShipTo1);
        }

        /// <summary>
        /// Looks up one order by its ID on a connection the caller supplies and must already have
        /// opened. This method neither opens nor closes it. Unlike the order-number lookups, it
        /// does not filter out inactive or completed orders. It returns null when no row matches.
        /// </summary>
        public static Order GetOrder(SqlConnection scConnection, Guid gOrderID)
        {
            Order oRtnOrder = null;

            // The INNER JOIN drops any order whose SupplierCode has no Supplier row, so such an
            // order returns null here even when the ID exists. OrderInternalNote is not in this
            // column list.
            const string strSelect = "SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, [OperatorCode], "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderID] = @OrderID;";

            using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
            {
                // The ID is bound as a UniqueIdentifier parameter rather than pasted into the SQL
                // text.
                scmdSelect.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = gOrderID;
                using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                {
                    try
                    {
                        // Column positions are resolved from the reader's schema before the first
                        // Read, so the Ordinals is ready for the row constructor.
                        Ordinals oOrds = new Ordinals(sdrReader);
                        // Only the first row is turned into an Order. The WHERE clause matches a
                        // single ID, so at most one order is expected.
                        if (sdrReader.HasRows && sdrReader.Read())
                        {
                            oRtnOrder = new Order(sdrReader, oOrds);
                        }
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }

            // Stays null unless a row was read.
            return oRtnOrder;
        }

        /// <summary>
        /// Finds an open order by order number. It matches only rows with OrderIsInactive = 0 and
        /// OrderIsCompleted = 0, so a completed order with that number returns null. It opens a
        /// connection from the string and closes it afterwards.
        /// </summary>
        public static Order GetOrder(string strConnection, string strOrderNo)
        {
            Order oRtnOrder = null;

            // The query has no ORDER BY. If several active, incomplete orders share the number,
            // the row returned is whichever the server yields first.
            const string strSelect = "SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderInternalNote], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 "
                                   + "AND [OrderNumber] = @OrderNo ";

            // The using block disposes the connection even if opening, querying or mapping throws.
            // The explicit Close covers only the normal path.
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
                {
                    // The order number is bound as NVarChar and compared with =, so it must match
                    // exactly within the column's collation. No wildcards apply.
                    scmdSelect.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;
                    using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                    {
                        try
                        {
                            Ordinals oOrds = new Ordinals(sdrReader);
                            if (sdrReader.HasRows && sdrReader.Read())
                            {
                                oRtnOrder = new Order(sdrReader, oOrds);
                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
                // Closes the connection only after the reader is closed.
                scConnection.Close();
            }

            return oRtnOrder;
        }

        /// <summary>
        /// Same lookup as the two-argument overload, narrowed to orders whose OrderShipTo1 equals
        /// strLocation. For example, order number N at location A is not returned when the caller
        /// passes location B.
        /// </summary>
        public static Order GetOrder(string strConnection, string strOrderNo, string strLocation)
        {
            Order oRtnOrder = null;

            // Both filters must hold together with the inactive and completed checks. A null
            // strLocation matches no rows, because = NULL is never true in SQL.
            const string strSelect = "SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderInternalNote], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 "
                                   + "AND [OrderShipTo1] = @Location AND [OrderNumber] = @OrderNo ";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
                {
                    scmdSelect.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo;
                    scmdSelect.Parameters.Add("@Location", SqlDbType.NVarChar).Value = strLocation;

                    using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                    {
                        try
                        {
                            Ordinals oOrds = new Ordinals(sdrReader);
                            // Only the first matching row is used, so duplicate
                            // number-and-location pairs return one arbitrary order.
                            if (sdrReader.HasRows && sdrReader.Read())
                            {
                                oRtnOrder = new Order(sdrReader, oOrds);
                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return oRtnOrder;
        }

        /// <summary>
        /// Lists a supplier's inactive = 0 orders whose number starts with strNoPOPrefix, using the
        /// caller's connection as it stands. Completed orders are included, because this query has
        /// no OrderIsCompleted filter. It returns an empty list when nothing matches.
        /// </summary>
        public static List<Order> GetOrdersNoPO(SqlConnection scConnection, string strSupplierCode, string strNoPOPrefix = "(NP)")
        {
            List<Order> oRtnOrderList = new List<Order>();

            // This column list omits OrderInternalNote, like the lookup by ID.
            const string strSelect = "SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, [OperatorCode], "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [Order].SupplierCode = @SupplierCode "
                                   + "AND [OrderNumber] LIKE @NoPOPrefix AND [OrderIsInactive] = 0;";

            using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
            {
                scmdSelect.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = strSupplierCode;
                // A trailing % turns the prefix into a starts-with LIKE pattern: the default
                // "(NP)" becomes "(NP)%", matching numbers like "(NP)123". Parentheses are literal
                // in LIKE, but any %, _ or [ in the prefix act as wildcards.
                scmdSelect.Parameters.Add("@NoPOPrefix", SqlDbType.NVarChar).Value = strNoPOPrefix + "%";

                using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                {
                    try
                    {
                        Ordinals oOrds = new Ordinals(sdrReader);
                        // When there are no rows, the list stays empty rather than null. Each Read
                        // advances to the next row, which the same Ordinals maps.
                        if (sdrReader.HasRows)
                            while (sdrReader.Read())
                                oRtnOrderList.Add(new Order(sdrReader, oOrds));
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }

            return oRtnOrderList;
        }

        /// <summary>
        /// Lists open orders for one ship-to location whose OrderDate falls on any calendar day
        /// from startDate to endDate inclusive, newest first. Times of day on the arguments are
        /// ignored.
        /// </summary>
        public static List<Order> GetOrdersBetweenOrderDates(string strConnection, DateTime startDate, DateTime endDate, string strLocation)
        {
            List<Order> oRtnOrderList = new List<Order>();

            // The upper bound is strict (<), paired with the day added to @EndDate, so orders late
            // on the last day are still included.
            const string strSelect = "SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderInternalNote], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 "
                                   + "AND [OrderShipTo1] = @Location "
                                   + "AND [Order].OrderDate >= @StartDate AND [Order].OrderDate < @EndDate "
                                   + "ORDER BY [Order].OrderDate DESC";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
                {
                    // .Date drops the time, so a start of day D at 14:30 becomes D 00:00 and
                    // earlier orders on D are kept.
                    scmdSelect.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = startDate.Date;
                    // Adding a day after truncation makes the end exclusive at the next midnight.
                    // An end of day D+2 at 09:00 gives < D+3 00:00, covering all of D+2. An
                    // endDate on DateTime's last day cannot take the extra day and throws.
                    scmdSelect.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = endDate.Date.AddDays(1);
                    scmdSelect.Parameters.Add("@Location", SqlDbType.NVarChar).Value = strLocation;

                    using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                    {
                        try
                        {
                            Ordinals oOrds = new Ordinals(sdrReader);
                            if (sdrReader.HasRows)
                                while (sdrReader.Read())
                                    oRtnOrderList.Add(new Order(sdrReader, oOrds));
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return oRtnOrderList;
        }

        /// <summary>
        /// Same date-range listing as the overload above, across all locations. It opens and closes
        /// its own connection.
        /// </summary>
        public static List<Order> GetOrdersBetweenOrderDates(string strConnection, DateTime startDate, DateTime endDate)
        {
            List<Order> oRtnOrderList = new List<Order>();

            // Identical to the location-filtered query except the OrderShipTo1 condition is
            // absent.
            const string strSelect = "SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderInternalNote], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 "
                                   + "AND [Order].OrderDate >= @StartDate AND [Order].OrderDate < @EndDate "
                                   + "ORDER BY [Order].OrderDate DESC";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
                {
                    // Truncated to midnight, so the range starts at the beginning of startDate's
                    // day.
                    scmdSelect.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = startDate.Date;
                    // The next midnight after endDate, paired with the strict < in the query, so
                    // the whole end day is included.
                    scmdSelect.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = endDate.Date.AddDays(1);

                    using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                    {
                        try
                        {
                            Ordinals oOrds = new Ordinals(sdrReader);
                            if (sdrReader.HasRows)
                                while (sdrReader.Read())
                                    oRtnOrderList.Add(new Order(sdrReader, oOrds));
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return oRtnOrderList;
        }

        /// <summary>
        /// Lists open orders whose OrderRequiredDate, not OrderDate, falls within the inclusive day
        /// range, latest required date first.
        /// </summary>
        public static List<Order> GetOrdersBetweenDates(string strConnection, DateTime startDate, DateTime endDate)
        {
            List<Order> oRtnOrderList = new List<Order>();

            // This query selects OperatorCode without the -1 substitute, unlike the OrderDate
            // range queries.
            const string strSelect = "SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, [OperatorCode], "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderInternalNote], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 "
                                   + "AND [Order].OrderRequiredDate >= @StartDate AND [Order].OrderRequiredDate < @EndDate "
                                   + "ORDER BY [Order].OrderRequiredDate DESC";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
                {
                    // The same whole-day bounds as the OrderDate range queries: start at midnight
                    // of startDate, end before midnight following endDate.
                    scmdSelect.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = startDate.Date;
                    scmdSelect.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = endDate.Date.AddDays(1);

                    using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                    {
                        try
                        {
                            Ordinals oOrds = new Ordinals(sdrReader);
                            if (sdrReader.HasRows)
                                while (sdrReader.Read())
                                    oRtnOrderList.Add(new Order(sdrReader, oOrds));
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return oRtnOrderList;
        }

        /// <summary>
        /// Lists open orders whose OrderNumber or OrderInternalNote contains strSearch anywhere,
        /// newest OrderDate first.
        /// </summary>
        public static List<Order> GetOrdersBySearch(string strConnection, string strSearch)
        {
            List<Order> oRtnOrderList = new List<Order>();

            // A NULL OrderInternalNote never satisfies LIKE, so such orders can match only through
            // their OrderNumber.
            const string strSelect = "SELECT [OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderInternalNote], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 "
                                   + "AND ([OrderNumber] LIKE @SearchText OR [OrderInternalNote] LIKE @SearchText) "
                                   + "ORDER BY [Order].OrderDate DESC";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
                {
                    // Wraps the text as a contains pattern: "123" becomes "%123%". An empty or
                    // null strSearch gives "%%", which matches every non-null number, so all open
                    // orders come back. Any %, _ or [ typed by the user act as wildcards.
                    scmdSelect.Parameters.Add("@SearchText", SqlDbType.NVarChar).Value = "%" + strSearch + "%";
                    using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                    {
                        try
                        {
                            Ordinals oOrds = new Ordinals(sdrReader);
                            if (sdrReader.HasRows)
                                while (sdrReader.Read())
                                    oRtnOrderList.Add(new Order(sdrReader, oOrds));
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return oRtnOrderList;
        }

        /// <summary>
        /// Lists open orders that have at least one OrderDetail line with the given ProductCode,
        /// newest OrderDate first.
        /// </summary>
        public static List<Order> GetOrdersByProductCode(string strConnection, string strProductCode)
        {
            List<Order> oRtnOrderList = new List<Order>();

            // Because of the join to OrderDetail, an order with two lines for the same product
            // yields two rows and so appears twice in the list. OrderID is qualified with [Order]
            // because both joined tables have that column.
            const string strSelect = "SELECT [Order].[OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderInternalNote], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [OrderDetail] ON [Order].OrderID = [OrderDetail].OrderID "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 "
                                   + "AND [OrderDetail].ProductCode = @ProductCode ORDER BY [OrderDate] DESC";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
                {
                    // The product code is matched exactly with =, not as a LIKE pattern.
                    scmdSelect.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                    {
                        try
                        {
                            Ordinals oOrds = new Ordinals(sdrReader);
                            if (sdrReader.HasRows)
                                while (sdrReader.Read())
                                    oRtnOrderList.Add(new Order(sdrReader, oOrds));
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return oRtnOrderList;
        }

        /// <summary>
        /// Same product-code listing, limited to orders whose OrderShipTo1 equals strLocation.
        /// </summary>
        public static List<Order> GetOrdersByProductCode(string strConnection, string strProductCode, string strLocation)
        {
            List<Order> oRtnOrderList = new List<Order>();

            // The join to OrderDetail can repeat an order once per matching detail line, as in the
            // overload without a location.
            const string strSelect = "SELECT [Order].[OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], "
                                   + "[OrderNumber], ISNULL([OrderTemperature], 0) AS OrderTemperature, ISNULL([OperatorCode], -1) AS OperatorCode, "
                                   + "[OrderIsCompleted], [SupplierCode], [Supplier].fldSupplierName as [SupplierName], "
                                   + "[OrderIsLocked], [OrderLockDatetime], ISNULL([OrderIsHalal], 0) AS OrderIsHalal, "
                                   + "[OrderInvoiceNumber], [OrderInternalNote], [OrderCondition] FROM [Order] "
                                   + "INNER JOIN [OrderDetail] ON [Order].OrderID = [OrderDetail].OrderID "
                                   + "INNER JOIN [Supplier] ON [Supplier].fldSupplierCode = [Order].SupplierCode "
                                   + "WHERE [OrderIsInactive] = 0 AND [OrderIsCompleted] = 0 "
                                   + "AND [OrderShipTo1] = @Location "
                                   + "AND [OrderDetail].ProductCode = @ProductCode ORDER BY [OrderDate] DESC";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scmdSelect = new SqlCommand(strSelect, scConnection))
                {
                    scmdSelect.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    // Both parameters must be non-null to match anything, since = NULL never holds
                    // in SQL.
                    scmdSelect.Parameters.Add("@Location", SqlDbType.NVarChar).Value = strLocation;

                    using (SqlDataReader sdrReader = scmdSelect.ExecuteReader())
                    {
                        try
                        {
                            Ordinals oOrds = new Ordinals(sdrReader);
                            if (sdrReader.HasRows)
                                while (sdrReader.Read())
                                    oRtnOrderList.Add(new Order(sdrReader, oOrds));
                        }
                        finally
                        {
                            // The reader is closed before the connection in every case, including
                            // when mapping a row throws.
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }

            return oRtnOrderList;
        }
    }
}
