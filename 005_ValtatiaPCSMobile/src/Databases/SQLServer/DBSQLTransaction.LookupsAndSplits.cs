using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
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
    /// The TRANSACTION lookups, updates and splits the screens call: one carton by its ID (serial
    /// number), by its barcode or by its external serial, and a carton split into two and joined
    /// back.
    /// </summary>
    public partial class DBSQLTransaction
    {
        #region Lookups by ID and barcode

        const string SELECT_TRANSACTION = "SELECT * FROM [TRANSACTION] LEFT JOIN [TRANSACTIONSTATE] ON [TRANSACTIONSTATE].fldTransactionStateID = [TRANSACTION].fldTransactionStateID ";

        /// <summary>
        /// Rows of one product whose ID is the serial number or whose external serial is the full
        /// barcode or the external serial number.
        /// </summary>
        const string SELECT_BY_BARCODE = SELECT_TRANSACTION + "WHERE [TRANSACTION].fldProductCode = @ProductCode AND ([TRANSACTION].fldTransactionID = @SerialNo OR [TRANSACTION].fldExternalSerial = @FullBarcode OR [TRANSACTION].fldExternalSerial = @ExternalSerialNo) ORDER BY [TRANSACTION].fldTransactionID DESC;";

        /// <summary>
        /// Maps a TRANSACTION row (joined with its state) to a Transaction.
        /// </summary>
        static Transaction ToTransaction(DataRow drRow)
        {
            if (drRow == null)
                return null;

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
                ProductEAN = DBSQLGeneral.GetString(drRow, "fldProductEAN"),
                TransactionSold = DBSQLGeneral.GetBoolean(drRow, "fldTransactionSold"),
                TransactionCustomer = DBSQLGeneral.GetString(drRow, "fldTransactionCustomer"),
                TransactionNote = DBSQLGeneral.GetString(drRow, "fldTrasnactionNote"),
                TransactionOrderID = DBSQLGeneral.GetInt(drRow, "fldTransactionOrderID"),
                fldTransactionDeliveryValidatedDate = drRow.Table.Columns.Contains("fldTransactionDeliveryValidatedDate") && !drRow.IsNull("fldTransactionDeliveryValidatedDate") ? (DateTime?)Convert.ToDateTime(drRow["fldTransactionDeliveryValidatedDate"]) : null
            };
        }

        static DataTable ReadTable(SqlConnection scConnection, SqlTransaction stTransaction, string strSql, params SqlParameter[] aspParams)
        {
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                scCommand.Parameters.AddRange(aspParams);
                return scCommand.ExecuteDataTable("TRANSACTION");
            }
        }

        static async Task<DataTable> ReadTableAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strSql, params SqlParameter[] aspParams)
        {
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                scCommand.Parameters.AddRange(aspParams);
                return await scCommand.ExecuteDataTableAsync("TRANSACTION");
            }
        }

        static SqlParameter Param(string strName, SqlDbType sdtType, object objValue)
        {
            return new SqlParameter(strName, sdtType) { Value = objValue ?? DBNull.Value };
        }

        /// <summary>
        /// The carton with this ID (its serial number) and its state, or null.
        /// </summary>
        public static Transaction GetTransactionByID(SqlConnection scConnection, long lngTransactionID)
        {
            return GetTransactionByID(scConnection, lngTransactionID, null);
        }

        public static Transaction GetTransactionByID(SqlConnection scConnection, long lngTransactionID, SqlTransaction stTransaction)
        {
            DataTable dtTable = ReadTable(scConnection, stTransaction, SELECT_TRANSACTION + "WHERE [TRANSACTION].fldTransactionID = @TransactionID;",
                Param("@TransactionID", SqlDbType.BigInt, lngTransactionID));
            return dtTable.Rows.Count > 0 ? ToTransaction(dtTable.Rows[0]) : null;
        }

        public static Transaction GetTransactionByID(string strConnection, long lngTransactionID)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return GetTransactionByID(scConnection, lngTransactionID);
            }
        }

        /// <summary>
        /// The carton for a serial typed or scanned as text: the newest row whose external serial
        /// is the text, else the row whose ID is the text's number. Null when neither exists.
        /// </summary>
        public static Transaction GetTransactionByID(SqlConnection scConnection, string strSerialNo)
        {
            return FindBySerialText(scConnection, null, strSerialNo);
        }

        /// <summary>
        /// As GetTransactionByID(connection, serial text), for one product only.
        /// </summary>
        public static Transaction GetTransactionByID(SqlConnection scConnection, string strProductCode, string strSerialNo)
        {
            return FindBySerialText(scConnection, strProductCode, strSerialNo);
        }

        static Transaction FindBySerialText(SqlConnection scConnection, string strProductCode, string strSerialNo)
        {
            strSerialNo = (strSerialNo ?? string.Empty).Trim();
            if (strSerialNo.Length == 0)
                return null;

            string strSql = SELECT_TRANSACTION + "WHERE ([TRANSACTION].fldExternalSerial = @SerialNo OR [TRANSACTION].fldTransactionID = @TransactionID)"
                + (strProductCode == null ? "" : " AND [TRANSACTION].fldProductCode = @ProductCode")
                + " ORDER BY [TRANSACTION].fldTransactionID DESC;";
            DataTable dtTable = ReadTable(scConnection, null, strSql,
                Param("@SerialNo", SqlDbType.NVarChar, strSerialNo),
                Param("@TransactionID", SqlDbType.BigInt, strSerialNo.ConvertToLong()),
                Param("@ProductCode", SqlDbType.NVarChar, strProductCode ?? string.Empty));

            DataRow drRow = dtTable.Rows.Cast<DataRow>().FirstOrDefault(r => DBSQLGeneral.GetString(r, "fldExternalSerial") == strSerialNo)
                         ?? dtTable.Rows.Cast<DataRow>().FirstOrDefault();
            return ToTransaction(drRow);
        }

        /// <summary>
        /// The carton a scanned barcode stands for: the rows of its product whose ID is the barcode's
        /// serial or whose external serial is the barcode, chosen by ProcessBarcode (packed date,
        /// else production date, and use-by date). Null when none fits.
        /// </summary>
        public static Transaction GetTransactionByID(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode)
        {
            return ToTransaction(ChooseRow(ReadTable(scConnection, null, SELECT_BY_BARCODE, BarcodeParams(pbeBarcode)), pbeBarcode));
        }

        public static Transaction GetTransactionByID(string strConnection, ProductBarcodeEntity pbeBarcode)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return GetTransactionByID(scConnection, pbeBarcode);
            }
        }

        public static async Task<Transaction> GetTransactionByIDAsync(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode)
        {
            return ToTransaction(ChooseRow(await ReadTableAsync(scConnection, null, SELECT_BY_BARCODE, BarcodeParams(pbeBarcode)), pbeBarcode));
        }

        static SqlParameter[] BarcodeParams(ProductBarcodeEntity pbeBarcode)
        {
            return new[]
            {
                Param("@ProductCode", SqlDbType.NVarChar, pbeBarcode.ProductCode ?? string.Empty),
                Param("@SerialNo", SqlDbType.BigInt, (pbeBarcode.ProductSerialNo ?? string.Empty).ConvertToLong()),
                Param("@FullBarcode", SqlDbType.NVarChar, pbeBarcode.FullBarcode ?? string.Empty),
                Param("@ExternalSerialNo", SqlDbType.NVarChar, pbeBarcode.ProductExternalSerialNo ?? pbeBarcode.ProductSerialNo ?? string.Empty)
            };
        }

        static DataRow ChooseRow(DataTable dtTable, ProductBarcodeEntity pbeBarcode)
        {
            DateTime? dtProductionDate = pbeBarcode.PackedDate ?? pbeBarcode.ProductionDate;
            return ProcessBarcode(dtTable, pbeBarcode.FullBarcode, pbeBarcode.ProductExternalSerialNo ?? pbeBarcode.ProductSerialNo,
                (pbeBarcode.ProductSerialNo ?? string.Empty).ConvertToLong(), dtProductionDate, pbeBarcode.UseBy, pbeBarcode.ProductWeight);
        }

        /// <summary>
        /// The carton of one product whose ID or external serial is the serial given, chosen by
        /// ProcessBarcode with the production and use-by dates given (the same order as
        /// ProcessBarcode takes them).
        /// </summary>
        public static Transaction GetTransactionByID(SqlConnection scConnection, string strSerialNo, string strProductCode, DateTime? dtProductionDate, DateTime? dtUseByDate, string strFullBarcode)
        {
            long lngSerialNo = (strSerialNo ?? string.Empty).ConvertToLong();
            DataTable dtTable = ReadTable(scConnection, null, SELECT_BY_BARCODE,
                Param("@ProductCode", SqlDbType.NVarChar, strProductCode ?? string.Empty),
                Param("@SerialNo", SqlDbType.BigInt, lngSerialNo),
                Param("@FullBarcode", SqlDbType.NVarChar, strFullBarcode ?? string.Empty),
                Param("@ExternalSerialNo", SqlDbType.NVarChar, strSerialNo ?? string.Empty));
            return ToTransaction(ProcessBarcode(dtTable, strFullBarcode, strSerialNo, lngSerialNo, dtProductionDate, dtUseByDate, null));
        }

        /// <summary>
        /// The carton of one product made on the day given whose ID is lngTransactionID or whose
        /// external serial is strSerialNo (the label a carcass was received with), or null.
        /// </summary>
        public static Transaction GetTransactionByID(string strConnection, long lngTransactionID, string strSerialNo, string strProductCode, DateTime dteTransactionDate)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                DataTable dtTable = ReadTable(scConnection, null, SELECT_BY_BARCODE,
                    Param("@ProductCode", SqlDbType.NVarChar, strProductCode ?? string.Empty),
                    Param("@SerialNo", SqlDbType.BigInt, lngTransactionID),
                    Param("@FullBarcode", SqlDbType.NVarChar, strSerialNo ?? string.Empty),
                    Param("@ExternalSerialNo", SqlDbType.NVarChar, strSerialNo ?? string.Empty));
                return ToTransaction(dtTable.Rows.Cast<DataRow>().FirstOrDefault(r => DBSQLGeneral.GetDateTime(r, "fldTransactionDateTime").Date == dteTransactionDate.Date));
            }
        }

        /// <summary>
        /// The cartons whose external serial contains the text (newest first); sold cartons only
        /// when blnIncludeSold is set.
        /// </summary>
        public static List<Transaction> GetTransactionsByID(SqlConnection scConnection, string strSerialNo, bool blnIncludeSold)
        {
            string strSql = SELECT_TRANSACTION + "WHERE [TRANSACTION].fldExternalSerial LIKE @SerialNo"
                + (blnIncludeSold ? "" : " AND ISNULL([TRANSACTION].fldTransactionSold, 0) = 0")
                + " ORDER BY [TRANSACTION].fldTransactionID DESC;";
            DataTable dtTable = ReadTable(scConnection, null, strSql, Param("@SerialNo", SqlDbType.NVarChar, "%" + (strSerialNo ?? string.Empty).Trim() + "%"));
            return dtTable.Rows.Cast<DataRow>().Select(ToTransaction).ToList();
        }

        /// <summary>
        /// Blocking form of GetTransactionBySerialAsync: the carton with this ID and its state, or null.
        /// </summary>
        public static Transaction GetTransactionBySerial(SqlConnection scConnection, long lngTransactionID)
        {
            return GetTransactionByID(scConnection, lngTransactionID);
        }

        /// <summary>
        /// The TRANSACTION row itself (its own columns only, so it can be changed and inserted again
        /// through InsertAsync), or null.
        /// </summary>
        public static async Task<DataRow> GetTransactionDataRowAsync(SqlConnection scConnection, long lngTransactionID)
        {
            DataTable dtTable = await ReadTableAsync(scConnection, null, "SELECT * FROM [TRANSACTION] WHERE [fldTransactionID] = @TransactionID;",
                Param("@TransactionID", SqlDbType.BigInt, lngTransactionID));
            return dtTable.Rows.Count > 0 ? dtTable.Rows[0] : null;
        }

        /// <summary>
        /// Async form of Update: sets each column [Name] from parameter "@Name" on the row.
        /// </summary>
        public static async Task<int> UpdateAsync(SqlConnection scConnection, long lngTransactionID, params SqlParameter[] aspParams)
        {
            string strSql = "UPDATE [TRANSACTION] SET " + string.Join(", ", aspParams.Select(p => "[" + p.ParameterName.TrimStart('@') + "] = " + p.ParameterName)) + " WHERE [fldTransactionID] = @UpdateTransactionID;";
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.AddRange(aspParams);
                scCommand.Parameters.Add("@UpdateTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Of the external serials given, those already stored on a TRANSACTION row.
        /// </summary>
        public static List<string> CheckTransactionBarcodes(SqlConnection scConnection, List<string> lstBarcodes)
        {
            List<string> lstFound = new List<string>();
            foreach (string strBarcode in lstBarcodes.Where(b => !string.IsNullOrEmpty(b)).Distinct())
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldExternalSerial] = @ExternalSerial;", scConnection))
                {
                    scCommand.Parameters.Add("@ExternalSerial", SqlDbType.NVarChar).Value = strBarcode;
                    if (Convert.ToInt32(scCommand.ExecuteScalar()) > 0)
                        lstFound.Add(strBarcode);
                }
            }
            return lstFound;
        }

        #endregion Lookups by ID and barcode

        #region Updates in other forms

        /// <summary>
        /// Update on a connection of its own.
        /// </summary>
        public static int Update(string strConnection, long lngTransactionID, params SqlParameter[] aspParams)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return Update(scConnection, lngTransactionID, aspParams);
            }
        }

        /// <summary>
        /// Update of the row only when it is of the product given.
        /// </summary>
        public static int Update(SqlConnection scConnection, long lngTransactionID, string strProductCode, params SqlParameter[] aspParams)
        {
            string strSql = "UPDATE [TRANSACTION] SET " + SetList(aspParams) + " WHERE [fldTransactionID] = @UpdateTransactionID AND [fldProductCode] = @UpdateProductCode;";
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.AddRange(aspParams);
                scCommand.Parameters.Add("@UpdateTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                scCommand.Parameters.Add("@UpdateProductCode", SqlDbType.NVarChar).Value = strProductCode ?? string.Empty;
                return scCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Sets the same columns on every row of the list (none when the list is empty).
        /// </summary>
        public static int Update(SqlConnection scConnection, SqlTransaction stTransaction, List<long> lstTransactionIDs, params SqlParameter[] aspParams)
        {
            if (lstTransactionIDs == null || lstTransactionIDs.Count == 0)
                return 0;

            string strSql = "UPDATE [TRANSACTION] SET " + SetList(aspParams) + " WHERE [fldTransactionID] IN ("
                + string.Join(", ", lstTransactionIDs.Select((l, i) => "@UpdateID" + i)) + ");";
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, stTransaction))
            {
                scCommand.Parameters.AddRange(aspParams);
                for (int i = 0; i < lstTransactionIDs.Count; i++)
                    scCommand.Parameters.Add("@UpdateID" + i, SqlDbType.BigInt).Value = lstTransactionIDs[i];
                return scCommand.ExecuteNonQuery();
            }
        }

        public static int Update(string strConnection, List<long> lstTransactionIDs, params SqlParameter[] aspParams)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                return Update(scConnection, null, lstTransactionIDs, aspParams);
            }
        }

        static string SetList(SqlParameter[] aspParams)
        {
            return string.Join(", ", aspParams.Select(p => "[" + p.ParameterName.TrimStart('@') + "] = " + p.ParameterName));
        }

        #endregion Updates in other forms

        #region Split

        const string SPLIT_NOTE = "Split from ";

        /// <summary>
        /// Copies the carton as a new row that weighs decNewWeight and is dated dtCurrent, with no
        /// external serial (its ID is its serial) and the note "Split from [ID]"; the weight is taken
        /// off the carton. Nothing is written when the carton is missing or weighs less.
        /// </summary>
        const string SPLIT_INSERT = @"INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionSupplier], [fldTransactionCustomer], [fldExternalSerial], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionPrice])
            SELECT [fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], @TransactionDate, [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldOperatorCode], @Weight, @TransactionPC, [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionSupplier], [fldTransactionCustomer], '', [fldTransactionTareWeight], @Note, [fldTransactionPrice]
            FROM [TRANSACTION] WHERE [fldTransactionID] = @TransactionID AND [fldTransactionNetWeight] >= @Weight; SELECT SCOPE_IDENTITY();";

        const string SPLIT_UPDATE = "UPDATE [TRANSACTION] SET [fldTransactionNetWeight] = [fldTransactionNetWeight] - @Weight WHERE [fldTransactionID] = @TransactionID;";

        static void AddSplitParams(SqlCommand scCommand, long lngTransactionID, decimal decNewWeight, DateTime dtCurrent)
        {
            scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
            scCommand.Parameters.Add("@Weight", SqlDbType.Decimal).Value = decNewWeight;
            scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dtCurrent;
            scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName ?? string.Empty;
            scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = SPLIT_NOTE + lngTransactionID;
        }

        /// <summary>
        /// Splits decNewWeight off the carton into a new carton at the same location and returns the
        /// new carton's ID, or -1 when nothing was split.
        /// </summary>
        public static long SplitTransaction(SqlConnection scConnection, long lngTransactionID, decimal decNewWeight, DateTime dtCurrent)
        {
            long lngLocationID = DBSQLTransactionAdditional.GetPalletLocationID(scConnection, lngTransactionID);
            using (SqlTransaction stTransaction = scConnection.BeginTransaction())
            {
                long lngNewID;
                using (SqlCommand scCommand = new SqlCommand(SPLIT_INSERT, scConnection, stTransaction))
                {
                    AddSplitParams(scCommand, lngTransactionID, decNewWeight, dtCurrent);
                    lngNewID = Converters.ConvertToLong(scCommand.ExecuteScalar()?.ToString() ?? "");
                }
                if (lngNewID <= 0)
                {
                    stTransaction.Rollback();
                    return -1;
                }
                using (SqlCommand scCommand = new SqlCommand(SPLIT_UPDATE, scConnection, stTransaction))
                {
                    AddSplitParams(scCommand, lngTransactionID, decNewWeight, dtCurrent);
                    scCommand.ExecuteNonQuery();
                }
                if (lngLocationID > 0)
                    DBSQLTransactionAdditional.InsertOrUpdate(scConnection, stTransaction, lngNewID, lngLocationID);
                stTransaction.Commit();
                return lngNewID;
            }
        }

        public static async Task<long> SplitTransactionAsync(SqlConnection scConnection, long lngTransactionID, decimal decNewWeight, DateTime dtCurrent)
        {
            long lngLocationID = await DBSQLTransactionAdditional.GetPalletLocationIDAsync(scConnection, lngTransactionID);
            using (SqlTransaction stTransaction = scConnection.BeginTransaction())
            {
                long lngNewID;
                using (SqlCommand scCommand = new SqlCommand(SPLIT_INSERT, scConnection, stTransaction))
                {
                    AddSplitParams(scCommand, lngTransactionID, decNewWeight, dtCurrent);
                    lngNewID = Converters.ConvertToLong((await scCommand.ExecuteScalarAsync())?.ToString() ?? "");
                }
                if (lngNewID <= 0)
                {
                    stTransaction.Rollback();
                    return -1;
                }
                using (SqlCommand scCommand = new SqlCommand(SPLIT_UPDATE, scConnection, stTransaction))
                {
                    AddSplitParams(scCommand, lngTransactionID, decNewWeight, dtCurrent);
                    await scCommand.ExecuteNonQueryAsync();
                }
                if (lngLocationID > 0)
                    DBSQLTransactionAdditional.InsertOrUpdate(scConnection, stTransaction, lngNewID, lngLocationID);
                stTransaction.Commit();
                return lngNewID;
            }
        }

        /// <summary>
        /// Undoes SplitTransaction for a carton made by it: its weight goes back to the carton it was
        /// split from and the carton is deleted. Returns 1 when undone, 0 for a carton that was not
        /// split off another.
        /// </summary>
        public static async Task<int> UnSplitTransactionAsync(SqlConnection scConnection, long lngTransactionID)
        {
            DataRow drRow = await GetTransactionDataRowAsync(scConnection, lngTransactionID);
            string strNote = drRow == null ? string.Empty : DBSQLGeneral.GetString(drRow, "fldTrasnactionNote");
            if (!strNote.StartsWith(SPLIT_NOTE))
                return 0;

            long lngFromID = new string(strNote.Substring(SPLIT_NOTE.Length).TakeWhile(char.IsDigit).ToArray()).ConvertToLong();
            if (lngFromID <= 0)
                return 0;

            using (SqlTransaction stTransaction = scConnection.BeginTransaction())
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [TRANSACTION] SET [fldTransactionNetWeight] = [fldTransactionNetWeight] + @Weight WHERE [fldTransactionID] = @FromID; DELETE FROM [TransactionAdditional] WHERE [fldTransactionID] = @TransactionID; DELETE FROM [TRANSACTION] WHERE [fldTransactionID] = @TransactionID;", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@Weight", SqlDbType.Decimal).Value = DBSQLGeneral.GetDecimal(drRow, "fldTransactionNetWeight");
                    scCommand.Parameters.Add("@FromID", SqlDbType.BigInt).Value = lngFromID;
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    await scCommand.ExecuteNonQueryAsync();
                }
                stTransaction.Commit();
            }
            return 1;
        }

        #endregion Split
    }
}
