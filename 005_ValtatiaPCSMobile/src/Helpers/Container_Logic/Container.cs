/*
 * Loads an order's container products into a DataTable and writes the counts back as SMS order
 * detail rows. GetOrderContainerSql builds a single query that joins a PCS database and an SMS
 * database by name. Either the synchronous or asynchronous loader runs that query on the PCS
 * connection. The SMS connection supplies only its Database value. CommitAsync then walks the
 * resulting rows. A null OrderID in a row means an insert, and a present OrderID means an update.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Threading.Tasks;
using System.Data;
using System;

namespace Valtatia.PCS.Mobile.Helpers.Container_Logic
{
    public class Container
    {
        /// <summary>
        /// Three CTEs collect the active PCS products in the code list, the order's quantities
        /// summed per PLU code, and the SMS ProductID for each code. Both LEFT JOINs keep every
        /// active product. For codes "A,B" where the order holds 3 of A, row A has Count 3 and an
        /// OrderID, while row B has Count 0 and a null OrderID.
        /// </summary>
        private static string GetOrderContainerSql(string strPCS, string strSMS, long lngOrderID, string strContainerCodes)
        {
            // The converted list is reused in all three IN clauses.
            string productCodes = StringExtensions.ToSqlCommaSeperated(strContainerCodes);

            return "WITH cteProducts AS (" +
                   $"SELECT [fldProductCode], [fldProductDescription] " +
                   $"FROM [{strPCS}].[dbo].[PRODUCT] " +
                   $"WHERE [fldProductCode] IN ({productCodes}) AND [fldProductActive] = 1" +
                   "), " +

                   "cteOrderDetails AS (" +
                   $"SELECT od.[OrderID], p.[ProductPLUCode], SUM(od.OrderItemQuantity) AS [Count] " +
                   $"FROM [{strSMS}].[dbo].[OrdersDetails] od " +
                   $"INNER JOIN [{strSMS}].[dbo].[Product] p ON p.[ProductID] = od.[ProductID] " +
                   $"WHERE od.[OrderID] = {lngOrderID} AND p.[ProductPLUCode] IN ({productCodes}) " +
                   "GROUP BY od.[OrderID], p.[ProductPLUCode]), " +

                   "cteSMSProducts AS (" +
                   $"SELECT [ProductID], [ProductPLUCode] " +
                   $"FROM [{strSMS}].[dbo].[Product] WHERE [ProductPLUCode] IN ({productCodes})" +
                   ")" +

                   // ✅ Final SELECT statement
                   "SELECT p.[fldProductCode], p.[fldProductDescription], " +
                   "CONVERT(INT, ISNULL(od.[Count], 0)) AS [Count], sp.[ProductID], od.[OrderID] " +
                   "FROM [cteProducts] p " +
                   "LEFT JOIN [cteOrderDetails] od ON od.[ProductPLUCode] = p.[fldProductCode] " +
                   "LEFT JOIN [cteSMSProducts] sp ON sp.[ProductPLUCode] = p.[fldProductCode] " +
                   "ORDER BY p.[fldProductCode];";
        }

        /// <summary>
        /// The command runs on the PCS connection with no transaction. The SMS database is reached
        /// by its three-part names in the SQL text.
        /// </summary>
        public static DataTable GetOrderContainers(SqlConnection scConnectionPCS, SqlConnection scConnectionSMS, long lngOrderID, string strContainerCodes)
        {
            DataTable dtTable = new DataTable();

            string strSql = GetOrderContainerSql(scConnectionPCS.Database, scConnectionSMS.Database, lngOrderID, strContainerCodes);

            using (var scCommand = new SqlCommand(strSql, scConnectionPCS, null))
            using (var sdtrReader = new SqlDataTableReader(scCommand))
                dtTable = sdtrReader.GetDataTable();

            return dtTable;
        }

        public static async Task<DataTable> GetOrderContainersAsync(SqlConnection scConnectionPCS, SqlConnection scConnectionSMS, long lngOrderID, string strContainerCodes)
        {
            DataTable dtTable = new DataTable();

            string strSql = GetOrderContainerSql(scConnectionPCS.Database, scConnectionSMS.Database, lngOrderID, strContainerCodes);

            using (var scCommand = new SqlCommand(strSql, scConnectionPCS, null))
            using (var sdtrReader = new SqlDataTableReader(scCommand))
                dtTable = await sdtrReader.GetDataTableAsync();

            return dtTable;
        }

        /// <summary>
        /// Opens both connections for the call and closes them afterwards, SMS first and then PCS.
        /// </summary>
        public static async Task<DataTable> GetOrderContainersAsync(string strConnectionPCS, string strConnectionSMS, long lngOrderID, string strContainerCodes)
        {
            DataTable dtTable = new DataTable();

            using (var scConnectionPCS = new SqlConnection(strConnectionPCS))
            {
                await scConnectionPCS.OpenAsync();

                using (var scConnectionSMS = new SqlConnection(strConnectionSMS))
                {
                    await scConnectionSMS.OpenAsync();
                    dtTable = await GetOrderContainersAsync(scConnectionPCS, scConnectionSMS, lngOrderID, strContainerCodes);
                    scConnectionSMS.Close();
                }

                scConnectionPCS.Close();
            }

            return dtTable;
        }

        /// <summary>
        /// Takes the rows from GetOrderContainers, possibly after the caller has edited Count, and
        /// writes each one within the given transaction. Every row produces exactly one insert or
        /// one update.
        /// </summary>
        public static async Task CommitAsync(SqlConnection scConnection, SqlTransaction stTransaction, DataTable dtTable, int intOrderID)
        {
            foreach (DataRow drRow in dtTable.Rows)
            {
                string strProductCode = drRow.GetString("fldProductCode");
                int intCount = drRow.GetInt("Count", -1);

                int intProductID = drRow.GetInt("ProductID", -1);

                // A null OrderID comes from the LEFT JOIN finding no detail row for this product
                // on the order, so a new row is inserted.
                if (drRow.IsNull("OrderID"))
                {
                    // ✅ Insert new order detail
                    await Databases.SQLServer.DBSQLSMSOrderDetail.InsertAsync(
                        scConnection, stTransaction,
                        intOrderID, intProductID,
                        "Each", 0, intCount, 0, true, "", true, false, "", intCount, 99,
                        "N/A", "", false,
                        null, null, null, null, null
                    );
                }
                else
                {
                    // ✅ Update existing order detail
                    await Databases.SQLServer.DBSQLSMSOrderDetail.UpdateAsync(
                        scConnection, stTransaction,
                        intOrderID, intProductID,
                        new SqlParameter("@ItemQuantity", intCount),
                        new SqlParameter("@OrderItemQuantity", intCount)
                    );
                }
            }
        }
    }
}
