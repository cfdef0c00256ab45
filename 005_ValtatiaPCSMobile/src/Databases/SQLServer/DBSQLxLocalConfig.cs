/*
 * Reads and writes rows of the xLocalConfig table, which holds key/value settings scoped by
 * machine and group. Methods taking a connection string open and close their own connection for
 * each call. Methods taking a connection object run on it as given and leave opening and closing
 * to the caller. Lookups return either a whole DataTable filtered by machine and group, or the
 * single LocalConfigValue for a key, with null when nothing matches. SetDefault chains the async
 * existence check to Insert, so a key is seeded for a machine only when it has no row yet.
 */
using System;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;


namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Holds only static members, so it keeps no state between calls; every method builds its own
    /// command and parameters from scratch.
    /// </summary>
    public class DBSQLxLocalConfig
    {
        /// <summary>
        /// Opens its own connection from the string and closes it before returning. The DataTable
        /// is named xLocalConfig and is filled from the query, which selects seven columns. A
        /// machine and group pair with no rows yields an empty table, not null.
        /// </summary>
        public static DataTable GetxLocalConfigTable(string strConnection, string strLocalConfigMachine, string strLocalConfigGroup)
        {
            DataTable dtReturn = new DataTable("xLocalConfig");

            // Both WHERE conditions must hold, so rows stored for another machine, or for the same
            // machine under a different group, are left out.
            string strSQL = @"SELECT [LocalConfigID]"
                 + ",[LocalConfigKey]"
                 + ",[LocalConfigValue]"
                 + ",[LocalConfigDescription]"
                 + ",[LocalConfigMachine]"
                 + ",[EmployeeID]"
                 + ",[LocalConfigGroup]"
                 + " FROM [xLocalConfig] WHERE LocalConfigMachine = @LocalConfigMachine AND LocalConfigGroup = @LocalConfigGroup;";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@LocalConfigMachine", SqlDbType.NVarChar).Value = strLocalConfigMachine;
                        scCommand.Parameters.Add("@LocalConfigGroup", SqlDbType.NVarChar).Value = strLocalConfigGroup;

                        using (SqlDataAdapter sda = new SqlDataAdapter(scCommand))
                        {
                            sda.Fill(dtReturn);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtReturn;
        }
        /// <summary>
        /// Runs the same query as the connection-string overload and returns the same result, but
        /// uses the caller's connection and neither opens nor closes it. Opening it beforehand and
        /// disposing of it afterwards is left to the caller.
        /// </summary>
        public static DataTable GetxLocalConfigTable(SqlConnection cnn, string strLocalConfigMachine, string strLocalConfigGroup)
        {
            DataTable dtReturn = new DataTable("xLocalConfig");

            string strSQL = @"SELECT [LocalConfigID]"
                 + ",[LocalConfigKey]"
                 + ",[LocalConfigValue]"
                 + ",[LocalConfigDescription]"
                 + ",[LocalConfigMachine]"
                 + ",[EmployeeID]"
                 + ",[LocalConfigGroup]"
                 + " FROM [xLocalConfig] WHERE LocalConfigMachine = @LocalConfigMachine AND LocalConfigGroup = @LocalConfigGroup;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSQL, cnn))
                {
                    scCommand.Parameters.Add("@LocalConfigMachine", SqlDbType.NVarChar).Value = strLocalConfigMachine;
                    scCommand.Parameters.Add("@LocalConfigGroup", SqlDbType.NVarChar).Value = strLocalConfigGroup;

                    using (SqlDataAdapter sda = new SqlDataAdapter(scCommand))
                    {
                        sda.Fill(dtReturn);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtReturn;
        }
        /// <summary>
        /// Looks a key up across every machine. With no machine filter, a key stored for several
        /// machines matches several rows, and only the first row read is returned. There is no
        /// ORDER BY to decide which row that is. Returns null when no row matches.
        /// </summary>
        public static string GetxLocalConfig(string strConnection, string strLocalConfigKey)
        {
            string strReturn = null;
            string strSQL = "SELECT [LocalConfigValue] FROM [xLocalConfig] WHERE [LocalConfigKey] = @LocalConfigKey;";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@LocalConfigKey", SqlDbType.NVarChar).Value = strLocalConfigKey;

                        using (SqlDataReader sdr = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // HasRows stops the Read on an empty result, leaving strReturn
                                // null; at most one row is ever read.
                                if (sdr.HasRows && sdr.Read())
                                {
                                    strReturn = sdr["LocalConfigValue"].ToString();
                                }
                            }
                            finally
                            {
                                sdr.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return strReturn;
        }
        /// <summary>
        /// Same lookup narrowed to one machine, opening its own connection from the string. A null
        /// result means the key has no row for that machine.
        /// </summary>
        public static string GetxLocalConfig(string strConnection, string strLocalConfigKey, string strMachine)
        {
            string strReturn = null;
            string strSQL = "SELECT [LocalConfigValue] FROM [xLocalConfig] WHERE [LocalConfigKey] = @LocalConfigKey AND [LocalConfigMachine] = @LocalConfigMachine;";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@LocalConfigKey", SqlDbType.NVarChar).Value = strLocalConfigKey;
                        scCommand.Parameters.Add("@LocalConfigMachine", SqlDbType.NVarChar).Value = strMachine;

                        using (SqlDataReader sdr = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdr.HasRows && sdr.Read())
                                {
                                    strReturn = sdr["LocalConfigValue"].ToString();
                                }
                            }
                            finally
                            {
                                sdr.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return strReturn;
        }
        /// <summary>
        /// Seeds a setting without overwriting it: when the key and machine already have a row,
        /// that row's value, description and group are left as they are. Example: calling
        /// SetDefault with key K, value 1 and machine M after a K/M row with value 5 exists does
        /// nothing, so K stays 5 for M.
        /// </summary>
        public static async Task SetDefault(SqlConnection scConnection, string strKey, string strValue, string strMachine, string strDesc, string strGroup)
        {
             if (!await XLocalConfigExistsAsync(scConnection, strKey, strMachine))
            {
                 // Arguments are reordered to match Insert's signature (key, value, description,
                 // machine, employee, group), and EmployeeID is passed as null. Insert runs
                 // synchronously here and the ID it returns is discarded.
                 Insert(scConnection, strKey, strValue, strDesc, strMachine, null, strGroup);
            }
        }
        /// <summary>
        /// Async counterpart of the key-and-machine lookup. It runs on a caller-supplied
        /// connection, which it does not open or close. A null result means no matching row.
        /// </summary>
        public static async Task<string> GetxLocalConfigAsync(SqlConnection cnn, string strLocalConfigKey, string strMachine)
        {
            string strReturn = null;
            string strSQL = "SELECT [LocalConfigValue] FROM [xLocalConfig] WHERE [LocalConfigKey] = @LocalConfigKey AND [LocalConfigMachine] = @LocalConfigMachine;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, cnn))
            {
                scCommand.Parameters.Add("@LocalConfigKey", SqlDbType.NVarChar).Value = strLocalConfigKey;
                scCommand.Parameters.Add("@LocalConfigMachine", SqlDbType.NVarChar).Value = strMachine;

                using (SqlDataReader sdr = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (sdr.HasRows && sdr.Read())
                        {
                            strReturn = sdr["LocalConfigValue"].ToString();
                        }
                    }
                    finally
                    {
                        sdr.Close();
                    }
                }
            }

            return strReturn;
        }
        /// <summary>
        /// Answers only by whether the query returned any row, without reading values, so a row
        /// whose LocalConfigValue is NULL still counts as existing. Duplicate rows for the same key
        /// and machine also simply report true.
        /// </summary>
        public static async Task<bool> XLocalConfigExistsAsync(SqlConnection cnn, string strLocalConfigKey, string strMachine)
        {
            bool blnReturn = false;
            string strSQL = "SELECT [LocalConfigValue] FROM [xLocalConfig] WHERE [LocalConfigKey] = @LocalConfigKey AND [LocalConfigMachine] = @LocalConfigMachine;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, cnn))
            {
                scCommand.Parameters.Add("@LocalConfigKey", SqlDbType.NVarChar).Value = strLocalConfigKey;
                scCommand.Parameters.Add("@LocalConfigMachine", SqlDbType.NVarChar).Value = strMachine;

                using (SqlDataReader sdr = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        blnReturn = sdr.HasRows;
                    }
                    finally
                    {
                        sdr.Close();
                    }
                }
            }

            return blnReturn;
        }
        /// <summary>
        /// Writes one row on the caller's connection, without opening or closing it. Returns the ID
        /// it generated with Guid.NewGuid, so callers learn the new row's key without re-reading
        /// the table.
        /// </summary>
        internal static Guid Insert(SqlConnection scConnection
            , string strLocalConfigKey
            , string strLocalConfigValue
            , string strLocalConfigDescription
            , string strLocalConfigMachine
            , decimal? decEmployeeID
          , string strLocalConfigGroup)
        {
            string strSQL = "INSERT INTO [xLocalConfig] ([LocalConfigID], [LocalConfigKey], [LocalConfigValue], [LocalConfigDescription], [LocalConfigMachine], [EmployeeID], [LocalConfigGroup]) "
                + "VALUES (@LocalConfigID, @LocalConfigKey, @LocalConfigValue, @LocalConfigDescription, @LocalConfigMachine, @EmployeeID, @LocalConfigGroup)";

            // The ID is created before the command so that the same value is both sent as
            // @LocalConfigID and returned to the caller.
            Guid guiLocalConfigID = Guid.NewGuid();

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.CommandTimeout = 30;

                scCommand.Parameters.Add("@LocalConfigID", SqlDbType.UniqueIdentifier).Value = guiLocalConfigID;

                // Each null argument is sent as DBNull.Value so its column is stored as SQL NULL
                // rather than an empty string. The same pattern repeats for every field below.
                if (strLocalConfigKey == null)
                {
                    scCommand.Parameters.Add("@LocalConfigKey", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@LocalConfigKey", SqlDbType.NVarChar).Value = strLocalConfigKey;
                }
                if (strLocalConfigValue == null)
                {
                    scCommand.Parameters.Add("@LocalConfigValue", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@LocalConfigValue", SqlDbType.NVarChar).Value = strLocalConfigValue;
                }
                if (strLocalConfigDescription == null)
                {
                    scCommand.Parameters.Add("@LocalConfigDescription", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@LocalConfigDescription", SqlDbType.NVarChar).Value = strLocalConfigDescription;
                }
                if (strLocalConfigMachine == null)
                {
                    scCommand.Parameters.Add("@LocalConfigMachine", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@LocalConfigMachine", SqlDbType.NVarChar).Value = strLocalConfigMachine;
                }
                // EmployeeID is a nullable decimal. SetDefault passes null here, so rows it seeds
                // carry no employee.
                if (decEmployeeID == null)
                {
                    scCommand.Parameters.Add("@EmployeeID", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@EmployeeID", SqlDbType.Decimal).Value = decEmployeeID;
                }

                if (strLocalConfigGroup == null)
                {
                    scCommand.Parameters.Add("@LocalConfigGroup", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@LocalConfigGroup", SqlDbType.NVarChar).Value = strLocalConfigGroup;
                }

                // Executes once with no catch around it, so any database error propagates to the
                // caller. The generated ID is returned only after this call completes.
                scCommand.ExecuteNonQuery();
            }
            return guiLocalConfigID;
        }


    }
}
