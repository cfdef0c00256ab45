/*
 * Looks up the stored transaction that matches a scanned product barcode and returns it as a
 * Transaction. There are synchronous and awaitable forms, forms that run inside an open SQL
 * transaction, and a find-or-create form. Each method first prepares the barcode entity: it copies
 * the product serial into a missing external serial and builds a production timestamp from the
 * packed or production date. It then runs a query chosen by a configured resource key and binds
 * barcode fields as parameters. The candidate rows go to ProcessBarcode, which returns the row to
 * use or null, and a chosen row is copied column by column into a new Transaction.
 * FindTransactionReadAsync returns the raw row instead, and FindOrCreateTransaction uses fixed SQL
 * and creates and logs a new transaction when nothing is chosen.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLTransaction
    {
        /// <summary>
        /// Synchronous lookup on the bare connection. It returns the mapped Transaction, or null
        /// when the query yields no rows or ProcessBarcode picks none. Any exception from building
        /// the query, reading or mapping goes back to the caller.
        /// </summary>
        public static Transaction FindTransactionRead(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode)
        {
            DataTable dtTable = new DataTable();
            Transaction tTransaction = null;
            DataRow drRow = null;

            // Fills a missing external serial from the product serial, so @ExternalSerialNo
            // carries the serial instead of null. The change is written into the caller's entity
            // and remains after this method returns.
            if (pbeBarcode.ProductExternalSerialNo == null)
            {
                pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
            }

            // This one numeric value is used twice: as the BigInt @SerialNo parameter and as the
            // serial handed to ProcessBarcode.
            long lngSerialNo = pbeBarcode.ProductSerialNo.ConvertToLong();

            DateTime? dtProductionDate = null;

            // Only the time of day of now is used, because the date part comes from the barcode. A
            // packed date read while the clock shows 14:07:32.650 becomes that day at 14:07:32.
            // Milliseconds are dropped because the constructor takes whole seconds.
            var dtTime = DateTime.Now;
            // The packed date wins when both dates are present. When neither is set,
            // dtProductionDate stays null and ProcessBarcode receives null.
            if (pbeBarcode.PackedDate.HasValue)
            {
                var dtPackDate = pbeBarcode.PackedDate.Value;
                dtProductionDate = new DateTime(dtPackDate.Year, dtPackDate.Month, dtPackDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                var dtProdDate = pbeBarcode.ProductionDate.Value;
                dtProductionDate = new DateTime(dtProdDate.Year, dtProdDate.Month, dtProdDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }

            try
            {
                // The SQL text or procedure name comes from the application resource dictionary,
                // under the key held in settings. Configuration therefore decides which query
                // runs, and the same key is read again just below.
                string strQuery = Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString();
                using (var scCommand = new SqlCommand(strQuery, scConnection))
                {
                    // Only the key "StoredFindTransaction" turns the command into a stored
                    // procedure call. Any other key leaves the default command type, so that
                    // resource must hold SQL text.
                    if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                        scCommand.CommandType = CommandType.StoredProcedure;
                    // All four parameters are bound whichever query is configured, so every
                    // configured query or procedure must accept @FullBarcode, @ExternalSerialNo,
                    // @ProductCode and @SerialNo.
                    scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                    scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = pbeBarcode.ProductExternalSerialNo;
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;
                    using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                    {
                        dtTable = sdtrReader.GetDataTable();

                        // With zero rows, ProcessBarcode is skipped, drRow stays null, and the
                        // method returns null.
                        if (dtTable.Rows.Count > 0)
                        {
                            // ProcessBarcode receives every candidate row together with the full
                            // barcode text, external serial, numeric serial, derived production
                            // date, use-by date and weight. It returns the one row to map, or
                            // null.
                            drRow = ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
                        }

                        if (drRow != null)
                        {
                            // Column names must match the result set exactly, including
                            // fldTrasnactionNote as spelled. Convert.ToDateTime throws on a DBNull
                            // in either date column, whereas ToString turns a DBNull into an empty
                            // string before the Convert helpers see it.
                            tTransaction = new Transaction
                            {
                                TransactionID = drRow["fldTransactionID"].ToString().ConvertToLong(),
                                TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                                TransactionExpiryOffset = drRow["fldTransactionExpiryOffset"].ToString().ConvertToInteger(),
                                TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                                ExternalSerial = drRow["fldExternalSerial"].ToString(),
                                TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                                BatchID = drRow["fldBatchID"].ToString().ConvertToLong(),
                                TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                                TransactionPieces = drRow["fldTransactionPieces"].ToString().ConvertToInteger(),
                                TransactionNetWeight = drRow["fldTransactionNetWeight"].ToString().ConvertToDecimal(),
                                ProductCode = drRow["fldProductCode"].ToString(),
                                TransactionSold = drRow["fldTransactionSold"].ToString().ConvertToBoolean(),
                                TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                                TransactionNote = drRow["fldTrasnactionNote"].ToString()
                            };
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // The exception is passed on after the using blocks have already disposed the
                // reader and the command.
                throw Ex;
            }
            return tTransaction;
        }

        /// <summary>
        /// Awaitable form of the bare-connection lookup that also writes a timing trace to the
        /// console. Like the other lookups, it returns null when no row is chosen.
        /// </summary>
        public static async Task<Transaction> FindTransactionObjectAsync(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode)
        {
            Transaction tTransaction = null;
            DataRow drRow = null;

            // The same external-serial fill as in the synchronous lookup, and it also mutates the
            // caller's entity.
            if (pbeBarcode.ProductExternalSerialNo == null)
            {
                pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
            }

            long lngSerialNo = pbeBarcode.ProductSerialNo.ConvertToLong();

            DateTime? dtProductionDate = null;

            var dtTime = DateTime.Now;
            // The same date rule applies: the packed date is used first, then the production date,
            // each combined with the current time of day.
            if (pbeBarcode.PackedDate.HasValue)
            {
                var dtPackDate = pbeBarcode.PackedDate.Value;
                dtProductionDate = new DateTime(dtPackDate.Year, dtPackDate.Month, dtPackDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                var dtProdDate = pbeBarcode.ProductionDate.Value;
                dtProductionDate = new DateTime(dtProdDate.Year, dtProdDate.Month, dtProdDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }

            try
            {
                // Timing starts before the resource lookup. The logged figure covers command
                // setup, execution and reading the whole table, but not ProcessBarcode or the
                // mapping.
                DateTime dtStart = DateTime.Now;

                string strQuery = Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString();
                using (var scCommand = new SqlCommand(strQuery, scConnection))
                {
                    if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                        scCommand.CommandType = CommandType.StoredProcedure;
                    scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                    scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = pbeBarcode.ProductExternalSerialNo;
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;

                    using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                    {
                        // The whole result is read into a DataTable before any row is examined.
                        DataTable dtTable = await sdtrReader.GetDataTableAsync();

                        DateTime dtEnd = DateTime.Now;
                        // Prints elapsed seconds. For example, a start at 10:00:00.200 and an end
                        // at 10:00:01.450 prints 1.25.
                        Console.WriteLine($"SELECT TRANSACTION TOOK - {(dtEnd - dtStart).TotalSeconds}");

                        if (dtTable.Rows.Count > 0)
                        {
                            // Same row choice as the other lookups, based on the full candidate
                            // table and the prepared barcode values.
                            drRow = ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
                        }

                        if (drRow != null)
                        {
                            // Same column-to-property mapping as the synchronous lookup, so any
                            // change to the result set's columns must be made in every copy of
                            // this block.
                            tTransaction = new Transaction
                            {
                                TransactionID = drRow["fldTransactionID"].ToString().ConvertToLong(),
                                TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                                TransactionExpiryOffset = drRow["fldTransactionExpiryOffset"].ToString().ConvertToInteger(),
                                TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                                ExternalSerial = drRow["fldExternalSerial"].ToString(),
                                TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                                BatchID = drRow["fldBatchID"].ToString().ConvertToLong(),
                                TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                                TransactionPieces = drRow["fldTransactionPieces"].ToString().ConvertToInteger(),
                                TransactionNetWeight = drRow["fldTransactionNetWeight"].ToString().ConvertToDecimal(),
                                ProductCode = drRow["fldProductCode"].ToString(),
                                TransactionSold = drRow["fldTransactionSold"].ToString().ConvertToBoolean(),
                                TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                                TransactionNote = drRow["fldTrasnactionNote"].ToString()
                            };
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                throw Ex;
            }
            return tTransaction;
        }

        /// <summary>
        /// Awaitable lookup whose command is joined to stTransaction. It can therefore see rows
        /// written earlier in that transaction, and the transaction must still be open when this
        /// runs.
        /// </summary>
        public static async Task<Transaction> FindTransactionObjectAsync(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode)
        {
            Transaction tTransaction = null;
            DataRow drRow = null;

            // External serial fill, which is written back to the caller's entity.
            if (pbeBarcode.ProductExternalSerialNo == null)
            {
                pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
            }

            long lngSerialNo = pbeBarcode.ProductSerialNo.ConvertToLong();

            DateTime? dtProductionDate = null;

            var dtTime = DateTime.Now;
            // The production timestamp is built before the query, from the packed date first and
            // the production date second.
            if (pbeBarcode.PackedDate.HasValue)
            {
                var dtPackDate = pbeBarcode.PackedDate.Value;
                dtProductionDate = new DateTime(dtPackDate.Year, dtPackDate.Month, dtPackDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                var dtProdDate = pbeBarcode.ProductionDate.Value;
                dtProductionDate = new DateTime(dtProdDate.Year, dtProdDate.Month, dtProdDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }

            try
            {
                string strQuery = Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString();
                // The third constructor argument enlists the command in the caller's transaction.
                // Committing or rolling back remains the caller's job.
                using (var scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
                {
                    // The same resource-key test as elsewhere decides whether the command runs as
                    // a stored procedure.
                    if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                        scCommand.CommandType = CommandType.StoredProcedure;
                    scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                    scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = pbeBarcode.ProductExternalSerialNo;
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;

                    using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                    {
                        // Awaits the full table read on the enlisted command before choosing a
                        // row.
                        DataTable dtTable = await sdtrReader.GetDataTableAsync();

                        if (dtTable.Rows.Count > 0)
                        {
                            drRow = ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
                        }

                        // A null here means either no rows or none chosen, and the method returns
                        // null in both cases.
                        if (drRow != null)
                        {
                            tTransaction = new Transaction
                            {
                                TransactionID = drRow["fldTransactionID"].ToString().ConvertToLong(),
                                TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                                TransactionExpiryOffset = drRow["fldTransactionExpiryOffset"].ToString().ConvertToInteger(),
                                TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                                ExternalSerial = drRow["fldExternalSerial"].ToString(),
                                TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                                BatchID = drRow["fldBatchID"].ToString().ConvertToLong(),
                                TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                                TransactionPieces = drRow["fldTransactionPieces"].ToString().ConvertToInteger(),
                                TransactionNetWeight = drRow["fldTransactionNetWeight"].ToString().ConvertToDecimal(),
                                ProductCode = drRow["fldProductCode"].ToString(),
                                TransactionSold = drRow["fldTransactionSold"].ToString().ConvertToBoolean(),
                                TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                                TransactionNote = drRow["fldTrasnactionNote"].ToString()
                            };
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // Rethrows after the reader and command are disposed, leaving the transaction
                // state to the caller.
                throw Ex;
            }
            return tTransaction;
        }

        /// <summary>
        /// Synchronous lookup inside stTransaction. It has no catch, so exceptions propagate
        /// directly, and the finally disposes the command on both paths.
        /// </summary>
        public static Transaction FindTransactionObject(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode)
        {
            DataTable dtTable = new DataTable();
            Transaction tTransaction = null;
            DataRow drRow = null;

            // As in the other forms, this fills the external serial on the caller's entity.
            if (pbeBarcode.ProductExternalSerialNo == null)
            {
                pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
            }

            long lngSerialNo = pbeBarcode.ProductSerialNo.ConvertToLong();

            DateTime? dtProductionDate = null;

            var dtTime = DateTime.Now;
            // Packed date first, production date second, each combined with the current time of
            // day.
            if (pbeBarcode.PackedDate.HasValue)
            {
                var dtPackDate = pbeBarcode.PackedDate.Value;
                dtProductionDate = new DateTime(dtPackDate.Year, dtPackDate.Month, dtPackDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                var dtProdDate = pbeBarcode.ProductionDate.Value;
                dtProductionDate = new DateTime(dtProdDate.Year, dtProdDate.Month, dtProdDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }

            // The command is built before the try, so a failure during the resource lookup or
            // construction propagates without reaching the finally.
            SqlCommand scCommand = new SqlCommand(Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString(), scConnection, stTransaction);

            try
            {
                if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                    scCommand.CommandType = CommandType.StoredProcedure;
                scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = pbeBarcode.ProductExternalSerialNo;
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;

                // Only the reader gets a using block here, because the command's lifetime is
                // handled by the finally below.
                using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                {
                    dtTable = sdtrReader.GetDataTable();

                    if (dtTable.Rows.Count > 0)
                    {
                        drRow = ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
                    }

                    // Maps the chosen row with the same column names as the other forms.
                    if (drRow != null)
                    {
                        tTransaction = new Transaction
                        {
                            TransactionID = drRow["fldTransactionID"].ToString().ConvertToLong(),
                            TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                            TransactionExpiryOffset = drRow["fldTransactionExpiryOffset"].ToString().ConvertToInteger(),
                            TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                            ExternalSerial = drRow["fldExternalSerial"].ToString(),
                            TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                            BatchID = drRow["fldBatchID"].ToString().ConvertToLong(),
                            TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                            TransactionPieces = drRow["fldTransactionPieces"].ToString().ConvertToInteger(),
                            TransactionNetWeight = drRow["fldTransactionNetWeight"].ToString().ConvertToDecimal(),
                            ProductCode = drRow["fldProductCode"].ToString(),
                            TransactionSold = drRow["fldTransactionSold"].ToString().ConvertToBoolean(),
                            TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                            TransactionNote = drRow["fldTrasnactionNote"].ToString()
                        };
                    }
                }
            }
            finally
            {
                // Releases the command whether the read and mapping succeed or throw.
                scCommand.Dispose();
            }
            return tTransaction;
        }

        /// <summary>
        /// Returns the raw row chosen by ProcessBarcode instead of a Transaction, so the caller
        /// reads the columns itself. It returns null when no row is chosen.
        /// </summary>
        public static async Task<DataRow> FindTransactionReadAsync(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode)
        {
            string strQuery;
            DataTable dtTable = new DataTable();
            DataRow drRow = null;
            // The same preparation as the Transaction-returning forms, including writing the
            // external serial back to the entity.
            if (pbeBarcode.ProductExternalSerialNo == null)
            {
                pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
            }

            long lngSerialNo = pbeBarcode.ProductSerialNo.ConvertToLong();
            DateTime? dtProductionDate = null;
            var dtTime = DateTime.Now;
            if (pbeBarcode.PackedDate.HasValue)
            {
                var dtPackDate = pbeBarcode.PackedDate.Value;
                dtProductionDate = new DateTime(dtPackDate.Year, dtPackDate.Month, dtPackDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                var dtProdDate = pbeBarcode.ProductionDate.Value;
                dtProductionDate = new DateTime(dtProdDate.Year, dtProdDate.Month, dtProdDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }


            try
            {

                // The query comes from the same configured resource as the other lookups, so all
                // forms stay in step when the configuration changes.
                strQuery = Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString();

                using (var scCommand = new SqlCommand(strQuery, scConnection))
                {
                    // The stored procedure switch uses the same key check as the other lookups.
                    if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                        scCommand.CommandType = CommandType.StoredProcedure;
                    scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                    scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = pbeBarcode.ProductExternalSerialNo;
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;

                    using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                    {
                        // Awaits the full result before choosing a row.
                        dtTable = await sdtrReader.GetDataTableAsync();

                        if (dtTable.Rows.Count > 0)
                        {
                            drRow = ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
                            // Returning from inside both using blocks still disposes the reader
                            // and the command before the task completes.
                            return drRow;
                        }
                        // Reached only when the query returned no rows, because the branch above
                        // returns for any non-empty table.
                        drRow = null;
                        return drRow;
                    }
                }
            }
            catch (Exception Ex)
            {
                // Every path inside the try returns, so execution never falls out of the method
                // after this handler.
                throw Ex;
            }

        }

        /// <summary>
        /// Looks up the barcode with fixed SQL instead of the configured resource. When no row is
        /// chosen, it creates a new transaction under lngBatchNo and logs the miss under
        /// strFeature. It then maps whichever row it ends up with.
        /// </summary>
        public static Transaction FindOrCreateTransaction(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, long lngBatchNo, string strFeature = "")
        {
            DataTable dtTable = new DataTable();
            Transaction tTransaction = null;
            DataRow drRow = null;

            // The external serial fill matters more here, because the LIKE pattern below is built
            // from it.
            if (pbeBarcode.ProductExternalSerialNo == null)
            {
                pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
            }

            long lngSerialNo = pbeBarcode.ProductSerialNo.ConvertToLong();
            DateTime? dtProductionDate = null;
            // The production timestamp built here goes only to ProcessBarcode.
            var dtTime = DateTime.Now;
            if (pbeBarcode.PackedDate.HasValue)
            {
                var dtPackDate = pbeBarcode.PackedDate.Value;
                dtProductionDate = new DateTime(dtPackDate.Year, dtPackDate.Month, dtPackDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                var dtProdDate = pbeBarcode.ProductionDate.Value;
                dtProductionDate = new DateTime(dtProdDate.Year, dtProdDate.Month, dtProdDate.Day, dtTime.Hour, dtTime.Minute, dtTime.Second);
            }

            try
            {
                // The LEFT JOIN keeps transactions that have no matching state row and leaves
                // their state columns null. A row must match the product code and either have an
                // ID equal to the numeric serial or have an external serial that contains the
                // given text anywhere. For example, "123" matches "A1234" and "1230", and an empty
                // value gives '%%', which matches every non-null external serial for that product.
                // Rows reach ProcessBarcode sorted by external serial in ascending order.
                using (var scCommand = new SqlCommand("SELECT * FROM [TRANSACTION] LEFT JOIN [TRANSACTIONSTATE] ON [TRANSACTIONSTATE].fldTransactionStateID = [TRANSACTION].fldTransactionStateID WHERE fldProductCode = @ProductCode AND (fldTransactionID = @SerialNo OR fldExternalSerial LIKE '%' + @ExternalSerialNo + '%') ORDER BY fldExternalSerial ASC; ", scConnection))
                {
                    // There is no @FullBarcode parameter, because this query does not reference
                    // it. The full barcode still goes to ProcessBarcode and into the log message.
                    scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = pbeBarcode.ProductExternalSerialNo;
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;

                    using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scCommand))
                    {
                        // Fill loads all matching rows synchronously before the row choice.
                        sdaAdapter.Fill(dtTable);
                        if (dtTable.Rows.Count > 0)
                        {
                            drRow = ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
                        }
                        // This branch covers both an empty result and rows that ProcessBarcode
                        // declined.
                        if (drRow == null)
                        {
                            // The new transaction is created on the same connection under the
                            // given batch. Its ID is logged with the feature name and a message
                            // such as "Unable to find barcode " followed by the full barcode text.
                            drRow = CreateNewTransaction(scConnection, pbeBarcode, lngBatchNo);
                            DBSQLLog.LogTransaction(scConnection, drRow["fldTransactionID"].ToString(), strFeature, "Unable to find barcode " + pbeBarcode.FullBarcode);
                        }
                        // Both the found row and the newly created row go through the same
                        // mapping, so the created row must carry the same columns as the query's
                        // result.
                        if (drRow != null)
                        {
                            tTransaction = new Transaction
                            {
                                TransactionID = drRow["fldTransactionID"].ToString().ConvertToLong(),
                                TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                                TransactionExpiryOffset = drRow["fldTransactionExpiryOffset"].ToString().ConvertToInteger(),
                                TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                                ExternalSerial = drRow["fldExternalSerial"].ToString(),
                                TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                                BatchID = drRow["fldBatchID"].ToString().ConvertToLong(),
                                TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                                TransactionPieces = drRow["fldTransactionPieces"].ToString().ConvertToInteger(),
                                TransactionNetWeight = drRow["fldTransactionNetWeight"].ToString().ConvertToDecimal(),
                                ProductCode = drRow["fldProductCode"].ToString(),
                                TransactionSold = drRow["fldTransactionSold"].ToString().ConvertToBoolean(),
                                TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                                TransactionNote = drRow["fldTrasnactionNote"].ToString()
                            };
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // Any failure in the lookup, creation, logging or mapping is passed to the caller.
                throw Ex;
            }
            // The result is the found transaction or the newly created one.
            return tTransaction;
        }


    }
}
