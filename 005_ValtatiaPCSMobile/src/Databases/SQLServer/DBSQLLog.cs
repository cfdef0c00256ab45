/*
 * Writes audit rows to the LOG table, each holding a description, a log type ID, an operator code
 * and the server's GETDATE() time. The insert overloads differ in where their inputs come from.
 * Some take the type ID and operator as integers; others look up the type ID by name through
 * App.Database.GetLogTypeID and take the operator from AppSettings.Instance.Operator. They run on
 * the caller's connection, inside the caller's transaction, or on a connection they open from
 * AppSettings.Instance.SQLConnectionString. The Log* helpers build a readable message with
 * string.Format, call one of these inserts and pass any exception to App.Database.AddLog instead
 * of throwing it.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Holds no state; every member is static.
    /// </summary>
    public class DBSQLLog
    {
        /// <summary>
        /// Inserts with an integer type ID and operator code inside the caller's transaction. The
        /// command is given stTransaction, so the log row becomes part of that transaction's work.
        /// The type ID is passed straight through with no lookup or check.
        /// </summary>
        public static void InsertPCSLog(SqlConnection scConnection, SqlTransaction stTransaction, int intOperator, int intType, string strDescription)
        {
            DataTable dtLogTypes = new DataTable("PCSLog");
            string commandText = "INSERT INTO LOG ( fldLogDescription, fldLogTypeID, fldOperatorCode, fldLogDateTime ) " +
                        " VALUES ( " +
                        " @fldLogDescription, @fldLogTypeID, @fldOperatorCode, GETDATE() " +
                        ")";

            try
            {
                using (var Command = new SqlCommand(commandText, scConnection, stTransaction))
                {
                    Command.Parameters.Add(new SqlParameter("@fldLogDescription", strDescription));
                    Command.Parameters.Add(new SqlParameter("@fldLogTypeID", intType));
                    Command.Parameters.Add(new SqlParameter("@fldOperatorCode", intOperator));

                    Command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Does the same integer-typed insert on the connection alone, with no transaction. The
        /// connection must already be open, which the overload below ensures before calling this
        /// one.
        /// </summary>
        public static void InsertPCSLog(SqlConnection scConnection, int intOperator, int intType, string strDescription)
        {
            DataTable dtLogTypes = new DataTable("PCSLog");
            string commandText = "INSERT INTO LOG ( fldLogDescription, fldLogTypeID, fldOperatorCode, fldLogDateTime ) " +
                        " VALUES ( " +
                        " @fldLogDescription, @fldLogTypeID, @fldOperatorCode, GETDATE() " +
                        ")";

            using (var Command = new SqlCommand(commandText, scConnection))
            {   
                Command.Parameters.Add(new SqlParameter("@fldLogDescription", strDescription));
                Command.Parameters.Add(new SqlParameter("@fldLogTypeID", intType));
                Command.Parameters.Add(new SqlParameter("@fldOperatorCode", intOperator));

                Command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Opens a connection from the configured connection string just for this one insert and
        /// closes it afterwards. The using block also releases the connection if the insert throws.
        /// </summary>
        public static void InsertPCSLog(int intOperator, int intType, string strDescription)
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                scConnection.Open();

                InsertPCSLog(scConnection, intOperator, intType, strDescription);

                scConnection.Close();
            }
        }

        /// <summary>
        /// Resolves the type name to an ID first. A result of -1 or lower skips the insert without
        /// raising an error, so an unknown type name writes nothing. The operator code is read from
        /// AppSettings.Instance.Operator, so an operator must be set there before this is called.
        /// </summary>
        public static void InsertPCSLog(SqlConnection scConnection, string strType, string strDescription)
        {
            long lngLogTypeID = App.Database.GetLogTypeID(strType);
            string commandText = "INSERT INTO LOG ( fldLogDescription, fldLogTypeID, fldOperatorCode, fldLogDateTime ) " +
                        " VALUES ( " +
                        " @fldLogDescription, @fldLogTypeID, @fldOperatorCode, GETDATE() " +
                        ")";

            if (lngLogTypeID > -1)
            {
                using (var Command = new SqlCommand(commandText, scConnection))
                {
                    Command.Parameters.Add(new SqlParameter("@fldLogDescription", strDescription));
                    Command.Parameters.Add(new SqlParameter("@fldLogTypeID", lngLogTypeID));
                    Command.Parameters.Add(new SqlParameter("@fldOperatorCode", AppSettings.Instance.Operator.OperatorCode));

                    Command.ExecuteNonQuery();
                }
            }   
        }

        /// <summary>
        /// Works like the name-based overload above, but runs inside the caller's transaction.
        /// </summary>
        public static void InsertPCSLog(SqlConnection scConnection, SqlTransaction stTransaction, string strType, string strDescription)
        {
            long lngLogTypeID = App.Database.GetLogTypeID(strType);
            string commandText = "INSERT INTO LOG ( fldLogDescription, fldLogTypeID, fldOperatorCode, fldLogDateTime ) " +
                        " VALUES ( " +
                        " @fldLogDescription, @fldLogTypeID, @fldOperatorCode, GETDATE() " +
                        ")";

            if (lngLogTypeID > -1)
            {
                using (var Command = new SqlCommand(commandText, scConnection, stTransaction))
                {
                    Command.Parameters.Add(new SqlParameter("@fldLogDescription", strDescription));
                    Command.Parameters.Add(new SqlParameter("@fldLogTypeID", lngLogTypeID));
                    Command.Parameters.Add(new SqlParameter("@fldOperatorCode", AppSettings.Instance.Operator.OperatorCode));

                    Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Self-contained name-based insert, so callers such as LogAdjustQtyWgt need no connection
        /// of their own.
        /// </summary>
        public static void InsertPCSLog(string strType, string strDescription)
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                // The connection is fully open before the insert below runs.
                scConnection.Open();

                InsertPCSLog(scConnection, strType, strDescription);

                scConnection.Close();
            }
        }

        /// <summary>
        /// Async name-based insert. The transaction parameter is optional and comes last, so a call
        /// that passes only a connection, a type and a description binds here with no transaction,
        /// as the overload below does.
        /// </summary>
        public static async Task InsertPCSLogAsync(SqlConnection scConnection, string strType, string strDescription, SqlTransaction stTransaction = null)
        {
            long lngLogTypeID = App.Database.GetLogTypeID(strType);
            string commandText = "INSERT INTO LOG ( fldLogDescription, fldLogTypeID, fldOperatorCode, fldLogDateTime ) " +
                        " VALUES ( " +
                        " @fldLogDescription, @fldLogTypeID, @fldOperatorCode, GETDATE() " +
                        ")";

            if (lngLogTypeID > -1)
            {
                using (var cmd = new SqlCommand(commandText, scConnection, stTransaction))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldLogDescription", strDescription));
                    cmd.Parameters.Add(new SqlParameter("@fldLogTypeID", lngLogTypeID));
                    cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", AppSettings.Instance.Operator.OperatorCode));

                    await cmd.ExecuteNonQueryAsync();
                }
            }
        }

        /// <summary>
        /// Takes the transaction as the second argument; otherwise it matches the overload above.
        /// The argument order decides which overload a call binds to: LogTransactionAsync and
        /// LogStocktakeAsync, which pass a transaction, land here.
        /// </summary>
        public static async Task InsertPCSLogAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strType, string strDescription)
        {
            long lngLogTypeID = App.Database.GetLogTypeID(strType);
            string commandText = "INSERT INTO LOG ( fldLogDescription, fldLogTypeID, fldOperatorCode, fldLogDateTime ) " +
                        " VALUES ( " +
                        " @fldLogDescription, @fldLogTypeID, @fldOperatorCode, GETDATE() " +
                        ")";

            if (lngLogTypeID > -1)
            {
                using (var cmd = new SqlCommand(commandText, scConnection, stTransaction))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldLogDescription", strDescription));
                    cmd.Parameters.Add(new SqlParameter("@fldLogTypeID", lngLogTypeID));
                    cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", AppSettings.Instance.Operator.OperatorCode));

                    await cmd.ExecuteNonQueryAsync();
                }
            }
        }

        /// <summary>
        /// Opens its own connection asynchronously and awaits the insert before closing, so the
        /// connection stays open for the whole write.
        /// </summary>
        public static async Task InsertPCSLogAsync(string strType, string strDescription)
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                await InsertPCSLogAsync(scConnection, strType, strDescription);

                scConnection.Close();
            }
        }

        /// <summary>
        /// Formats a "Transaction Insert" entry and writes it with no transaction. For example,
        /// serial "A1", feature "Order Picking" and reason "Restock" give "Transaction(s) (A1)
        /// Created on (&lt;now&gt;) by &lt;operator&gt; on &lt;device&gt; in Order Picking for
        /// Restock". Any exception from the insert goes to App.Database.AddLog and is not thrown
        /// again.
        /// </summary>
        public static async Task LogTransactionAsync(SqlConnection scConnection, string strSerialNo, string strFeature, string strWhy)
        {
            try
            {
                await InsertPCSLogAsync(scConnection, "Transaction Insert", string.Format("Transaction(s) ({0}) Created on ({1}) by {2} on {3} in {4} for {5}", strSerialNo, DateTime.Now, AppSettings.Instance.Operator.OperatorName, AppSettings.Instance.DeviceName, strFeature, strWhy));
            }
            catch (Exception ex)
            {
                await App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Transactional form of the method above; it sends the same message through the
        /// transaction-first async insert.
        /// </summary>
        public static async Task LogTransactionAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strSerialNo, string strFeature, string strWhy)
        {
            try
            {
                await InsertPCSLogAsync(scConnection, stTransaction, "Transaction Insert", string.Format("Transaction(s) ({0}) Created on ({1}) by {2} on {3} in {4} for {5}", strSerialNo, DateTime.Now, AppSettings.Instance.Operator.OperatorName, AppSettings.Instance.DeviceName, strFeature, strWhy));
            }
            catch (Exception ex)
            {
                await App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Synchronous form of LogTransactionAsync. It writes on the given connection with no
        /// transaction and passes failures to App.Database.AddLog.
        /// </summary>
        public static void LogTransaction(SqlConnection scConnection, string strSerialNo, string strFeature, string strWhy)
        {
            try
            {
                InsertPCSLog(scConnection, "Transaction Insert", string.Format("Transaction(s) ({0}) Created on ({1}) by {2} on {3} in {4} for {5}", strSerialNo, DateTime.Now, AppSettings.Instance.Operator.OperatorName, AppSettings.Instance.DeviceName, strFeature, strWhy));
            }
            catch (Exception ex)
            {
                App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Logs a line-pick reset as "Transaction Update". The message labels the line's note,
        /// quantity and weight as the previous values, so what gets recorded is whatever
        /// soOrderDetail holds at the moment of the call.
        /// </summary>
        public static void LogReset(SqlConnection scConnection, SMSOrderDetail soOrderDetail)
        {
            try
            {
                InsertPCSLog(scConnection, "Transaction Update", string.Format("User reset line pick: Order ({0} - {1}), Previous Order Note: ({2}) Previous Qty: ({3}), Previous Wgt: ({4}), on ({5}) by {6} on {7} in Order Picking.", soOrderDetail.OrderID, soOrderDetail.ProductCode, soOrderDetail.OrderItemNote, soOrderDetail.OrderItemQuantity, soOrderDetail.OrderItemWeight, DateTime.Now, AppSettings.Instance.Operator.OperatorName, AppSettings.Instance.DeviceName));
            }
            catch (Exception ex)
            {
                App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Logs a sales pick adjustment as "Sales Update" on a connection it opens itself. Each
        /// figure is shown as old to new, with the first value from soOrderDetail and the second
        /// from soOrderDetailAdjust; quantities 5 and 7, for example, print as "(5 to 7)".
        /// </summary>
        public static void LogAdjustQtyWgt(SMSOrderDetail soOrderDetail, SMSOrderDetail soOrderDetailAdjust)
        {
            try
            {
                InsertPCSLog("Sales Update", string.Format("User adjusted pick qty/wgt: Order ({0} - {1}), Picked Qty: ({2} to {3}) and Picked Weight: ({4} to {5}) ({6}) by {7} on {8} in Order Picking", soOrderDetail.OrderID, soOrderDetail.ProductCode, soOrderDetail.OrderItemQuantity, soOrderDetailAdjust.OrderItemQuantity, soOrderDetail.OrderItemWeight, soOrderDetailAdjust.OrderItemWeight, DateTime.Now, AppSettings.Instance.Operator.OperatorName, AppSettings.Instance.DeviceName));
            }
            catch (Exception ex)
            {
                App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Purchase-order form of the method above. It uses the received quantity and weight of
        /// each OrderDetail and logs them as "Purchase Order Update", again on its own connection.
        /// </summary>
        public static void LogAdjustQtyWgt(OrderDetail soOrderDetail, OrderDetail soOrderDetailAdjust)
        {
            try
            {
                InsertPCSLog("Purchase Order Update", string.Format("User adjusted pick qty/wgt: Purchase Order ({0} - {1}), Recieved Qty: ({2} to {3}) and Recieved Weight: ({4} to {5}) ({6}) by {7} on {8} in Goods Receieved.", soOrderDetail.OrderID, soOrderDetail.ProductCode, soOrderDetail.OrderDetailQtyReceived, soOrderDetailAdjust.OrderDetailQtyReceived, soOrderDetail.OrderDetailQtyWeightReceived, soOrderDetailAdjust.OrderDetailQtyWeightReceived, DateTime.Now, AppSettings.Instance.Operator.OperatorName, AppSettings.Instance.DeviceName));
            }
            catch (Exception ex)
            {
                App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Logs a stocktake upload as "Stocktake Insert" inside the caller's transaction, naming
        /// the stocktake's location description.
        /// </summary>
        public static void LogStocktake(SqlConnection scConnection, SqlTransaction stTransaction, Stocktake sStocktake)
        {
            try
            {
                InsertPCSLog(scConnection, stTransaction, "Stocktake Insert", string.Format("Uploaded stocktake on {0} in location {1} by {2} on device {3}.", DateTime.Now, sStocktake.StockTakeLocationDescription, AppSettings.Instance.Operator.OperatorName, AppSettings.Instance.DeviceName));
            }
            catch (Exception ex)
            {
                App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Async form of LogStocktake. It passes the transaction as the second argument, so the
        /// transaction-first async insert is used.
        /// </summary>
        public static async Task LogStocktakeAsync(SqlConnection scConnection, SqlTransaction stTransaction, Stocktake sStocktake)
        {
            try
            {
                await InsertPCSLogAsync(scConnection, stTransaction, "Stocktake Insert", string.Format("Uploaded stocktake on {0} in location {1} by {2} on device {3}.", DateTime.Now, sStocktake.StockTakeLocationDescription, AppSettings.Instance.Operator.OperatorName, AppSettings.Instance.DeviceName));
            }
            catch (Exception ex)
            {
                await App.Database.AddLog(ex);
            }
        }
    }
}
