/*
 * Reads and updates rows of the SQL Server TRANSACTION table, keyed by fldTransactionID and
 * filtered mostly by product code, sold flag, pallet location, batch and order. The read methods
 * pick unsold rows oldest first, by ascending fldTransactionID, and turn each row into a picker
 * entry or a Transaction model. The update methods flip the sold flag and state ID, clear
 * customer, note and order data when a row goes back to stock, and move rows in or out of a batch.
 * Some methods open and close their own connection. The others run on a connection the caller has
 * already opened, sometimes inside the caller's SqlTransaction, so the caller owns opening,
 * committing and closing. State IDs come either from a subquery on TRANSACTIONSTATE descriptions
 * or from a lookup call made before the update.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLTransaction
    {
        #region Read

        /// <summary>
        /// Returns one picker entry for each non-empty external serial on an unsold row of the
        /// product, sorted by Value. It opens and closes its own connection from
        /// MyDeclaration.SQLConnectionString, so it never takes part in a caller's transaction. The
        /// query has no DISTINCT, so a serial stored on two rows gives two entries.
        /// </summary>
        public static List<PickerValue> GetExternalSerialPickerList(string strProductCode)
        {
            List<PickerValue> lstPickerValues = new List<PickerValue>();

            try
            {
                // The WHERE clause already drops NULL and empty serials, and fldTransactionSold =
                // 0 keeps only unsold rows, so the reader loop needs no further filtering.
                string strQuery = @"SELECT [fldExternalSerial] FROM [TRANSACTION] WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND ([fldExternalSerial] IS NOT NULL AND [fldExternalSerial] <> '');";
                using (SqlConnection sqlConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    sqlConnection.Open();

                    using (SqlCommand sqlCommand = new SqlCommand(strQuery, sqlConnection))
                    {
                        sqlCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                        using (SqlDataReader sqlReader = sqlCommand.ExecuteReader())
                        {
                            while (sqlReader.Read())
                            {
                                if (sqlReader["fldExternalSerial"] != null)
                                {
                                    // The same text goes into both constructor arguments, so the
                                    // label and the value of each entry are the serial itself.
                                    lstPickerValues.Add(new PickerValue(sqlReader["fldExternalSerial"].ToString(), sqlReader["fldExternalSerial"].ToString()));
                                }
                            }
                        }
                    }

                    sqlConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // Sorting happens in memory after the reader has finished, by the Value text rather
            // than by number. For example, serials "9" and "10" come back as "10", "9", because
            // '1' sorts before '9'.
            return lstPickerValues
                .OrderBy(s => s.Value)
                .ToList();
        }


        // TransactionID & Product NET weight
        public static async Task<List<Valtatia.PCS.Mobile.Databases.Models.Transaction>> GetOldestSerialsAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngPalletLocationID, int intProductQty)
        {
            // Collects up to intProductQty unsold rows of the product at one pallet location,
            // oldest first, with only ID and net weight filled in. It runs on the caller's open
            // connection and transaction, and it does not open, commit or close either of them.
            List<Valtatia.PCS.Mobile.Databases.Models.Transaction> lstSerials = new List<Valtatia.PCS.Mobile.Databases.Models.Transaction>();

            try
            {
                // intProductQty is an int, so it goes into TOP(...) as a plain number. TOP(0)
                // gives an empty list, and fewer matches give a shorter list. The INNER JOIN drops
                // rows that have no TransactionAdditional record. ISNULL([StockQty], 0) = 0 keeps
                // rows whose StockQty is null or zero. Example: intProductQty 3, with IDs 40, 12,
                // 25 and 7 matching, returns 7, 12 and 25.
                string strQuery = @"SELECT TOP(" + intProductQty + ") t.[fldTransactionID], t.[fldTransactionNetWeight] " +
                    "FROM [TRANSACTION] t INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] " +
                    "WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND ISNULL([StockQty], 0) = 0 AND ta.[fldPalletLocationID] = @PalletLocationID " +
                    "ORDER BY t.[fldTransactionID] ASC;";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;

                    using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        // With no rows the loop is skipped and the empty list is returned, not
                        // null.
                        if (drReader.HasRows)
                        {
                            while (drReader.Read())
                            {
                                // Each value is read as text and parsed by the Converters helpers,
                                // not read with a typed getter.
                                Valtatia.PCS.Mobile.Databases.Models.Transaction modTransaction = new Valtatia.PCS.Mobile.Databases.Models.Transaction
                                {
                                    TransactionID = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToLong(drReader["fldTransactionID"].ToString()),
                                    TransactionNetWeight = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToDecimal(drReader["fldTransactionNetWeight"].ToString())
                                };

                                lstSerials.Add(modTransaction);
                            }
                        }

                        drReader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstSerials;
        }

        /// <summary>
        /// Same selection as GetOldestSerialsAsync, except that it skips rows listed in
        /// PalletDetails instead of checking StockQty, and it also fills PalletID on each result.
        /// </summary>
        public static async Task<List<Valtatia.PCS.Mobile.Databases.Models.Transaction>> GetOldestTransactions(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngPalletLocationID, int intProductQty)
        {
            List<Valtatia.PCS.Mobile.Databases.Models.Transaction> lstSerials = new List<Valtatia.PCS.Mobile.Databases.Models.Transaction>();

            try
            {
                // The LEFT JOIN combined with pd.[fldPalletID] IS NULL keeps only rows with no
                // pallet assignment. ISNULL then turns that missing pallet into -1. So every
                // returned Transaction has PalletID -1, and a row already placed on a pallet is
                // never offered again.
                string strQuery = @"SELECT TOP(" + intProductQty + ") t.[fldTransactionID], t.[fldTransactionNetWeight], ISNULL(pd.[fldPalletID], -1) AS [fldPalletID] " +
                    "FROM [TRANSACTION] t INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] LEFT JOIN [PalletDetails] pd ON pd.[fldTransactionID] = t.[fldTransactionID] " +
                    "WHERE [fldProductCode] = @ProductCode AND ta.[fldPalletLocationID] = @PalletLocationID AND t.[fldTransactionSold] = 0 AND pd.[fldPalletID] IS NULL " +
                    "ORDER BY t.[fldTransactionID] ASC;";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;

                    using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        if (drReader.HasRows)
                        {
                            while (drReader.Read())
                            {
                                Valtatia.PCS.Mobile.Databases.Models.Transaction modTransaction = new Valtatia.PCS.Mobile.Databases.Models.Transaction
                                {
                                    TransactionID = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToLong(drReader["fldTransactionID"].ToString()),
                                    TransactionNetWeight = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToDecimal(drReader["fldTransactionNetWeight"].ToString()),
                                    PalletID = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToLong(drReader["fldPalletID"].ToString())
                                };

                                lstSerials.Add(modTransaction);
                            }
                        }

                        drReader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstSerials;
        }

        /// <summary>
        /// Synchronous version of the query above without TOP. It returns every unpalleted, unsold
        /// row of the product at the location, oldest first, and blocks the calling thread while
        /// the reader runs. It has no try/catch, so SqlClient errors go straight to the caller.
        /// </summary>
        public static List<Valtatia.PCS.Mobile.Databases.Models.Transaction> GetOldestTransactions(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngPalletLocationID)
        {
            List<Valtatia.PCS.Mobile.Databases.Models.Transaction> lstSerials = new List<Valtatia.PCS.Mobile.Databases.Models.Transaction>();

            using (SqlCommand scCommand = new SqlCommand("SELECT t.[fldTransactionID], t.[fldTransactionNetWeight], ISNULL(pd.[fldPalletID], -1) AS [fldPalletID] " +
            "FROM [TRANSACTION] t INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] LEFT JOIN [PalletDetails] pd ON pd.[fldTransactionID] = t.[fldTransactionID] " +
            "WHERE [fldProductCode] = @ProductCode AND ta.[fldPalletLocationID] = @PalletLocationID AND t.[fldTransactionSold] = 0 AND pd.[fldPalletID] IS NULL " +
            "ORDER BY t.[fldTransactionID] ASC;", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    if (drReader.HasRows)
                    {
                        while (drReader.Read())
                        {
                            Valtatia.PCS.Mobile.Databases.Models.Transaction modTransaction = new Valtatia.PCS.Mobile.Databases.Models.Transaction
                            {
                                TransactionID = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToLong(drReader["fldTransactionID"].ToString()),
                                TransactionNetWeight = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToDecimal(drReader["fldTransactionNetWeight"].ToString()),
                                PalletID = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToLong(drReader["fldPalletID"].ToString())
                            };

                            lstSerials.Add(modTransaction);
                        }
                    }

                    drReader.Close();
                }
            }

            return lstSerials;
        }

        /// <summary>
        /// Async version that takes both the row count and the product code from the barcode
        /// entity. stTransaction defaults to null, which creates the command without a transaction.
        /// pbeBarcode must not be null, because its ProductQty is read while the query text is
        /// built, before any database call.
        /// </summary>
        public static async Task<List<Valtatia.PCS.Mobile.Databases.Models.Transaction>> GetOldestTransactions(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, long lngPalletLocationID, SqlTransaction stTransaction = null)
        {
            List<Valtatia.PCS.Mobile.Databases.Models.Transaction> lstSerials = new List<Valtatia.PCS.Mobile.Databases.Models.Transaction>();

            // Example: ProductQty 2 for a product with unpalleted unsold IDs 15, 8 and 30 at the
            // location returns 8 and 15, each with PalletID -1.
            string strQuery = @"SELECT TOP(" + pbeBarcode.ProductQty + ") t.[fldTransactionID], t.[fldTransactionNetWeight], ISNULL(pd.[fldPalletID], -1) AS [fldPalletID] " +
                "FROM [TRANSACTION] t INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] LEFT JOIN [PalletDetails] pd ON pd.[fldTransactionID] = t.[fldTransactionID] " +
                "WHERE t.[fldProductCode] = @ProductCode AND ta.[fldPalletLocationID] = @PalletLocationID AND t.[fldTransactionSold] = 0 AND pd.[fldPalletID] IS NULL " +
                "ORDER BY t.[fldTransactionID] ASC;";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;

                using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                {
                    if (drReader.HasRows)
                    {
                        while (drReader.Read())
                        {
                            Valtatia.PCS.Mobile.Databases.Models.Transaction modTransaction = new Valtatia.PCS.Mobile.Databases.Models.Transaction
                            {
                                TransactionID = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToLong(drReader["fldTransactionID"].ToString()),
                                TransactionNetWeight = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToDecimal(drReader["fldTransactionNetWeight"].ToString()),
                                PalletID = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToLong(drReader["fldPalletID"].ToString())
                            };

                            lstSerials.Add(modTransaction);
                        }
                    }

                    drReader.Close();
                }
            }

            return lstSerials;
        }

        #endregion Read


        #region Update

        /// <summary>
        /// Detaches one row from its batch by setting fldBatchID to 0 on the caller's connection
        /// and transaction. The affected-row count is discarded, so an ID that matches no row
        /// passes without any sign.
        /// </summary>
        public static async Task RemoveCartonFromBatchAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strTransactionID)
        {
            string strQuery = @"UPDATE [TRANSACTION] " +
                                " SET fldBatchID = 0 " +
                            " WHERE fldTransactionID = @fldTransactionID";

            try
            {
                using (var cmd = new SqlCommand(strQuery, scConnection, stTransaction))
                {
                    // The SqlParameter(name, value) constructor infers the type from the .NET
                    // value, so the ID is sent as text and SQL Server converts it to compare with
                    // fldTransactionID. Text that is not a number makes the statement fail.
                    cmd.Parameters.Add(new SqlParameter("@fldTransactionID", strTransactionID));

                    await cmd.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Puts one row into batch lngBatchID on the caller's connection and transaction. Errors
        /// reach the caller directly, and the row count is not returned.
        /// </summary>
        public static async Task AddCartonToBatchAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strTransactionID, long lngBatchID)
        {
            string strQuery = @"UPDATE [TRANSACTION] " +
                "SET fldBatchID = @BatchID " +
                "WHERE fldTransactionID = @fldTransactionID";

            using (var cmd = new SqlCommand(strQuery, scConnection, stTransaction))
            {
                cmd.Parameters.Add(new SqlParameter("@fldTransactionID", strTransactionID));
                // A long value is inferred as BigInt, so no explicit SqlDbType is needed here.
                cmd.Parameters.Add(new SqlParameter("@BatchID", lngBatchID));

                await cmd.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Marks one row sold, records strNote on it and returns the number of rows changed, 0 when
        /// the ID is unknown. It uses its own connection, so it is not part of any caller's
        /// transaction.
        /// </summary>
        public static int MarkTransactionAsSold(long lngTransactionID, string strNote)
        {
            int intRows;

            try
            {
                using (SqlConnection sqlConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    sqlConnection.Open();

                    // The "sold" state lookup is given the connection string rather than the
                    // sqlConnection opened above. It runs before the update statement is built.
                    int intStateID = DBSQLTransactionState.GetID(MyDeclaration.SQLConnectionString, "sold");

                    // State, sold flag and note change in one statement, and the new note replaces
                    // whatever note the row held. The note column name is used exactly as written
                    // here.
                    using (SqlCommand sqlCommand = new SqlCommand("UPDATE [Transaction] SET [fldTransactionStateID] = @StateID, [fldTransactionSold] = 1, [fldTrasnactionNote] = @Note WHERE [fldTransactionID] = @TransactionID", sqlConnection))
                    {
                        sqlCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote;
                        sqlCommand.Parameters.Add("@StateID", SqlDbType.BigInt).Value = intStateID;
                        sqlCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                        intRows = sqlCommand.ExecuteNonQuery();
                    }

                    sqlConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRows;
        }

        /// <summary>
        /// Returns one row to stock on the caller's open connection. It sets the "stock" state ID
        /// and sold = 0, empties customer and note, sets the order ID to NULL and sets
        /// fldTransactionSubOp to 0. The command is created without a SqlTransaction, so
        /// scConnection must have no pending local transaction, which SqlClient would reject.
        /// </summary>
        public static int ReviveTransaction(SqlConnection scConnection, long lngTransactionID)
        {
            int intRows;

            int intStateID = DBSQLTransactionState.GetID(scConnection, "stock");
            // Unlike the MarkTransactionAsUnSold methods, this statement also resets
            // fldTransactionSubOp, and it takes its state ID from the lookup above rather than
            // from a subquery.
            string strQuery = @"UPDATE [Transaction] " +
                                 "SET [fldTransactionStateID] = @StateID, [fldTransactionSold] = 0, [fldTransactionCustomer] = '', [fldTrasnactionNote] = '', [fldTransactionOrderID] = NULL, [fldTransactionSubOp] = 0 " +
                               "WHERE [fldTransactionID] = @TransactionID";

            try
            {
                using (SqlCommand sqlCommand = new SqlCommand(strQuery, scConnection))
                {
                    sqlCommand.Parameters.Add("@StateID", SqlDbType.BigInt).Value = intStateID;
                    sqlCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    intRows = sqlCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRows;
        }

        /// <summary>
        /// Returns a list of rows to stock in a single UPDATE on the caller's connection, binding
        /// one BigInt parameter per ID, and returns the number of rows changed.
        /// </summary>
        public static int MarkTransactionsAsUnSold(SqlConnection scConnection, List<long> lstTransactionIDs)
        {
            int intRows = 0;

            // The placeholder names come from list positions. For example, IDs [5, 9, 12] give
            // "@t0, @t1, @t2" in the IN list, and the loop below binds 5, 9 and 12 to them. A
            // repeated ID matches its row only once, so the return value counts rows, not list
            // entries.
            string[] strPlaceholders = lstTransactionIDs.Select((s, i) => "@t" + i).ToArray();
            try
            {
                // The state comes from the first TRANSACTIONSTATE row whose description contains
                // "stock", evaluated inside the same statement. Customer and note are emptied and
                // the order link is set to NULL.
                using (SqlCommand sqlCommand = new SqlCommand("UPDATE [Transaction] SET [fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), [fldTransactionSold] = 0, [fldTransactionCustomer] = '', [fldTrasnactionNote] = '', [fldTransactionOrderID] = NULL WHERE [fldTransactionID] IN (" + string.Join(", ", strPlaceholders) + ")", scConnection))
                {
                    for (int i = 0; i < lstTransactionIDs.Count; i++)
                    {
                        sqlCommand.Parameters.Add(strPlaceholders[i], SqlDbType.BigInt).Value = lstTransactionIDs[i];
                    }

                    intRows = sqlCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRows;
        }

        /// <summary>
        /// Single-row version that opens and closes its own connection, so it runs outside any
        /// caller's transaction.
        /// </summary>
        public static int MarkTransactionAsUnSold(long lngTransactionID)
        {
            int intRows = 0;

            try
            {
                using (SqlConnection sqlConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    sqlConnection.Open();

                    using (SqlCommand sqlCommand = new SqlCommand("UPDATE [Transaction] SET [fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), [fldTransactionSold] = 0, [fldTransactionCustomer] = '', [fldTrasnactionNote] = '', [fldTransactionOrderID] = NULL WHERE [fldTransactionID] = @TransactionID", sqlConnection))
                    {
                        sqlCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                        intRows = sqlCommand.ExecuteNonQuery();
                    }

                    sqlConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRows;
        }

        /// <summary>
        /// Same update on the caller's open connection, with no transaction and no try/catch. It
        /// returns 0 when the ID is not found.
        /// </summary>
        public static int MarkTransactionAsUnSold(SqlConnection scConnection, long lngTransactionID)
        {
            int intRows = 0;

            using (SqlCommand sqlCommand = new SqlCommand("UPDATE [Transaction] SET [fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), [fldTransactionSold] = 0, [fldTransactionCustomer] = '', [fldTrasnactionNote] = '', [fldTransactionOrderID] = NULL WHERE [fldTransactionID] = @TransactionID", scConnection))
            {
                sqlCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                intRows = sqlCommand.ExecuteNonQuery();
            }

            return intRows;
        }

        /// <summary>
        /// Returns to stock every row of the product that carries lngOrderID, and returns how many
        /// changed. Because the order ID is set to NULL, a second call with the same arguments
        /// matches nothing and returns 0.
        /// </summary>
        public static int MarkTransactionAsUnSold(SqlConnection scConnection, string strProductCode, long lngOrderID)
        {
            int intRows = 0;

            using (SqlCommand sqlCommand = new SqlCommand(@"UPDATE [Transaction] SET [fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), [fldTransactionSold] = 0, [fldTransactionCustomer] = '', [fldTrasnactionNote] = '', [fldTransactionOrderID] = NULL WHERE [fldTransactionOrderID] = @fldTransactionOrderID AND [fldProductCode] = @fldProductCode;", scConnection))
            {
                sqlCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;
                sqlCommand.Parameters.Add("@fldTransactionOrderID", SqlDbType.BigInt).Value = lngOrderID;
                intRows = sqlCommand.ExecuteNonQuery();
            }

            return intRows;
        }

        /// <summary>
        /// Sets the state by exact description and sets the sold flag on one row, using its own
        /// connection. A row is changed only when both its ID and its product code match, so a
        /// mismatched code returns 0.
        /// </summary>
        public static int SetTransactionSoldState(long lngTransactionID, string strProductCode, string strState, bool blnSold)
        {
            int intRows = 0;

            try
            {
                using (SqlConnection sqlConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    sqlConnection.Open();

                    // The description must equal strState exactly, unlike the LIKE '%...%' matches
                    // used elsewhere in this class.
                    using (SqlCommand sqlCommand = new SqlCommand("UPDATE [TRANSACTION] SET [fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] = @State), [fldTransactionSold] = @Sold WHERE ([fldTransactionID] = @TransactionID) AND [fldProductCode] = @ProductCode;", sqlConnection))
                    {
                        sqlCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                        sqlCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        sqlCommand.Parameters.Add("@State", SqlDbType.NVarChar).Value = strState;
                        sqlCommand.Parameters.Add("@Sold", SqlDbType.NVarChar).Value = blnSold;
                        intRows = sqlCommand.ExecuteNonQuery();
                    }

                    sqlConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRows;
        }

        /// <summary>
        /// Same update on the caller's open connection, created without a SqlTransaction.
        /// </summary>
        public static int SetTransactionSoldState(SqlConnection scConnection, long lngTransactionID, string strProductCode, string strState, bool blnSold)
        {
            int intRows = 0;

            try
            {
                using (SqlCommand sqlCommand = new SqlCommand("UPDATE [TRANSACTION] SET [fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] = @State), [fldTransactionSold] = @Sold WHERE ([fldTransactionID] = @TransactionID) AND [fldProductCode] = @ProductCode;", scConnection))
                {
                    sqlCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    sqlCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    sqlCommand.Parameters.Add("@State", SqlDbType.NVarChar).Value = strState;
                    sqlCommand.Parameters.Add("@Sold", SqlDbType.NVarChar).Value = blnSold;
                    intRows = sqlCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRows;
        }

        /// <summary>
        /// Writes a known numeric state ID straight onto one row. It opens its connection from the
        /// strConnection argument rather than from MyDeclaration.SQLConnectionString.
        /// </summary>
        public static int SetTransactionStateID(string strConnection, string strProductCode, long lngTransactionID, int intTransactionStateID)
        {
            int intRows = 0;

            try
            {
                using (SqlConnection sqlConnection = new SqlConnection(strConnection))
                {
                    sqlConnection.Open();

                    // Both the transaction ID and the product code must match, so a wrong product
                    // code leaves the row unchanged and returns 0.
                    using (SqlCommand sqlCommand = new SqlCommand("UPDATE [TRANSACTION] SET fldTransactionStateID = @fldTransactionStateID WHERE ([fldTransactionID] = @fldTransactionID AND fldProductCode = @ProductCode);", sqlConnection))
                    {
                        sqlCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                        sqlCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        sqlCommand.Parameters.Add("@fldTransactionStateID", SqlDbType.Int).Value = intTransactionStateID;
                        intRows = sqlCommand.ExecuteNonQuery();
                    }

                    sqlConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRows;
        }

        /// <summary>
        /// Same update on the caller's open connection, without a SqlTransaction.
        /// </summary>
        public static int SetTransactionStateID(SqlConnection scConnection, string strProductCode, long lngTransactionID, int intTransactionStateID)
        {
            int intRows = 0;

            try
            {
                using (SqlCommand sqlCommand = new SqlCommand("UPDATE [TRANSACTION] SET fldTransactionStateID = @fldTransactionStateID WHERE ([fldTransactionID] = @fldTransactionID AND fldProductCode = @ProductCode);", scConnection))
                {
                    sqlCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    sqlCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    sqlCommand.Parameters.Add("@fldTransactionStateID", SqlDbType.Int).Value = intTransactionStateID;
                    intRows = sqlCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRows;
        }


        /// <summary>
        /// Builds an in-memory table with one row per ID, holding sold = false and the "stock"
        /// state ID, and hands it to SqlBulkOperations.BulkUpdate with fldTransactionID as the
        /// match column, inside the caller's transaction. The table has no customer, note or order
        /// columns, so none of those values are sent.
        /// </summary>
        public static int SetAsUnSold(SqlConnection scConnection, SqlTransaction stTransaction, List<string> lstTransactionIDs)
        {
            DataTable dtbTransactions = new DataTable();
            dtbTransactions.Columns.Add("fldTransactionID", typeof(long));
            dtbTransactions.Columns.Add("fldTransactionSold", typeof(bool));
            dtbTransactions.Columns.Add("fldTransactionStateID", typeof(long));
            DataRow datRow;

            // The state ID is looked up once, through App.Database, before the loop, so every row
            // gets the same value.
            long lngTransactionStateID = App.Database.GetTransactionStateID("stock");
            foreach (string strTransactionID in lstTransactionIDs)
            {
                datRow = dtbTransactions.NewRow();
                // Each string ID is parsed by Converters.ToLong before it goes into the long-typed
                // column.
                datRow["fldTransactionID"] = Converters.ToLong(strTransactionID);
                datRow["fldTransactionSold"] = false;
                datRow["fldTransactionStateID"] = lngTransactionStateID;
                dtbTransactions.Rows.Add(datRow);
            }

            // The method's result is whatever count BulkUpdate returns for TRANSACTION.
            return SqlBulkOperations.BulkUpdate(scConnection, stTransaction, "TRANSACTION", new string[] { "fldTransactionID" }, dtbTransactions);
        }

        /// <summary>
        /// Same pattern as SetAsUnSold, but with sold = true, the "sold" state ID and strNote on
        /// every row. Example: IDs ["101", "102"] with note "N" give two rows, (101, true, soldID,
        /// "N") and (102, true, soldID, "N"), for one bulk call.
        /// </summary>
        public static int SetAsSold(SqlConnection scConnection, SqlTransaction stTransaction, List<string> lstTransactionIDs, string strNote)
        {
            DataTable dtbTransactions = new DataTable();
            dtbTransactions.Columns.Add("fldTransactionID", typeof(long));
            dtbTransactions.Columns.Add("fldTransactionSold", typeof(bool));
            dtbTransactions.Columns.Add("fldTransactionStateID", typeof(long));
            // The column name must match the TRANSACTION column exactly, including its spelling,
            // for the bulk update to pair it up.
            dtbTransactions.Columns.Add("fldTrasnactionNote", typeof(string));
            DataRow datRow;

            long lngTransactionStateID = App.Database.GetTransactionStateID("sold");
            foreach (string strTransactionID in lstTransactionIDs)
            {
                datRow = dtbTransactions.NewRow();
                datRow["fldTransactionID"] = Converters.ToLong(strTransactionID);
                datRow["fldTransactionSold"] = true;
                datRow["fldTransactionStateID"] = lngTransactionStateID;
                datRow["fldTrasnactionNote"] = strNote;
                dtbTransactions.Rows.Add(datRow);
            }

            return SqlBulkOperations.BulkUpdate(scConnection, stTransaction, "TRANSACTION", new string[] { "fldTransactionID" }, dtbTransactions);
        }

        /// <summary>
        /// Marks every still-unsold row of the product as sold with strNote, in one statement
        /// inside the caller's transaction, and returns how many rows changed. The state comes from
        /// the first description containing "sold". Rows already sold fail the fldTransactionSold =
        /// 0 filter, so their notes and states are kept.
        /// </summary>
        public static int SetAllAsSold(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, string strNote)
        {
            int intRows = 0;

            using (SqlCommand sqlCommand = new SqlCommand(@"UPDATE [Transaction] SET [fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%sold%'), [fldTransactionSold] = 1, [fldTrasnactionNote] = @Note WHERE [fldProductCode] = @fldProductCode AND [fldTransactionSold] = 0;", scConnection, stTransaction))
            {
                sqlCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;
                sqlCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote;
                intRows = sqlCommand.ExecuteNonQuery();
            }

            return intRows;
        }
        #endregion Update
    }
}
