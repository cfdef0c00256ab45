/*
 * Reads and writes rows of the CONFIG table, a key, value and description store looked up by
 * fldConfigKey, using the SqlConnection and SqlCommand types from the WebService namespace.
 * Methods that take a connection string open and close their own connection. Methods that take a
 * SqlConnection use it as given and never open or close it, so the caller must open it first and
 * owns it. The insert and update methods pass the written Config on to App.Database only when the
 * server reports at least one changed row. GetConfigAsync pairs a lookup with InsertConfigAsync,
 * so a missing key is created from defaults the caller supplies.
 */
using System;
using System.Data;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// The class has only static methods and no fields, so each call depends only on its arguments
    /// and the database.
    /// </summary>
    class DBSQLConfig
    {
        /// <summary>
        /// Opens a connection from strConnection and fills a DataTable named "Config" with the key,
        /// value and description of every CONFIG row. There is no WHERE clause, so the whole table
        /// is loaded.
        /// </summary>
        public static DataTable GetConfigTable(string strConnection)
        {
            DataTable dtbl = new DataTable("Config");
            string strQuery = "SELECT [fldConfigKey], [fldConfigValue], [ConfigDescription] FROM [CONFIG]";

            try
            {
                // The using block still disposes the connection when Fill throws, because in that
                // case the explicit Close further down is skipped.
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {

                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {

                        using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scCommand))
                        {

                            sdaAdapter.Fill(dtbl);

                        }

                    }

                    scConnection.Close();

                }

            }
            catch (Exception ex)
            {

                // The exception goes back to the caller, so on failure no table is returned.
                throw ex;

            }

            return dtbl;

        }

        /// <summary>
        /// Runs the same query as the string overload, but on a connection the caller has already
        /// opened. The connection is not closed here.
        /// </summary>
        public static DataTable GetConfigTable(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("Config");
            string strQuery = "SELECT [fldConfigKey], [fldConfigValue], [ConfigDescription] FROM [CONFIG]";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strQuery, cnn))
                {
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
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
        /// Async form for a connection the caller owns. The "Config" table created first is
        /// replaced by whatever SqlDataTableReader.GetDataTableAsync returns, so the returned
        /// table's name comes from that reader. There is no try/catch, so failures reach the caller
        /// directly.
        /// </summary>
        public static async Task<DataTable> GetConfigTableAsync(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("Config");
            string strQuery = "SELECT [fldConfigKey], [fldConfigValue], [ConfigDescription] FROM [CONFIG]";

            using (SqlCommand cmd = new SqlCommand(strQuery, cnn))
            {
                using (SqlDataTableReader daAdapter = new SqlDataTableReader(cmd))
                    dtbl = await daAdapter.GetDataTableAsync();
            }

            return dtbl;
        }

        /// <summary>
        /// Inserts one CONFIG row on a connection it opens itself and returns the row count from
        /// ExecuteNonQuery. All three fields are sent as NVarChar parameters rather than being
        /// written into the SQL text.
        /// </summary>
        public static async Task<int> InsertConfigAsync(string strConnection, Config objConfig)
        {

            int intRowsAffected = 0;

            try
            {

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {

                    // The connection must be open before the command below is built and executed
                    // on it.
                    scConnection.Open();

                    string strQuery = "INSERT INTO [CONFIG] ([fldConfigKey], [fldConfigValue], [ConfigDescription]) VALUES (@ConfigKey, @ConfigValue, @ConfigDescription);";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {

                        scCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = objConfig.ConfigKey;
                        scCommand.Parameters.Add("@ConfigValue", SqlDbType.NVarChar).Value = objConfig.ConfigValue;
                        scCommand.Parameters.Add("@ConfigDescription", SqlDbType.NVarChar).Value = objConfig.ConfigDescription;

                        intRowsAffected = scCommand.ExecuteNonQuery();

                        // The local copy is written only after the server has changed a row. For
                        // example, 1 affected row calls App.Database.InsertConfig, while 0 skips
                        // it, so the local store does not get a row the server lacks.
                        if (intRowsAffected > 0)
                            await App.Database.InsertConfig(objConfig);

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

        /// <summary>
        /// Performs the same insert on a connection the caller has already opened, and leaves it
        /// open afterwards. GetConfigAsync uses this overload to create keys that do not exist yet.
        /// </summary>
        public static async Task<int> InsertConfigAsync(SqlConnection scConnection, Config objConfig)
        {

            int intRowsAffected = 0;

            try
            {

                string strQuery = "INSERT INTO [CONFIG] ([fldConfigKey], [fldConfigValue], [ConfigDescription]) VALUES (@ConfigKey, @ConfigValue, @ConfigDescription);";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {

                    scCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = objConfig.ConfigKey;
                    scCommand.Parameters.Add("@ConfigValue", SqlDbType.NVarChar).Value = objConfig.ConfigValue;
                    scCommand.Parameters.Add("@ConfigDescription", SqlDbType.NVarChar).Value = objConfig.ConfigDescription;

                    intRowsAffected = scCommand.ExecuteNonQuery();

                    if (intRowsAffected > 0)
                        await App.Database.InsertConfig(objConfig);

                }

            }
            catch (Exception ex)
            {

                throw ex;

            }

            return intRowsAffected;

        }

        /// <summary>
        /// Sets the value and description of the row whose key equals objConfig.ConfigKey; the key
        /// itself never changes. An unknown key affects 0 rows: nothing is inserted and
        /// App.Database.UpdateConfig is not called.
        /// </summary>
        public static async Task<int> UpdateConfigAsync(SqlConnection scConnection, Config objConfig)
        {

            int intRowsAffected = 0;

            try
            {

                string strQuery = "UPDATE [CONFIG] SET [fldConfigValue] = @ConfigValue, [ConfigDescription] = @ConfigDescription WHERE [fldConfigKey] = @ConfigKey;";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {

                    scCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = objConfig.ConfigKey;
                    scCommand.Parameters.Add("@ConfigValue", SqlDbType.NVarChar).Value = objConfig.ConfigValue;
                    scCommand.Parameters.Add("@ConfigDescription", SqlDbType.NVarChar).Value = objConfig.ConfigDescription;

                    intRowsAffected = scCommand.ExecuteNonQuery();

                    if (intRowsAffected > 0)
                        await App.Database.UpdateConfig(objConfig);

                }

            }
            catch (Exception ex)
            {

                throw ex;

            }

            return intRowsAffected;

        }

        /// <summary>
        /// Changes only fldConfigValue for strKey, on a connection it opens itself, and returns the
        /// affected-row count (0 when the key is absent). Unlike UpdateConfigAsync, it leaves
        /// App.Database untouched.
        /// </summary>
        public static int UpdateValue(string strConnection, string strKey, string strVal)
        {

            int intRowsAffected = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {

                // Open runs before the try, so a failed open propagates without reaching the
                // finally. Once the connection is open, the finally closes it whether or not the
                // update succeeds.
                scConnection.Open();

                try
                {

                    using (SqlCommand scCommand = new SqlCommand("UPDATE [CONFIG] SET [fldConfigValue] = @ConfigValue WHERE [fldConfigKey] = @ConfigKey;", scConnection))
                    {

                        scCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = strKey;
                        scCommand.Parameters.Add("@ConfigValue", SqlDbType.NVarChar).Value = strVal;

                        intRowsAffected = scCommand.ExecuteNonQuery();

                    }

                }
                catch (Exception ex)
                {

                    throw ex;

                }
                finally
                {

                    scConnection.Close();

                }

            }

            return intRowsAffected;

        }

        /// <summary>
        /// Same single-column update on a connection the caller has already opened; the connection
        /// is left open.
        /// </summary>
        public static int UpdateValue(SqlConnection scConnection, string strKey, string strVal)
        {

            int intRowsAffected = 0;

            try
            {

                using (SqlCommand scCommand = new SqlCommand("UPDATE [CONFIG] SET [fldConfigValue] = @ConfigValue WHERE [fldConfigKey] = @ConfigKey;", scConnection))
                {

                    scCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = strKey;
                    scCommand.Parameters.Add("@ConfigValue", SqlDbType.NVarChar).Value = strVal;

                    intRowsAffected = scCommand.ExecuteNonQuery();

                }

            }
            catch (Exception ex)
            {

                throw ex;

            }

            return intRowsAffected;

        }

        /// <summary>
        /// Returns the stored value for strKey as text, or the initial empty string when no row
        /// matches. From the result alone, a missing key cannot be told apart from a stored empty
        /// value. Only the first column of the first row is read.
        /// </summary>
        public static string GetValue(SqlConnection scConnection, string strKey)
        {

            string strVal = "";

            try
            {

                using (SqlCommand scCommand = new SqlCommand("SELECT [fldConfigValue] FROM [CONFIG] WHERE [fldConfigKey] = @ConfigKey;", scConnection))
                {

                    scCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = strKey;

                    using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                    {

                        try
                        {

                            // HasRows is checked before Read, so an empty result leaves strVal as
                            // "".
                            if (sdrReader.HasRows == true && sdrReader.Read() == true)
                                strVal = sdrReader[0].ToString();

                        }
                        finally
                        {

                            // Closing the reader in the finally releases it even if ToString
                            // throws, before the connection is used again.
                            sdrReader.Close();

                        }

                    }

                }

            }
            catch (Exception ex)
            {

                throw ex;

            }

            return strVal;

        }

        /// <summary>
        /// Returns the Config for strKey, creating it first if no row matches. In that case a
        /// Config built from strKey, strVal and strDesc is inserted through InsertConfigAsync and
        /// returned. strVal and strDesc are used only when the key is missing. For an existing key,
        /// the stored value and description are returned and the supplied defaults are ignored.
        /// </summary>
        public static async Task<Config> GetConfigAsync(SqlConnection scConnection, string strKey, string strVal, string strDesc)
        {

            Config cConfig = null;

            string strQuery = "SELECT fldConfigKey, fldConfigValue, ConfigDescription FROM [CONFIG] WHERE fldConfigKey = @ConfigKey;";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {

                scCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = strKey;

                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {

                    try
                    {

                        if (sdrReader.HasRows == true)
                        {

                            // Builds the Config from the current row, with column positions
                            // resolved by Config.Ordinals from the same reader.
                            if (sdrReader.Read() == true)
                                cConfig = new Config(sdrReader, new Config.Ordinals(sdrReader));

                        }
                        else
                        {

                            // The defaults become the stored row. The insert's row count is not
                            // checked, so the object built here is returned either way.
                            cConfig = new Config { ConfigKey = strKey, ConfigValue = strVal, ConfigDescription = strDesc };

                            await InsertConfigAsync(scConnection, cConfig);

                        }

                    }
                    finally
                    {

                        sdrReader.Close();

                    }

                }

            }

            return cConfig;

        }

    }
}
