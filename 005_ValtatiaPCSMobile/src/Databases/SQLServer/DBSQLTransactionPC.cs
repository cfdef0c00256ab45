/*
 * Reads and writes rows of the TransactionPC table, where each PC is keyed by its name, and also
 * reads the distinct site values from PalletLocation. Most operations come in two forms. Overloads
 * that take a connection string create, open and close their own connection. Overloads that take a
 * connection object use it as given, so the caller must have opened it and stays its owner. Every
 * method builds one SQL command, binds its values as parameters and runs it once, returning row
 * presence, an affected-row count, a DataTable or a list. InsertTransactionPC does no existence
 * check, so a caller wanting one row per name calls CheckTransactionPC first.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLTransactionPC
    {
        /// <summary>
        /// Check is transaction PC exists in database
        /// </summary>
        /// <param name="strConnection"></param>
        /// <param name="strName"></param>
        /// <returns></returns>
        public static bool CheckTransactionPC(string strConnection, string strName)
        {
            // Stays false unless the reader reports at least one matching row.
            var blnResult = false;
            try
            {
                // This overload owns the connection: it is created, opened and disposed inside the
                // method.
                using (var scConnection = new Databases.SQLServer.WebService.SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Exact match on the name column; only whether a row exists matters, and the
                    // selected value is never read.
                    using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(@"SELECT [fldTransactionPC] FROM [TransactionPC] WHERE [fldTransactionPC] = @fldTransactionPC;", scConnection))
                    {
                        scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = strName;

                        using (var drReader = scCommand.ExecuteReader())
                        {
                            // HasRows answers without calling Read; for example, a registered name
                            // gives true and an unknown one gives false.
                            blnResult = drReader.HasRows;

                            drReader.Close();
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception e)
            {
                // Any failure reaches the caller as an exception, so false always means the query
                // ran and found nothing.
                throw e;
            }
            return blnResult;
        }

        /// <summary>
        /// Check is transaction PC exists in database
        /// </summary>
        /// <param name="scConnection"></param>
        /// <param name="strName"></param>
        /// <returns></returns>
        public async static Task<bool> CheckTransactionPCAsync(Databases.SQLServer.WebService.SqlConnection scConnection, string strName)
        {
            // Same lookup as CheckTransactionPC, but on the caller's connection, which is neither
            // opened nor closed here.
            var blnResult = false;
            try
            {
                var strSQLCommand = @"SELECT [fldTransactionPC] FROM [TransactionPC] WHERE [fldTransactionPC] = @fldTransactionPC;";

                // scConnection must already be open; the caller closes it afterwards.
                using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(strSQLCommand, scConnection))
                {
                    scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = strName;

                    using (var drReader = await scCommand.ExecuteReaderAsync())
                    {
                        blnResult = drReader.HasRows;

                        drReader.Close();
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }

        /// <summary>
        /// Insert transaction pc in databae
        /// </summary>
        /// <param name="strConnection"></param>
        /// <param name="strName"></param>
        /// <returns></returns>
        public static int InsertTransactionPC(string strConnection, string strName)
        {
            var intResult = 0;
            try
            {
                using (var scConnection = new Databases.SQLServer.WebService.SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The name is stored as both key and display name; the row starts active (1),
                    // with the request-PC flag and override lock NULL and the order-picking adjust
                    // level 0.
                    using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(@"INSERT INTO [TransactionPC] ([fldTransactionPC],[fldTransactionPCName],[fldTransactionPCActive],[fldTransactionPCIsRequestPC],[TransactionPCOrderPickingAdjustLevel],[TransactionPCOverideLock]) VALUES (@fldTransactionPC, @fldTransactionPCName, 1, NULL, 0, NULL);", scConnection))
                    {
                        scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = strName;
                        scCommand.Parameters.Add("@fldTransactionPCName", SqlDbType.NVarChar).Value = strName;

                        // Rows affected, so 1 when the insert succeeds.
                        intResult = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return intResult;
        }


        /// <summary>
        /// Insert transaction pc in databae
        /// </summary>
        /// <param name="scConnection"></param>
        /// <param name="strName"></param>
        /// <returns></returns>
        public async static Task<int> InsertTransactionPCAsync(Databases.SQLServer.WebService.SqlConnection scConnection, string strName)
        {
            var intResult = 0;
            try
            {
                // Same statement and column values as InsertTransactionPC, run on a connection the
                // caller has already opened.
                var strSQLCommand = @"INSERT INTO [TransactionPC] ([fldTransactionPC],[fldTransactionPCName],[fldTransactionPCActive],[fldTransactionPCIsRequestPC],[TransactionPCOrderPickingAdjustLevel],[TransactionPCOverideLock]) VALUES (@fldTransactionPC, @fldTransactionPCName, 1, NULL, 0, NULL);";

                using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(strSQLCommand, scConnection))
                {
                    scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = strName;
                    scCommand.Parameters.Add("@fldTransactionPCName", SqlDbType.NVarChar).Value = strName;

                    // Rows affected by the insert, 1 on success.
                    intResult = await scCommand.ExecuteNonQueryAsync();
                }

            }
            catch (Exception e)
            {
                throw e;
            }
            return intResult;
        }

        /// <summary>
        /// Get Transcation PC
        /// </summary>
        /// <param name="scConnection"></param>
        /// <returns></returns>
        public static DataTable GetTransactionPCs(Databases.SQLServer.WebService.SqlConnection scConnection)
        {
            // Only active PCs (fldTransactionPCActive = 1), with every column of the table.
            var SQLSelect = "SELECT * FROM [TransactionPC] WHERE fldTransactionPCActive = 1;";
            DataTable dtTransactionPC = new DataTable();
            try
            {
                using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(SQLSelect, scConnection))
                {
                    using (var daReader = new Databases.SQLServer.WebService.SqlDataAdapter(scCommand))
                    {
                        // Fill loads all result rows into the table; with no active PCs the
                        // returned table is empty.
                        daReader.Fill(dtTransactionPC);
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return dtTransactionPC;
        }
        /// <summary>
        /// Async form of GetTransactionPCs; it has no try/catch, so exceptions reach the caller
        /// directly, and rows are loaded through SqlDataTableReader instead of an adapter.
        /// </summary>
        public async static Task<DataTable> GetTransactionPCsAsync(Databases.SQLServer.WebService.SqlConnection scConnection)
        {
            var strSQLCommand = "SELECT * FROM [TransactionPC] WHERE fldTransactionPCActive = 1;";

            // This empty table is replaced by the one GetDataTableAsync returns.
            DataTable dtTransactionPC = new DataTable();

            using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(strSQLCommand, scConnection))
            {
                using (var daAdapter = new SqlDataTableReader(scCommand))
                {
                    dtTransactionPC = await daAdapter.GetDataTableAsync();
                }
            }

            return dtTransactionPC;
        }

        /// <summary>
        /// Get the latest number
        /// </summary>
        /// <param name="scConnection"></param>
        /// <returns></returns>
        public async static Task<int> GetLatestNumber(Databases.SQLServer.WebService.SqlConnection scConnection)
        {
            // The starting value 1 is always overwritten by the count plus one.
            var intResult = 1;

            // Counts every row, active or not.
            var strSQLCommand = "SELECT COUNT(*) FROM [TransactionPC];";

            using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(strSQLCommand, scConnection))
            {
                intResult = Converters.ConvertToInteger((await scCommand.ExecuteScalarAsync()).ToString());
                // The next number is the row count plus one; for example, 4 existing rows give 5.
                intResult++;
            }

            return intResult;
        }

        /// <summary>
        /// Update TransactionPC application version
        /// </summary>
        /// <param name="scConnection"></param>
        /// <param name="strTransactionPC"></param>
        /// <param name="strApplicationVersion"></param>
        /// <returns></returns>
        public async static Task<int> UpdateVersion(Databases.SQLServer.WebService.SqlConnection scConnection, string strTransactionPC, string strApplicationVersion)
        {
            // Sets ApplicationVersion on the row whose name matches; the result is the rows
            // affected, 0 when no PC has that name.
            var strSQLCommand = @"UPDATE [TransactionPC] SET [ApplicationVersion] = @ApplicationVersion WHERE [fldTransactionPC] = @fldTransactionPC;";
            var intResult = 0;

            using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(strSQLCommand, scConnection))
            {
                scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = strTransactionPC;
                scCommand.Parameters.Add("@ApplicationVersion", SqlDbType.NVarChar).Value = strApplicationVersion;

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }

        /// <summary>
        /// Update TransactionPC Site
        /// </summary>
        /// <param name="scConnection"></param>
        /// <param name="strTransactionPC"></param>
        /// <param name="strSite"></param>
        /// <returns></returns>
        public async static Task<int> UpdateSite(Databases.SQLServer.WebService.SqlConnection scConnection, string strTransactionPC, string strSite)
        {
            // Sets the default site on the row whose name matches; the result is the rows
            // affected, 0 when the name is unknown.
            var strSQLCommand = @"UPDATE [TransactionPC] SET [fldTransactionPCDefaultSite] = @fldTransactionPCDefaultSite WHERE [fldTransactionPC] = @fldTransactionPC;";
            var intResult = 0;

            using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(strSQLCommand, scConnection))
            {
                scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = strTransactionPC;
                scCommand.Parameters.Add("@fldTransactionPCDefaultSite", SqlDbType.NVarChar).Value = strSite;

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }

        /// <summary>
        /// Overload that owns its connection: it opens it, passes it to the connection-taking
        /// UpdateSite and closes it only after the awaited update finishes.
        /// </summary>
        public async static Task<int> UpdateSite(string strConnection, string strTransactionPC, string strSite)
        {
            var intResult = 0;

            using (var scConnection = new Databases.SQLServer.WebService.SqlConnection(strConnection))
            {
                scConnection.Open();

                // Awaited before Close, so the update never runs on a closed connection.
                intResult = await UpdateSite(scConnection, strTransactionPC, strSite);

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Get sites from pallet location table
        /// </summary>
        /// <param name="scConnection"></param>
        /// <returns></returns>
        public async static Task<List<string>> GetSites(Databases.SQLServer.WebService.SqlConnection scConnection)
        {
            // Distinct non-empty sites: ISNULL turns NULL into '' so both NULL and empty values
            // are dropped, and GROUP BY leaves one row per site. The query sets no order.
            var strSQLCommand = @"SELECT fldPalletLocationSite FROM PalletLocation WHERE ISNULL(fldPalletLocationSite, '') <> '' GROUP BY fldPalletLocationSite;";

            List<string> lstSites = new List<string>();

            using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(strSQLCommand, scConnection))
            {
                using (var drReader = await scCommand.ExecuteReaderAsync())
                {
                    // Each row adds one site name as a string; with no sites the list is empty.
                    while (await drReader.ReadAsync())
                    {
                        lstSites.Add(drReader["fldPalletLocationSite"].ToString());
                    }
                    drReader.Close();
                }
            }

            return lstSites;
        }


    }
}
