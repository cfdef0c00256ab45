/*
 * Marks sub-operations as recalled by running a command text stored in the application resources,
 * stamping each row with the current operator's code and the device's local time at the moment of
 * the call. Single-ID overloads use the "RecallSubOpLog" text with an @SubOperationID parameter.
 * The multi-row variants take "RecallSubOpLogNoWhere" and splice their own filter in where the
 * word WHERE appears. Overloads differ in whether they reuse the caller's connection, join the
 * caller's transaction, run asynchronously, or open and close a connection of their own. Each
 * returns the count reported by ExecuteNonQuery.
 */
using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using mpe = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLSubOperationDeleted
    {
        #region recall

        /// <summary>
        /// Runs on the caller's connection, which this method neither opens nor closes, so it must
        /// already be open. The operator code is read from AppSettings at call time, so an operator
        /// must be set before calling.
        /// </summary>
        public static int RecallSubOp(mpe.SqlConnection scConnection, long lngSubOperationID)
        {
            int res = 0;
            string sqlcomm = App.Current.Resources["RecallSubOpLog"].ToString();
            using (var scCommand = new mpe.SqlCommand(sqlcomm, scConnection))
            {
                scCommand.Parameters.Add("@SubOperationID", System.Data.SqlDbType.BigInt).Value = lngSubOperationID;
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@fldSubOperationDeletedDate", System.Data.SqlDbType.DateTime).Value = DateTime.Now;
                res = scCommand.ExecuteNonQuery();
            }
            return res;
        }

        /// <summary>
        /// Behaves like the synchronous overload but awaits ExecuteNonQueryAsync. No transaction is
        /// attached to the command.
        /// </summary>
        public static async Task<int> RecallSubOpAsync(mpe.SqlConnection scConnection, long lngSubOperationID)
        {
            int res = 0;
            string sqlcomm = App.Current.Resources["RecallSubOpLog"].ToString();
            using (var scCommand = new mpe.SqlCommand(sqlcomm, scConnection))
            {
                scCommand.Parameters.Add("@SubOperationID", System.Data.SqlDbType.BigInt).Value = lngSubOperationID;
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@fldSubOperationDeletedDate", System.Data.SqlDbType.DateTime).Value = DateTime.Now;
                res = await scCommand.ExecuteNonQueryAsync();
            }
            return res;
        }

        /// <summary>
        /// Enlists the command in the caller's transaction, so the recall becomes permanent only
        /// when the caller commits and is undone if the caller rolls back.
        /// </summary>
        public static async Task<int> RecallSubOpAsync(mpe.SqlConnection scConnection, mpe.SqlTransaction stTransaction, long lngSubOperationID)
        {
            int res = 0;
            string sqlcomm = App.Current.Resources["RecallSubOpLog"].ToString();
            using (var scCommand = new mpe.SqlCommand(sqlcomm, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@SubOperationID", System.Data.SqlDbType.BigInt).Value = lngSubOperationID;
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@fldSubOperationDeletedDate", System.Data.SqlDbType.DateTime).Value = DateTime.Now;
                res = await scCommand.ExecuteNonQueryAsync();
            }
            return res;
        }

        /// <summary>
        /// Builds one statement for many IDs by substituting the WHERE keyword with an IN list. For
        /// example, IDs 5 and 9 give "WHERE fldSubOperationID IN (5, 9);", and an empty list yields
        /// "IN ();". The IDs are written into the text as numbers rather than bound as parameters.
        /// Replace acts on every occurrence of WHERE in the resource text, and the appended
        /// semicolon ends the statement there.
        /// </summary>
        public static async Task<int> RecallSubOpsAsync(mpe.SqlConnection scConnection, mpe.SqlTransaction stTransaction, List<long> lstSubOperationIDs)
        {
            int res = 0;
            string strSqlComm = App.Current.Resources["RecallSubOpLogNoWhere"].ToString();
            strSqlComm = strSqlComm.Replace("WHERE", "WHERE fldSubOperationID IN (" + string.Join(", ", lstSubOperationIDs) + ");");
            using (mpe.SqlCommand scCommand = new mpe.SqlCommand(strSqlComm, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@fldSubOperationDeletedDate", System.Data.SqlDbType.DateTime).Value = DateTime.Now;
                res = await scCommand.ExecuteNonQueryAsync();
            }
            return res;
        }

        /// <summary>
        /// Uses the same splicing as RecallSubOpsAsync but filters on fldSubOperationTransactionID,
        /// so every sub-operation belonging to any listed transaction ID is recalled in one
        /// statement.
        /// </summary>
        public static async Task<int> RecallSubOpsBySerial(mpe.SqlConnection scConnection, mpe.SqlTransaction stTransaction, List<long> lstSerialIDs)
        {
            int res = 0;
            string selcomm = App.Current.Resources["RecallSubOpLogNoWhere"].ToString();
            selcomm = selcomm.Replace("WHERE", "WHERE fldSubOperationTransactionID IN (" + string.Join(", ", lstSerialIDs) + ");");
            using (var scCommand = new mpe.SqlCommand(selcomm, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@fldSubOperationDeletedDate", System.Data.SqlDbType.DateTime).Value = DateTime.Now;
                res = await scCommand.ExecuteNonQueryAsync();
            }
            return res;
        }

        public static async Task<int> RecallSubOpsBySerial(mpe.SqlConnection scConnection, mpe.SqlTransaction stTransaction, long lngTransactionID)
        {
            int res = 0;
            string selcomm = App.Current.Resources["RecallSubOpLogNoWhere"].ToString();
            selcomm = selcomm.Replace("WHERE", "WHERE fldSubOperationTransactionID = @fldSubOperationTransactionID;");
            using (var scCommand = new mpe.SqlCommand(selcomm, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@fldSubOperationDeletedDate", System.Data.SqlDbType.DateTime).Value = DateTime.Now;
                scCommand.Parameters.Add("@fldSubOperationTransactionID", System.Data.SqlDbType.BigInt).Value = lngTransactionID;

                res = await scCommand.ExecuteNonQueryAsync();
            }
            return res;
        }

        /// <summary>
        /// Opens its own connection from MyDeclaration.SQLConnectionString, runs the recall and
        /// closes the connection. If the command throws, the using block still disposes the
        /// connection.
        /// </summary>
        public static int RecallSubOp(long lngSubOperationID)
        {
            int res = 0;
            using (var scConnection = new mpe.SqlConnection(MyDeclaration.SQLConnectionString))
            {
                scConnection.Open();
                string sqlcomm = App.Current.Resources["RecallSubOpLog"].ToString();
                using (var scCommand = new mpe.SqlCommand(sqlcomm, scConnection))
                {
                    scCommand.Parameters.Add("@SubOperationID", System.Data.SqlDbType.BigInt).Value = lngSubOperationID;
                    scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    scCommand.Parameters.Add("@fldSubOperationDeletedDate", System.Data.SqlDbType.DateTime).Value = DateTime.Now;
                    res = scCommand.ExecuteNonQuery();
                }
                scConnection.Close();
            }
            return res;
        }

        #endregion
    }
}
