using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases;

using System.Linq;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Provides support for the Transaction Additional table.
    /// </summary>
    public class DBSQLTransactionAdditional
    {
        #region

        /// <summary>
        /// Inserts a new transaction additional transactions or updates existing record in the Transaction Additional table.
        /// </summary>
        /// <param name="lngfldTransactionID">Transaction Id.</param>
        /// <param name="lngfldPalletLocationID">Pallet Location Id.</param>
        /// <param name="dteCreatedDateTime">Created DateTime.</param>
        /// <param name="dteModifiedDateTime">Modified DateTime.</param> 
        /// <returns>Number of rows affected.</returns>
        public static int Insert(string strConnection, long lngfldTransactionID, long lngfldPalletLocationID, DateTime dteCreatedDateTime, DateTime dteModifiedDateTime)
        {
            int intRowsAffected = 0;

            // Check if fldPreviousLocationID column exists
            if (!DBSQLGeneral.CheckColumnExists(strConnection, "TransactionAdditional", "fldPreviousLocationID"))
            {
                DBSQLGeneral.AddColumn(strConnection, "TransactionAdditional", "fldPreviousLocationID", "numeric(18, 0)", "null");
            }

            // Check if fldOperatorCode column exists
            if (!DBSQLGeneral.CheckColumnExists(strConnection, "TransactionAdditional", "fldOperatorCode"))
            {
                DBSQLGeneral.AddColumn(strConnection, "TransactionAdditional", "fldOperatorCode", "int", "null");
            }

            // Check if TransactionAdditionalGroup column exists
            if (!DBSQLGeneral.CheckColumnExists(strConnection, "TransactionAdditional", "TransactionAdditionalGroup"))
            {
                DBSQLGeneral.AddColumn(strConnection, "TransactionAdditional", "TransactionAdditionalGroup", "uniqueidentifier", "null");
            }

            // Check if TransactionAdditionalStatus column exists
            if (!DBSQLGeneral.CheckColumnExists(strConnection, "TransactionAdditional", "TransactionAdditionalStatus"))
            {
                DBSQLGeneral.AddColumn(strConnection, "TransactionAdditional", "TransactionAdditionalStatus", "nvarchar(50)", "null");
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The previous location is read before BEGIN TRAN. A row whose
                    // fldPalletLocationID is NULL counts as absent, so it takes the INSERT branch.
                    // The UPDATE branch shifts the old location into fldPreviousLocationID: a row
                    // at 12 updated with 30 ends as current 30, previous 12. The INSERT branch
                    // stores the new location in both columns. Only the INSERT sets the status to
                    // 'Created' and writes CreatedDateTime; the UPDATE leaves status and group as
                    // they were.
                    using (SqlCommand scCommand = new SqlCommand($"DECLARE @PrevLocationID as bigint;" +
                                                                    $"SET @PrevLocationID = (SELECT fldPalletLocationID FROM TransactionAdditional WHERE fldTransactionID = @fldTransactionID);" +
                                                                    $"BEGIN TRAN " +
                                                                    $"IF (@PrevLocationID is not null) " +
                                                                    $"BEGIN " +
                                                                    $"UPDATE TransactionAdditional SET fldPalletLocationID = @fldPalletLocationID, ModifiedDateTime = @ModifiedDateTime, fldPreviousLocationID = @PrevLocationID, fldOperatorCode = @OperatorCode WHERE fldTransactionID = @fldTransactionID; " +
                                                                    $"END " +
                                                                    $"ELSE " +
                                                                    $"BEGIN " +
                                                                    $"INSERT INTO TransactionAdditional(fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime, fldPreviousLocationID, fldOperatorCode, TransactionAdditionalStatus) VALUES (@fldTransactionID, @fldPalletLocationID, @CreatedDateTime, @ModifiedDateTime, @fldPalletLocationID, @OperatorCode, 'Created'); " +
                                                                    $"END " +
                                                                    $"COMMIT TRAN", scConnection))
                    {
                        // Decimal matches the numeric(18, 0) type that fldPreviousLocationID is
                        // created with. The ids are whole numbers, so no rounding occurs.
                        scCommand.Parameters.Add("@fldTransactionID", SqlDbType.Decimal).Value = lngfldTransactionID;
                        scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.Decimal).Value = lngfldPalletLocationID;
                        scCommand.Parameters.Add("@CreatedDateTime", SqlDbType.DateTime).Value = dteCreatedDateTime;
                        scCommand.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value = dteModifiedDateTime;
                        // The operator is read from the app settings rather than passed in, so the
                        // record is always stamped with the operator currently signed in on the
                        // device.
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                        // Returns the rows touched by whichever branch ran: normally 1 for a
                        // single insert, or the number of matching rows on update.
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    // Disposal at the end of the using block would also close the connection; the
                    // explicit Close changes nothing.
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
        /// Inserts a new transaction additional transactions or updates existing record in the Transaction Additional table.
        /// </summary>
        /// <param name="lngfldTransactionID">Transaction Id.</param>
        /// <param name="lngfldPalletLocationID">Pallet Location Id.</param>
        /// <param name="dteCreatedDateTime">Created DateTime.</param>
        /// <param name="dteModifiedDateTime">Modified DateTime.</param> 
        /// <returns>Number of rows affected.</returns>
        public static int Insert(SqlConnection scConnection, long lngfldTransactionID, long lngfldPalletLocationID, DateTime dteCreatedDateTime, DateTime dteModifiedDateTime)
        {
            int intRowsAffected = 0;

            // Check if fldPreviousLocationID column exists
            if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "fldPreviousLocationID"))
            {
                DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "fldPreviousLocationID", "numeric(18, 0)", "null");
            }

            // Check if fldOperatorCode column exists
            if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "fldOperatorCode"))
            {
                DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "fldOperatorCode", "int", "null");
            }

            // Check if TransactionAdditionalGroup column exists
            if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "TransactionAdditionalGroup"))
            {
                DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "TransactionAdditionalGroup", "uniqueidentifier", "null");
            }

            // Check if TransactionAdditionalStatus column exists
            if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "TransactionAdditionalStatus"))
            {
                DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "TransactionAdditionalStatus", "nvarchar(50)", "null");
            }

            try
            {
                // Same upsert as the connection-string overload. The caller owns the connection,
                // which must already be open; it is neither opened nor closed here.
                using (SqlCommand scCommand = new SqlCommand($"DECLARE @PrevLocationID as bigint;" +
                                                                $"SET @PrevLocationID = (SELECT fldPalletLocationID FROM TransactionAdditional WHERE fldTransactionID = @fldTransactionID);" +
                                                                $"BEGIN TRAN " +
                                                                $"IF (@PrevLocationID is not null) " +
                                                                $"BEGIN " +
                                                                $"UPDATE TransactionAdditional SET fldPalletLocationID = @fldPalletLocationID, ModifiedDateTime = @ModifiedDateTime, fldPreviousLocationID = @PrevLocationID, fldOperatorCode = @OperatorCode WHERE fldTransactionID = @fldTransactionID; " +
                                                                $"END " +
                                                                $"ELSE " +
                                                                $"BEGIN " +
                                                                $"INSERT INTO TransactionAdditional(fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime, fldPreviousLocationID, fldOperatorCode, TransactionAdditionalStatus) VALUES (@fldTransactionID, @fldPalletLocationID, @CreatedDateTime, @ModifiedDateTime, @fldPalletLocationID, @OperatorCode, 'Created'); " +
                                                                $"END " +
                                                                $"COMMIT TRAN", scConnection))
                {
                    scCommand.Parameters.Add("@fldTransactionID", SqlDbType.Decimal).Value = lngfldTransactionID;
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.Decimal).Value = lngfldPalletLocationID;
                    scCommand.Parameters.Add("@CreatedDateTime", SqlDbType.DateTime).Value = dteCreatedDateTime;
                    scCommand.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value = dteModifiedDateTime;
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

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
        /// Inserts new transaction additional rows asynchronously into the SQL database.
        /// </summary>
        /// <param name="scConnection">Connection to the SQL Server.</param>
        /// <param name="lngfldTransactionID">Transaction ID to insert.</param>
        /// <returns>Number of affected rows.</returns>
        public static async Task<int> InsertNew(SqlConnection scConnection, long lngfldTransactionID)
        {
            int intRowsAffected = 0;
            // Read before the table check, so the local default location lookup runs even when
            // nothing is inserted.
            long lngfldPalletLocationID = App.Database.GetDefaultPalletLocationID();
                
            // Nothing is written when the table is missing or the id is -1 or lower; 0 is returned
            // in that case. Unlike Insert, this does not add missing columns and does not look for
            // an existing row for the transaction.
            if (await DBSQLGeneral.TableExistsAsync(scConnection, "TransactionAdditional") && lngfldTransactionID > -1)
            {
                // A new row starts at the default location, with the previous location equal to it
                // and status 'Created', matching the insert branch of Insert.
                string strSQL = $"INSERT INTO TransactionAdditional(fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime, fldPreviousLocationID, fldOperatorCode, TransactionAdditionalStatus) " +
                                $"VALUES (@fldTransactionID, @fldPalletLocationID, @CreatedDateTime, @ModifiedDateTime, @fldPalletLocationID, @OperatorCode, 'Created');";

                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@fldTransactionID", SqlDbType.Decimal).Value = lngfldTransactionID;
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.Decimal).Value = lngfldPalletLocationID;
                    scCommand.Parameters.Add("@CreatedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                    scCommand.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                    intRowsAffected = await scCommand.ExecuteNonQueryAsync();
                }
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Inserts new transaction additional rows asynchronously into the SQL database.
        /// </summary>
        /// <param name="strConnection">SQL Connection string.</param>
        /// <param name="lngfldTransactionID">Transaction ID to insert.</param>
        /// <returns>Number of affected rows.</returns>
        public static async Task<int> InsertNew(string strConnection, long lngfldTransactionID)
        {
            int intRowsAffected = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                // The connection is opened here and handed on, so the inner overload always
                // receives an open connection.
                intRowsAffected = await InsertNew(scConnection, lngfldTransactionID);

                scConnection.Close();
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Inserts new transaction additional rows asynchronously into the SQL database.
        /// </summary>
        /// <param name="scConnection">Connection to the SQL Server.</param>
        /// <param name="strTransactionID">Transaction ID to insert (converted from string to long).</param>
        /// <returns>Number of affected rows.</returns>
        public static async Task<int> InsertNew(SqlConnection scConnection, string strTransactionID)
        {
            // The converted value still passes through the id check in the overload it calls, so
            // only ids above -1 are inserted.
            long lngfldTransactionID = Converters.ToLong(strTransactionID);

            return await InsertNew(scConnection, lngfldTransactionID);
        }

        /// <summary>
        /// Inserts new transaction additional rows asynchronously into the SQL database.
        /// </summary>
        /// <param name="strConnection">SQL connection string.</param>
        /// <param name="strTransactionID">Transaction ID to insert (converted from string to long).</param>
        /// <returns>Number of affected rows.</returns>
        public static async Task<int> InsertNew(string strConnection, string strTransactionID)
        {
            int intRowsAffected = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                // The string id is converted in the inner overload before the insert.
                intRowsAffected = await InsertNew(scConnection, strTransactionID);

                scConnection.Close();
            }

            return intRowsAffected;
        }
        #endregion

        #region

        /// <summary>
        /// This method deletes the transaction additional records whose transactions have the given external serials.
        /// </summary>
        /// <param name="strConnection">Connection to use to open an SQl connection.</param>
        /// <param name="lstIds">List of string ids.</param>
        /// <returns>Total rows effected in the table.</returns>
        public static int DeleteByTransactions(string strConnection, List<string> lstIds)
        {
            int intRowsAffected = 0;                           // Declare and set initial number of rows effected.
            List<string> lstID = new List<string>();           // Declare and create empty list of parameter names for IDs.

            // One parameter name per id, @ID0, @ID1 and so on, keeps the values out of the SQL
            // text. An empty list yields "IN ()", which SQL Server rejects, so callers pass at
            // least one id.
            for (int intIndex = 0; intIndex < lstIds.Count; intIndex++)
            {
                lstID.Add("@ID" + intIndex);                   // Add a parameter name to the list.
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // TRANSACTION is bracketed because it is a reserved word in SQL Server. Rows
                    // are chosen by the parent transaction's external serial, not by
                    // fldTransactionID.
                    using (SqlCommand scCommand = new SqlCommand($"DELETE ta FROM TransactionAdditional ta INNER JOIN [TRANSACTION] t ON t.fldTransactionID = ta.fldTransactionID WHERE t.fldExternalSerial IN ({string.Join(",", lstID)});", scConnection))
                    {
                        for (int intIndex = 0; intIndex < lstIds.Count; intIndex++)
                        {
                            // A null entry is sent as an empty string, so it matches only serials
                            // that are empty, never NULL ones.
                            scCommand.Parameters.Add(lstID[intIndex], SqlDbType.NVarChar).Value = lstIds[intIndex] ?? string.Empty;
                        }

                        intRowsAffected = scCommand.ExecuteNonQuery();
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

        #endregion

        #region

        /// <summary>
        /// This method completes the transaction additional record from the database without transactions.
        /// </summary>
        /// <param name="strConnection">Connection to use to open an SQl connection.</param>
        /// <param name="lstIds">List of string ids.</param>
        /// <returns>Total rows effected in the table.</returns>
        public static int Complete(string strConnection, List<string> lstIds)
        {
            int intRowsAffected = 0;                           // Declare and set initial number of rows effected.
            List<string> lstID = new List<string>();           // Declare and create empty list of parameter names for IDs.

            // Check if TransactionAdditionalGroup column exists.
            if (!DBSQLGeneral.CheckColumnExists(strConnection, "TransactionAdditional", "TransactionAdditionalGroup"))
            {
                DBSQLGeneral.AddColumn(strConnection, "TransactionAdditional", "TransactionAdditionalGroup", "uniqueidentifier", "null");
            }

            // Check if TransactionAdditionalStatus column exists.
            if (!DBSQLGeneral.CheckColumnExists(strConnection, "TransactionAdditional", "TransactionAdditionalStatus"))
            {
                DBSQLGeneral.AddColumn(strConnection, "TransactionAdditional", "TransactionAdditionalStatus", "nvarchar(50)", "null");
            }

            // An empty list produces "IN ()", which SQL Server rejects, so at least one id is
            // required.
            for (int intIndex = 0; intIndex < lstIds.Count; intIndex++)
            {
                lstID.Add("@ID" + intIndex);                   // Add a parameter name to the list.
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Every row completed by one call shares a single group id, which ties
                    // together the records completed in the same batch.
                    using (SqlCommand scCommand = new SqlCommand($"UPDATE TransactionAdditional SET TransactionAdditionalGroup = @GroupID, TransactionAdditionalStatus = 'Completed' WHERE fldTransactionID IN ({string.Join(",", lstID)});", scConnection))
                    {
                        // A fresh Guid is generated for each call, so two calls never share a
                        // group, even when they complete the same ids.
                        scCommand.Parameters.Add("@GroupID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid();

                        for (int intIndex = 0; intIndex < lstIds.Count; intIndex++)
                        {
                            // The ids are sent as text while fldTransactionID is numeric, so SQL
                            // Server converts them for the comparison. A null entry becomes an
                            // empty string.
                            scCommand.Parameters.Add(lstID[intIndex], SqlDbType.NVarChar).Value = lstIds[intIndex] ?? string.Empty;
                        }

                        intRowsAffected = scCommand.ExecuteNonQuery();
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
        /// This method completes the transaction additional record from the database using specified SQL connection.
        /// </summary>
        /// <param name="scConnection">Connection to use to open an SQl connection.</param>
        /// <param name="lstIds">List of string ids.</param>
        /// <returns>Total rows effected in the table.</returns>
        public static int Complete(SqlConnection scConnection, List<string> lstIds)
        {
            int intRowsAffected = 0;                           // Declare and set initial number of rows effected.
            List<string> lstID = new List<string>();           // Declare and create empty list of parameter names for IDs.

            // Check if TransactionAdditionalGroup column exists.
            if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "TransactionAdditionalGroup"))
            {
                DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "TransactionAdditionalGroup", "uniqueidentifier", "null");
            }

            // Check if TransactionAdditionalStatus column exists.
            if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "TransactionAdditionalStatus"))
            {
                DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "TransactionAdditionalStatus", "nvarchar(50)", "null");
            }

            // Parameter names are built in the same order as the ids, so lstID[i] always pairs
            // with lstIds[i].
            for (int intIndex = 0; intIndex < lstIds.Count; intIndex++)
            {
                lstID.Add("@ID" + intIndex);                   // Add a parameter name to the list.
            }

            try
            {
                // Runs on the caller's open connection, which stays open afterwards.
                using (SqlCommand scCommand = new SqlCommand($"UPDATE TransactionAdditional SET TransactionAdditionalGroup = @GroupID, TransactionAdditionalStatus = 'Completed' WHERE fldTransactionID IN ({string.Join(",", lstID)});", scConnection))
                {
                    scCommand.Parameters.Add("@GroupID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid();

                    for (int intIndex = 0; intIndex < lstIds.Count; intIndex++)
                    {
                        scCommand.Parameters.Add(lstID[intIndex], SqlDbType.NVarChar).Value = lstIds[intIndex] ?? string.Empty;
                    }

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRowsAffected;
        }
        #endregion

        #region

        /// <summary>
        /// Moves a transaction's record to a new location on the caller's open connection, keeping
        /// the last location as the previous one.
        /// </summary>
        public static int UpdateLocation(SqlConnection scConnection, long lngTransactionID, long lngLocationID)
        {
            int intRowsAffected = 0;

            // This SQL update statement will move the pallets last current location into the
            // previous location code and set the current location to the new location code.
            string strSQL = $"UPDATE TransactionAdditional SET fldPreviousLocationID = fldPalletLocationID, fldPalletLocationID = @fldPalletLocationID WHERE fldTransactionID = @fldTransactionID;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    // BigInt is used here, while the upsert uses Decimal; SQL Server converts
                    // either to the column type.
                    scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRowsAffected;
        }

        public static int UpdateLocation(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID, long lngLocationID)
        {
            int intRowsAffected = 0;

            // This SQL update statement will move the pallets last current location into the
            // previous location code and set the current location to the new location code.
            string strSQL = $"UPDATE TransactionAdditional SET fldPreviousLocationID = fldPalletLocationID, fldPalletLocationID = @fldPalletLocationID WHERE fldTransactionID = @fldTransactionID;";

            // Enlisted in the caller's transaction with no catch, so errors propagate to whoever
            // controls commit and rollback. Like the other overloads, it leaves ModifiedDateTime
            // and fldOperatorCode untouched.
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                intRowsAffected = scCommand.ExecuteNonQuery();
            }

            return intRowsAffected;
        }

        public static int UpdateLocation(SqlConnection scConnection, long lngTransactionID, long lngLocationID, long lngfldPreviousLocationID)
        {
            int intRowsAffected = 0;

            // This SQL update statement sets the previous location code and the current location code
            // to the given values.
            string strSQL = $"UPDATE TransactionAdditional SET fldPreviousLocationID = @fldPreviousLocationID, fldPalletLocationID = @fldPalletLocationID WHERE fldTransactionID = @fldTransactionID;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngLocationID;
                    scCommand.Parameters.Add("@fldPreviousLocationID", SqlDbType.BigInt).Value = lngfldPreviousLocationID;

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
        /// Creates the record at the given location, or moves an existing one there, inside the
        /// caller's transaction.
        /// </summary>
        public static int InsertOrUpdate(SqlConnection scConnection, SqlTransaction stTransaction, long lngfldTransactionID, long lngfldPalletLocationID)
        {
            int intRowsAffected = 0;

            // Same upsert as Insert. Both dates are taken from DateTime.Now, so a new row gets
            // equal created and modified times and an updated row gets the current time as its
            // modified time.
            string strSQL = $"DECLARE @PrevLocationID as bigint;" +
                            $"SET @PrevLocationID = (SELECT fldPalletLocationID FROM TransactionAdditional WHERE fldTransactionID = @fldTransactionID);" +
                            $"BEGIN TRAN " +
                            $"IF (@PrevLocationID is not null) " +
                            $"BEGIN " +
                            $"UPDATE TransactionAdditional SET fldPalletLocationID = @fldPalletLocationID, ModifiedDateTime = @ModifiedDateTime, fldPreviousLocationID = @PrevLocationID, fldOperatorCode = @OperatorCode WHERE fldTransactionID = @fldTransactionID; " +
                            $"END " +
                            $"ELSE " +
                            $"BEGIN " +
                            $"INSERT INTO TransactionAdditional(fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime, fldPreviousLocationID, fldOperatorCode, TransactionAdditionalStatus) VALUES (@fldTransactionID, @fldPalletLocationID, @CreatedDateTime, @ModifiedDateTime, @fldPalletLocationID, @OperatorCode, 'Created'); " +
                            $"END " +
                            $"COMMIT TRAN";



            // The command is enlisted in the caller's transaction, so it commits or rolls back
            // with the caller's other work. There is no catch, so any failure reaches the caller,
            // who decides on rollback.
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldTransactionID", SqlDbType.Decimal).Value = lngfldTransactionID;
                scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.Decimal).Value = lngfldPalletLocationID;
                scCommand.Parameters.Add("@CreatedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                scCommand.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                scCommand.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                intRowsAffected = scCommand.ExecuteNonQuery();
            }

            return intRowsAffected;
        }
        #endregion

        #region

        /// <summary>
        /// This method gets the Pallet Location ID from the Transaction Additional table.
        /// </summary>
        /// <param name="scConnection">Connection to the Microsoft SQL Database.</param>
        /// <param name="lngTransactionID">Transaction ID</param>
        /// <returns>The current location code or -1.</returns>
        public static long GetPalletLocationID(SqlConnection scConnection, long lngTransactionID)
        {
            long lngPalletLocationID = -1;                  // Declare and Initialize SQL Server location variable.
            // TOP(1) returns a single value even when several rows exist for the transaction.
            // Which row that is is not ordered.
            string strSQL = $"SELECT TOP(1) fldPalletLocationID FROM TransactionAdditional WHERE fldTransactionID = @fldTransactionID;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                object objPalletLocationID = scCommand.ExecuteScalar();

                // With no matching row ExecuteScalar returns null, and -1 is returned to mean no
                // stored location.
                if (objPalletLocationID != null)
                {
                    lngPalletLocationID = Convert.ToInt64(objPalletLocationID);
                }
            }
            
            return lngPalletLocationID;
        }

        /// <summary>
        /// This method gets the Pallet Location ID from the Transaction Additional table.
        /// </summary>
        /// <param name="scConnection">Connection to the Microsoft SQL Database.</param>
        /// <param name="lngTransactionID">Transaction ID</param>
        /// <returns>The current location code or -1.</returns>
        public static async Task<long> GetPalletLocationIDAsync(SqlConnection scConnection, long lngTransactionID)
        {
            long lngPalletLocationID = -1;                  // Declare and Initialize SQL Server location variable.
            string strSQL = $"SELECT TOP(1) fldPalletLocationID FROM TransactionAdditional WHERE fldTransactionID = @fldTransactionID;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                // Same lookup as GetPalletLocationID: -1 when no row matches.
                object objPalletLocationID = await scCommand.ExecuteScalarAsync();

                if (objPalletLocationID != null)
                {
                    lngPalletLocationID = Convert.ToInt64(objPalletLocationID);
                }
            }

            return lngPalletLocationID;
        }
        #endregion
    }
}
