/*
 * Reads the key/value rows of the Config table into a DataTable named SMSConfig, and adds a new
 * key/value pair both on the server and in the local App.Database store. The three readers run the
 * same query and differ only in connection handling: one opens and closes its own connection from
 * a connection string, and the other two use a connection the caller supplies. The insert writes
 * to the server first and touches the local store only after the server reports a changed row.
 */
using System;
using System.Data;
using System.Threading.Tasks;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    internal class DBSQLSMSConfig
    {
        /// <summary>
        /// Owns its connection: it opens the connection for this one query and closes it before
        /// returning, so callers need only the connection string.
        /// </summary>
        public static DataTable GetSMSConfigTable(string strConnection)
        {
            DataTable dtbl = new DataTable("SMSConfig");
            string strQuery = "SELECT [fldConfigKey], [fldConfigValue] FROM [Config]";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand cmd = new SqlCommand(strQuery, scConnection))
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    {
                        // Fetch data into a DataTable instead of DataReader
                        daAdapter.Fill(dtbl);
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl; // Return the DataTable containing SMS config data
        }
        /// <summary>
        /// Neither opens nor closes cnn, so the caller owns the connection and its state, and one
        /// connection can serve several queries.
        /// </summary>
        public static DataTable GetSMSConfigTable(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("SMSConfig");
            string strQuery = "SELECT [fldConfigKey], [fldConfigValue] FROM [Config]";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strQuery, cnn))
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    daAdapter.Fill(dtbl);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl;
        }

        /// <summary>
        /// There is no try/catch here, so failures reach the awaiting caller unchanged. The empty
        /// SMSConfig table made above is replaced by the table SqlDataTableReader returns.
        /// </summary>
        public static async Task<DataTable> GetSMSConfigTableAsync(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("SMSConfig");
            string strQuery = "SELECT [fldConfigKey], [fldConfigValue] FROM [Config]";

            using (var cmd = new SqlCommand(strQuery, cnn))
            using (var daAdapter = new SqlDataTableReader(cmd))
            {
                dtbl = await daAdapter.GetDataTableAsync();
            }

            return dtbl;    // Return the DataTable containing SMS config data
        }

        public static async Task<int> InsertSMSConfigAsync(string strConnection, SMSConfig objConfig)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    const string strQuery = "INSERT INTO [CONFIG] ([fldConfigKey], [fldConfigValue]) VALUES (@ConfigKey, @ConfigValue);";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = objConfig.ConfigKey;
                        scCommand.Parameters.Add("@ConfigValue", SqlDbType.NVarChar).Value = objConfig.ConfigValue;

                        // Execute the insert
                        intRowsAffected = scCommand.ExecuteNonQuery();

                        // If insert was successful, also insert the new data into the local database
                        if (intRowsAffected > 0)
                        {
                            // The local copy is written only when the server insert changed at
                            // least one row. If this await throws, the server row stays written
                            // and the exception still reaches the caller.
                            await App.Database.InsertSMSConfig(objConfig);
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRowsAffected;
        }
    }
}
