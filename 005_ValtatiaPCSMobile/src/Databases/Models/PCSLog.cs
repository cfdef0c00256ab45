/*
 * Holds one operator log entry and writes entries to the server's Log table, either one at a time
 * through a parameterised INSERT or as a batch through a bulk copy. The synchronous and
 * asynchronous Insert pairs use the same SQL. In each pair, the overload taking a connection
 * string opens its own connection, passes it to the overload taking an open connection, and closes
 * it afterwards. The same class also serves as a local SQLite row, keyed by a GUID.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using SQLite;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class PCSLog
    {
        public long fldLogID { get; set; }
        public DateTime fldLogDateTime { get; set; }
        public long fldOperatorCode { get; set; }
        public string fldLogDescription { get; set; }
        public long fldLogTypeID { get; set; }
        /// <summary>
        /// Local SQLite key; every new instance gets its own fresh GUID without any action by the
        /// caller.
        /// </summary>
        [PrimaryKey]
        public Guid PCSLogGuid { get; set; } = Guid.NewGuid();

        public PCSLog()
        {

        }

        /// <summary>
        /// Needs a connection that is already open. The four values are sent as named parameters
        /// instead of being written into the SQL text, and whatever scalar the command yields is
        /// converted to long and returned.
        /// </summary>
        public static long Insert(SqlConnection scConnection, DateTime dtfldLogDateTime, long lngfldOperatorCode, string strfldLogDescription, long lngfldLogTypeID)
        {
            // The -1 is only a starting value: it is replaced by the converted scalar unless the
            // command throws, in which case the exception propagates.
            var intResult = -1L;

            using (var scCommand = new SqlCommand("INSERT INTO [Log] ([fldLogDateTime],[fldOperatorCode],[fldLogDescription],[fldLogTypeID]) VALUES (@fldLogDateTime,@fldOperatorCode,@fldLogDescription,@fldLogTypeID);", scConnection))
            {
                scCommand.Parameters.Add("@fldLogDateTime", dtfldLogDateTime);
                scCommand.Parameters.Add("@fldOperatorCode", lngfldOperatorCode);
                scCommand.Parameters.Add("@fldLogDescription", strfldLogDescription);
                scCommand.Parameters.Add("@fldLogTypeID", lngfldLogTypeID);

                intResult = Convert.ToInt64(scCommand.ExecuteScalar());
            }

            return intResult;
        }
        public static long Insert(string strConnection, DateTime dtfldLogDateTime, long lngfldOperatorCode, string strfldLogDescription, long lngfldLogTypeID)
        {
            long lngLogID = -1;

            // The using block disposes the connection even when the insert throws, so the explicit
            // Close runs only on success.
            using (var scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                lngLogID = Insert(scConnection, dtfldLogDateTime, lngfldOperatorCode, strfldLogDescription, lngfldLogTypeID);
                scConnection.Close();
            }

            return lngLogID;
        }
        public static async Task<long> InsertAsync(SqlConnection scConnection, DateTime dtfldLogDateTime, long lngfldOperatorCode, string strfldLogDescription, long lngfldLogTypeID)
        {
            var intResult = -1L;
            var strSQLQuery = "INSERT INTO [Log] ([fldLogDateTime],[fldOperatorCode],[fldLogDescription],[fldLogTypeID]) VALUES (@fldLogDateTime,@fldOperatorCode,@fldLogDescription,@fldLogTypeID);";

            using (var scCommand = new SqlCommand(strSQLQuery, scConnection))
            {
                scCommand.Parameters.Add("@fldLogDateTime", dtfldLogDateTime);
                scCommand.Parameters.Add("@fldOperatorCode", lngfldOperatorCode);
                scCommand.Parameters.Add("@fldLogDescription", strfldLogDescription);
                scCommand.Parameters.Add("@fldLogTypeID", lngfldLogTypeID);

                intResult = Convert.ToInt64(await scCommand.ExecuteScalarAsync());
            }

            return intResult;
        }
        public static async Task<long> InsertAsync(string strConnection, DateTime dtfldLogDateTime, long lngfldOperatorCode, string strfldLogDescription, long lngfldLogTypeID)
        {
            long lngLogID = -1;

            // The connection must stay open until the awaited insert finishes, because the command
            // runs on it; the using block then disposes it.
            using (var scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                lngLogID = await InsertAsync(scConnection, dtfldLogDateTime, lngfldOperatorCode, strfldLogDescription, lngfldLogTypeID);

                scConnection.Close();
            }

            return lngLogID;
        }
        /// <summary>
        /// Builds an in-memory DataTable whose column names match the Log table and adds one row
        /// per list item, in list order. The whole table is then handed to
        /// SqlBulkOperations.BulkInsert in a single call; an empty list still produces an empty
        /// table that is passed on.
        /// </summary>
        public static void BulkInsert(SqlConnection scConnection, List<PCSLog> lstLogs)
        {
            DataRow drNewRow;
            DataTable dtBulkInsertPrints = new DataTable();


            dtBulkInsertPrints.Columns.Add("fldLogID", typeof(long));
            dtBulkInsertPrints.Columns.Add("fldLogDateTime", typeof(DateTime));
            dtBulkInsertPrints.Columns.Add("fldOperatorCode", typeof(long));
            dtBulkInsertPrints.Columns.Add("fldLogDescription", typeof(string));
            dtBulkInsertPrints.Columns.Add("fldLogTypeID", typeof(long));

            foreach (PCSLog Log in lstLogs)
            {
                drNewRow = dtBulkInsertPrints.NewRow();

                // fldLogID is copied as well, so items that were never given an ID carry the
                // default 0.
                drNewRow["fldLogID"] = Log.fldLogID;
                drNewRow["fldLogDateTime"] = Log.fldLogDateTime;
                drNewRow["fldOperatorCode"] = Log.fldOperatorCode;
                drNewRow["fldLogDescription"] = Log.fldLogDescription;
                drNewRow["fldLogTypeID"] = Log.fldLogTypeID;

                dtBulkInsertPrints.Rows.Add(drNewRow);
            }

            // Passes the target name "Log", a one-element array naming fldLogID, an empty array
            // and false unchanged to SqlBulkOperations.
            SqlBulkOperations.BulkInsert(scConnection, "Log", new string[] { "fldLogID" }, new string[] { }, dtBulkInsertPrints, false);
        }
    }
}
