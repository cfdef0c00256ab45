/*
 * Reads product totals for a group of orders from SQL Server and sets an order's delivery flag.
 * The two async readers each open their own connection from a connection string. They filter by a
 * product PLU code and an inline list of order IDs, and they return zeros when the sums come back
 * NULL. SetAsDelivery instead runs on a connection the caller supplies and has already opened.
 */
using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Data;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using static System.Convert;

namespace Valtatia.PCS.Mobile.Databases.SQLServer {
    public partial class DBSQLSMSOrder {
        /// <summary>
        /// The tuple holds the matching detail cartons, their summed item weight, and the orders'
        /// own carton counts, in that order. Orders with no matching lines drop out of the inner
        /// join, so their carton counts are left out. For example, order 1 has lines of 3 and 2
        /// cartons weighing 4.5 and 3.0, with an order count of 10, and order 2 has no matching
        /// line. The result is then (5, 7.5, 10).
        /// </summary>
        public static async Task<Tuple<int /*total count*/, decimal /*total weight*/, int /*total cartons*/>> GetTotalCartonCountWgt(string strConnection, List<int> lstOrderIDs, string strProductCode) {
            int intTotal = 0, intCartonCount = 0;
            decimal decTotal = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                await scConnection.OpenAsync();

                // The subquery groups details to one row per order before the join. Each order's
                // OrderCartonCount is therefore summed once, not once for every matching line.
                string strCommand =
                    "SELECT SUM(d.[DetailCartonCount]), SUM(d.[DetailItemWeight]), SUM(o.[OrderCartonCount]) " +
                    "FROM [Orders] o INNER JOIN (SELECT od.[OrderID], SUM(od.[OrdersDetailCartonCount]) AS [DetailCartonCount], SUM(od.[OrderItemWeight]) AS [DetailItemWeight] " +
                    "FROM [OrdersDetails] od INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] " +
                    "WHERE p.[ProductPLUCode] = @ProductCode GROUP BY od.[OrderID]) d ON d.[OrderID] = o.[OrderID] " +
                    "WHERE o.[OrderID] IN (" + string.Join(",", lstOrderIDs) + ");";

                using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection)) {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    using (SqlDataReader sdrData = await scCommand.ExecuteReaderAsync()) {
                        try {
                            // An aggregate with no matching rows still returns one row of NULLs,
                            // so the IsDBNull checks keep the zero defaults.
                            if (sdrData.HasRows && sdrData.Read()) {
                                if (!sdrData.IsDBNull(0)) {
                                    intTotal = Convert.ToInt32(sdrData[0]);
                                }

                                if (!sdrData.IsDBNull(1)) {
                                    decTotal = Convert.ToDecimal(sdrData[1]);
                                }

                                if (!sdrData.IsDBNull(2)) {
                                    intCartonCount = Convert.ToInt32(sdrData[2]);
                                }
                            }
                        }
                        finally { sdrData.Close(); }
                    }
                }

                scConnection.Close();
            }

            return new Tuple<int, decimal, int>(intTotal, decTotal, intCartonCount);
        }

        /// <summary>
        /// Returns the summed OrderItemQuantity of the matching product's detail lines across the
        /// listed orders, or 0 when nothing matches.
        /// </summary>
        public static async Task<int> GetTotalPickedCount(string strConnection, List<int> lstOrderIDs, string strProductCode) {
            int intTotal = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                await scConnection.OpenAsync();
                string strCommand =
                    "SELECT SUM(od.[OrderItemQuantity]) FROM [OrdersDetails] od INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] " +
                    "WHERE p.[ProductPLUCode] = @ProductCode AND [OrderID] IN (" + string.Join(",", lstOrderIDs) + ");";

                using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection)) {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    using (SqlDataReader sdrData = await scCommand.ExecuteReaderAsync()) {
                        try {
                            if (sdrData.HasRows && sdrData.Read() && !sdrData.IsDBNull(0))
                            {
                                intTotal = Convert.ToInt32(sdrData[0]);
                            }
                        }
                        finally { sdrData.Close(); }
                    }
                }

                scConnection.Close();
            }

            return intTotal;
        }

        /// <summary>
        /// Returns the number of rows updated, which is 0 when no order has that ID. Passing false
        /// clears the flag.
        /// </summary>
        public static int SetAsDelivery(SqlConnection scConnection, long lngOrderID, bool blnDelivery = true) {
            int intReturn;

            using (SqlCommand scCommand = new SqlCommand("UPDATE [Orders] SET [OrderDelivery] = @OrderDelivery WHERE [OrderID] = @OrderID;", scConnection)) {
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = lngOrderID;
                scCommand.Parameters.Add("@OrderDelivery", SqlDbType.Bit).Value = blnDelivery;

                intReturn = scCommand.ExecuteNonQuery();
            }

            return intReturn;
        }
    }
}
