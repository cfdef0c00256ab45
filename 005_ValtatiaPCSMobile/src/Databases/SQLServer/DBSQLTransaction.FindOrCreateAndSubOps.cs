/*
 * Finds stock transaction rows in SQL Server from scanned barcode data and creates a new
 * transaction when no suitable row is found. It also marks transactions as sold through a
 * sub-operation, returns them to stock, records who picked them and when, and repairs carton
 * flags. The three find-or-create overloads share one path: run the lookup SQL named by the
 * FindTransactionResource setting, pass any rows through ProcessBarcode, fall back to
 * CreateNewTransactionAsync plus a log entry when no row is accepted, then map the row into a
 * Transaction model. FindTransactionObjectAsync runs the same lookup but never creates anything.
 * Most updates take an optional SqlTransaction so callers can group them with their other writes.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Newtonsoft.Json;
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
        /// <summary>
        /// Resolves a parsed barcode to a transaction, creating one in the caller's batch
        /// lngBatchNo if none is accepted. It first tries the cache when CacheUnSoldTransactions is
        /// on, then the database lookup, then creation. As a side effect it may change the caller's
        /// barcode object by filling in ProductExternalSerialNo.
        /// </summary>
        public static async Task<Databases.Models.Transaction> FindOrCreateTransactionReadAsync(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, long lngBatchNo, string strFeature = "")
        {
            DataTable dtTable = new DataTable();
            Databases.Models.Transaction tTransaction = null;
            DataRow drRow = null;

            // This changes the caller's entity in place. When no external serial was read, the
            // internal serial is used instead, so the cache lookup, the @ExternalSerialNo
            // parameter, ProcessBarcode and CreateNewTransactionAsync all receive a value.
            if(pbeBarcode.ProductExternalSerialNo == null)
            {
                pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
            }

            long lngSerialNo = Converters.ConvertToLong(pbeBarcode.ProductSerialNo);

            DateTime? dtProductionDate = null;

            // Only the calendar day comes from the barcode; the time of day comes from the device
            // clock at scan time. For example, a packed day D scanned at 14:05:09 becomes day D
            // 14:05:09. The packed date wins over the production date, and when neither is present
            // null is passed on.
            if (pbeBarcode.PackedDate.HasValue)
            {
                DateTime dtPackedDate = pbeBarcode.PackedDate.Value;

                DateTime dtNow = DateTime.Now;

                dtProductionDate = new DateTime(dtPackedDate.Year, dtPackedDate.Month, dtPackedDate.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                DateTime dtPackedDate = pbeBarcode.ProductionDate.Value;

                DateTime dtNow = DateTime.Now;

                dtProductionDate = new DateTime(dtPackedDate.Year, dtPackedDate.Month, dtPackedDate.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
            }

            // A non-null cached transaction is returned at once, which skips the database query,
            // the creation and the log entry. A null result falls through to the normal lookup.
            if (AppSettings.Instance.CacheUnSoldTransactions)
            {
                Databases.Models.Transaction transaction = await SQLHelper.LookupTransaction(scConnection, pbeBarcode.FullBarcode, pbeBarcode.ProductCode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy);

                if (transaction != null)
                {
                    return transaction;
                }
            }

            // The configured name serves both as the key of the application resource holding the
            // SQL text and as the switch for the command type just below.
            string strSql = Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString();

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                // Only the exact name "StoredFindTransaction" runs as a stored procedure. Any
                // other resource runs as command text, so that text must accept the same four
                // parameters added below.
                if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                {
                    scCommand.CommandType = CommandType.StoredProcedure;
                }

                scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = pbeBarcode.ProductExternalSerialNo;
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;
                
                using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                {
                    dtTable = await sdtrReader.GetDataTableAsync();
                    
                    // With an empty result ProcessBarcode is never called and drRow stays null,
                    // which leads straight to creation.
                    if (dtTable.Rows.Count > 0)
                    {
                        drRow = ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
                    }

                    // Reached both when the query returned nothing and when ProcessBarcode
                    // accepted no row. The log entry is written after creation because it needs
                    // the new row's fldTransactionID, and it is tagged with strFeature and the
                    // scanned barcode.
                    if (drRow == null)
                    {
                        drRow = await CreateNewTransactionAsync(scConnection, pbeBarcode, lngBatchNo);

                        await DBSQLLog.LogTransactionAsync(scConnection, drRow["fldTransactionID"].ToString(), strFeature, "Unable to find barcode " + pbeBarcode.FullBarcode);
                    }


                    if (drRow != null)
                    {
                        // Columns are read by name, and most go through ToString and the
                        // Converters helpers. The two date columns use Convert.ToDateTime
                        // directly, which throws on DBNull, so those columns must hold values in
                        // any row that reaches this point.
                        tTransaction = new Databases.Models.Transaction
                        {
                            TransactionID = Converters.ConvertToLong(drRow["fldTransactionID"].ToString()),
                            TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                            TransactionExpiryOffset = Converters.ConvertToInteger(drRow["fldTransactionExpiryOffset"].ToString()),
                            TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                            ExternalSerial = drRow["fldExternalSerial"].ToString(),
                            TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                            BatchID = Converters.ConvertToLong(drRow["fldBatchID"].ToString()),
                            TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                            TransactionPieces = Converters.ConvertToInteger(drRow["fldTransactionPieces"].ToString()),
                            TransactionNetWeight = Converters.ConvertToDecimal(drRow["fldTransactionNetWeight"].ToString()),
                            ProductCode = drRow["fldProductCode"].ToString(),
                            TransactionSold = Converters.ConvertToBoolean(drRow["fldTransactionSold"].ToString()),
                            TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                            TransactionNote = drRow["fldTrasnactionNote"].ToString(),
                        };
                    }
                }
            }

            return tTransaction;

        }

        /// <summary>
        /// Same find-or-create flow as the batch overload, but the batch for a new transaction
        /// comes from CheckForDefaultBatchAsync. This overload has no CacheUnSoldTransactions
        /// lookup, so every call queries the database.
        /// </summary>
        public static async Task<Databases.Models.Transaction> FindOrCreateTransactionReadAsync(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, string strFeature = "")
        {
            DataTable dtTable = new DataTable();
            Databases.Models.Transaction tTransaction = null;
            DataRow drRow = null;

            if (pbeBarcode.ProductExternalSerialNo == null)
            {
                pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
            }
            
            long lngSerialNo = Converters.ConvertToLong(pbeBarcode.ProductSerialNo);
            // The default batch is resolved before the lookup, so this extra database call happens
            // even when an existing transaction is found and the batch goes unused.
            long lngBatchNo = await CheckForDefaultBatchAsync(scConnection);

            DateTime? dtProductionDate = null;

            // Same date rule as the first overload: the packed date is preferred over the
            // production date, with the date taken from the barcode and the time of day from the
            // device clock.
            if (pbeBarcode.PackedDate.HasValue)
            {
                DateTime dtPackedDate = pbeBarcode.PackedDate.Value;

                DateTime dtNow = DateTime.Now;

                dtProductionDate = new DateTime(dtPackedDate.Year, dtPackedDate.Month, dtPackedDate.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                DateTime dtPackedDate = pbeBarcode.ProductionDate.Value;

                DateTime dtNow = DateTime.Now;

                dtProductionDate = new DateTime(dtPackedDate.Year, dtPackedDate.Month, dtPackedDate.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
            }

            string strSql = Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString();

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                {
                    scCommand.CommandType = CommandType.StoredProcedure;
                }

                scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = pbeBarcode.ProductExternalSerialNo;
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;

                using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                {
                    dtTable = await sdtrReader.GetDataTableAsync();

                    if (dtTable.Rows.Count > 0)
                    {
                        drRow = ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo, lngSerialNo, dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
                    }

                    // The new transaction is placed in the default batch resolved above and logged
                    // with its new ID, just as in the batch overload.
                    if (drRow == null)
                    {
                        drRow = await CreateNewTransactionAsync(scConnection, pbeBarcode, lngBatchNo);

                        await DBSQLLog.LogTransactionAsync(scConnection, drRow["fldTransactionID"].ToString(), strFeature, "Unable to find barcode " + pbeBarcode.FullBarcode);
                    }


                    if (drRow != null)
                    {
                        tTransaction = new Databases.Models.Transaction
                        {
                            TransactionID = Converters.ConvertToLong(drRow["fldTransactionID"].ToString()),
                            TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                            TransactionExpiryOffset = Converters.ConvertToInteger(drRow["fldTransactionExpiryOffset"].ToString()),
                            TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                            ExternalSerial = drRow["fldExternalSerial"].ToString(),
                            TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                            BatchID = Converters.ConvertToLong(drRow["fldBatchID"].ToString()),
                            TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                            TransactionPieces = Converters.ConvertToInteger(drRow["fldTransactionPieces"].ToString()),
                            TransactionNetWeight = Converters.ConvertToDecimal(drRow["fldTransactionNetWeight"].ToString()),
                            ProductCode = drRow["fldProductCode"].ToString(),
                            TransactionSold = Converters.ConvertToBoolean(drRow["fldTransactionSold"].ToString()),
                            TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                            TransactionNote = drRow["fldTrasnactionNote"].ToString(),
                        };
                    }
                }
            }

            return tTransaction;

        }

        /// <summary>
        /// Find-or-create for a ProductSerial instead of a parsed barcode. The full barcode doubles
        /// as the external serial, and the serial number is used as given with no conversion.
        /// TransactionDate and ProductExpiryDate are passed to ProcessBarcode as they are, without
        /// the time-of-day substitution the barcode overloads apply.
        /// </summary>
        public static async Task<Databases.Models.Transaction> FindOrCreateTransactionReadAsync(SqlConnection scConnection, ProductSerial psSerial, long lngBatchNo, string strFeature = "")
        {
            DataTable dtTable = new DataTable();
            Databases.Models.Transaction tTransaction = null;
            DataRow drRow = null;

            string strSql = Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString();

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                {
                    scCommand.CommandType = CommandType.StoredProcedure;
                }
                
                scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = psSerial.FullBarcode;
                // FullBarcode fills @ExternalSerialNo as well, and again as the external-serial
                // argument to ProcessBarcode below.
                scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = psSerial.FullBarcode;
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = psSerial.ProductCode;
                scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = psSerial.ProductSerialNo;

                using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                {
                    dtTable = await sdtrReader.GetDataTableAsync();

                    if (dtTable.Rows.Count > 0)
                    {
                        drRow = ProcessBarcode(dtTable, psSerial.FullBarcode, psSerial.FullBarcode, psSerial.ProductSerialNo, psSerial.TransactionDate, psSerial.ProductExpiryDate, psSerial.ProductWeight);
                    }

                    // The ProductSerial overload of CreateNewTransactionAsync creates the row in
                    // lngBatchNo. The log entry then needs the ID of the created row.
                    if (drRow == null)
                    {
                        drRow = await CreateNewTransactionAsync(scConnection, psSerial, lngBatchNo);

                        await DBSQLLog.LogTransactionAsync(scConnection, drRow["fldTransactionID"].ToString(), strFeature, "Unable to find barcode " + psSerial.FullBarcode);
                    }

                    if (drRow != null)
                    {
                        tTransaction = new Databases.Models.Transaction
                        {
                            TransactionID = Converters.ConvertToLong(drRow["fldTransactionID"].ToString()),
                            TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                            TransactionExpiryOffset = Converters.ConvertToInteger(drRow["fldTransactionExpiryOffset"].ToString()),
                            TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                            ExternalSerial = drRow["fldExternalSerial"].ToString(),
                            TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                            BatchID = Converters.ConvertToLong(drRow["fldBatchID"].ToString()),
                            TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                            TransactionPieces = Converters.ConvertToInteger(drRow["fldTransactionPieces"].ToString()),
                            TransactionNetWeight = Converters.ConvertToDecimal(drRow["fldTransactionNetWeight"].ToString()),
                            ProductCode = drRow["fldProductCode"].ToString(),
                            TransactionSold = Converters.ConvertToBoolean(drRow["fldTransactionSold"].ToString()),
                            TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                            TransactionNote = drRow["fldTrasnactionNote"].ToString(),
                        };
                    }
                }
            }

            return tTransaction;

        }

        /// <summary>
        /// Lookup only: it returns null when the query yields no rows or when ProcessBarcode
        /// accepts none. It never creates a transaction or writes a log entry. The dates are
        /// optional and default to null for callers that do not have them.
        /// </summary>
        public static async Task<Databases.Models.Transaction> FindTransactionObjectAsync(SqlConnection scConnection, string strFullBarcode, string strCode, string strExternal, long lngSerialNo, DateTime? dteProduction = null, DateTime? dteUsedBy = null)
        {
            Databases.Models.Transaction tTransaction = null;
            DataRow drRow = null;

            try
            {
                string strSql = Application.Current.Resources[AppSettings.Instance.FindTransactionResource].ToString();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    if (AppSettings.Instance.FindTransactionResource == "StoredFindTransaction")
                    {
                        scCommand.CommandType = CommandType.StoredProcedure;
                    }

                    scCommand.Parameters.Add("@FullBarcode", SqlDbType.NVarChar).Value = strFullBarcode;
                    scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = strExternal;
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strCode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;

                    using (SqlDataTableReader sdtrReader = new SqlDataTableReader(scCommand))
                    {
                        DataTable dtTable = await sdtrReader.GetDataTableAsync();

                        if (dtTable.Rows.Count > 0)
                        {
                            // The weight argument is always null here, unlike the find-or-create
                            // overloads, which pass the scanned weight.
                            drRow = ProcessBarcode(dtTable, strFullBarcode, strExternal, lngSerialNo, dteProduction, dteUsedBy, null);
                        }

                        if (drRow != null)
                        {
                            tTransaction = new Databases.Models.Transaction
                            {
                                TransactionID = Converters.ConvertToLong(drRow["fldTransactionID"].ToString()),
                                TransactionDateTime = Convert.ToDateTime(drRow["fldTransactionDateTime"]),
                                TransactionExpiryOffset = Converters.ConvertToInteger(drRow["fldTransactionExpiryOffset"].ToString()),
                                TransactionExpiryDate = Convert.ToDateTime(drRow["fldTransactionExpiryDate"]),
                                ExternalSerial = drRow["fldExternalSerial"].ToString(),
                                TransactionStateDescription = drRow["fldTransactionStateDescription"].ToString(),
                                BatchID = Converters.ConvertToLong(drRow["fldBatchID"].ToString()),
                                TransactionSupplier = drRow["fldTransactionSupplier"].ToString(),
                                TransactionPieces = Converters.ConvertToInteger(drRow["fldTransactionPieces"].ToString()),
                                TransactionNetWeight = Converters.ConvertToDecimal(drRow["fldTransactionNetWeight"].ToString()),
                                ProductCode = drRow["fldProductCode"].ToString(),
                                TransactionSold = Converters.ConvertToBoolean(drRow["fldTransactionSold"].ToString()),
                                TransactionCustomer = drRow["fldTransactionCustomer"].ToString(),
                                TransactionNote = drRow["fldTrasnactionNote"].ToString(),
                            };
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                throw ex;
            }

            return tTransaction;
        }

        /// <summary>
        /// Marks one transaction as sold through a sub-operation. It sets the sub-op flag, note,
        /// customer, the "sold" state ID and the sold flag in a single UPDATE, and returns the
        /// number of rows affected, so 0 means no row has that ID.
        /// </summary>
        public static async Task<int> MarkTransactionAsSubOpAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID, long lngSubOpID, string strCustomer)
        {
            string strSql;
            int intRows;

            // The state ID is read through the same SqlTransaction. SqlClient refuses to run a
            // command on a connection that has a pending local transaction unless the command is
            // enlisted in it.
            int intStateID = await DBSQLTransactionState.GetIDAsync(scConnection, stTransaction, "sold");

            strSql = "UPDATE [Transaction] " +
                "SET [fldTransactionSubOp] = 1, [fldTrasnactionNote] = @Note, [fldTransactionCustomer] = @Customer, [fldTransactionStateID] = @StateID, [fldTransactionSold] = 1 " +
                "WHERE [fldTransactionID] = @TransactionID;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                // Any ID from 0 upward is written into the note, so 42 gives "Subop (42)". Any
                // negative ID gives the bare "Subop".
                if (lngSubOpID > -1)
                {
                    scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = "Subop (" + lngSubOpID.ToString() + ")";
                }
                else
                {
                    scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = "Subop";
                }

                scCommand.Parameters.Add("@StateID", SqlDbType.BigInt).Value = intStateID;
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                scCommand.Parameters.Add("@Customer", SqlDbType.NVarChar).Value = strCustomer;

                intRows = await scCommand.ExecuteNonQueryAsync();
            }

            return intRows;

        }

        /// <summary>
        /// Undoes a sub-op sale for one transaction: it restores the "stock" state and clears the
        /// note, the customer, the sub-op and sold flags, and the order link. The previous note is
        /// not kept. Returns the number of rows updated.
        /// </summary>
        public static async Task<int> RecallTransactionAsSubOpAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID)
        {
            string strSql;
            int intRows;

            int intStateID = await DBSQLTransactionState.GetIDAsync(scConnection, stTransaction, "stock");

            strSql = "UPDATE [Transaction] " +
                "SET [fldTransactionSubOp] = 0, [fldTrasnactionNote] = '', [fldTransactionCustomer] = '', [fldTransactionStateID] = @StateID, [fldTransactionSold] = 0, [fldTransactionOrderID] = NULL " +
                "WHERE [fldTransactionID] = @TransactionID;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@StateID", SqlDbType.BigInt).Value = intStateID;
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                intRows = await scCommand.ExecuteNonQueryAsync();
            }

            return intRows;
        }

        /// <summary>
        /// Same reset as the single-ID overload, done for many transactions in one UPDATE and
        /// returning the total number of rows changed.
        /// </summary>
        public static async Task<int> RecallTransactionAsSubOpAsync(SqlConnection scConnection, SqlTransaction stTransaction, List<long> lstTransactionIDs)
        {
            string strSql;
            int intRows;

            int intStateID = await DBSQLTransactionState.GetIDAsync(scConnection, stTransaction, "stock");

            // The IDs are longs, so they are written into the IN clause as plain digits; the list
            // 5, 9, 12 becomes IN (5, 9, 12). Only @StateID is a real parameter.
            strSql = "UPDATE [Transaction] " +
                "SET [fldTransactionSubOp] = 0, [fldTrasnactionNote] = '', [fldTransactionCustomer] = '', [fldTransactionStateID] = @StateID, [fldTransactionSold] = 0, [fldTransactionOrderID] = NULL " +
                "WHERE [fldTransactionID] IN (" + string.Join(", ", lstTransactionIDs) + ")";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@StateID", SqlDbType.BigInt).Value = intStateID;

                intRows = await scCommand.ExecuteNonQueryAsync();
            }

            return intRows;
        }

        /// <summary>
        /// Stamps one transaction with the pick time from the device clock, the device name and the
        /// current operator code. Any exception is caught and discarded, so the caller is not told
        /// whether the stamp was written.
        /// </summary>
        public static async Task TrackOrderPickAsync(SqlConnection scConnection, long lngfldTransactionID)
        {
            string strSql;

            strSql = "UPDATE [TRANSACTION] " +
                "SET [fldTransactionPickedDateTime] = @fldTransactionPickedDateTime, [fldTransactionPickedDevice] = @fldTransactionPickedDevice, [fldTransactionPickedOperatorCode] = @fldTransactionPickedOperatorCode " +
                "WHERE ([fldTransactionID] = @fldTransactionID);";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.CommandTimeout = 30;
                
                    scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngfldTransactionID;
                    scCommand.Parameters.Add("@fldTransactionPickedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                    scCommand.Parameters.Add("@fldTransactionPickedDevice", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    // Operator must be set. Reading OperatorCode from a missing Operator throws
                    // inside the try, the empty catch takes it, and nothing is written.
                    scCommand.Parameters.Add("@fldTransactionPickedOperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                    await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch(Exception)
            {
            }
        }

        /// <summary>
        /// Synchronous form that stamps many transactions in one UPDATE, so they all share a single
        /// timestamp, device and operator. An empty list skips the database entirely. The optional
        /// SqlTransaction lets the stamp commit or roll back together with the caller's other
        /// writes.
        /// </summary>
        public static void TrackOrderPick(SqlConnection scConnection, List<long> lstTransactionIDs, SqlTransaction stTransaction = null)
        {
            string strSql;

            if (lstTransactionIDs.Count > 0)
            {
                strSql = "UPDATE [TRANSACTION] " +
                    "SET [fldTransactionPickedDateTime] = @fldTransactionPickedDateTime, [fldTransactionPickedDevice] = @fldTransactionPickedDevice, [fldTransactionPickedOperatorCode] = @fldTransactionPickedOperatorCode " +
                    "WHERE ([fldTransactionID] IN (" + string.Join(",", lstTransactionIDs) + "));";

                try
                {
                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
                    {
                        scCommand.CommandTimeout = 30;

                        scCommand.Parameters.Add("@fldTransactionPickedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                        scCommand.Parameters.Add("@fldTransactionPickedDevice", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                        scCommand.Parameters.Add("@fldTransactionPickedOperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                        scCommand.ExecuteNonQuery();
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Counts transactions that have no CartonDetails row whose PaketID matches their ID and
        /// whose carton flag is still 0. This is the same set CorrectCartons updates, so it can
        /// show how many rows a correction would change. A null scalar leaves the result at 0.
        /// </summary>
        public static async Task<int> IncorrectCartons(SqlConnection scConnection)
        {
            string strSql;
            int intRows = 0;

            strSql = "SELECT COUNT(*) FROM [TRANSACTION] t LEFT JOIN [CartonDetails] cd ON cd.[PaketID] = t.[fldTransactionID] WHERE cd.[PaketID] IS NULL AND t.[fldTransactionCarton] = 0;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                object objRows = await scCommand.ExecuteScalarAsync();

                if (objRows != null)
                {
                    intRows = Converters.ConvertToInteger(objRows.ToString());
                }
            }

            return intRows;
        }

        /// <summary>
        /// Sets the carton flag to 1 on exactly the rows IncorrectCartons counts, using the same
        /// join and filter. Absent concurrent changes, a count taken right after a correction is
        /// therefore 0. Returns the number of rows updated.
        /// </summary>
        public static async Task<int> CorrectCartons(SqlConnection scConnection)
        {
            string strSql;
            int intRows = 0;

            strSql = "UPDATE t SET [fldTransactionCarton] = 1 FROM [TRANSACTION] t LEFT JOIN [CartonDetails] cd ON cd.[PaketID] = t.[fldTransactionID]" +
                "WHERE cd.[PaketID] IS NULL AND t.[fldTransactionCarton] = 0;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                intRows = await scCommand.ExecuteNonQueryAsync();
            }

            return intRows;
        }

        /// <summary>
        /// Lists unsold transactions of one product at one pallet location that are not on any
        /// pallet, with the highest transaction ID first. The inner join drops transactions that
        /// have no TransactionAdditional row. Because the filter keeps only rows with no pallet
        /// detail, ISNULL yields -1 in every PalletID returned.
        /// </summary>
        public static List<Databases.Models.Transaction> GetYoungestTransactions(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngPalletLocationID)
        {
            string strSql;
            List<Databases.Models.Transaction> lstTransactions = new List<Databases.Models.Transaction>();

            strSql = "SELECT t.[fldTransactionID], t.[fldTransactionNetWeight], ISNULL(pd.[fldPalletID], -1) AS [fldPalletID] FROM [TRANSACTION] t INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] LEFT JOIN [PalletDetails] pd ON pd.[fldTransactionID] = t.[fldTransactionID] WHERE [fldProductCode] = @ProductCode AND ta.[fldPalletLocationID] = @PalletLocationID AND t.[fldTransactionSold] = 0 AND pd.[fldPalletID] IS NULL ORDER BY t.[fldTransactionID] DESC;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;

                // The reader runs synchronously inside the caller's SqlTransaction. The finally
                // block closes it even if reading or a conversion throws partway through.
                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        // With no matching rows the loop is skipped and an empty list is returned,
                        // never null.
                        if (sdrReader.HasRows)
                        {
                            while (sdrReader.Read())
                            {
                                Databases.Models.Transaction trnTransaction = new Databases.Models.Transaction
                                {
                                    TransactionID = Converters.ConvertToLong(sdrReader["fldTransactionID"].ToString()),
                                    TransactionNetWeight = Converters.ConvertToDecimal(sdrReader["fldTransactionNetWeight"].ToString()),
                                    PalletID = Converters.ConvertToLong(sdrReader["fldPalletID"].ToString())
                                };

                                lstTransactions.Add(trnTransaction);
                            }
                        }
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }

            return lstTransactions;
        }
    }
}
