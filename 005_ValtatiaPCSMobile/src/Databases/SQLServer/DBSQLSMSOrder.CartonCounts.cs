/*
 * Writes an order's five count columns to its Orders row with one parameterized UPDATE.
 * CreateUpdateCartonCounts builds the command, and the synchronous, asynchronous and
 * connection-string entry points all run it, so the SQL and its parameters are defined once. The
 * optional transaction goes straight to the command, so the caller's connection must already be
 * open, and a transaction, when given, must belong to that connection.
 */
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLSMSOrder
    {
        const string UPDATE_CARTON_COUNTS = "UPDATE [Orders] SET [OrderCartonCount] = @OrderCartonCount, [OrderHookCount] = @OrderHookCount, [OrderFreshCarton] = @OrderFreshCarton, [OrderFrozenCarton] = @OrderFrozenCarton, [OrderPalletCount] = @OrderPalletCount WHERE [OrderID] = @OrderID;";

        static SqlCommand CreateUpdateCartonCounts(SqlConnection scConnection, SMSOrder soOrder, SqlTransaction stTransaction)
        {
            SqlCommand scCommand = new SqlCommand(UPDATE_CARTON_COUNTS, scConnection, stTransaction);
            scCommand.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = soOrder.OrderCartonCount;
            scCommand.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = soOrder.OrderHookCount;
            // The model's OrderFreshCount and OrderFrozenCount are written to the OrderFreshCarton
            // and OrderFrozenCarton columns, which ReadOrders maps back to the same properties.
            scCommand.Parameters.Add("@OrderFreshCarton", SqlDbType.Int).Value = soOrder.OrderFreshCount;
            scCommand.Parameters.Add("@OrderFrozenCarton", SqlDbType.Int).Value = soOrder.OrderFrozenCount;
            scCommand.Parameters.Add("@OrderPalletCount", SqlDbType.Int).Value = soOrder.OrderPalletCount;
            scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = soOrder.OrderID;
            return scCommand;
        }

        /// <summary>
        /// Writes the order's carton, hook, fresh, frozen and pallet counts to its Orders row and
        /// returns the number of rows changed (0 when the order does not exist).
        /// </summary>
        public static int UpdateCartonCounts(SqlConnection scConnection, SMSOrder soOrder, SqlTransaction stTransaction = null)
        {
            using (SqlCommand scCommand = CreateUpdateCartonCounts(scConnection, soOrder, stTransaction))
            {
                return scCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Opens its own connection and runs the update with no transaction. The using block
        /// disposes the connection even when the update throws.
        /// </summary>
        public static int UpdateCartonCounts(string strConnection, SMSOrder soOrder)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return UpdateCartonCounts(scConnection, soOrder);
            }
        }

        public static async Task<int> UpdateCartonCountsAsync(SqlConnection scConnection, SMSOrder soOrder, SqlTransaction stTransaction = null)
        {
            using (SqlCommand scCommand = CreateUpdateCartonCounts(scConnection, soOrder, stTransaction))
            {
                // The await sits inside the using, so the command is disposed only after the
                // asynchronous update has finished.
                return await scCommand.ExecuteNonQueryAsync();
            }
        }
    }
}
