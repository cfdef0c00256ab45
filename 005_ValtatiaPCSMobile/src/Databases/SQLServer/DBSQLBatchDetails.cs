/*
 * Reads and writes rows of the BatchDetails table through static methods. Each builds one
 * parameterized T-SQL statement, runs it and, where it returns a value, maps the result to a row
 * count, a new identity, an ID, a flag, a list or a BatchDetails object. Methods that take a
 * connection string open and dispose their own connection on every call, so they keep no state
 * between calls. Overloads that take an existing SqlConnection, with or without a SqlTransaction,
 * leave opening, committing and closing to the caller, which lets several statements share one
 * transaction. Lookups report no match as -1, null, zero, false or an empty list, while database
 * errors propagate to the caller.
 */
using System;
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    internal partial class DBSQLBatchDetails
    {
        /// <summary>
        /// Deletes the rows whose fldBatchDetailsID equals the given value, on a connection it
        /// opens and disposes itself. It returns the count ExecuteNonQuery reports, so 0 means
        /// nothing matched and a positive count means rows were removed. An ID that matches nothing
        /// is not an error.
        /// </summary>
        public static int Delete(string strConnection, long lngBatchDetailsID)
        {
            // Assigned only inside the try, and the catch always rethrows, so the return below is
            // reached only after the DELETE has run and this variable holds its count.
            int intReturn;

            try
            {
                // The using block disposes the connection even when the command throws, so a
                // failed delete never leaves it open. The explicit Close below runs only on the
                // success path.
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // The ID travels as a typed parameter rather than being spliced into the text,
                    // so the statement text is identical for every ID.
                    string strSQL = "DELETE FROM [BatchDetails] WHERE [fldBatchDetailsID] = @fldBatchDetailsID;";

                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        // Typed as BigInt to match the long argument, which is how every ID and
                        // kill number in this class is bound.
                        scCommand.Parameters.Add("@fldBatchDetailsID", System.Data.SqlDbType.BigInt).Value = lngBatchDetailsID;

                        intReturn = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Rethrows to the caller, so a failed delete surfaces as an exception and never as
                // a zero count.
                throw ex;
            }

            return intReturn;
        }

        /// <summary>
        /// Removes every detail row for one kill number across all batches and returns how many
        /// went. For example, a kill recorded on two batches yields 2, and an unknown kill yields
        /// 0.
        /// </summary>
        public static int DeleteByKill(string strConnection, long lngKillNumber)
        {
            int intReturn;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // Filters on kill number, which, unlike the detail ID, can match several rows
                    // at once.
                    string strSQL = "DELETE FROM [BatchDetails] WHERE [fldKillNumber] = @fldKillNumber;";

                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                        intReturn = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intReturn;
        }

        /// <summary>
        /// Narrows the delete to one kill on one batch, so rows for the same kill on other batches
        /// survive. For a kill on batches 5 and 9, passing batch 5 removes that one row and returns
        /// 1. There is no try/catch here, so errors reach the caller directly, with the same
        /// outcome the rethrowing methods give.
        /// </summary>
        public static int DeleteByKillAndBatch(string strConnection, long lngKillNumber, long lngBatchID)
        {
            int intReturn;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                string strSQL = "DELETE FROM [BatchDetails] WHERE [fldKillNumber] = @fldKillNumber AND [fldBatchID] = @fldBatchID;";

                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;
                    scCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;

                    intReturn = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intReturn;
        }
        /// <summary>
        /// Runs the same statement as DeleteByKill, but on the caller's connection and inside the
        /// caller's transaction, so the delete commits or rolls back together with everything else
        /// in that transaction. The method neither opens nor closes the connection: the caller
        /// opens it first and ends the transaction afterwards.
        /// </summary>
        public static async Task<int> DeleteByKillAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngKillNumber)
        {
            string strSQL = "DELETE FROM [BatchDetails] WHERE [fldKillNumber] = @fldKillNumber;";

            // Passing the transaction to the command is what enlists this delete in it. The count
            // from ExecuteNonQueryAsync is handed straight back.
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Overwrites both the size and the weight of one detail row in a single statement, leaving
        /// the other columns untouched. It returns the affected-row count, which is 0 when no row
        /// has that ID.
        /// </summary>
        public static int Update(string strConnection, long lngBatchDetailsID, long lngSizeID, decimal decWeight)
        {
            int intReturn;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    string strSQL = @"UPDATE [BatchDetails] SET [fldSizeID] = @fldSizeID, [fldBatchDetailsWeight] = @fldBatchDetailsWeight WHERE [fldBatchDetailsID] = @fldBatchDetailsID;";

                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@fldBatchDetailsID", System.Data.SqlDbType.BigInt).Value = lngBatchDetailsID;
                        scCommand.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngSizeID;
                        // Sent as Money, the same parameter type every insert in this class uses
                        // for this weight column, while prices and fees go as Decimal.
                        scCommand.Parameters.Add("@fldBatchDetailsWeight", System.Data.SqlDbType.Money).Value = decWeight;

                        intReturn = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intReturn;
        }

        public static async Task UpdateAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngBatchDetailsID, params SqlParameter[] aspParams)
        {
            try
            {
                // Build the prepared statement with paramter substitution.
                List<string> lstClause = new List<string>();

                // Validation happens in the same loop that builds the clauses, so the first badly
                // named parameter aborts with an AlertException before any SQL is sent.
                foreach (SqlParameter sqParam in aspParams)
                {
                    // Validate that the incoming param has the standard notation of a leading '@'.
                    if (!sqParam.ParameterName.StartsWith("@")) { throw new AlertException("Parameter name missing leading '@'. Parameter: " + sqParam.ParameterName); }
                    // The column name is the parameter name with its leading '@' trimmed, so
                    // parameter names must be spelled exactly like columns: "@fldSizeID" becomes
                    // "[fldSizeID] = @fldSizeID". TrimStart removes every leading '@', so a name
                    // starting "@@" loses both.
                    lstClause.Add(@"[" + sqParam.ParameterName.TrimStart('@') + @"] = " + sqParam.ParameterName);
                }

                // Note that bracketed items correspond to db entities.
                string strSQL = @"UPDATE [BatchDetails] SET " + string.Join(", ", lstClause.ToArray()) + @" WHERE fldBatchDetailsID = @fldBatchDetailsID;";

                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
                {
                    // The command gets a 30-second limit, the same value the insert and SetBatchID
                    // commands set.
                    scCommand.CommandTimeout = 30;
                    // This method adds the key parameter itself, so callers supply only the
                    // columns to change and not the row ID.
                    scCommand.Parameters.Add("@fldBatchDetailsID", System.Data.SqlDbType.BigInt).Value = lngBatchDetailsID;
                    // The caller's own parameter objects are attached, keeping whatever type, size
                    // and value they were created with. Their names must match the placeholders
                    // built above.
                    scCommand.Parameters.AddRange(aspParams);

                    // The affected-row count from the update is discarded.
                    await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Inserts one detail row on a connection it opens itself and returns the identity the
        /// database assigned. Three inputs are optional: a null offal charge, status or hot weight
        /// is stored as SQL NULL. Every other column always receives the given value, so a zero
        /// price is stored as 0, not NULL.
        /// </summary>
        public static long Insert(string strConnection, DateTime dtfldBatchDetailsDate, long lngfldKillNumber,
            long lngfldSizeID, decimal decfldBatchDetailsWeight, long lngfldBatchID, decimal decfldBatchDetailsPrice,
            decimal decfldBatchDetailsKillFee, decimal decfldBatchDetailsBoningFee, decimal decfldBatchDetailsHideRabate,
            decimal? decfldBatchDetailsOffalCharge, string strBatchDetailsStatus, decimal? decBatchDetailsHotWgt)
        {
            long lngReturn;

            try
            {
                // The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so the scalar read back
                // is the identity created by this INSERT in this scope. Identities created by
                // triggers or by other sessions do not leak into the result.
                string strSqlCommand = @"INSERT INTO [BatchDetails] ([fldBatchDetailsDate], 
                    [fldKillNumber], [fldSizeID], [fldBatchDetailsWeight], [fldBatchID], 
                    [fldBatchDetailsPrice], [fldBatchDetailsKillFee],
                    [fldBatchDetailsBoningFee], [fldBatchDetailsHideRabate], [fldBatchDetailsOffalCharge], 
                    [BatchDetailsStatus], [BatchDetailsHotWgt]) VALUES (@fldBatchDetailsDate, @fldKillNumber, @fldSizeID, 
                    @fldBatchDetailsWeight, @fldBatchID, @fldBatchDetailsPrice, @fldBatchDetailsKillFee,
                    @fldBatchDetailsBoningFee, @fldBatchDetailsHideRabate, @fldBatchDetailsOffalCharge,
                    @BatchDetailsStatus, @BatchDetailsHotWgt); SELECT SCOPE_IDENTITY();";

                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();

                    using (SqlCommand sqlComm = new SqlCommand(strSqlCommand, sqlConn))
                    {
                        // Parameters are bound by name, so their order here only mirrors the
                        // column list for readability.
                        sqlComm.CommandTimeout = 30;
                        sqlComm.Parameters.Add("@fldBatchDetailsDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDetailsDate;
                        sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                        sqlComm.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngfldSizeID;
                        sqlComm.Parameters.Add("@fldBatchDetailsWeight", System.Data.SqlDbType.Money).Value = decfldBatchDetailsWeight;
                        sqlComm.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;
                        sqlComm.Parameters.Add("@fldBatchDetailsPrice", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsPrice;
                        sqlComm.Parameters.Add("@fldBatchDetailsKillFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsKillFee;
                        sqlComm.Parameters.Add("@fldBatchDetailsBoningFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsBoningFee;
                        sqlComm.Parameters.Add("@fldBatchDetailsHideRabate", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsHideRabate;

                        // A missing offal charge is bound as DBNull.Value so the column becomes
                        // NULL. Zero is treated as a real charge and stored as 0.
                        if (decfldBatchDetailsOffalCharge == null) { sqlComm.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = DBNull.Value; }
                        else { sqlComm.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsOffalCharge; }

                        // Only a null status becomes NULL. An empty string is not null and is
                        // stored as an empty string.
                        if (strBatchDetailsStatus == null)
                        {
                            sqlComm.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            sqlComm.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = strBatchDetailsStatus;
                        }

                        // Uses the same NULL mapping as the offal charge: when no hot weight is
                        // given, the column gets NULL, not 0.
                        if (decBatchDetailsHotWgt == null)
                        {
                            sqlComm.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                        }
                        else
                        {
                            sqlComm.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = decBatchDetailsHotWgt;
                        }

                        // SCOPE_IDENTITY yields a numeric value. ToString renders it, for example
                        // 1234, as text, which Converters.ConvertToLong turns into the returned
                        // long.
                        lngReturn = Converters.ConvertToLong(sqlComm.ExecuteScalar().ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngReturn;
        }

        /// <summary>
        /// Asynchronous twin of the connection-string Insert. It uses the same statement and the
        /// same NULL mapping, opens and disposes a connection per call, and returns the new
        /// identity.
        /// </summary>
        public static async Task<long> InsertAsync(string strConnection,
            DateTime dtfldBatchDetailsDate, long lngfldKillNumber, long lngfldSizeID,
            decimal decfldBatchDetailsWeight, long lngfldBatchID, decimal decfldBatchDetailsPrice,
            decimal decfldBatchDetailsKillFee, decimal decfldBatchDetailsBoningFee, decimal decfldBatchDetailsHideRabate,
            decimal? decfldBatchDetailsOffalCharge, string strBatchDetailsStatus, decimal? decBatchDetailsHotWgt)
        {
            try
            {
                string strSqlCommand = @"INSERT INTO [BatchDetails] ([fldBatchDetailsDate], 
                    [fldKillNumber], [fldSizeID], [fldBatchDetailsWeight], [fldBatchID], 
                    [fldBatchDetailsPrice], [fldBatchDetailsKillFee],
                    [fldBatchDetailsBoningFee], [fldBatchDetailsHideRabate], [fldBatchDetailsOffalCharge], 
                    [BatchDetailsStatus], [BatchDetailsHotWgt]) VALUES (@fldBatchDetailsDate, @fldKillNumber, @fldSizeID, 
                    @fldBatchDetailsWeight, @fldBatchID, @fldBatchDetailsPrice, @fldBatchDetailsKillFee,
                    @fldBatchDetailsBoningFee, @fldBatchDetailsHideRabate, @fldBatchDetailsOffalCharge,
                    @BatchDetailsStatus, @BatchDetailsHotWgt); SELECT SCOPE_IDENTITY();";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    // The connection is opened synchronously; only the query itself is awaited.
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSqlCommand, scConnection))
                    {
                        scCommand.CommandTimeout = 30;
                        scCommand.Parameters.Add("@fldBatchDetailsDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDetailsDate;
                        scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                        scCommand.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngfldSizeID;
                        scCommand.Parameters.Add("@fldBatchDetailsWeight", System.Data.SqlDbType.Money).Value = decfldBatchDetailsWeight;
                        scCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;
                        scCommand.Parameters.Add("@fldBatchDetailsPrice", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsPrice;
                        scCommand.Parameters.Add("@fldBatchDetailsKillFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsKillFee;
                        scCommand.Parameters.Add("@fldBatchDetailsBoningFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsBoningFee;
                        scCommand.Parameters.Add("@fldBatchDetailsHideRabate", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsHideRabate;

                        if (decfldBatchDetailsOffalCharge == null) { scCommand.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = DBNull.Value; }
                        else { scCommand.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsOffalCharge; }


                        if (strBatchDetailsStatus == null)
                        {
                            scCommand.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = strBatchDetailsStatus;
                        }

                        if (decBatchDetailsHotWgt == null)
                        {
                            scCommand.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = decBatchDetailsHotWgt;
                        }


                        // The null-conditional ?. passes null on to ConvertToLong when the scalar
                        // itself is null, whereas the other insert overloads call ToString
                        // directly.
                        return Converters.ConvertToLong((await scCommand.ExecuteScalarAsync())?.ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Inserts within the caller's transaction on the caller's already-open connection. The new
        /// row becomes permanent only once the caller commits, and a rollback removes it even
        /// though its identity has already been returned. The connection is neither opened nor
        /// closed here.
        /// </summary>
        public static async Task<long> InsertAsync(SqlConnection scConnection, SqlTransaction stTransaction,
            DateTime dtfldBatchDetailsDate, long lngfldKillNumber, long lngfldSizeID,
            decimal decfldBatchDetailsWeight, long lngfldBatchID, decimal decfldBatchDetailsPrice,
            decimal decfldBatchDetailsKillFee, decimal decfldBatchDetailsBoningFee, decimal decfldBatchDetailsHideRabate,
            decimal? decfldBatchDetailsOffalCharge, string strBatchDetailsStatus, decimal? decBatchDetailsHotWgt)
        {
            try
            {
                string strSqlCommand = @"INSERT INTO [BatchDetails] ([fldBatchDetailsDate], 
                    [fldKillNumber], [fldSizeID], [fldBatchDetailsWeight], [fldBatchID], 
                    [fldBatchDetailsPrice], [fldBatchDetailsKillFee],
                    [fldBatchDetailsBoningFee], [fldBatchDetailsHideRabate], [fldBatchDetailsOffalCharge], 
                    [BatchDetailsStatus], [BatchDetailsHotWgt]) VALUES (@fldBatchDetailsDate, @fldKillNumber, @fldSizeID, 
                    @fldBatchDetailsWeight, @fldBatchID, @fldBatchDetailsPrice, @fldBatchDetailsKillFee,
                    @fldBatchDetailsBoningFee, @fldBatchDetailsHideRabate, @fldBatchDetailsOffalCharge,
                    @BatchDetailsStatus, @BatchDetailsHotWgt); SELECT SCOPE_IDENTITY();";

                // Handing stTransaction to the command enlists the insert, while the connection's
                // lifetime stays with the caller.
                using (SqlCommand scCommand = new SqlCommand(strSqlCommand, scConnection, stTransaction))
                {
                    scCommand.CommandTimeout = 30;
                    scCommand.Parameters.Add("@fldBatchDetailsDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDetailsDate;
                    scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                    scCommand.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngfldSizeID;
                    scCommand.Parameters.Add("@fldBatchDetailsWeight", System.Data.SqlDbType.Money).Value = decfldBatchDetailsWeight;
                    scCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;
                    scCommand.Parameters.Add("@fldBatchDetailsPrice", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsPrice;
                    scCommand.Parameters.Add("@fldBatchDetailsKillFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsKillFee;
                    scCommand.Parameters.Add("@fldBatchDetailsBoningFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsBoningFee;
                    scCommand.Parameters.Add("@fldBatchDetailsHideRabate", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsHideRabate;

                    if (decfldBatchDetailsOffalCharge == null) { scCommand.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = DBNull.Value; }
                    else { scCommand.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsOffalCharge; }

                    if (strBatchDetailsStatus == null)
                    {
                        scCommand.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = strBatchDetailsStatus;
                    }

                    if (decBatchDetailsHotWgt == null)
                    {
                        scCommand.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = decBatchDetailsHotWgt;
                    }

                    // ToString is called directly here, so a null scalar would throw
                    // NullReferenceException, which the catch below rethrows.
                    return Converters.ConvertToLong((await scCommand.ExecuteScalarAsync()).ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Performs the same insert on a caller-supplied open connection, but the command carries
        /// no transaction and there is no try/catch, so any error reaches the caller unchanged. The
        /// connection is left open for the caller.
        /// </summary>
        public static async Task<long> InsertAsync(SqlConnection scConnection,
            DateTime dtfldBatchDetailsDate, long lngfldKillNumber, long lngfldSizeID,
            decimal decfldBatchDetailsWeight, long lngfldBatchID, decimal decfldBatchDetailsPrice,
            decimal decfldBatchDetailsKillFee, decimal decfldBatchDetailsBoningFee, decimal decfldBatchDetailsHideRabate,
            decimal? decfldBatchDetailsOffalCharge, string strBatchDetailsStatus, decimal? decBatchDetailsHotWgt)
        {
            string strSqlCommand = @"INSERT INTO [BatchDetails] ([fldBatchDetailsDate], 
                [fldKillNumber], [fldSizeID], [fldBatchDetailsWeight], [fldBatchID], 
                [fldBatchDetailsPrice], [fldBatchDetailsKillFee],
                [fldBatchDetailsBoningFee], [fldBatchDetailsHideRabate], [fldBatchDetailsOffalCharge], 
                [BatchDetailsStatus], [BatchDetailsHotWgt]) VALUES (@fldBatchDetailsDate, @fldKillNumber, @fldSizeID, 
                @fldBatchDetailsWeight, @fldBatchID, @fldBatchDetailsPrice, @fldBatchDetailsKillFee,
                @fldBatchDetailsBoningFee, @fldBatchDetailsHideRabate, @fldBatchDetailsOffalCharge,
                @BatchDetailsStatus, @BatchDetailsHotWgt); SELECT SCOPE_IDENTITY();";

            using (SqlCommand sqlComm = new SqlCommand(strSqlCommand, scConnection))
            {
                sqlComm.CommandTimeout = 30;
                sqlComm.Parameters.Add("@fldBatchDetailsDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDetailsDate;
                sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                sqlComm.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngfldSizeID;
                sqlComm.Parameters.Add("@fldBatchDetailsWeight", System.Data.SqlDbType.Money).Value = decfldBatchDetailsWeight;
                sqlComm.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;
                sqlComm.Parameters.Add("@fldBatchDetailsPrice", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsPrice;
                sqlComm.Parameters.Add("@fldBatchDetailsKillFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsKillFee;
                sqlComm.Parameters.Add("@fldBatchDetailsBoningFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsBoningFee;
                sqlComm.Parameters.Add("@fldBatchDetailsHideRabate", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsHideRabate;

                if (decfldBatchDetailsOffalCharge == null) { sqlComm.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = DBNull.Value; }
                else { sqlComm.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsOffalCharge; }

                if (strBatchDetailsStatus == null)
                {
                    sqlComm.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    sqlComm.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = strBatchDetailsStatus;
                }

                if (decBatchDetailsHotWgt == null)
                {
                    sqlComm.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    sqlComm.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = decBatchDetailsHotWgt;
                }

                // Converts the scalar the same way as the transactional overload, with a direct
                // ToString on the awaited result.
                return Converters.ConvertToLong((await sqlComm.ExecuteScalarAsync()).ToString());
            }
        }

        /// <summary>
        /// Synchronous counterpart of the caller-connection InsertAsync. It binds the same twelve
        /// parameters, runs the batch with ExecuteScalar and returns the identity, leaving the
        /// connection open for the caller.
        /// </summary>
        public static long Insert(SqlConnection scConnection,
            DateTime dtfldBatchDetailsDate, long lngfldKillNumber, long lngfldSizeID,
            decimal decfldBatchDetailsWeight, long lngfldBatchID, decimal decfldBatchDetailsPrice,
            decimal decfldBatchDetailsKillFee, decimal decfldBatchDetailsBoningFee, decimal decfldBatchDetailsHideRabate,
            decimal? decfldBatchDetailsOffalCharge, string strBatchDetailsStatus, decimal? decBatchDetailsHotWgt)
        {
            long lngReturn;

            try
            {
                string strSqlCommand = @"INSERT INTO [BatchDetails] ([fldBatchDetailsDate], 
                    [fldKillNumber], [fldSizeID], [fldBatchDetailsWeight], [fldBatchID], 
                    [fldBatchDetailsPrice], [fldBatchDetailsKillFee],
                    [fldBatchDetailsBoningFee], [fldBatchDetailsHideRabate], [fldBatchDetailsOffalCharge], 
                    [BatchDetailsStatus], [BatchDetailsHotWgt]) VALUES (@fldBatchDetailsDate, @fldKillNumber, @fldSizeID, 
                    @fldBatchDetailsWeight, @fldBatchID, @fldBatchDetailsPrice, @fldBatchDetailsKillFee,
                    @fldBatchDetailsBoningFee, @fldBatchDetailsHideRabate, @fldBatchDetailsOffalCharge,
                    @BatchDetailsStatus, @BatchDetailsHotWgt); SELECT SCOPE_IDENTITY();";

                // The command is built on the caller's connection without a transaction, and the
                // connection is not opened here, so it must already be open.
                using (SqlCommand sqlComm = new SqlCommand(strSqlCommand, scConnection))
                {
                    sqlComm.CommandTimeout = 30;
                    sqlComm.Parameters.Add("@fldBatchDetailsDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDetailsDate;
                    sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                    sqlComm.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngfldSizeID;
                    sqlComm.Parameters.Add("@fldBatchDetailsWeight", System.Data.SqlDbType.Money).Value = decfldBatchDetailsWeight;
                    sqlComm.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;
                    sqlComm.Parameters.Add("@fldBatchDetailsPrice", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsPrice;
                    sqlComm.Parameters.Add("@fldBatchDetailsKillFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsKillFee;
                    sqlComm.Parameters.Add("@fldBatchDetailsBoningFee", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsBoningFee;
                    sqlComm.Parameters.Add("@fldBatchDetailsHideRabate", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsHideRabate;

                    if (decfldBatchDetailsOffalCharge == null) { sqlComm.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = DBNull.Value; }
                    else { sqlComm.Parameters.Add("@fldBatchDetailsOffalCharge", System.Data.SqlDbType.Decimal).Value = decfldBatchDetailsOffalCharge; }

                    if (strBatchDetailsStatus == null)
                    {
                        sqlComm.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        sqlComm.Parameters.Add("@BatchDetailsStatus", System.Data.SqlDbType.NVarChar).Value = strBatchDetailsStatus;
                    }

                    if (decBatchDetailsHotWgt == null)
                    {
                        sqlComm.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                    }
                    else
                    {
                        sqlComm.Parameters.Add("@BatchDetailsHotWgt", System.Data.SqlDbType.Decimal).Value = decBatchDetailsHotWgt;
                    }

                    // Converts the identity the same way as the connection-string Insert: the
                    // scalar is rendered as text and passed to ConvertToLong.
                    lngReturn = Converters.ConvertToLong(sqlComm.ExecuteScalar().ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngReturn;
        }

        /// <summary>
        /// Moves one detail row onto another batch by rewriting only its fldBatchID. It returns the
        /// affected-row count, which is 0 when no row has that ID.
        /// </summary>
        public static int SetBatchID(string strConnection, long lngfldBatchDetailsID, long lngfldBatchID)
        {
            // Starts at 0 but is overwritten by ExecuteNonQuery before the return, because any
            // failure leaves through the rethrowing catch instead.
            int intReturn = 0;

            try
            {
                string strUpdateBatchDetails = @"UPDATE [BatchDetails] SET fldBatchID = @fldBatchID WHERE fldBatchDetailsID = @fldBatchDetailsID;";

                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();

                    using (SqlCommand sqlUpdateBatchDetailsCommand = new SqlCommand(strUpdateBatchDetails, sqlConn))
                    {
                        sqlUpdateBatchDetailsCommand.CommandTimeout = 30;
                        sqlUpdateBatchDetailsCommand.Parameters.Add("@fldBatchDetailsID", System.Data.SqlDbType.BigInt).Value = lngfldBatchDetailsID;
                        sqlUpdateBatchDetailsCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;
                        intReturn = sqlUpdateBatchDetailsCommand.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intReturn;
        }

        /// <summary>
        /// Counts the detail rows that match kill number, size and batch together, by reading each
        /// matching ID and incrementing. For example, two rows for kill 100 at size 3 on batch 7
        /// yield 2, and no match yields 0.
        /// </summary>
        public static int GetCount(string strConnection, long lngKillNumber, long lngSizeID, long lngfldBatchID)
        {
            int intReturn = 0;

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();
                    string strSQL = @"SELECT fldBatchDetailsID FROM BatchDetails WHERE (fldKillNumber = @fldKillNumber AND fldSizeID = @fldSizeID AND fldBatchID = @fldBatchID);";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;
                        sqlComm.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngSizeID;
                        sqlComm.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            // With no rows the loop is skipped and the count stays 0.
                            if (drdReader.HasRows)
                            {
                                while (drdReader.Read())
                                {
                                    // Only the number of rows matters here; the ID column read
                                    // back is never used.
                                    intReturn++;
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intReturn;
        }

        /// <summary>
        /// Returns the ID of the first detail row for a kill number, or -1 when the kill has none.
        /// The query has no ORDER BY, so when a kill has several rows, the server decides which
        /// comes first.
        /// </summary>
        public static long GetID(string strConnection, long lngKillNumber)
        {
            long lngReturn = -1;

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();
                    string strSQL = @"SELECT fldBatchDetailsID FROM BatchDetails WHERE (fldKillNumber = @fldKillNumber)";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            // Only one row is read; any further matches are left unread and
                            // dropped when the reader closes.
                            if (drdReader.HasRows)
                            {
                                if (drdReader.Read())
                                {
                                    // The column is rendered to text and converted with
                                    // Converters.ConvertToLong, the text-then-convert pattern this
                                    // class uses for every ID column.
                                    lngReturn = Converters.ConvertToLong(drdReader["fldBatchDetailsID"].ToString());
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngReturn;
        }

        /// <summary>
        /// Same lookup narrowed to one size. It still returns -1 when nothing matches, and still an
        /// arbitrary first row when several match, since there is no ORDER BY.
        /// </summary>
        public static long GetID(string strConnection, long lngKillNumber, long lngSizeID)
        {
            long lngReturn = -1;

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();
                    string strSQL = @"SELECT fldBatchDetailsID FROM BatchDetails WHERE (fldKillNumber = @fldKillNumber AND fldSizeID = @fldSizeID)";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;
                        sqlComm.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngSizeID;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            if (drdReader.HasRows)
                            {
                                if (drdReader.Read())
                                {
                                    lngReturn = Converters.ConvertToLong(drdReader["fldBatchDetailsID"].ToString());
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngReturn;
        }

        /// <summary>
        /// Narrows the lookup to kill, size and batch, the same three filters GetCount uses. A
        /// GetCount of 0 therefore corresponds to -1 here, and a count above 1 means this returns
        /// just one of those IDs.
        /// </summary>
        public static long GetID(string strConnection, long lngKillNumber, long lngSizeID, long lngBatchID)
        {
            long lngReturn = -1;

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();
                    string strSQL = @"SELECT fldBatchDetailsID FROM BatchDetails WHERE (fldKillNumber = @fldKillNumber AND fldSizeID = @fldSizeID AND fldBatchID = @fldBatchID)";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;
                        sqlComm.Parameters.Add("@fldSizeID", System.Data.SqlDbType.BigInt).Value = lngSizeID;
                        sqlComm.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            if (drdReader.HasRows)
                            {
                                if (drdReader.Read())
                                {
                                    lngReturn = Converters.ConvertToLong(drdReader["fldBatchDetailsID"].ToString());
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngReturn;
        }

        /// <summary>
        /// Returns the batch of the first detail row found for a kill, or -1 when the kill is on no
        /// batch. For a kill on several batches, GetBatchIDs returns all of them.
        /// </summary>
        public static long GetBatchID(string strConnection, long lngKillNumber)
        {
            long lngReturn = -1;

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();
                    // Reads fldBatchID rather than the detail ID; otherwise this is the same
                    // first-row lookup as GetID.
                    string strSQL = @"SELECT fldBatchID FROM BatchDetails WHERE (fldKillNumber = @fldKillNumber)";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            if (drdReader.HasRows)
                            {
                                if (drdReader.Read())
                                {
                                    lngReturn = Converters.ConvertToLong(drdReader["fldBatchID"].ToString());
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngReturn;
        }

        /// <summary>
        /// Collects the batch ID of every detail row for a kill, in server order, one entry per
        /// row, so a kill with two rows on batch 7 yields 7 twice. An unknown kill yields an empty
        /// list, never null. There is no try/catch, so errors propagate directly.
        /// </summary>
        public static List<long> GetBatchIDs(string strConnection, long lngKillNumber)
        {
            List<long> lstReturn = new List<long>();

            using (SqlConnection sqlConn = new SqlConnection(strConnection))
            {
                sqlConn.Open();
                string strSQL = @"SELECT fldBatchID FROM BatchDetails WHERE (fldKillNumber = @fldKillNumber)";

                using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                {
                    sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                    using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                    {
                        if (drdReader.HasRows)
                        {
                            while (drdReader.Read())
                            {
                                lstReturn.Add(Converters.ConvertToLong(drdReader["fldBatchID"].ToString()));
                            }
                        }

                        drdReader.Close();
                    }
                }

                sqlConn.Close();
            }

            return lstReturn;
        }

        /// <summary>
        /// Joins to Batch to return the batch-number text of the first batch holding the kill, or
        /// null when there is none. The INNER JOIN drops detail rows whose fldBatchID has no Batch
        /// row, so such a kill also returns null.
        /// </summary>
        public static string GetBatchNo(string strConnection, long lngKillNumber)
        {
            string strReturn = null;

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();
                    string strSQL = @"SELECT Batch.fldBatchNo FROM BatchDetails INNER JOIN Batch ON Batch.fldBatchID = BatchDetails.fldBatchID WHERE (fldKillNumber = @fldKillNumber)";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            if (drdReader.HasRows)
                            {
                                if (drdReader.Read())
                                {
                                    // A DBNull batch number becomes the empty string here, because
                                    // DBNull.ToString returns an empty string, so callers see null
                                    // only when no row was found.
                                    strReturn = drdReader["fldBatchNo"].ToString();
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return strReturn;
        }

        /// <summary>
        /// Loads one detail row by its ID together with its size description. It returns null when
        /// no row has that ID, or when the row's size is missing from Size, since the INNER JOIN
        /// drops it. Only the seven selected columns are mapped; other BatchDetails properties keep
        /// whatever defaults the model gives them.
        /// </summary>
        public static BatchDetails GetBatchDetail(string strConnection, long lngBatchDetailID)
        {
            BatchDetails objBatchDetails = null;

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();

                    // Unlike the batch listings, this query does not round the weight, so it
                    // arrives with the precision stored in the table.
                    string strSQL = @"SELECT BatchDetails.fldBatchDetailsID, BatchDetails.fldBatchDetailsDate, Size.fldSizeDescription, BatchDetails.fldBatchDetailsWeight, fldBatchID, BatchDetails.fldSizeID, BatchDetails.fldKillNumber FROM BatchDetails INNER JOIN Size ON BatchDetails.fldSizeID = Size.fldSizeID WHERE (BatchDetails.fldBatchDetailsID = @fldBatchDetailsID); ";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldBatchDetailsID", System.Data.SqlDbType.BigInt).Value = lngBatchDetailID;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            if (drdReader.HasRows)
                            {
                                if (drdReader.Read())
                                {
                                    // Every column is read by name, turned into text and
                                    // converted, so the mapping does not depend on column order.
                                    // The date goes through Convert.ToDateTime on its text form.
                                    objBatchDetails = new BatchDetails
                                    {
                                        BatchDetailsID = Converters.ConvertToLong(drdReader["fldBatchDetailsID"].ToString()),
                                        BatchDetailsDate = Convert.ToDateTime(drdReader["fldBatchDetailsDate"].ToString()),
                                        SizeDescription = drdReader["fldSizeDescription"].ToString(),
                                        BatchDetailsWeight = Converters.ConvertToDecimal(drdReader["fldBatchDetailsWeight"].ToString()),
                                        BatchID = Converters.ConvertToLong(drdReader["fldBatchID"].ToString()),
                                        SizeID = Converters.ConvertToLong(drdReader["fldSizeID"].ToString()),
                                        KillNumber = Converters.ConvertToLong(drdReader["fldKillNumber"].ToString())
                                    };
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return objBatchDetails;
        }

        /// <summary>
        /// Loads the first detail row for a kill number, with its size description, on the caller's
        /// connection and transaction, so it sees rows that transaction has written but not yet
        /// committed. It returns null when the kill has no row or its size is missing from Size.
        /// </summary>
        public static async Task<BatchDetails> GetBatchDetailAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngKillNumber)
        {
            BatchDetails objBatchDetails = null;

            // bd.* returns every BatchDetails column, which is how fldBatchDetailsNote is
            // available below; only the size description comes from Size.
            string strSQL = @"SELECT bd.*, s.[fldSizeDescription] FROM BatchDetails bd INNER JOIN [Size] s ON s.[fldSizeID] = bd.[fldSizeID] WHERE (bd.[fldKillNumber] = @fldKillNumber);";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                using (SqlDataReader drdReader = await scCommand.ExecuteReaderAsync())
                {
                    if (drdReader.HasRows)
                    {
                        if (drdReader.Read())
                        {
                            objBatchDetails = new BatchDetails
                            {
                                BatchDetailsID = Converters.ConvertToLong(drdReader["fldBatchDetailsID"].ToString()),
                                BatchDetailsDate = Convert.ToDateTime(drdReader["fldBatchDetailsDate"].ToString()),
                                SizeDescription = drdReader["fldSizeDescription"].ToString(),
                                BatchDetailsWeight = Converters.ConvertToDecimal(drdReader["fldBatchDetailsWeight"].ToString()),
                                BatchID = Converters.ConvertToLong(drdReader["fldBatchID"].ToString()),
                                SizeID = Converters.ConvertToLong(drdReader["fldSizeID"].ToString()),
                                KillNumber = Converters.ConvertToLong(drdReader["fldKillNumber"].ToString())
                            };

                            // Only a C# null is filtered out. A DBNull value passes this test and,
                            // through ToString, becomes the empty string, while a real note is
                            // copied as text.
                            if (drdReader["fldBatchDetailsNote"] != null) { objBatchDetails.BatchDetailsNote = drdReader["fldBatchDetailsNote"].ToString(); }
                        }
                    }

                    drdReader.Close();
                }
            }

            return objBatchDetails;
        }

        /// <summary>
        /// Lists every detail row of a batch, newest first by fldBatchDetailsDate, each with its
        /// size description and a weight rounded to two decimals. An empty or unknown batch gives
        /// an empty list, never null. Rows whose size has no Size entry are left out by the INNER
        /// JOIN.
        /// </summary>
        public static List<BatchDetails> GetBatchDetails(string strConnection, long lngBatchID)
        {
            List<BatchDetails> BatchList = new List<BatchDetails>();

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();

                    // ROUND to two places followed by CAST to NUMERIC(12, 2) fixes the weight's
                    // scale: 12.3456 becomes 12.35 and 12.344 becomes 12.34. The column keeps its
                    // original name through the alias, so the mapping below reads it unchanged.
                    string strSQL = @"SELECT BatchDetails.fldBatchDetailsID, BatchDetails.fldBatchDetailsDate, Size.fldSizeDescription, CAST(ROUND(BatchDetails.fldBatchDetailsWeight, 2) AS NUMERIC(12, 2)) AS fldBatchDetailsWeight, fldBatchID, BatchDetails.fldSizeID, BatchDetails.fldKillNumber FROM BatchDetails INNER JOIN Size ON BatchDetails.fldSizeID = Size.fldSizeID WHERE (BatchDetails.fldBatchID = @fldBatchID) ORDER BY BatchDetails.fldBatchDetailsDate DESC;";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            if (drdReader.HasRows)
                            {
                                while (drdReader.Read())
                                {
                                    BatchDetails objBatchDetails = new BatchDetails
                                    {
                                        BatchDetailsID = Converters.ConvertToLong(drdReader["fldBatchDetailsID"].ToString()),
                                        BatchDetailsDate = Convert.ToDateTime(drdReader["fldBatchDetailsDate"].ToString()),
                                        SizeDescription = drdReader["fldSizeDescription"].ToString(),
                                        BatchDetailsWeight = Converters.ConvertToDecimal(drdReader["fldBatchDetailsWeight"].ToString()),
                                        BatchID = Converters.ConvertToLong(drdReader["fldBatchID"].ToString()),
                                        SizeID = Converters.ConvertToLong(drdReader["fldSizeID"].ToString()),
                                        KillNumber = Converters.ConvertToLong(drdReader["fldKillNumber"].ToString())
                                    };
                                    // Rows are added in reader order, which is the descending date
                                    // order the query asks for.
                                    BatchList.Add(objBatchDetails);
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return BatchList;
        }

        /// <summary>
        /// Same batch listing as GetBatchDetails, extended with each kill's left and right side
        /// weights, body number and scanned-kill note. The second INNER JOIN means a detail row
        /// whose kill number has no KILL row is missing from this list, although GetBatchDetails
        /// would include it.
        /// </summary>
        public static List<BatchDetails> GetBatchDetailsWithKill(string strConnection, long lngBatchID)
        {
            List<BatchDetails> BatchList = new List<BatchDetails>();

            try
            {
                using (SqlConnection sqlConn = new SqlConnection(strConnection))
                {
                    sqlConn.Open();

                    // ISNULL turns a missing kill note into '' in SQL, so the split below always
                    // has a string to work on.
                    string strSQL = @"SELECT BatchDetails.fldBatchDetailsID, BatchDetails.fldBatchDetailsDate, Size.fldSizeDescription, CAST(ROUND(BatchDetails.fldBatchDetailsWeight, 2) AS NUMERIC(12, 2)) AS fldBatchDetailsWeight, fldBatchID, BatchDetails.fldSizeID, BatchDetails.fldKillNumber, [KILL].fldKillRightSideWeight, [KILL].fldKillLeftSideWeight, [KILL].fldBodyNo, ISNULL([KILL].fldKillNote, '') AS fldKillNote FROM BatchDetails INNER JOIN Size ON BatchDetails.fldSizeID = Size.fldSizeID INNER JOIN [KILL] ON BatchDetails.fldKillNumber = [KILL].fldKillNumber WHERE (BatchDetails.fldBatchID = @fldBatchID) ORDER BY BatchDetails.fldBatchDetailsDate DESC;";

                    using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                    {
                        sqlComm.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;

                        using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                        {
                            if (drdReader.HasRows)
                            {
                                while (drdReader.Read())
                                {
                                    BatchDetails objBatchDetails = new BatchDetails
                                    {
                                        BatchDetailsID = Converters.ConvertToLong(drdReader["fldBatchDetailsID"].ToString()),
                                        BatchDetailsDate = Convert.ToDateTime(drdReader["fldBatchDetailsDate"].ToString()),
                                        SizeDescription = drdReader["fldSizeDescription"].ToString(),
                                        BatchDetailsWeight = Converters.ConvertToDecimal(drdReader["fldBatchDetailsWeight"].ToString()),
                                        BatchID = Converters.ConvertToLong(drdReader["fldBatchID"].ToString()),
                                        SizeID = Converters.ConvertToLong(drdReader["fldSizeID"].ToString()),
                                        KillNumber = Converters.ConvertToLong(drdReader["fldKillNumber"].ToString()),
                                        BatchDetailsLeftWeight = Converters.ConvertToDecimal(drdReader["fldKillLeftSideWeight"].ToString()),
                                        BatchDetailsRightWeight = Converters.ConvertToDecimal(drdReader["fldKillRightSideWeight"].ToString()),
                                        BodyNo = Converters.ConvertToInteger(drdReader["fldBodyNo"].ToString()),
                                    };
                                    // The kill note is treated as a comma-separated list: "12,15"
                                    // adds "12" and "15", and an empty note adds one empty string,
                                    // because splitting "" returns a single empty element. Entries
                                    // are neither trimmed nor de-duplicated, so "12, 15" keeps the
                                    // space before 15.
                                    objBatchDetails.ScannedKills.AddRange(drdReader["fldKillNote"].ToString().Split(','));
                                    // The object is added only after its scanned kills are
                                    // appended, so each listed object is complete.
                                    BatchList.Add(objBatchDetails);
                                }
                            }

                            drdReader.Close();
                        }
                    }

                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return BatchList;
        }

        /// <summary>
        /// Asynchronous version of GetBatchDetailsWithKill with the same query, mapping and note
        /// splitting. The open, the reader and each row fetch are awaited. There is no try/catch,
        /// so errors reach the caller directly.
        /// </summary>
        public static async Task<List<BatchDetails>> GetBatchDetailsWithKillAsync(string strConnection, long lngBatchID)
        {
            List<BatchDetails> BatchList = new List<BatchDetails>();

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                string strSQL = @"SELECT BatchDetails.fldBatchDetailsID, BatchDetails.fldBatchDetailsDate, Size.fldSizeDescription, CAST(ROUND(BatchDetails.fldBatchDetailsWeight, 2) AS NUMERIC(12, 2)) AS fldBatchDetailsWeight, fldBatchID, BatchDetails.fldSizeID, BatchDetails.fldKillNumber, [KILL].fldKillRightSideWeight, [KILL].fldKillLeftSideWeight, [KILL].fldBodyNo, ISNULL([KILL].fldKillNote, '') AS fldKillNote FROM BatchDetails INNER JOIN Size ON BatchDetails.fldSizeID = Size.fldSizeID INNER JOIN [KILL] ON BatchDetails.fldKillNumber = [KILL].fldKillNumber WHERE (BatchDetails.fldBatchID = @fldBatchID) ORDER BY BatchDetails.fldBatchDetailsDate DESC;";

                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;

                    using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        if (drReader.HasRows)
                        {
                            // Each row is fetched with ReadAsync, unlike the synchronous row loops
                            // elsewhere in this class.
                            while (await drReader.ReadAsync())
                            {
                                BatchDetails objBatchDetails = new BatchDetails
                                {
                                    BatchDetailsID = Converters.ConvertToLong(drReader["fldBatchDetailsID"].ToString()),
                                    BatchDetailsDate = Convert.ToDateTime(drReader["fldBatchDetailsDate"].ToString()),
                                    SizeDescription = drReader["fldSizeDescription"].ToString(),
                                    BatchDetailsWeight = Converters.ConvertToDecimal(drReader["fldBatchDetailsWeight"].ToString()),
                                    BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()),
                                    SizeID = Converters.ConvertToLong(drReader["fldSizeID"].ToString()),
                                    KillNumber = Converters.ConvertToLong(drReader["fldKillNumber"].ToString()),
                                    BatchDetailsLeftWeight = Converters.ConvertToDecimal(drReader["fldKillLeftSideWeight"].ToString()),
                                    BatchDetailsRightWeight = Converters.ConvertToDecimal(drReader["fldKillRightSideWeight"].ToString()),
                                    BodyNo = Converters.ConvertToInteger(drReader["fldBodyNo"].ToString()),
                                };
                                // Splits the note exactly as the synchronous version does: an
                                // empty note adds one empty string and "12,15" adds two entries.
                                objBatchDetails.ScannedKills.AddRange(drReader["fldKillNote"].ToString().Split(','));
                                BatchList.Add(objBatchDetails);
                            }
                        }

                        drReader.Close();
                    }
                }

                scConnection.Close();
            }

            return BatchList;
        }

        /// <summary>
        /// Reports whether any detail row links the kill to the batch. It checks HasRows without
        /// reading a row, so several matching rows still give true and none give false.
        /// </summary>
        public static bool IsKillOnBatch(string strConnection, long lngKillNumber, long lngBatchID)
        {
            bool blnReturn = false;

            using (SqlConnection sqlConn = new SqlConnection(strConnection))
            {
                sqlConn.Open();
                string strSQL = @"SELECT fldBatchID FROM BatchDetails WHERE (fldKillNumber = @fldKillNumber) AND (fldBatchID = @fldBatchID)";

                using (SqlCommand sqlComm = new SqlCommand(strSQL, sqlConn))
                {
                    sqlComm.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;
                    sqlComm.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;

                    using (SqlDataReader drdReader = sqlComm.ExecuteReader())
                    {
                        blnReturn = drdReader.HasRows;

                        drdReader.Close();
                    }
                }

                sqlConn.Close();
            }

            return blnReturn;
        }
    }
}
