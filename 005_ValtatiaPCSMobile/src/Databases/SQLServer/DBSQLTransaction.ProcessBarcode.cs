using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// The helpers the find-or-create lookups call: choosing one TRANSACTION row for a barcode,
    /// creating the row when none fits, and single-row updates.
    /// </summary>
    public partial class DBSQLTransaction
    {
        #region Choosing a row

        /// <summary>
        /// Picks the row of dtTable (TRANSACTION rows with fldTransactionID, fldExternalSerial,
        /// fldTransactionExpiryDate, fldTransactionDateTime) that the barcode stands for, by the
        /// same rules as the local cache (PCSDatabase.GetTransactionID): a single row is taken as
        /// it is; of several, the first whose external serial is the full barcode, or whose serial
        /// matches with the same use-by or production day, or whose internal serial is the barcode
        /// serial (tried first for short serials). Failing that, a row of the same net weight is
        /// taken. Returns null when no row fits.
        /// </summary>
        public static DataRow ProcessBarcode(DataTable dtTable, string strFullBarcode, string strExternal, long lngSerialNo, DateTime? dtProductionDate, DateTime? dtUseByDate, decimal? decWeight)
        {
            if (dtTable == null || dtTable.Rows.Count < 1)
                return null;

            if (dtTable.Rows.Count == 1)
                return dtTable.Rows[0];

            strExternal = strExternal ?? string.Empty;

            foreach (DataRow drRow in dtTable.Rows)
            {
                string strExternalSerial = DBSQLGeneral.GetString(drRow, "fldExternalSerial");
                long lngInternalSerial = DBSQLGeneral.GetLong(drRow, "fldTransactionID");

                if (strExternalSerial.Length > 13)
                {
                    if (strExternalSerial == strFullBarcode)
                        return drRow;
                    if (strExternalSerial.Contains(strExternal) && DatesMatch(drRow, dtProductionDate, dtUseByDate))
                        return drRow;
                    if (lngInternalSerial == lngSerialNo)
                        return drRow;
                }
                else
                {
                    if (lngInternalSerial == lngSerialNo)
                        return drRow;
                    if (strExternalSerial.Contains(strExternal) && DatesMatch(drRow, dtProductionDate, dtUseByDate))
                        return drRow;
                }
            }

            if (decWeight.HasValue && decWeight.Value > 0)
                return dtTable.Rows.Cast<DataRow>().FirstOrDefault(r => DBSQLGeneral.GetDecimal(r, "fldTransactionNetWeight") == decWeight.Value);

            return null;
        }

        /// <summary>
        /// True when the row's expiry day is the use-by day, or its production day is the
        /// production day given (calendar days only).
        /// </summary>
        static bool DatesMatch(DataRow drRow, DateTime? dtProductionDate, DateTime? dtUseByDate)
        {
            if (dtUseByDate != null && DBSQLGeneral.GetDateTime(drRow, "fldTransactionExpiryDate").Date == dtUseByDate.Value.Date)
                return true;
            if (dtProductionDate != null && DBSQLGeneral.GetDateTime(drRow, "fldTransactionDateTime").Date == dtProductionDate.Value.Date)
                return true;
            return false;
        }

        #endregion Choosing a row

        #region Creating a row

        const string SELECT_CREATED = "SELECT TOP (1) * FROM [TRANSACTION] LEFT JOIN [TRANSACTIONSTATE] ON [TRANSACTIONSTATE].fldTransactionStateID = [TRANSACTION].fldTransactionStateID WHERE [TRANSACTION].fldProductCode = @ProductCode AND [TRANSACTION].fldExternalSerial = @ExternalSerial ORDER BY [TRANSACTION].fldTransactionID DESC;";

        /// <summary>
        /// Inserts a TRANSACTION row for the barcode in batch lngBatchNo (InsertTransaction, which
        /// stores the full barcode as the external serial) and returns the new row joined with its
        /// state, as the lookups read it.
        /// </summary>
        public static DataRow CreateNewTransaction(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, long lngBatchNo)
        {
            if (InsertTransaction(scConnection, pbeBarcode, lngBatchNo) < 1)
                throw new AlertException("Product (" + pbeBarcode.ProductCode + ") could not be added for barcode " + pbeBarcode.FullBarcode);

            using (SqlCommand scCommand = new SqlCommand(SELECT_CREATED, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                scCommand.Parameters.Add("@ExternalSerial", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                DataTable dtTable = scCommand.ExecuteDataTable("TRANSACTION");
                return dtTable.Rows.Count > 0 ? dtTable.Rows[0] : null;
            }
        }

        public static async Task<DataRow> CreateNewTransactionAsync(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, long lngBatchNo)
        {
            if (await InsertTransactionAsync(scConnection, pbeBarcode, lngBatchNo) < 1)
                throw new AlertException("Product (" + pbeBarcode.ProductCode + ") could not be added for barcode " + pbeBarcode.FullBarcode);

            using (SqlCommand scCommand = new SqlCommand(SELECT_CREATED, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                scCommand.Parameters.Add("@ExternalSerial", SqlDbType.NVarChar).Value = pbeBarcode.FullBarcode;
                DataTable dtTable = await scCommand.ExecuteDataTableAsync("TRANSACTION");
                return dtTable.Rows.Count > 0 ? dtTable.Rows[0] : null;
            }
        }

        /// <summary>
        /// Creates the row for a saved serial: its transaction date is the production date, its
        /// expiry date the use-by date, and the EAN comes from the cached product.
        /// </summary>
        public static async Task<DataRow> CreateNewTransactionAsync(SqlConnection scConnection, ProductSerial psSerial, long lngBatchNo)
        {
            Product objProduct = App.Database.GetProduct(psSerial.ProductCode, false);

            ProductBarcodeEntity pbeBarcode = new ProductBarcodeEntity
            {
                FullBarcode = psSerial.FullBarcode,
                ProductCode = psSerial.ProductCode,
                ProductDescription = psSerial.ProductDescription,
                ProductEANBarcode = objProduct?.ProductEANBarcode ?? string.Empty,
                ProductSerialNo = psSerial.ProductSerialNo.ToString(),
                ProductExternalSerialNo = psSerial.FullBarcode,
                ProductWeight = psSerial.ProductWeight,
                ProductQty = psSerial.Pieces,
                ProductionDate = psSerial.TransactionDate,
                UseBy = psSerial.ProductExpiryDate
            };

            return await CreateNewTransactionAsync(scConnection, pbeBarcode, lngBatchNo);
        }

        #endregion Creating a row

        #region Single-row reads and updates

        /// <summary>
        /// The TRANSACTION row with this ID (its serial number) and its state, or null.
        /// </summary>
        public static async Task<Transaction> GetTransactionBySerialAsync(SqlConnection scConnection, long lngTransactionID)
        {
            using (SqlCommand scCommand = new SqlCommand("SELECT * FROM [TRANSACTION] LEFT JOIN [TRANSACTIONSTATE] ON [TRANSACTIONSTATE].fldTransactionStateID = [TRANSACTION].fldTransactionStateID WHERE [TRANSACTION].fldTransactionID = @TransactionID;", scConnection))
            {
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                DataTable dtTable = await scCommand.ExecuteDataTableAsync("TRANSACTION");
                if (dtTable.Rows.Count < 1)
                    return null;

                DataRow drRow = dtTable.Rows[0];
                return new Transaction
                {
                    TransactionID = DBSQLGeneral.GetLong(drRow, "fldTransactionID"),
                    TransactionDateTime = DBSQLGeneral.GetDateTime(drRow, "fldTransactionDateTime"),
                    TransactionExpiryOffset = DBSQLGeneral.GetInt(drRow, "fldTransactionExpiryOffset"),
                    TransactionExpiryDate = DBSQLGeneral.GetDateTime(drRow, "fldTransactionExpiryDate"),
                    ExternalSerial = DBSQLGeneral.GetString(drRow, "fldExternalSerial"),
                    TransactionStateDescription = DBSQLGeneral.GetString(drRow, "fldTransactionStateDescription"),
                    BatchID = DBSQLGeneral.GetLong(drRow, "fldBatchID"),
                    TransactionSupplier = DBSQLGeneral.GetString(drRow, "fldTransactionSupplier"),
                    TransactionPieces = DBSQLGeneral.GetInt(drRow, "fldTransactionPieces"),
                    TransactionNetWeight = DBSQLGeneral.GetDecimal(drRow, "fldTransactionNetWeight"),
                    ProductCode = DBSQLGeneral.GetString(drRow, "fldProductCode"),
                    TransactionSold = DBSQLGeneral.GetBoolean(drRow, "fldTransactionSold"),
                    TransactionCustomer = DBSQLGeneral.GetString(drRow, "fldTransactionCustomer"),
                    TransactionNote = DBSQLGeneral.GetString(drRow, "fldTrasnactionNote")
                };
            }
        }

        /// <summary>
        /// Sets each column [Name] from parameter "@Name" on the TRANSACTION row with this ID.
        /// Returns the number of rows changed.
        /// </summary>
        public static int Update(SqlConnection scConnection, long lngTransactionID, params SqlParameter[] aspParams)
        {
            string strSql = "UPDATE [TRANSACTION] SET " + string.Join(", ", aspParams.Select(p => "[" + p.ParameterName.TrimStart('@') + "] = " + p.ParameterName)) + " WHERE [fldTransactionID] = @UpdateTransactionID;";
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.AddRange(aspParams);
                scCommand.Parameters.Add("@UpdateTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                return scCommand.ExecuteNonQuery();
            }
        }

        const string APPEND_NOTE = "UPDATE [TRANSACTION] SET [fldTrasnactionNote] = LTRIM(ISNULL([fldTrasnactionNote], '') + ' ' + @Note) WHERE [fldTransactionID] = @TransactionID;";

        /// <summary>
        /// Adds strNote to the end of the row's note, after a space.
        /// </summary>
        public static int AppendTransactionNote(SqlConnection scConnection, long lngTransactionID, string strNote)
        {
            using (SqlCommand scCommand = new SqlCommand(APPEND_NOTE, scConnection))
            {
                scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote;
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                return scCommand.ExecuteNonQuery();
            }
        }

        public static int AppendTransactionNote(string strConnection, long lngTransactionID, string strNote)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return AppendTransactionNote(scConnection, lngTransactionID, strNote);
            }
        }

        public static async Task<int> AppendTransactionNoteAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID, string strNote)
        {
            using (SqlCommand scCommand = new SqlCommand(APPEND_NOTE, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote;
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        #endregion Single-row reads and updates
    }
}
