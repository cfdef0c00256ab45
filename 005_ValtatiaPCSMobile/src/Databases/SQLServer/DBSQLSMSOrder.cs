/*
 * Reads pick-order headers from a SQL Server database and returns them as SMSOrder lists, filtered
 * by date range, product code, location, customer sub-group, truck run or delivery vehicle. Each
 * public method assembles one SELECT statement from fixed text plus optional filter fragments
 * chosen from its arguments and from AppSettings.Instance. It then binds the values as command
 * parameters, reads each row into an SMSOrder and returns the list. Only the sub-group column name
 * is concatenated into the SQL, after SafeColumnSuffix strips it to letters and digits, because a
 * column name cannot be passed as a parameter. Every call opens and disposes its own connection,
 * and the joined detail rows are grouped so that each order normally appears once.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLSMSOrder
    {
        /// <summary>
        /// Builds the part of a column name that follows "CompanyCustomText", keeping only letters
        /// and digits so that nothing but a column name can reach the SQL text. For example, " 2;"
        /// becomes "2" and "Sub-3" becomes "Sub3". Null and empty input are returned unchanged, and
        /// concatenating either of them adds nothing to the column name.
        /// </summary>
        private static string SafeColumnSuffix(string strText)
        {
            if (string.IsNullOrEmpty(strText))
                return strText;
            // char.IsLetterOrDigit accepts Unicode letters and digits as well as ASCII ones, so a
            // non-Latin letter also survives the filter.
            return new string(strText.Where(char.IsLetterOrDigit).ToArray());
        }

        /// <summary>
        /// Returns orders whose checkout date falls on any day from startDate to endDate inclusive.
        /// Unless blnShowAllOrders is set, it returns only active orders that still have at least
        /// one detail line with ItemQuantity above OrderItemQuantity and ProductPick 0. Results are
        /// ordered by truck run, or by delivery priority when filtering by vehicle. vVehicle must
        /// be non-null on every call, because its VehicleID is bound as a parameter even when
        /// blnFilterByVehicle is false.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersBetweenDates
            (
            string strConnection,
            DateTime startDate,
            DateTime endDate,
            ProductLocation objLocation,
            OrdersLocation olLocation,
            int intRunNo,
            string strSubGroup,
            string strSubGroupText,
            double dblDefaultOrderLockSeconds,
            bool blnBoningRoomUseSubGroup,
            Vehicle vVehicle,
            bool blnFilterByVehicle,
            bool blnShowAllOrders = false
            )
        {
            List<SMSOrder> lstOrders = new List<SMSOrder>();
            string strSubGroupSQLText = "";
            string strSQLLocation = "";
            string strSQLOrderLocation = "";
            string strSQLText;

            // ISNULL maps a NULL custom-text value to '', so an empty strSubGroup matches
            // companies whose column is NULL or blank. strSubGroupText picks the column: "2" gives
            // CompanyCustomText2.
            if (blnBoningRoomUseSubGroup)
            {
                strSubGroupSQLText = "AND (ISNULL(c.CompanyCustomText" + SafeColumnSuffix(strSubGroupText) + ", '') = @SubGroup)";
            }

            // Only one of the two location filters can come from the arguments, chosen by
            // UseProductLocation. A null location, an ID of 0 or a description of ALL or N/A in
            // any case means no location filter. The ID is tested first, so the description is
            // read only when the ID is non-zero.
            if (AppSettings.Instance.UseProductLocation)
            {
                if (objLocation != null)
                {
                    if (objLocation.ProductLocationID == 0
                    || (objLocation.ProductLocationDescription.ToUpper() == "ALL")
                    || (objLocation.ProductLocationDescription.ToUpper() == "N/A"))
                        strSQLLocation = "";
                    else
                        strSQLLocation = "AND (p.ProductLocationID = @LocationID)";
                }
            }
            else
            {
                if (olLocation != null)
                {
                    if (olLocation.OrdersLocationID == 0
                    || (olLocation.OrdersLocationDescription.ToUpper() == "ALL")
                    || (olLocation.OrdersLocationDescription.ToUpper() == "N/A"))
                        strSQLOrderLocation = "";
                    else
                        strSQLOrderLocation = "AND (ol.[OrdersLocationID] = @OrderLocationID)";
                }
            }

            // A configured DefaultSite replaces whatever order-location fragment was set above.
            // With UseProductLocation on, the product-location filter and the site filter then
            // both apply.
            if (!string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite))
            {
                strSQLOrderLocation = "AND (ol.[OrdersLocationDescription] = @DefaultSite)";
            }

            try
            {
                using (SqlConnection Con = new SqlConnection(strConnection))
                {
                    Con.Open();

                    strSQLText = "SELECT ";
                    strSQLText += "o.[OrderID],";
                    strSQLText += "[OrderedDate],";
                    strSQLText += "c.[CompanyName],";
                    strSQLText += "[OrderInstructions],";
                    strSQLText += "c.[CompanyID], ";
                    strSQLText += "[OrderCheckoutDate],";
                    strSQLText += "[OrderInactive],";
                    strSQLText += "[OrderNo],";
                    strSQLText += "[OrderNote],";
                    // ISNULL turns missing counts into 0 in SQL, so the integer conversion below
                    // receives "0" rather than an empty string.
                    strSQLText += "ISNULL([OrderCartonCount], 0) AS [OrderCartonCount],";
                    strSQLText += "ISNULL([OrderHookCount], 0) AS [OrderHookCount], ";
                    strSQLText += "ISNULL([OrderFreshCarton], 0) AS [OrderFreshCarton],";
                    strSQLText += "ISNULL([OrderFrozenCarton], 0) AS [OrderFrozenCarton],";
                    strSQLText += "ISNULL([OrderPalletCount], 0) AS [OrderPalletCount], ";
                    strSQLText += "[OrderHalfPackaged], ";
                    strSQLText += "s.[EmployeeFirstName], ";
                    strSQLText += "s.[EmployeeLastName], ";
                    strSQLText += "c.[CompanyCode], ";
                    strSQLText += "e.[EmployeeCode],";
                    strSQLText += "o.[OrderSource] ";
                    strSQLText += "FROM [Orders] o ";
                    strSQLText += "INNER JOIN Company c ON c.CompanyID = o.CompanyID ";
                    // The inner joins yield one row per order detail line, and orders with no
                    // detail lines are never returned. The GROUP BY further down folds these rows
                    // back to one per order.
                    strSQLText += "INNER JOIN OrdersDetails od ON od.OrderID = o.OrderID ";
                    strSQLText += "INNER JOIN Product p ON p.ProductID = od.ProductID ";
                    // LEFT JOINs keep orders that have no location, entering employee or sales
                    // rep. Employee is joined twice: e through o.EmployeeID supplies EmployeeCode,
                    // and s through o.SalesRepID supplies the first and last names.
                    strSQLText += "LEFT JOIN OrdersLocation ol ON ol.OrdersLocationID = o.OrdersLocationID ";
                    strSQLText += "LEFT JOIN Employee e ON e.EmployeeID = o.EmployeeID ";
                    strSQLText += "LEFT JOIN Employee s ON s.EmployeeID = o.SalesRepID ";
                    // The delivery tables are joined only for vehicle filtering. LEFT JOIN keeps
                    // orders that are on no delivery, with a NULL VehicleID.
                    if (blnFilterByVehicle)
                    {
                        strSQLText += "LEFT JOIN DeliveryDetails dd ON dd.OrderID = o.OrderID LEFT JOIN ";
                        strSQLText += "Delivery d ON d.DeliveryID = dd.DeliveryID ";
                    }
                    // Rows whose OrderInactive is neither 0 nor 1, such as NULL, are still
                    // excluded here. Every optional fragment starts with AND, so it can follow the
                    // WHERE condition directly, and an empty fragment leaves only spaces.
                    if (blnShowAllOrders)
                    {
                        strSQLText += "WHERE (o.OrderInactive = 0 OR o.OrderInactive = 1) ";
                        strSQLText += strSQLLocation + " " + strSubGroupSQLText + " " + strSQLOrderLocation + " ";
                    }
                    else
                    {
                        strSQLText += "WHERE (o.OrderInactive = 0) ";
                        // These conditions apply per detail line, so an order is kept if any one
                        // of its lines is still short of its ordered quantity and unpicked.
                        strSQLText += "AND (od.ItemQuantity > od.OrderItemQuantity) ";
                        strSQLText += "AND od.ProductPick = 0 ";
                        strSQLText += strSQLLocation + " " + strSubGroupSQLText + " " + strSQLOrderLocation + " ";
                    }
                    // The range is half-open, from midnight of startDate to midnight after endDate
                    // (see the @StartDate and @EndDate bindings). A startDate on day 3 at 10:15
                    // and an endDate on day 5 at 08:00 select day 3 00:00 ≤ checkout < day 6
                    // 00:00, so all of day 5 is included.
                    strSQLText += "AND (o.OrderCheckoutDate >= @StartDate AND o.OrderCheckoutDate < @EndDate) ";
                    // Every selected column is grouped, along with CompanyTruckRunNo and
                    // CompanyDeliveryPriority so that HAVING and ORDER BY can use them. A column
                    // added to the SELECT list must also be added here, or SQL Server rejects the
                    // query.
                    strSQLText += "GROUP BY o.OrderID, c.CompanyName, c.CompanyTruckRunNo, c.CompanyDeliveryPriority, ";
                    strSQLText += "o.OrderInstructions, o.OrderHalfPackaged, o.OrderCheckoutDate, o.OrderedDate, ";
                    strSQLText += "c.CompanyID, o.OrderInactive, o.OrderNo, o.OrderNote, o.OrderCartonCount, ";
                    strSQLText += "o.OrderHookCount, o.OrderFrozenCarton, o.OrderFreshCarton, o.OrderPalletCount, ";
                    strSQLText += "s.[EmployeeFirstName], s.[EmployeeLastName], c.[CompanyCode], e.[EmployeeCode], o.[OrderSource] ";

                    // The vehicle and priority columns are added to the grouping, so an order
                    // linked to several deliveries comes back once per distinct vehicle and
                    // priority pair. A CarPlate of "All", in any case, keeps every vehicle,
                    // including orders with no delivery.
                    if (blnFilterByVehicle)
                    {
                        strSQLText += ", d.VehicleID, dd.DeliveryPriority, c.CompanyDeliveryPriority ";
                        if (!vVehicle.CarPlate.Equals("All", StringComparison.OrdinalIgnoreCase))
                        {
                            // The condition goes in HAVING because it follows GROUP BY. It can
                            // test VehicleID because that column was just added to the grouping.
                            strSQLText += "HAVING (d.VehicleID = @VehicleID) ";
                        }
                        // Sorts by delivery priority ascending, then by company priority with the
                        // highest first, then by truck run.
                        strSQLText += "ORDER BY dd.DeliveryPriority, c.CompanyDeliveryPriority DESC, c.CompanyTruckRunNo;";
                    }
                    else
                    {
                        // A run number of 0 means all runs. The run filter is skipped whenever the
                        // vehicle filter is in use.
                        if (intRunNo != 0)
                        {
                            strSQLText += "HAVING (c.CompanyTruckRunNo = @TruckNo) ";
                        }
                        strSQLText += "ORDER BY c.CompanyTruckRunNo;";
                    }

                    // The fixed parameters are bound whether or not their fragment is in the SQL
                    // text, and SQL Server accepts unused parameters. @SubGroup and @DefaultSite
                    // are added only together with the fragments that name them.
                    using (SqlCommand cmd = new SqlCommand(strSQLText, Con, null))
                    {
                        cmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = startDate.Date;
                        cmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = endDate.Date.AddDays(1);
                        // When the location is null its fragment is absent, so the fallback 0 only
                        // keeps the parameter bound and is never compared.
                        cmd.Parameters.Add("@LocationID", SqlDbType.Int).Value = objLocation?.ProductLocationID ?? 0;
                        cmd.Parameters.Add("@OrderLocationID", SqlDbType.Int).Value = olLocation?.OrdersLocationID ?? 0;
                        cmd.Parameters.Add("@TruckNo", SqlDbType.Int).Value = intRunNo;
                        cmd.Parameters.Add("@VehicleID", SqlDbType.Int).Value = vVehicle.VehicleID;
                        
                        if (blnBoningRoomUseSubGroup)
                        {
                            cmd.Parameters.Add("@SubGroup", SqlDbType.NVarChar).Value = strSubGroup;
                        }

                        if (!string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite))
                        {
                            cmd.Parameters.Add("@DefaultSite", SqlDbType.NVarChar).Value = AppSettings.Instance.DefaultSite;
                        }

                        // The finally block closes the reader even when mapping a row throws,
                        // before the using block disposes it.
                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            try
                            {
                                // With no rows the loop never runs and the caller gets an empty
                                // list, never null.
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        // Integer and boolean columns pass through ToString, so an
                                        // SQL NULL reaches the Converters helpers as an empty
                                        // string. The two dates are cast directly, and
                                        // Convert.ToDateTime throws InvalidCastException on
                                        // DBNull, so OrderedDate must be non-null. The
                                        // OrderFreshCarton and OrderFrozenCarton columns fill
                                        // OrderFreshCount and OrderFrozenCount.
                                        SMSOrder mOrder = new SMSOrder()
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
                                            OrderSource = reader["OrderSource"].ToString()
                                        };

                                        // The reader indexer returns DBNull.Value, not null, for
                                        // an SQL NULL, so these conditions hold on every row. An
                                        // order with no sales rep or employee gets an empty
                                        // string.
                                        if (reader["EmployeeFirstName"] != null)
                                        {
                                            mOrder.EmployeeFirstName = reader["EmployeeFirstName"].ToString();
                                        }

                                        if (reader["EmployeeLastName"] != null)
                                        {
                                            mOrder.EmployeeLastName = reader["EmployeeLastName"].ToString();
                                        }

                                        // EmployeeCode comes from the entering employee (alias e),
                                        // while the names above come from the sales rep (alias s).
                                        if (reader["EmployeeCode"] != null)
                                        {
                                            mOrder.EmployeeCode = Converters.ConvertToInteger(reader["EmployeeCode"].ToString());
                                        }

                                        if (reader["CompanyCode"] != null)
                                        {
                                            mOrder.CompanyCode = reader["CompanyCode"].ToString();
                                        }

                                        // The flag depends only on the configured customization,
                                        // so every order in one result gets the same value. Only
                                        // the two customization names listed here turn it on.
                                        if (AppSettings.Instance.DefaultCustomerCustomization == "Melrelin"
                                        || AppSettings.Instance.DefaultCustomerCustomization == "CyreBex")
                                        {
                                            mOrder.ShowOrderNo = true;
                                        }
                                        else
                                        {
                                            mOrder.ShowOrderNo = false;
                                        }

                                        lstOrders.Add(mOrder);
                                    }
                                }
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }
                    Con.Close();
                }
            }
            catch (Exception ex)
            {
                // Any failure while opening, querying or mapping reaches the caller. By then the
                // using blocks have disposed the reader, the command and the connection.
                throw ex;
            }

            return lstOrders;
        }

        /// <summary>
        /// Like GetPickOrdersBetweenDates, but it keeps only orders containing a product whose PLU
        /// code contains strProductCode, and it sorts by company name. The active-only branch
        /// filters on OrderInactive alone, without the quantity and pick conditions. OrderSource is
        /// neither selected nor mapped, so it stays unset on the returned orders. vVehicle must be
        /// non-null for the same reason as in the overload above.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersByProductCode
            (
            string strConnection,
            DateTime startDate,
            DateTime endDate,
            ProductLocation objLocation,
            OrdersLocation olLocation,
            int intRunNo,
            string strSubGroup,
            string strSubGroupText,
            double dblDefaultOrderLockSeconds,
            bool blnBoningRoomUseSubGroup,
            string strProductCode,
            Vehicle vVehicle,
            bool blnFilterByVehicle,
            bool blnShowAllOrders = false
            )
        {
            List<SMSOrder> lstOrders = new List<SMSOrder>();
            string strSubGroupSQLText = "";
            string strSQLLocation = "";
            string strSQLOrderLocation = "";
            string strSQLText;

            if (blnBoningRoomUseSubGroup)
            {
                strSubGroupSQLText = "AND (ISNULL(c.CompanyCustomText" + SafeColumnSuffix(strSubGroupText) + ", '') = @SubGroup)";
            }

            if (AppSettings.Instance.UseProductLocation)
            {
                if (objLocation != null)
                {
                    if (objLocation.ProductLocationID == 0
                    || (objLocation.ProductLocationDescription.ToUpper() == "ALL")
                    || (objLocation.ProductLocationDescription.ToUpper() == "N/A"))
                        strSQLLocation = "";
                    else
                        strSQLLocation = "AND (p.ProductLocationID = @LocationID)";
                }
            }
            else
            {
                if (olLocation != null)
                {
                    if (olLocation.OrdersLocationID == 0
                    || (olLocation.OrdersLocationDescription.ToUpper() == "ALL")
                    || (olLocation.OrdersLocationDescription.ToUpper() == "N/A"))
                        strSQLOrderLocation = "";
                    else
                        strSQLOrderLocation = "AND (ol.[OrdersLocationID] = @OrderLocationID)";
                }
            }

            if (!string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite))
            {
                strSQLOrderLocation = "AND (ol.[OrdersLocationDescription] = @DefaultSite)";
            }

            try
            {
                using (SqlConnection Con = new SqlConnection(strConnection))
                {
                    Con.Open();

                    strSQLText = "SELECT ";
                    strSQLText += "o.[OrderID],";
                    strSQLText += "[OrderedDate],";
                    strSQLText += "c.[CompanyName],";
                    strSQLText += "[OrderInstructions],";
                    strSQLText += "c.[CompanyID], ";
                    strSQLText += "[OrderCheckoutDate],";
                    strSQLText += "[OrderInactive],";
                    strSQLText += "[OrderNo],";
                    strSQLText += "[OrderNote],";
                    strSQLText += "ISNULL([OrderCartonCount], 0) AS [OrderCartonCount],";
                    strSQLText += "ISNULL([OrderHookCount], 0) AS [OrderHookCount], ";
                    strSQLText += "ISNULL([OrderFreshCarton], 0) AS [OrderFreshCarton],";
                    strSQLText += "ISNULL([OrderFrozenCarton], 0) AS [OrderFrozenCarton],";
                    strSQLText += "ISNULL([OrderPalletCount], 0) AS [OrderPalletCount], ";
                    strSQLText += "[OrderHalfPackaged], ";
                    strSQLText += "s.[EmployeeFirstName], ";
                    strSQLText += "s.[EmployeeLastName], ";
                    strSQLText += "c.[CompanyCode], ";
                    // The SELECT list ends at EmployeeCode. The GROUP BY and the mapping below
                    // match that column set.
                    strSQLText += "e.[EmployeeCode] ";
                    strSQLText += "FROM [Orders] o ";
                    strSQLText += "INNER JOIN Company c ON c.CompanyID = o.CompanyID ";
                    strSQLText += "INNER JOIN OrdersDetails od ON od.OrderID = o.OrderID ";
                    strSQLText += "INNER JOIN Product p ON p.ProductID = od.ProductID ";
                    strSQLText += "LEFT JOIN OrdersLocation ol ON ol.OrdersLocationID = o.OrdersLocationID ";
                    strSQLText += "LEFT JOIN Employee e ON e.EmployeeID = o.EmployeeID ";
                    strSQLText += "LEFT JOIN Employee s ON s.EmployeeID = o.SalesRepID ";
                    if (blnFilterByVehicle)
                    {
                        strSQLText += "LEFT JOIN DeliveryDetails dd ON dd.OrderID = o.OrderID LEFT JOIN ";
                        strSQLText += "Delivery d ON d.DeliveryID = dd.DeliveryID ";
                    }
                    if (blnShowAllOrders)
                    {
                        strSQLText += "WHERE (o.OrderInactive = 0 OR o.OrderInactive = 1) ";
                        strSQLText += strSQLLocation + " " + strSubGroupSQLText + " " + strSQLOrderLocation + " ";
                    }
                    else
                    {
                        strSQLText += "WHERE (o.OrderInactive = 0) ";
                        // Unlike the other two methods, active orders are not limited here to
                        // lines that are still unpicked or short.
                        strSQLText += strSQLLocation + " " + strSubGroupSQLText + " " + strSQLOrderLocation + " ";
                    }
                    // The product test applies to the same detail row as the location filter, so
                    // with a product location set, the matching product must also be in that
                    // location.
                    strSQLText += "AND (p.ProductPLUCode LIKE @ProductCode) ";
                    strSQLText += "AND (o.OrderCheckoutDate >= @StartDate AND o.OrderCheckoutDate < @EndDate) ";
                    strSQLText += "GROUP BY o.OrderID, c.CompanyName, c.CompanyTruckRunNo, c.CompanyDeliveryPriority, ";
                    strSQLText += "o.OrderInstructions, o.OrderHalfPackaged, o.OrderCheckoutDate, o.OrderedDate, ";
                    strSQLText += "c.CompanyID, o.OrderInactive, o.OrderNo, o.OrderNote, o.OrderCartonCount, ";
                    strSQLText += "o.OrderHookCount, o.OrderFrozenCarton, o.OrderFreshCarton, o.OrderPalletCount, ";
                    strSQLText += "s.[EmployeeFirstName], s.[EmployeeLastName], c.[CompanyCode], e.[EmployeeCode] ";

                    if (blnFilterByVehicle)
                    {
                        // Only VehicleID joins the grouping here, so an order on deliveries for
                        // several vehicles comes back once per vehicle.
                        strSQLText += ", d.VehicleID ";
                        if (!vVehicle.CarPlate.Equals("All", StringComparison.OrdinalIgnoreCase))
                        {
                            strSQLText += "HAVING (d.VehicleID = @VehicleID) ";
                        }
                    }
                    else if (intRunNo != 0)
                    {
                        strSQLText += "HAVING (c.CompanyTruckRunNo = @TruckNo) ";
                    }

                    // Both the vehicle and the run branch end with the same alphabetical sort, so
                    // the truck run order is not used here.
                    strSQLText += "ORDER BY c.CompanyName ASC;";

                    using (SqlCommand cmd = new SqlCommand(strSQLText, Con, null))
                    {
                        cmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = startDate.Date;
                        cmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = endDate.Date.AddDays(1);
                        // The code is wrapped in % on both sides for a substring match: "123"
                        // matches "A1234". Any %, _ or [ inside strProductCode keeps its LIKE
                        // meaning. An empty code becomes "%%", which matches every non-NULL PLU
                        // code.
                        cmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = "%" + strProductCode + "%";
                        cmd.Parameters.Add("@LocationID", SqlDbType.Int).Value = objLocation?.ProductLocationID ?? 0;
                        cmd.Parameters.Add("@OrderLocationID", SqlDbType.Int).Value = olLocation?.OrdersLocationID ?? 0;
                        cmd.Parameters.Add("@TruckNo", SqlDbType.Int).Value = intRunNo;
                        cmd.Parameters.Add("@VehicleID", SqlDbType.Int).Value = vVehicle.VehicleID;

                        if (blnBoningRoomUseSubGroup)
                        {
                            cmd.Parameters.Add("@SubGroup", SqlDbType.NVarChar).Value = strSubGroup;
                        }

                        if (!string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite))
                        {
                            cmd.Parameters.Add("@DefaultSite", SqlDbType.NVarChar).Value = AppSettings.Instance.DefaultSite;
                        }

                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            try
                            {
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        SMSOrder mOrder = new SMSOrder()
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
                                            OrderPalletCount = Converters.ConvertToInteger(reader["OrderPalletCount"].ToString())
                                        };

                                        if (reader["EmployeeFirstName"] != null)
                                        {
                                            mOrder.EmployeeFirstName = reader["EmployeeFirstName"].ToString();
                                        }

                                        if (reader["EmployeeLastName"] != null)
                                        {
                                            mOrder.EmployeeLastName = reader["EmployeeLastName"].ToString();
                                        }

                                        if (reader["EmployeeCode"] != null)
                                        {
                                            mOrder.EmployeeCode = Converters.ConvertToInteger(reader["EmployeeCode"].ToString());
                                        }

                                        if (reader["CompanyCode"] != null)
                                        {
                                            mOrder.CompanyCode = reader["CompanyCode"].ToString();
                                        }

                                        if (AppSettings.Instance.DefaultCustomerCustomization == "Melrelin" 
                                        || AppSettings.Instance.DefaultCustomerCustomization == "CyreBex")
                                        {
                                            mOrder.ShowOrderNo = true;
                                        }
                                        else
                                        {
                                            mOrder.ShowOrderNo = false;
                                        }

                                        lstOrders.Add(mOrder);
                                    }
                                }
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }
                    Con.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstOrders;
        }

        /// <summary>
        /// Searches by product code with no checkout-date range and no vehicle option, so matching
        /// orders of any date are returned, sorted by truck run. The active-only branch keeps the
        /// quantity and unpicked-line conditions, as GetPickOrdersBetweenDates does. OrderSource is
        /// selected and mapped here.
        /// </summary>
        public static List<SMSOrder> GetPickOrdersByProductCode
            (
            string strConnection,
            ProductLocation objLocation,
            OrdersLocation olLocation,
            int intRunNo,
            string strSubGroup,
            string strSubGroupText,
            double dblDefaultOrderLockSeconds,
            bool blnBoningRoomUseSubGroup,
            string strProductCode,
            bool blnShowAllOrders = false
            )
        {
            List<SMSOrder> lstOrders = new List<SMSOrder>();
            string strSubGroupSQLText = "";
            string strSQLLocation = "";
            string strSQLOrderLocation = "";
            string strSQLText;

            if (blnBoningRoomUseSubGroup)
            {
                strSubGroupSQLText = "AND (ISNULL(c.CompanyCustomText" + SafeColumnSuffix(strSubGroupText) + ", '') = @SubGroup)";
            }

            if (AppSettings.Instance.UseProductLocation)
            {
                if (objLocation != null)
                {
                    if (objLocation.ProductLocationID == 0
                    || (objLocation.ProductLocationDescription.ToUpper() == "ALL")
                    || (objLocation.ProductLocationDescription.ToUpper() == "N/A"))
                        strSQLLocation = "";
                    else
                        strSQLLocation = "AND (p.ProductLocationID = @LocationID)";
                }
            }
            else
            {
                if (olLocation != null)
                {
                    if (olLocation.OrdersLocationID == 0
                    || (olLocation.OrdersLocationDescription.ToUpper() == "ALL")
                    || (olLocation.OrdersLocationDescription.ToUpper() == "N/A"))
                        strSQLOrderLocation = "";
                    else
                        strSQLOrderLocation = "AND (ol.[OrdersLocationID] = @OrderLocationID)";
                }
            }

            if (!string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite))
            {
                strSQLOrderLocation = "AND (ol.[OrdersLocationDescription] = @DefaultSite)";
            }

            try
            {
                using (SqlConnection Con = new SqlConnection(strConnection))
                {
                    Con.Open();

                    strSQLText = "SELECT ";
                    strSQLText += "o.[OrderID],";
                    strSQLText += "[OrderedDate],";
                    strSQLText += "c.[CompanyName],";
                    strSQLText += "[OrderInstructions],";
                    strSQLText += "c.[CompanyID], ";
                    strSQLText += "[OrderCheckoutDate],";
                    strSQLText += "[OrderInactive],";
                    strSQLText += "[OrderNo],";
                    strSQLText += "[OrderNote],";
                    strSQLText += "ISNULL([OrderCartonCount], 0) AS [OrderCartonCount],";
                    strSQLText += "ISNULL([OrderHookCount], 0) AS [OrderHookCount], ";
                    strSQLText += "ISNULL([OrderFreshCarton], 0) AS [OrderFreshCarton],";
                    strSQLText += "ISNULL([OrderFrozenCarton], 0) AS [OrderFrozenCarton],";
                    strSQLText += "ISNULL([OrderPalletCount], 0) AS [OrderPalletCount], ";
                    strSQLText += "[OrderHalfPackaged], ";
                    strSQLText += "s.[EmployeeFirstName], ";
                    strSQLText += "s.[EmployeeLastName], ";
                    strSQLText += "c.[CompanyCode], ";
                    strSQLText += "e.[EmployeeCode],";
                    strSQLText += "o.[OrderSource] ";
                    strSQLText += "FROM [Orders] o ";
                    strSQLText += "INNER JOIN Company c ON c.CompanyID = o.CompanyID ";
                    strSQLText += "INNER JOIN OrdersDetails od ON od.OrderID = o.OrderID ";
                    strSQLText += "INNER JOIN Product p ON p.ProductID = od.ProductID ";
                    strSQLText += "LEFT JOIN OrdersLocation ol ON ol.OrdersLocationID = o.OrdersLocationID ";
                    strSQLText += "LEFT JOIN Employee e ON e.EmployeeID = o.EmployeeID ";
                    strSQLText += "LEFT JOIN Employee s ON s.EmployeeID = o.SalesRepID ";
                    if (blnShowAllOrders)
                    {
                        strSQLText += "WHERE (o.OrderInactive = 0 OR o.OrderInactive = 1) ";
                        strSQLText += strSQLLocation + " " + strSubGroupSQLText + " " + strSQLOrderLocation + " ";
                    }
                    else
                    {
                        strSQLText += "WHERE (o.OrderInactive = 0) ";
                        strSQLText += "AND (od.ItemQuantity > od.OrderItemQuantity) ";
                        strSQLText += "AND od.ProductPick = 0 ";
                        strSQLText += strSQLLocation + " " + strSubGroupSQLText + " " + strSQLOrderLocation + " ";
                    }
                    // With no date condition, this LIKE test and the optional fragments are the
                    // only limits on which orders come back.
                    strSQLText += "AND (p.ProductPLUCode LIKE @ProductCode) ";
                    strSQLText += "GROUP BY o.OrderID, c.CompanyName, c.CompanyTruckRunNo, c.CompanyDeliveryPriority, ";
                    strSQLText += "o.OrderInstructions, o.OrderHalfPackaged, o.OrderCheckoutDate, o.OrderedDate, ";
                    strSQLText += "c.CompanyID, o.OrderInactive, o.OrderNo, o.OrderNote, o.OrderCartonCount, ";
                    strSQLText += "o.OrderHookCount, o.OrderFrozenCarton, o.OrderFreshCarton, o.OrderPalletCount, ";
                    strSQLText += "s.[EmployeeFirstName], s.[EmployeeLastName], c.[CompanyCode], e.[EmployeeCode], o.[OrderSource] ";

                    // Without a vehicle option, the run number is the only HAVING condition, and 0
                    // returns all runs.
                    if (intRunNo != 0)
                    {
                        strSQLText += "HAVING (c.CompanyTruckRunNo = @TruckNo) ";
                    }

                    strSQLText += "ORDER BY c.CompanyTruckRunNo;";

                    using (SqlCommand cmd = new SqlCommand(strSQLText, Con, null))
                    {
                        // No date or vehicle parameters are bound, because the SQL text built
                        // above names none of them.
                        cmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = "%" + strProductCode + "%";
                        cmd.Parameters.Add("@LocationID", SqlDbType.Int).Value = objLocation?.ProductLocationID ?? 0;
                        cmd.Parameters.Add("@OrderLocationID", SqlDbType.Int).Value = olLocation?.OrdersLocationID ?? 0;
                        cmd.Parameters.Add("@TruckNo", SqlDbType.Int).Value = intRunNo;

                        if (blnBoningRoomUseSubGroup)
                        {
                            cmd.Parameters.Add("@SubGroup", SqlDbType.NVarChar).Value = strSubGroup;
                        }

                        if (!string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite))
                        {
                            cmd.Parameters.Add("@DefaultSite", SqlDbType.NVarChar).Value = AppSettings.Instance.DefaultSite;
                        }

                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            try
                            {
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        SMSOrder mOrder = new SMSOrder()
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
                                            OrderSource = reader["OrderSource"].ToString()
                                        };

                                        if (reader["EmployeeFirstName"] != null)
                                        {
                                            mOrder.EmployeeFirstName = reader["EmployeeFirstName"].ToString();
                                        }

                                        if (reader["EmployeeLastName"] != null)
                                        {
                                            mOrder.EmployeeLastName = reader["EmployeeLastName"].ToString();
                                        }

                                        if (reader["EmployeeCode"] != null)
                                        {
                                            mOrder.EmployeeCode = Converters.ConvertToInteger(reader["EmployeeCode"].ToString());
                                        }

                                        if (reader["CompanyCode"] != null)
                                        {
                                            mOrder.CompanyCode = reader["CompanyCode"].ToString();
                                        }

                                        // The customization check is the same as in the other two
                                        // methods, so all three return identical ShowOrderNo
                                        // values under one configuration.
                                        if (AppSettings.Instance.DefaultCustomerCustomization == "Melrelin" 
                                        || AppSettings.Instance.DefaultCustomerCustomization == "CyreBex")
                                        {
                                            mOrder.ShowOrderNo = true;
                                        }
                                        else
                                        {
                                            mOrder.ShowOrderNo = false;
                                        }

                                        lstOrders.Add(mOrder);
                                    }
                                }
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }
                    Con.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // Grouping keeps each order to one entry, but the list is otherwise in SQL order and
            // may hold several orders for the same company.
            return lstOrders;
        }
    }
}
