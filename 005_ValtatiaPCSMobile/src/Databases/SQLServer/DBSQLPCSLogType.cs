/*
 * Reads the LogType table over the SQL Server connection and inserts new log types, copying each
 * inserted row into the local store through App.Database. The read returns every row as one
 * DataTable. Each insert method builds a PCSLogType, runs a parameterised INSERT batch that ends
 * with SELECT SCOPE_IDENTITY(), stores the returned identity in the model and then passes the
 * model to App.Database.InsertLogType, so the local copy carries the server's ID. The insert
 * overloads differ only in whether the new ID is returned and whether the command joins a caller's
 * transaction.
 */
namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    using Valtatia.PCS.Mobile.Databases.Models;
    using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
    using Valtatia.PCS.Mobile.Helpers;
    using System.Data;
    using System.Threading.Tasks;

    public class DBSQLPCSLogType
    {
        public static async Task<DataTable> GetLogTypeTableAsync(SqlConnection cnn)
        {
            DataTable loTable = new DataTable("LogType");
            // There is no filter, so inactive types (fldLogTypeActive false) are returned as well
            // and any filtering is left to callers.
            string sqlStatement = "SELECT [fldLogTypeID],[fldLogTypeDescription],[fldLogTypeActive] FROM [LogType];";

            using (SqlCommand cmd = new SqlCommand(sqlStatement, cnn))
            {
                using (SqlDataTableReader daAdapter = new SqlDataTableReader(cmd))
                {
                    loTable = await daAdapter.GetDataTableAsync().ConfigureAwait(true);
                }
            }

            return loTable;
        }

        public static async Task<long> InsertLogTypeAsync(SqlConnection scConnection, string strfldLogTypeDescription, bool blnfldLogTypeActive)
        {
            // The -1 marks the ID as not yet assigned; it is overwritten with the server's
            // identity before the local insert.
            PCSLogType plt = new PCSLogType()
            {
                fldLogTypeID = -1,
                fldLogTypeDescription = strfldLogTypeDescription,
                fldLogTypeActive = blnfldLogTypeActive,
            };

            // Both statements run in one batch on the same command, so SCOPE_IDENTITY() reports
            // the identity generated by this INSERT and not one from another scope.
            string sqlStatement = "INSERT INTO [LogType] ([fldLogTypeDescription],[fldLogTypeActive]) " +
                            "VALUES (@fldLogTypeDescription, @fldLogTypeActive); SELECT SCOPE_IDENTITY();";

            using (SqlCommand scCommand = new SqlCommand(sqlStatement, scConnection))
            {
                scCommand.Parameters.Add("@fldLogTypeDescription", SqlDbType.NVarChar).Value = plt.fldLogTypeDescription;
                scCommand.Parameters.Add("@fldLogTypeActive", SqlDbType.Bit).Value = plt.fldLogTypeActive;

                // The scalar goes through its string form into Converters.ConvertToLong; for
                // example, a returned identity of 42 becomes 42 and replaces the -1.
                plt.fldLogTypeID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());

                // The local write only runs after the server insert has returned an ID, because an
                // exception from ExecuteScalar skips this line; a failure here leaves the server
                // row in place.
                await App.Database.InsertLogType(plt);
            }

            return plt.fldLogTypeID;
        }

        /// <summary>
        /// Completes once the server insert and the local copy are written; failures reach the
        /// caller through the returned task.
        /// </summary>
        public static async Task InsertLogType(SqlConnection scConnection,
                                 string strfldLogTypeDescription, bool blnfldLogTypeActive)
        {
            PCSLogType plt = new PCSLogType()
            {
                fldLogTypeID = -1,
                fldLogTypeDescription = strfldLogTypeDescription,
                fldLogTypeActive = blnfldLogTypeActive,
            };

            string sqlStatement = "INSERT INTO [LogType] ([fldLogTypeDescription],[fldLogTypeActive]) " +
                            "VALUES (@fldLogTypeDescription, @fldLogTypeActive); SELECT SCOPE_IDENTITY();";

            using (SqlCommand scCommand = new SqlCommand(sqlStatement, scConnection))
            {
                scCommand.Parameters.Add("@fldLogTypeDescription", SqlDbType.NVarChar).Value = plt.fldLogTypeDescription;
                scCommand.Parameters.Add("@fldLogTypeActive", SqlDbType.Bit).Value = plt.fldLogTypeActive;

                plt.fldLogTypeID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());

                await App.Database.InsertLogType(plt);
            }
        }

        /// <summary>
        /// This works like the overload above, but the command is enlisted in stTransaction, and
        /// the local copy is written before the caller commits or rolls back.
        /// </summary>
        public static async Task InsertLogType(SqlConnection scConnection, SqlTransaction stTransaction,
                                 string strfldLogTypeDescription, bool blnfldLogTypeActive)
        {
            PCSLogType plt = new PCSLogType()
            {
                fldLogTypeID = -1,
                fldLogTypeDescription = strfldLogTypeDescription,
                fldLogTypeActive = blnfldLogTypeActive,
            };

            string sqlStatement = "INSERT INTO [LogType] ([fldLogTypeDescription],[fldLogTypeActive]) " +
                            "VALUES (@fldLogTypeDescription, @fldLogTypeActive); SELECT SCOPE_IDENTITY();";

            using (SqlCommand scCommand = new SqlCommand(sqlStatement, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldLogTypeDescription", SqlDbType.NVarChar).Value = plt.fldLogTypeDescription;
                scCommand.Parameters.Add("@fldLogTypeActive", SqlDbType.Bit).Value = plt.fldLogTypeActive;

                plt.fldLogTypeID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());

                await App.Database.InsertLogType(plt);
            }
        }


    }
}
