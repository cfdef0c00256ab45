using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// A sales order (SMS Orders table) with its customer, sales person and carton counts, as the
    /// order lists read it.
    /// </summary>
    public class SMSOrder
    {
        public int OrderID { get; set; }
        public string OrderNo { get; set; } = string.Empty;
        public bool ShowOrderNo { get; set; }
        public int CompanyID { get; set; }
        public string CompanyCode { get; set; } = string.Empty;
        public string CompanyName { get; set; } = string.Empty;
        public int EmployeeCode { get; set; }
        public string EmployeeFirstName { get; set; } = string.Empty;
        public string EmployeeLastName { get; set; } = string.Empty;
        public DateTime OrderedDate { get; set; }
        public DateTime OrderCheckoutDate { get; set; }
        public string Orderinstructions { get; set; } = string.Empty;
        public string OrderNote { get; set; } = string.Empty;
        public string OrderSource { get; set; } = string.Empty;
        public bool OrderInactive { get; set; }
        public int OrderCartonCount { get; set; }
        public int OrderHookCount { get; set; }
        public int OrderFreshCount { get; set; }
        public int OrderFrozenCount { get; set; }
        public int OrderPalletCount { get; set; }
        /// <summary>
        /// Set for an order made on the device without a sales order.
        /// </summary>
        public bool IsNoSO { get; set; }
        /// <summary>
        /// The stock location the order is picked from, when one was chosen.
        /// </summary>
        public ProductLocation ProductLocation { get; set; }
        /// <summary>
        /// The quantity still to pick of the product the order was read for (order picking by
        /// product, receiving against a customer order).
        /// </summary>
        public decimal Qty { get; set; }
        /// <summary>
        /// The order as the order lists show and sort it: order number and customer.
        /// </summary>
        public string OrderDescription => OrderNo + " - " + CompanyName;

        /// <summary>
        /// The orders fit to pick. No SMS column, setting or code marks an order approved (inactive
        /// ones are already left out by the queries unless all orders are asked for), so every
        /// order given is kept.
        /// </summary>
        public static List<SMSOrder> FilterApprovedOrders(List<SMSOrder> lstOrders)
        {
            return lstOrders;
        }

        /// <summary>
        /// Writes the order's carton, hook, fresh, frozen and pallet counts to its Orders row.
        /// </summary>
        public int UpdateCartonCounts(SqlConnection scConnection)
        {
            return SQLServer.DBSQLSMSOrder.UpdateCartonCounts(scConnection, this);
        }

        /// <summary>
        /// The order with this ID (active or not), or null.
        /// </summary>
        public static async Task<SMSOrder> GetOrder(string strConnection, int intOrderID)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                return SQLServer.DBSQLSMSOrder.GetPickOrder(scConnection, intOrderID);
            }
        }

        /// <summary>
        /// Every order (active, picked or inactive) checked out from the day of dtStartDate to
        /// the day of dtEndDate, newest first.
        /// </summary>
        public static Task<List<SMSOrder>> GetAllOrders(SqlConnection scConnection, DateTime dtStartDate, DateTime dtEndDate)
        {
            return Task.FromResult(SQLServer.DBSQLSMSOrder.GetOrdersByCheckoutDates(scConnection, dtStartDate.Date, dtEndDate.Date.AddDays(1)));
        }

        /// <summary>
        /// Sets the order's carton count to the sum of its lines' carton counts (written to the
        /// Orders row and kept on the order).
        /// </summary>
        public static int SumCartonCount(string strConnection, SMSOrder soOrder)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scCommand = new SqlCommand("UPDATE [Orders] SET [OrderCartonCount] = (SELECT ISNULL(SUM([OrdersDetailCartonCount]), 0) FROM [OrdersDetails] WHERE [OrderID] = @OrderID) WHERE [OrderID] = @OrderID;", scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = soOrder.OrderID;
                    int intResult = scCommand.ExecuteNonQuery();
                    soOrder.GetLatestCounts(scConnection);
                    return intResult;
                }
            }
        }

        /// <summary>
        /// The same for each order picked together.
        /// </summary>
        public static int SumCartonCount(string strConnection, List<SMSOrder> lstOrders)
        {
            int intResult = 0;
            foreach (SMSOrder soOrder in lstOrders)
                intResult += SumCartonCount(strConnection, soOrder);
            return intResult;
        }

        public SMSOrder Clone()
        {
            return (SMSOrder)MemberwiseClone();
        }

        /// <summary>
        /// Reads the order's carton, hook, fresh, frozen and pallet counts again from the Orders
        /// row (NULL as 0). Returns 1 when the row was found; otherwise the counts are kept.
        /// </summary>
        public int GetLatestCounts(string strConnection)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return GetLatestCounts(scConnection);
            }
        }

        /// <summary>
        /// The same on an open connection.
        /// </summary>
        public int GetLatestCounts(SqlConnection scConnection)
        {
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT ISNULL([OrderCartonCount], 0), ISNULL([OrderHookCount], 0), ISNULL([OrderFreshCarton], 0), ISNULL([OrderFrozenCarton], 0), ISNULL([OrderPalletCount], 0) FROM [Orders] WHERE [OrderID] = @OrderID;", scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                    using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                    {
                        if (!sdrReader.Read())
                            return 0;
                        OrderCartonCount = Convert.ToInt32(sdrReader.GetValue(0));
                        OrderHookCount = Convert.ToInt32(sdrReader.GetValue(1));
                        OrderFreshCount = Convert.ToInt32(sdrReader.GetValue(2));
                        OrderFrozenCount = Convert.ToInt32(sdrReader.GetValue(3));
                        OrderPalletCount = Convert.ToInt32(sdrReader.GetValue(4));
                        return 1;
                    }
                }
            }
        }

        /// <summary>
        /// True once the order has been exported from the sales system (Orders.OrderExported).
        /// </summary>
        public bool IsExported(string strConnection)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scCommand = new SqlCommand("SELECT ISNULL([OrderExported], 0) FROM [Orders] WHERE [OrderID] = @OrderID;", scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                    object objResult = scCommand.ExecuteScalar();
                    return objResult != null && objResult != DBNull.Value && Convert.ToBoolean(objResult);
                }
            }
        }
    }
}
