/*
 * Reads and updates the PalletDetails table that links carton transactions to pallets in SQL
 * Server, through static methods that each build one SQL statement or batch and run it. Methods
 * that take a connection string, or no connection at all, open their own connection from that
 * string or from MyDeclaration.SQLConnectionString and close it when done. Methods that take a
 * SqlConnection expect it to be open already and leave it open. Those that also take a
 * SqlTransaction run inside the caller's transaction, so several calls commit or roll back
 * together. The sold flag fldPalletCartonSold drives most filters, and the insert, delete and move
 * batches recompute the Pallet row's quantity and weight from its unsold cartons.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer {
    /// <summary>
    /// Holds no state, so every method stands alone. A caller picks either a self-connecting
    /// overload or one that reuses an open connection and transaction.
    /// </summary>
    public class DBSQLPalletDetail {
        /// <summary>
        /// Returns the cartons still on the pallet, with code, EAN, description and net weight. A
        /// carton qualifies when its sold flag is 0 or NULL, because ISNULL maps NULL to 0. Both
        /// joins are inner joins, so a carton without a TRANSACTION or PRODUCT row is dropped. An
        /// unknown pallet gives a table with no rows.
        /// </summary>
        public static DataTable GetPalletDetailByPalletID(int intPalletID) {
            DataTable dtPalletDetail = new DataTable("PalletDetails");

            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT pd.[fldTransactionID], t.[fldProductCode], t.[fldProductEAN], p.[fldProductDescription], t.[fldTransactionNetWeight] FROM [PalletDetails] AS pd INNER JOIN [TRANSACTION] AS t ON pd.[fldTransactionID] = t.[fldTransactionID] INNER JOIN [PRODUCT] AS p ON t.[fldProductCode] = p.[fldProductCode] WHERE ISNULL(pd.[fldPalletCartonSold], 0) = 0 AND pd.[fldPalletID] = @fldPalletID", scConnection)) {
                        // The pallet ID is bound as a parameter and is not spliced into the SQL
                        // text. The provider infers its type from the int value.
                        scCommand.Parameters.Add(new SqlParameter("@fldPalletID", intPalletID));

                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand)) {
                            // Fill reads every matching row into the in-memory table before the
                            // connection is closed below.
                            daAdapter.Fill(dtPalletDetail);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }
            
            return dtPalletDetail;
        }

        /// <summary>
        /// Runs the same query as GetPalletDetailByPalletID, asynchronously, and blnAllcartons
        /// decides whether sold cartons are included. With the default false, only cartons flagged
        /// 0 or NULL come back. With true, every carton linked to the pallet is returned.
        /// </summary>
        public static async Task<DataTable> GetPalletDetailByPalletIDAsync(int intPalletID, bool blnAllcartons = false) {
            DataTable dtPalletDetail = new DataTable("PalletDetails");

            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    await scConnection.OpenAsync();

                    try {
                        // The trailing space after @fldPalletID keeps the optional AND clause from
                        // running into the parameter name when it is appended.
                        string strCommandText = "SELECT pd.[fldTransactionID], t.[fldProductCode], t.[fldProductEAN], p.[fldProductDescription], t.[fldTransactionNetWeight] FROM [PalletDetails] AS pd INNER JOIN [TRANSACTION] AS t ON pd.[fldTransactionID] = t.[fldTransactionID] INNER JOIN [PRODUCT] AS p ON t.[fldProductCode] = p.[fldProductCode] WHERE pd.[fldPalletID] = @fldPalletID ";

                        if (!blnAllcartons) {
                            // This filter is the only difference between the two modes, and it
                            // uses the same NULL-as-unsold rule as the synchronous method.
                            strCommandText += "AND ISNULL(pd.[fldPalletCartonSold], 0) = 0";
                        }

                        using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection)) {
                            scCommand.Parameters.Add(new SqlParameter("@fldPalletID", intPalletID));

                            using (SqlDataTableReader daAdapter = new SqlDataTableReader(scCommand)) {
                                // The table built by GetDataTableAsync replaces the empty one
                                // created above, so on success that is the table returned.
                                dtPalletDetail = await daAdapter.GetDataTableAsync();
                            }
                        }
                    }
                    finally {
                        // The finally closes the connection even when the query throws, before the
                        // outer using disposes it.
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return dtPalletDetail;
        }

        /// <summary>
        /// Lists the pallet's cartons whose TRANSACTION row has fldTransactionSold = 1. The result
        /// follows the transaction's own flag, not the PalletDetails sold flag, so it can differ
        /// from GetSoldPalletDetailByPalletID. The caller must pass an open connection, which is
        /// left open.
        /// </summary>
        public static DataTable GetCartonsByPalletID(SqlConnection scConnection, int intPalletID) {
            DataTable dtPalletDetail = new DataTable("PalletDetails");

            try {
                using (SqlCommand scCommand = new SqlCommand("SELECT pd.[fldTransactionID], t.[fldTransactionSold], t.[fldTransactionDeliveryValidatedDate], t.[fldProductCode], p.[fldProductDescription] FROM [PalletDetails] AS pd INNER JOIN [TRANSACTION] AS t ON pd.[fldTransactionID] = t.[fldTransactionID] INNER JOIN [PRODUCT] AS p ON t.[fldProductCode] = p.[fldProductCode] WHERE t.[fldTransactionSold] = 1 AND pd.[fldPalletID] = @fldPalletID", scConnection)) {
                    scCommand.Parameters.Add(new SqlParameter("@fldPalletID", intPalletID));

                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand)) {
                        daAdapter.Fill(dtPalletDetail);
                    }
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return dtPalletDetail;
        }

        /// <summary>
        /// The asynchronous form of GetCartonsByPalletID adds fldTransactionPieces. It returns six
        /// columns, where the synchronous version returns five.
        /// </summary>
        public static async Task<DataTable> GetCartonsByPalletIDAsync(SqlConnection scConnection, int intPalletID) {
            DataTable dtPalletDetail = new DataTable("PalletDetails");

            try {
                string strCommandText = "SELECT pd.[fldTransactionID], t.[fldTransactionSold], t.[fldTransactionDeliveryValidatedDate], t.[fldProductCode], p.[fldProductDescription], t.[fldTransactionPieces] FROM [PalletDetails] AS pd INNER JOIN [TRANSACTION] AS t ON pd.[fldTransactionID] = t.[fldTransactionID] INNER JOIN [PRODUCT] AS p ON t.[fldProductCode] = p.[fldProductCode] WHERE t.[fldTransactionSold] = 1 AND pd.[fldPalletID] = @fldPalletID";

                using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection)) {
                    scCommand.Parameters.Add(new SqlParameter("@fldPalletID", intPalletID));

                    using (SqlDataTableReader daAdapter = new SqlDataTableReader(scCommand)) {
                        dtPalletDetail = await daAdapter.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return dtPalletDetail;
        }

        /// <summary>
        /// The counterpart of GetPalletDetailByPalletID for sold cartons. Because of ISNULL(...,0)
        /// = 1, a carton whose flag is NULL counts as unsold and is excluded here.
        /// </summary>
        public static DataTable GetSoldPalletDetailByPalletID(int intPalletID) {
            DataTable dtPalletDetail = new DataTable("PalletDetails");

            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT pd.[fldTransactionID], t.[fldProductCode], t.[fldProductEAN], p.[fldProductDescription], t.[fldTransactionNetWeight] FROM [PalletDetails] AS pd INNER JOIN [TRANSACTION] AS t ON pd.[fldTransactionID] = t.[fldTransactionID] INNER JOIN [PRODUCT] AS p ON t.[fldProductCode] = p.[fldProductCode] WHERE ISNULL(pd.[fldPalletCartonSold], 0) = 1 AND pd.[fldPalletID] = @fldPalletID", scConnection)) {
                        scCommand.Parameters.Add(new SqlParameter("@fldPalletID", intPalletID));

                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand)) {
                            daAdapter.Fill(dtPalletDetail);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return dtPalletDetail;
        }

        /// <summary>
        /// Returns the pallet's sold cartons together with the ID of any linked sub-operation. The
        /// LEFT JOIN keeps cartons that have no SubOperation row, and ISNULL turns their missing ID
        /// into -1. A carton linked to two SubOperation rows appears twice, once for each.
        /// </summary>
        public static DataTable GetSubOpPalletDetails(int intPalletID) {
            DataTable dtPalletDetail = new DataTable("PalletDetails");

            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    // The sub-operation is matched through fldSubOperationTransactionID against
                    // the carton's transaction ID, not through the pallet.
                    using (SqlCommand scCommand = new SqlCommand("SELECT pd.[fldTransactionID], t.[fldProductCode], t.[fldProductEAN], p.[fldProductDescription], t.[fldTransactionNetWeight], ISNULL(so.[fldSubOperationID], -1) AS [fldSubOperationID] FROM [PalletDetails] AS pd INNER JOIN [TRANSACTION] AS t ON pd.[fldTransactionID] = t.[fldTransactionID] INNER JOIN [PRODUCT] AS p ON t.[fldProductCode] = p.[fldProductCode] LEFT JOIN [SubOperation] so ON so.[fldSubOperationTransactionID] = pd.[fldTransactionID] WHERE ISNULL(pd.[fldPalletCartonSold], 0) = 1 AND pd.[fldPalletID] = @fldPalletID;", scConnection)) {
                        scCommand.Parameters.Add(new SqlParameter("@fldPalletID", intPalletID));

                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand)) {
                            daAdapter.Fill(dtPalletDetail);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return dtPalletDetail;
        }

        /// <summary>
        /// The asynchronous twin of GetSubOpPalletDetails, with the same query, the same -1 for no
        /// sub-operation and the same duplicate rows.
        /// </summary>
        public static async Task<DataTable> GetSubOpPalletDetailsAsync(int intPalletID) {
            DataTable dtPalletDetail = new DataTable("PalletDetails");

            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    await scConnection.OpenAsync();

                    string strCommandText = "SELECT pd.[fldTransactionID], t.[fldProductCode], t.[fldProductEAN], p.[fldProductDescription], t.[fldTransactionNetWeight], ISNULL(so.[fldSubOperationID], -1) AS [fldSubOperationID] FROM [PalletDetails] AS pd INNER JOIN [TRANSACTION] AS t ON pd.[fldTransactionID] = t.[fldTransactionID] INNER JOIN [PRODUCT] AS p ON t.[fldProductCode] = p.[fldProductCode] LEFT JOIN [SubOperation] so ON so.[fldSubOperationTransactionID] = pd.[fldTransactionID] WHERE ISNULL(pd.[fldPalletCartonSold], 0) = 1 AND pd.[fldPalletID] = @fldPalletID;";

                    using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection)) {
                        scCommand.Parameters.Add(new SqlParameter("@fldPalletID", intPalletID));

                        using (SqlDataTableReader daAdapter = new SqlDataTableReader(scCommand)) {
                            dtPalletDetail = await daAdapter.GetDataTableAsync();
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return dtPalletDetail;
        }

        /// <summary>
        /// Sets the sold flag on the one link between this transaction and this pallet. It returns
        /// 1 when that link exists and 0 when the carton is on another pallet or on none. A row
        /// already flagged 1 still counts as updated, because SQL Server counts rows that match,
        /// not rows that change value.
        /// </summary>
        public static int MarkPalletAsSold(int intPalletID, long lngTransactionID) {
            int intCount = 0;
            
            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET fldPalletCartonSold = 1 WHERE [fldPalletID] = @PalletID AND [fldTransactionID] = @TransactionID", scConnection)) {
                        // Typed parameters fix the SQL types: Int for the pallet and BigInt for
                        // the 64-bit transaction ID.
                        scCommand.Parameters.Add("@PalletID", SqlDbType.Int).Value = intPalletID;
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                        // ExecuteNonQuery returns the number of PalletDetails rows the UPDATE
                        // matched, and that number becomes the method's result.
                        intCount = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intCount;
        }

        /// <summary>
        /// Runs the same update on the caller's open connection inside stTransaction, so it commits
        /// or rolls back with the caller's other work.
        /// </summary>
        public static int MarkPalletAsSold(SqlConnection scConnection, SqlTransaction stTransaction, int intPalletID, long lngTransactionID) {
            int intCount = 0;
            
            try {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET fldPalletCartonSold = 1 WHERE [fldPalletID] = @PalletID AND [fldTransactionID] = @TransactionID", scConnection, stTransaction)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.Int).Value = intPalletID;
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                    intCount = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intCount;
        }

        /// <summary>
        /// Marks the carton sold on every PalletDetails row with this transaction ID, whatever
        /// pallet it is on. The result is the number of such rows, and 0 when the carton is not on
        /// any pallet.
        /// </summary>
        public static int MarkCartonAsSold(long lngTransactionID) {
            int intCount = 0;
            
            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET fldPalletCartonSold = 1 WHERE [fldTransactionID] = @TransactionID", scConnection)) {
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                        intCount = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intCount;
        }

        /// <summary>
        /// The transactional asynchronous form of MarkCartonAsSold(long). The count comes straight
        /// from ExecuteNonQueryAsync.
        /// </summary>
        public static async Task<int> MarkCartonAsSoldAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID) {
            try {
                string strCommandText = "UPDATE [PalletDetails] SET fldPalletCartonSold = 1 WHERE [fldTransactionID] = @TransactionID";

                using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection, stTransaction)) {
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                    return await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex) {
                throw ex;
            }
        }

        /// <summary>
        /// Marks a whole list of cartons sold in one statement. The IDs are written into the SQL
        /// text with String.Join and ", " instead of being bound as parameters. For example, [101,
        /// 205] becomes IN (101, 205). An ID that appears twice, such as [101, 101], still updates
        /// its row only once, because IN matches each row a single time.
        /// </summary>
        public static int MarkCartonAsSold(List<long> lstTransactionIDs) {
            int intCount = 0;
            
            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    // The count covers every matching row on any pallet, so it depends on how many
                    // links exist, not on the length of the list.
                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET fldPalletCartonSold = 1 WHERE [fldTransactionID] IN (" + String.Join(", ", lstTransactionIDs) + ")", scConnection)) {
                        intCount = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intCount;
        }

        /// <summary>
        /// The transactional asynchronous list form, which builds the same IN text as the
        /// synchronous list overload.
        /// </summary>
        public static async Task<int> MarkCartonAsSoldAsync(SqlConnection scConnection, SqlTransaction stTransaction, List<long> lstTransactionIDs) {
            try {
                string strCommandText = "UPDATE [PalletDetails] SET fldPalletCartonSold = 1 WHERE [fldTransactionID] IN (" + String.Join(", ", lstTransactionIDs) + ")";

                using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection, stTransaction)) {
                    return await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex) {
                throw ex;
            }
        }

        /// <summary>
        /// Clears the sold flag to 0 on every row for this transaction, on any pallet. It changes
        /// neither TRANSACTION.fldTransactionSold nor the Pallet totals.
        /// </summary>
        public static int MarkCartonAsUnSold(long lngTransactionID) {
            int intCount = 0;
            
            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET fldPalletCartonSold = 0 WHERE [fldTransactionID] = @TransactionID", scConnection)) {
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                        intCount = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intCount;
        }

        /// <summary>
        /// This overload runs on a caller-opened connection, with no transaction argument and no
        /// try/catch. Exceptions from ExecuteNonQuery therefore reach the caller directly.
        /// </summary>
        public static int MarkCartonAsUnSold(SqlConnection scConnection, long lngTransactionID) {
            int intCount = 0;

            using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET fldPalletCartonSold = 0 WHERE [fldTransactionID] = @TransactionID", scConnection)) {
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                intCount = scCommand.ExecuteNonQuery();
            }

            return intCount;
        }

        /// <summary>
        /// The transactional asynchronous clear for one transaction ID. It returns how many
        /// PalletDetails rows matched.
        /// </summary>
        public static async Task<int> MarkCartonAsUnSoldAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID) {
            string strCommandText = "UPDATE [PalletDetails] SET fldPalletCartonSold = 0 WHERE [fldTransactionID] = @TransactionID";

            using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection, stTransaction)) {
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// The list form of MarkCartonAsUnSold. It writes the IDs into IN (...) in the same way as
        /// MarkCartonAsSold(List&lt;long&gt;).
        /// </summary>
        public static int MarkCartonAsUnSold(List<long> lstTransactionIDs) {
            int intCount = 0;
            
            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET fldPalletCartonSold = 0 WHERE [fldTransactionID] IN (" + String.Join(", ", lstTransactionIDs) + ")", scConnection)) {
                        intCount = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intCount;
        }

        public static async Task<int> MarkCartonAsUnSoldAsync(SqlConnection scConnection, SqlTransaction stTransaction, List<long> lstTransactionIDs) {
            // The IN list is built from the IDs' text, so the returned count is one for each
            // matching PalletDetails row, not one for each list entry.
            string strCommandText = "UPDATE [PalletDetails] SET fldPalletCartonSold = 0 WHERE [fldTransactionID] IN (" + String.Join(", ", lstTransactionIDs) + ")";

            using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection, stTransaction)) {
                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// The synchronous transactional MarkCartonAsSold for a single transaction ID. Like the
        /// other single-ID overloads, it matches that ID on any pallet.
        /// </summary>
        public static int MarkCartonAsSold(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID) {
            int intCount = 0;
            
            try {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET fldPalletCartonSold = 1 WHERE [fldTransactionID] = @TransactionID", scConnection, stTransaction)) {
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                    intCount = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intCount;
        }

        public static int MarkPalletAsSold(int intPalletID, List<long> lstTransactionIDs) {
            int intRowsAffected = 0;
            // Each parameter name is taken from its list position, so strPlaceholders[i] always matches
            // lstTransactionIDs[i] in the loop below.
            string[] strPlaceholders = lstTransactionIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            try {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString)) {
                    scConnection.Open();

                    // Only the placeholder names go into the text, never the values, so the shape
                    // of the statement depends only on how many IDs there are.
                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET [fldPalletCartonSold] = 1 WHERE [fldPalletID] = @PalletID AND [fldTransactionID] IN (" + string.Join(", ", strPlaceholders) + ")", scConnection)) {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.Int).Value = intPalletID;

                        for (int i = 0; i < lstTransactionIDs.Count; i++) {
                            scCommand.Parameters.Add(strPlaceholders[i], SqlDbType.BigInt).Value = lstTransactionIDs[i];
                        }

                        // Listed cartons that are on another pallet match no row and add nothing.
                        // With three IDs of which two are on this pallet, the result is 2.
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            } catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// The reverse of the list MarkPalletAsSold: it clears the sold flag for the listed cartons
        /// on this pallet, inside the caller's transaction. Cartons on any other pallet are left
        /// alone.
        /// </summary>
        public static int MarkPalletAsUnSold(SqlConnection scConnection, SqlTransaction stTransaction, int intPalletID, List<long> lstTransactionIDs) {
            int intRowsAffected = 0;
            // The names @t0, @t1 and so on are rebuilt on each call. They only need to be unique
            // within this one command.
            string[] strPlaceholders = lstTransactionIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            try {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET [fldPalletCartonSold] = 0 WHERE [fldPalletID] = @PalletID AND [fldTransactionID] IN (" + string.Join(", ", strPlaceholders) + ")", scConnection, stTransaction)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.Int).Value = intPalletID;

                    for (int i = 0; i < lstTransactionIDs.Count; i++) {
                        scCommand.Parameters.Add(strPlaceholders[i], SqlDbType.BigInt).Value = lstTransactionIDs[i];
                    }

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            } catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// The asynchronous form of MarkPalletAsUnSold, with the same placeholder scheme and the
        /// same restriction to one pallet.
        /// </summary>
        public static async Task<int> MarkPalletAsUnSoldAsync(SqlConnection scConnection, SqlTransaction stTransaction, int intPalletID, List<long> lstTransactionIDs) {
            int intRowsAffected = 0;
            string[] strPlaceholders = lstTransactionIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            try {
                string strCommandText = "UPDATE [PalletDetails] SET [fldPalletCartonSold] = 0 WHERE [fldPalletID] = @PalletID AND [fldTransactionID] IN (" + string.Join(", ", strPlaceholders) + ")";

                using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection, stTransaction)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.Int).Value = intPalletID;

                    for (int i = 0; i < lstTransactionIDs.Count; i++) {
                        scCommand.Parameters.Add(strPlaceholders[i], SqlDbType.BigInt).Value = lstTransactionIDs[i];
                    }

                    intRowsAffected = await scCommand.ExecuteNonQueryAsync();
                }
            } catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// The synchronous transactional list MarkPalletAsSold. It returns how many of the listed
        /// cartons were on intPalletID.
        /// </summary>
        public static int MarkPalletAsSold(SqlConnection scConnection, SqlTransaction stTransaction, int intPalletID, List<long> lstTransactionIDs) {
            int intRowsAffected = 0;
            string[] strPlaceholders = lstTransactionIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            try {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET [fldPalletCartonSold] = 1 WHERE [fldPalletID] = @PalletID AND [fldTransactionID] IN (" + string.Join(", ", strPlaceholders) + ")", scConnection, stTransaction)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.Int).Value = intPalletID;

                    for (int i = 0; i < lstTransactionIDs.Count; i++) {
                        scCommand.Parameters.Add(strPlaceholders[i], SqlDbType.BigInt).Value = lstTransactionIDs[i];
                    }

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            } catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// The asynchronous transactional list MarkPalletAsSold, which builds the same
        /// parameterised command as its synchronous twin.
        /// </summary>
        public static async Task<int> MarkPalletAsSoldAsync(SqlConnection scConnection, SqlTransaction stTransaction, int intPalletID, List<long> lstTransactionIDs) {
            int intRowsAffected = 0;
            string[] strPlaceholders = lstTransactionIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            try {
                string strCommandText = "UPDATE [PalletDetails] SET [fldPalletCartonSold] = 1 WHERE [fldPalletID] = @PalletID AND [fldTransactionID] IN (" + string.Join(", ", strPlaceholders) + ")";

                using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection, stTransaction)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.Int).Value = intPalletID;

                    for (int i = 0; i < lstTransactionIDs.Count; i++) {
                        scCommand.Parameters.Add(strPlaceholders[i], SqlDbType.BigInt).Value = lstTransactionIDs[i];
                    }

                    intRowsAffected = await scCommand.ExecuteNonQueryAsync();
                }
            } catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Links a carton to a pallet as unsold, stamped with the server's current time, and then
        /// recomputes the pallet's quantity and weight in the same batch. The recount runs after
        /// the insert, so it includes the new carton. For example, three unsold cartons of 10.5,
        /// 12.0 and 9.5 give fldPalletQuantity 3 and fldPalletWeight 32.0. Cartons whose flag is
        /// NULL fail fldPalletCartonSold = 0 and are left out of the totals.
        /// </summary>
        public static int InsertPalletDetail(string strConnection, long palletNo, long transactionID) {
            int intRowsAffected = 0;

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // Both statements run in order in one command on the same connection. The
                    // returned count is what ExecuteNonQuery reports for the whole batch, not just
                    // the inserted row. COALESCE turns a sum over only NULL weights into 0.
                    using (SqlCommand scCommand = new SqlCommand("INSERT INTO [PalletDetails] ([fldPalletID], [fldTransactionID], [fldPalletCartonSold], [PalletDetailDatetime]) VALUES (@PalletID, @TransactionID, @PalletCartonSold, CURRENT_TIMESTAMP); UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID];", scConnection)) {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = transactionID;
                        // Sold is always sent as 0, so a newly added carton counts toward the
                        // pallet totals at once.
                        scCommand.Parameters.Add("@PalletCartonSold", SqlDbType.Bit).Value = 0;

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Unlinks one carton from one pallet and recounts the pallet from its remaining unsold
        /// cartons. If the removed carton was the last unsold one, the grouped subquery returns no
        /// row. The inner join then matches nothing, and fldPalletQuantity and fldPalletWeight keep
        /// their previous values.
        /// </summary>
        public static int DeletePalletDetail(string strConnection, long palletNo, long transactionID) {
            int intRowsAffected = 0;

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // The DELETE comes first so that the recount that follows no longer sees the
                    // removed carton.
                    using (SqlCommand scCommand = new SqlCommand("DELETE FROM [PalletDetails] WHERE [fldPalletID] = @PalletID AND [fldTransactionID] = @TransactionID; UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID];", scConnection)) {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = transactionID;

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Runs the same delete-and-recount batch on a caller-opened connection, without a
        /// transaction, and leaves the connection open.
        /// </summary>
        public static int DeletePalletDetail(SqlConnection scConnection, long palletNo, long transactionID) {
            int intRowsAffected = 0;

            try {
                using (SqlCommand scCommand = new SqlCommand("DELETE FROM [PalletDetails] WHERE [fldPalletID] = @PalletID AND [fldTransactionID] = @TransactionID; UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID];", scConnection)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = transactionID;

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// The asynchronous delete-and-recount on an open connection, without try/catch. Its count
        /// covers the whole batch.
        /// </summary>
        public static async Task<int> DeletePalletDetailAsync(SqlConnection scConnection, long palletNo, long transactionID) {
            string strCommandText;
            int intRowsAffected = 0;

            strCommandText = "DELETE FROM [PalletDetails] WHERE [fldPalletID] = @PalletID AND [fldTransactionID] = @TransactionID; UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID];";
            using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection)) {
                scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = transactionID;

                intRowsAffected = await scCommand.ExecuteNonQueryAsync();
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Removes the carton from every pallet it is linked to, inside the caller's transaction.
        /// It runs no recount, so all Pallet totals stay as they were.
        /// </summary>
        public static async Task<int> DeletePalletDetailAsync(SqlConnection scConnection, SqlTransaction stTransaction, long transactionID) {
            string strCommandText;
            int intRowsAffected = 0;

            strCommandText = "DELETE FROM [PalletDetails] WHERE [fldTransactionID] = @TransactionID;";
            using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection, stTransaction)) {
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = transactionID;

                intRowsAffected = await scCommand.ExecuteNonQueryAsync();
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Works like DeletePalletDetail, but the recount also writes PalletTotalQty and
        /// PalletTotalWgt from the same unsold count and weight, so the four columns agree
        /// afterwards. The same no-row case applies: once a pallet has no unsold cartons left, all
        /// four values stay unchanged.
        /// </summary>
        public static int DeletePalletDetailFull(string strConnection, long palletNo, long transactionID) {
            int intRowsAffected = 0;

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // Each total column is paired with the same subquery value: Qty goes to both
                    // quantity columns and Weight to both weight columns.
                    using (SqlCommand scCommand = new SqlCommand("DELETE FROM [PalletDetails] WHERE [fldPalletID] = @PalletID AND [fldTransactionID] = @TransactionID; UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight], [PalletTotalQty] = pd.[Qty], [PalletTotalWgt] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID]; ", scConnection)) {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = transactionID;

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// The connection-borrowing form of DeletePalletDetailFull, with the identical batch.
        /// </summary>
        public static int DeletePalletDetailFull(SqlConnection scConnection, long palletNo, long transactionID) {
            int intRowsAffected = 0;

            try {
                using (SqlCommand scCommand = new SqlCommand("DELETE FROM [PalletDetails] WHERE [fldPalletID] = @PalletID AND [fldTransactionID] = @TransactionID; UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight], [PalletTotalQty] = pd.[Qty], [PalletTotalWgt] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID]; ", scConnection)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = transactionID;

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Deletes every carton link for the pallet in one statement and returns how many links
        /// were removed. The Pallet totals are not touched.
        /// </summary>
        public static int DeletePalletDetail(string strConnection, long palletNo) {
            int intRowsAffected = 0;

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("DELETE FROM [PalletDetails] WHERE [fldPalletID] = @PalletID;", scConnection)) {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// The same whole-pallet delete, run on the caller's open connection without a transaction
        /// argument.
        /// </summary>
        public static int DeletePalletDetail(SqlConnection scConnection, long palletNo) {
            int intRowsAffected = 0;

            try {
                using (SqlCommand scCommand = new SqlCommand("DELETE FROM [PalletDetails] WHERE [fldPalletID] = @PalletID;", scConnection)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Finds the pallet a carton is on and returns -1 when the carton has no PalletDetails row.
        /// If the carton is linked to more than one pallet, only the first row read is used. The
        /// query has no ORDER BY, so which pallet that is, is not fixed.
        /// </summary>
        public static long CheckPalletDetail(string strConnection, long serialNo) {
            long lngPalletNo = -1;

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT [fldPalletID] FROM [PalletDetails] WHERE [fldTransactionID] = @TransactionID", scConnection)) {
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = serialNo;

                        using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                            try {
                                // HasRows guards the empty case, and Read moves to the first row.
                                // The value passes through its string form before
                                // Converters.ConvertToLong.
                                if (sdDataReader.HasRows && sdDataReader.Read()) {
                                    lngPalletNo = Converters.ConvertToLong(sdDataReader["fldPalletID"].ToString());
                                }
                            }
                            finally {
                                // Closing the reader here releases it before the connection is
                                // closed below. The using would also dispose it.
                                sdDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return lngPalletNo;
        }

        /// <summary>
        /// The open-connection overload, with the same -1 result for a carton that is on no pallet.
        /// </summary>
        public static long CheckPalletDetail(SqlConnection scConnection, long serialNo) {
            long lngPalletNo = -1;

            try {
                using (SqlCommand scCommand = new SqlCommand("SELECT [fldPalletID] FROM [PalletDetails] WHERE [fldTransactionID] = @TransactionID", scConnection)) {
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = serialNo;

                    using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                        try {
                            if (sdDataReader.HasRows && sdDataReader.Read()) {
                                lngPalletNo = Converters.ConvertToLong(sdDataReader["fldPalletID"].ToString());
                            }
                        }
                        finally {
                            sdDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return lngPalletNo;
        }

        /// <summary>
        /// The asynchronous lookup opens the reader asynchronously, but Read is still the
        /// synchronous call, so fetching the row can block.
        /// </summary>
        public static async Task<long> CheckPalletDetailAsync(SqlConnection scConnection, long serialNo) {
            long lngPalletNo = -1;
            string strCommandText = "SELECT [fldPalletID] FROM [PalletDetails] WHERE [fldTransactionID] = @TransactionID";

            using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection)) {
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = serialNo;

                using (SqlDataReader sdDataReader = await scCommand.ExecuteReaderAsync()) {
                    try {
                        if (sdDataReader.HasRows && sdDataReader.Read()) {
                            lngPalletNo = Converters.ConvertToLong(sdDataReader["fldPalletID"].ToString());
                        }
                    } finally {
                        sdDataReader.Close();
                    }
                }
            }

            return lngPalletNo;
        }

        /// <summary>
        /// The same lookup, enlisted in stTransaction, so it sees changes the caller has made but
        /// not yet committed in that transaction.
        /// </summary>
        public static async Task<long> CheckPalletDetailAsync(SqlConnection scConnection, SqlTransaction stTransaction, long serialNo) {
            long lngPalletNo = -1;

            string strCommandText = "SELECT [fldPalletID] FROM [PalletDetails] WHERE [fldTransactionID] = @TransactionID";

            using (SqlCommand scCommand = new SqlCommand(strCommandText, scConnection, stTransaction)) {
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = serialNo;

                using (SqlDataReader sdDataReader = await scCommand.ExecuteReaderAsync()) {
                    try {
                        if (sdDataReader.HasRows && sdDataReader.Read()) {
                            lngPalletNo = Converters.ConvertToLong(sdDataReader["fldPalletID"].ToString());
                        }
                    }
                    finally {
                        sdDataReader.Close();
                    }
                }
            }

            return lngPalletNo;
        }

        public static int UpdatePalletDetail(string strConnection, long currentPalletNo, long serialNo, long palletNo) {
            int intRowsAffected = 0;

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // The relink runs first, so the source recount excludes the carton and the
                    // destination recount includes it. The source pallet also gets PalletTotalQty
                    // and PalletTotalWgt; the destination gets only fldPalletQuantity and
                    // fldPalletWeight. For example, moving a 10 kg carton from a pallet of 4
                    // cartons and 40 kg to one of 2 cartons and 25 kg leaves 3 cartons and 30 kg
                    // on the source and 3 cartons and 35 kg on the destination.
                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET [fldPalletID] = @CurrentPalletID, [PalletDetailDatetime] = CURRENT_TIMESTAMP, [fldPalletCartonSold] = 0 WHERE [fldTransactionID] = @TransactionID AND [fldPalletID] = @PalletID;UPDATE [TRANSACTION] SET [fldTransactionSold] = 0 WHERE [fldTransactionID] = @TransactionID; UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight], [PalletTotalQty] = pd.[Qty], [PalletTotalWgt] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID]; UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @CurrentPalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID];", scConnection)) {
                        scCommand.Parameters.Add("@CurrentPalletID", SqlDbType.BigInt).Value = currentPalletNo;
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = serialNo;
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        public static int SetPalletDescription(string strConnection, long palletNo, string strDefault) {
            int intRowsAffected = 0;

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // @@ROWCOUNT is read right after the INSERT because a statement in between
                    // would reset it. A product code that carries two descriptions counts as two
                    // pairs, so it also produces the mixed value.
                    using (SqlCommand scCommand = new SqlCommand("DECLARE @Records TABLE ([Code] VARCHAR(50) NOT NULL, [Desc] VARCHAR(50) NOT NULL); DECLARE @Code VARCHAR(50); DECLARE @Desc VARCHAR(50); INSERT INTO @Records([Code], [Desc]) SELECT PRODUCT.fldProductCode, PRODUCT.fldProductDescription FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN PRODUCT ON [TRANSACTION].fldProductCode = PRODUCT.fldProductCode GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductDescription, fldPalletID HAVING fldPalletID = @PalletID; IF @@ROWCOUNT > 1 BEGIN SET @Code = @PalletMix; SET @Desc = @PalletMix; END ELSE BEGIN SELECT @Code = [Code], @Desc = [Desc] FROM @Records; END IF @Code IS NOT NULL UPDATE [PALLET] SET [fldPalletProductCode] = @Code, [fldPalletProductDescription] = @Desc WHERE [fldPalletID] = @PalletID;", scConnection)) {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                        // strDefault is sent as NVarChar but assigned to VARCHAR(50) variables, so
                        // any text beyond 50 characters is cut off when it is assigned.
                        scCommand.Parameters.Add("@PalletMix", SqlDbType.NVarChar).Value = strDefault;

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            } catch (Exception ex) {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Returns one dictionary per carton on the pallet, sold or not, holding its product code
        /// and description. A product therefore appears once for each of its cartons.
        /// </summary>
        public static List<Dictionary<string, string>> GetPalletDetailList(string strConnection, long lngPalletNo) {
            List<Dictionary<string, string>> lstPalletDetailList = new List<Dictionary<string, string>>();

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT PalletDetails.fldPalletID, PRODUCT.fldProductCode, PRODUCT.fldProductDescription FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN PRODUCT ON [TRANSACTION].fldProductCode = PRODUCT.fldProductCode WHERE fldPalletID = @PalletNo;", scConnection)) {
                        scCommand.Parameters.Add("@PalletNo", SqlDbType.BigInt).Value = lngPalletNo;

                        using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                            try {
                                // HasRows is checked before the loop. Read alone would also stop
                                // at once on an empty result and give the same empty list.
                                if (sdDataReader.HasRows) {
                                    while (sdDataReader.Read()) {
                                        // Values are stored through ToString, so a NULL column
                                        // arrives as an empty string instead of a null.
                                        Dictionary<string, string> dctPalletDetail = new Dictionary<string, string> {
                                            { "ProductCode", sdDataReader["fldProductCode"].ToString() },
                                            { "ProductDescription", sdDataReader["fldProductDescription"].ToString() }
                                        };

                                        lstPalletDetailList.Add(dctPalletDetail);
                                    }
                                }
                            }
                            finally {
                                sdDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return lstPalletDetailList;
        }

        /// <summary>
        /// Groups the pallet's cartons by product code, counting sold and unsold alike, into string
        /// entries ProductCode, Wgt (summed net weight) and Qty (number of cartons). For example,
        /// two cartons of product A at 5 and 7 and one of B at 3 give A with Wgt 12 and Qty 2, and
        /// B with Wgt 3 and Qty 1.
        /// </summary>
        public static List<Dictionary<string, string>> GetPalletDetailSum(string strConnection, long lngPalletNo) {
            List<Dictionary<string, string>> lstPalletDetailSum = new List<Dictionary<string, string>>();

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // The query selects no description, so rows are keyed by code alone and a code
                    // with several descriptions still forms one group.
                    using (SqlCommand scCommand = new SqlCommand("SELECT [TRANSACTION].fldProductCode, SUM([TRANSACTION].fldTransactionNetWeight) AS Wgt, COUNT(*) AS Qty FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID WHERE (PalletDetails.fldPalletID = @PalletID) GROUP BY [TRANSACTION].fldProductCode", scConnection)) {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletNo;

                        using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                            try {
                                if (sdDataReader.HasRows) {
                                    while (sdDataReader.Read()) {
                                        Dictionary<string, string> dctPalletDetail = new Dictionary<string, string>  {
                                            { "ProductCode", sdDataReader["fldProductCode"].ToString() },
                                            { "Wgt", sdDataReader["Wgt"].ToString() },
                                            { "Qty", sdDataReader["Qty"].ToString() }
                                        };

                                        lstPalletDetailSum.Add(dctPalletDetail);
                                    }
                                }
                            }
                            finally {
                                sdDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return lstPalletDetailSum;
        }

        /// <summary>
        /// The open-connection overload, with the same grouping and string values.
        /// </summary>
        public static List<Dictionary<string, string>> GetPalletDetailSum(SqlConnection scConnection, long lngPalletNo) {
            List<Dictionary<string, string>> lstPalletDetailSum = new List<Dictionary<string, string>>();

            try {
                using (SqlCommand scCommand = new SqlCommand("SELECT [TRANSACTION].fldProductCode, SUM([TRANSACTION].fldTransactionNetWeight) AS Wgt, COUNT(*) AS Qty FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID WHERE (PalletDetails.fldPalletID = @PalletID) GROUP BY [TRANSACTION].fldProductCode", scConnection)) {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletNo;

                    using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                        try {
                            if (sdDataReader.HasRows) {
                                while (sdDataReader.Read()) {
                                    Dictionary<string, string> dctPalletDetail = new Dictionary<string, string>  {
                                        { "ProductCode", sdDataReader["fldProductCode"].ToString() },
                                        { "Wgt", sdDataReader["Wgt"].ToString() },
                                        { "Qty", sdDataReader["Qty"].ToString() }
                                    };

                                    lstPalletDetailSum.Add(dctPalletDetail);
                                }
                            }
                        }
                        finally {
                            sdDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return lstPalletDetailSum;
        }

        /// <summary>
        /// Maps every carton link on the pallet, sold or not, into a PalletDetails model that
        /// includes its link timestamp. Only the TRANSACTION join is used, so the carton does not
        /// need a PRODUCT row.
        /// </summary>
        public static List<PalletDetails> GetPalletDetail(string strConnection, long lngPalletID) {
            List<PalletDetails> lstPalletDetail = new List<PalletDetails>();

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // fldPalletID and the sold flag come from PalletDetails, while the transaction
                    // ID and product code come from TRANSACTION.
                    using (SqlCommand scCommand = new SqlCommand("SELECT [fldPalletID], [fldPalletCartonSold], [TRANSACTION].[fldTransactionID], [TRANSACTION].[fldProductCode], [PalletDetailDatetime] FROM [PalletDetails] INNER JOIN [TRANSACTION] ON [PalletDetails].[fldTransactionID] = [TRANSACTION].[fldTransactionID] WHERE [fldPalletID] = @fldPalletID", scConnection)) {
                        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletID;

                        using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                            try {
                                if (sdDataReader.HasRows) {
                                    while (sdDataReader.Read()) {
                                        PalletDetails pdDetail = new PalletDetails() {
                                            PalletID = Converters.ConvertToLong(sdDataReader["fldPalletID"].ToString()),
                                            PalletCartonSold = Converters.ConvertToBoolean(sdDataReader["fldPalletCartonSold"].ToString()),
                                            TransactionID = Converters.ConvertToLong(sdDataReader["fldTransactionID"].ToString()),
                                            PalletDateTime = Convert.ToDateTime(sdDataReader["PalletDetailDatetime"]),
                                            ProductCode = sdDataReader["fldProductCode"].ToString()
                                        };

                                        lstPalletDetail.Add(pdDetail);
                                    }
                                }
                            }
                            finally {
                                sdDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return lstPalletDetail;
        }

        /// <summary>
        /// Looks up pallet links for a set of carton IDs on any pallet, writing the IDs into IN
        /// (...). An empty list skips the database and returns an empty list, which also avoids
        /// building an empty IN () clause. A carton linked to two pallets yields two entries.
        /// </summary>
        public static List<PalletDetails> GetPalletDetails(SqlConnection scConnection, List<long> lstSerials) {
            List<PalletDetails> lstPalletDetail = new List<PalletDetails>();

            if (lstSerials.Count > 0) {
                // The IDs are joined with "," and no space, so [7, 9] becomes IN (7,9). Each link
                // is returned once, whether it is sold or not.
                using (SqlCommand scCommand = new SqlCommand("SELECT pd.[fldPalletID], pd.[fldPalletCartonSold], t.[fldTransactionID], t.[fldProductCode], pd.[PalletDetailDatetime] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON pd.[fldTransactionID] = t.[fldTransactionID] WHERE pd.[fldTransactionID] IN (" + String.Join(",", lstSerials) + ")", scConnection)) {
                    using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                        try {
                            if (sdDataReader.HasRows) {
                                while (sdDataReader.Read()) {
                                    PalletDetails pdDetail = new PalletDetails() {
                                        PalletID = Converters.ConvertToLong(sdDataReader["fldPalletID"].ToString()),
                                        PalletCartonSold = Converters.ConvertToBoolean(sdDataReader["fldPalletCartonSold"].ToString()),
                                        TransactionID = Converters.ConvertToLong(sdDataReader["fldTransactionID"].ToString()),
                                        PalletDateTime = Convert.ToDateTime(sdDataReader["PalletDetailDatetime"]),
                                        ProductCode = sdDataReader["fldProductCode"].ToString()
                                    };

                                    lstPalletDetail.Add(pdDetail);
                                }
                            }
                        }
                        finally {
                            sdDataReader.Close();
                        }
                    }
                }
            }

            return lstPalletDetail;
        }

        /// <summary>
        /// Returns the pallet's cartons as Transaction models carrying weight, batch, product,
        /// supplier and state description. Because the join to TRANSACTIONSTATE is an inner join, a
        /// transaction whose state ID has no matching row is left out.
        /// </summary>
        public static List<Transaction> GetPalletTransactions(string strConnection, long lngPalletID) {
            List<Transaction> lstTransaction = new List<Transaction>();

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // Both sold and unsold cartons are included, since the query has no filter on
                    // fldPalletCartonSold.
                    using (SqlCommand scCommand = new SqlCommand("SELECT [TRANSACTION].[fldTransactionID], fldTransactionNetWeight, fldBatchID, [TRANSACTION].fldProductCode, fldTransactionSupplier, [TRANSACTIONSTATE].fldTransactionStateID, [TRANSACTIONSTATE].fldTransactionStateDescription FROM [PalletDetails] INNER JOIN [TRANSACTION] ON [PalletDetails].[fldTransactionID] = [TRANSACTION].[fldTransactionID] INNER JOIN [TRANSACTIONSTATE] ON [TRANSACTION].[fldTransactionStateID] = [TRANSACTIONSTATE].[fldTransactionStateID] WHERE [fldPalletID] = @fldPalletID", scConnection)) {
                        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletID;

                        using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                            try {
                                if (sdDataReader.HasRows) {
                                    while (sdDataReader.Read()) {
                                        Transaction objTransaction = new Transaction() {
                                            TransactionID = Converters.ConvertToLong(sdDataReader["fldTransactionID"].ToString()),
                                            ProductCode = sdDataReader["fldProductCode"].ToString(),
                                            TransactionNetWeight = Converters.ConvertToDecimal(sdDataReader["fldTransactionNetWeight"].ToString()),
                                            TransactionStateDescription = sdDataReader["fldTransactionStateDescription"].ToString(),
                                            BatchID = Converters.ConvertToLong(sdDataReader["fldBatchID"].ToString()),
                                            TransactionSupplier = sdDataReader["fldTransactionSupplier"].ToString()
                                        };

                                        lstTransaction.Add(objTransaction);
                                    }
                                }
                            }
                            finally {
                                sdDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return lstTransaction;
        }

        /// <summary>
        /// The same query on a caller-opened connection. Unlike the string overload it has no
        /// try/catch, so exceptions come straight from the command or the reader.
        /// </summary>
        public static List<Transaction> GetPalletTransactions(SqlConnection scConnection, long lngPalletID) {
            List<Transaction> lstTransaction = new List<Transaction>();

            using (SqlCommand scCommand = new SqlCommand("SELECT [TRANSACTION].[fldTransactionID], fldTransactionNetWeight, fldBatchID, [TRANSACTION].fldProductCode, fldTransactionSupplier, [TRANSACTIONSTATE].fldTransactionStateID, [TRANSACTIONSTATE].fldTransactionStateDescription FROM [PalletDetails] INNER JOIN [TRANSACTION] ON [PalletDetails].[fldTransactionID] = [TRANSACTION].[fldTransactionID] INNER JOIN [TRANSACTIONSTATE] ON [TRANSACTION].[fldTransactionStateID] = [TRANSACTIONSTATE].[fldTransactionStateID] WHERE [fldPalletID] = @fldPalletID", scConnection)) {
                scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletID;

                using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                    try {
                        if (sdDataReader.HasRows) {
                            while (sdDataReader.Read()) {
                                Transaction objTransaction = new Transaction() {
                                    TransactionID = Converters.ConvertToLong(sdDataReader["fldTransactionID"].ToString()),
                                    ProductCode = sdDataReader["fldProductCode"].ToString(),
                                    TransactionNetWeight = Converters.ConvertToDecimal(sdDataReader["fldTransactionNetWeight"].ToString()),
                                    TransactionStateDescription = sdDataReader["fldTransactionStateDescription"].ToString(),
                                    BatchID = Converters.ConvertToLong(sdDataReader["fldBatchID"].ToString()),
                                    TransactionSupplier = sdDataReader["fldTransactionSupplier"].ToString()
                                };

                                lstTransaction.Add(objTransaction);
                            }
                        }
                    }
                    finally {
                        sdDataReader.Close();
                    }
                }
            }

            return lstTransaction;
        }

        /// <summary>
        /// Returns the supplier of one carton on the pallet, or an empty string when the pallet has
        /// no carton with a TRANSACTION row. A NULL supplier also comes back empty, because
        /// DBNull.ToString gives an empty string.
        /// </summary>
        public static string GetSupplier(string strConnection, long lngPalletID) {
            string strSupplier = "";

            try {
                using (SqlConnection scConnection = new SqlConnection(strConnection)) {
                    scConnection.Open();

                    // TOP(1) has no ORDER BY, so on a pallet that mixes suppliers, which supplier
                    // is returned is not fixed.
                    using (SqlCommand scCommand = new SqlCommand("SELECT TOP(1) [TRANSACTION].[fldTransactionSupplier] FROM [PalletDetails] INNER JOIN [TRANSACTION] ON [PalletDetails].[fldTransactionID] = [TRANSACTION].[fldTransactionID] WHERE [fldPalletID] = @fldPalletID", scConnection)) {
                        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletID;

                        using (SqlDataReader sdDataReader = scCommand.ExecuteReader()) {
                            try {
                                if (sdDataReader.HasRows && sdDataReader.Read()) {
                                    strSupplier = sdDataReader["fldTransactionSupplier"].ToString();
                                }
                            }
                            finally {
                                sdDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return strSupplier;
        }
    }
}
