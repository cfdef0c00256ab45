/*
 * Maps rows of the TRANSACTION table to Transaction objects, builds new rows for scanned stock,
 * and flips rows between the stock and sold states. Reading goes GetDataTable, then Ordinals built
 * once from that table, then the DataRow constructor for each row. Writing goes GenerateRow, which
 * fills a detached row from a barcode or serial plus product, expiry and state data from
 * App.Database, then GetSqlParameters, which turns that row into parameters named after its
 * columns. The check, uncheck and unsell methods share one pattern: look up a state ID by
 * description ("Stock" or "Sold"), set fldTransactionSold to match, and add or strip a "[PRODUCT
 * CHECK" marker in the note column.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Transaction : DBSQLGeneral
    {
        public Transaction()
        {
        }

        /// <summary>
        /// Fills only the five columns that Ordinals resolves, reading each by its precomputed
        /// index; every other property keeps its default, so PalletID stays -1 and Location stays
        /// empty.
        /// </summary>
        public Transaction(DataRow drRow, Ordinals oOrds)
        {
            TransactionID = GetLong(drRow, oOrds.fldTransactionID);
            ProductCode = GetString(drRow, oOrds.fldProductCode);
            ExternalSerial = GetString(drRow, oOrds.fldExternalSerial);
            TransactionExpiryDate = GetDateTime(drRow, oOrds.fldTransactionExpiryDate);
            TransactionDateTime = GetDateTime(drRow, oOrds.fldTransactionDateTime);
        }

        #region " Properties "

        public long TransactionID { get; set; }
        public string ProductCode { get; set; }
        public string ProductEAN { get; set; }
        public decimal TransactionNetWeight { get; set; }
        public bool TransactionSold { get; set; }
        public string TransactionNote { get; set; }
        public string TransactionCustomer { get; set; }
        public string TransactionSupplier { get; set; }

        public DateTime TransactionDateTime { get; set; }
        public int TransactionExpiryOffset { get; set; }
        public DateTime TransactionExpiryDate { get; set; }
        public string ExternalSerial { get; set; }
        public string TransactionStateDescription { get; set; }
        public long BatchID { get; set; }
        public int TransactionPieces { get; set; }
        public int TransactionOrderID { get; set; }
        public DateTime? fldTransactionDeliveryValidatedDate { get; set; }
        public string ProductDescription { get; set; }
        public DateTime? TransactionReceived { get; set; }
        /// <summary>
        /// Worked example: order 42 with customer "C01" gives "42 | C01"; an order ID of 0 or below
        /// gives "No Invoice" whatever the customer is.
        /// </summary>
        public string InvoiceNo => TransactionOrderID > 0 ? $"{TransactionOrderID} | {TransactionCustomer}" : "No Invoice";
        /// <summary>
        /// Defaults are -1 and an empty string rather than 0 and null; nothing in this class sets
        /// them.
        /// </summary>
        public long PalletID { get; set; } = -1;
        public string Location { get; set; } = "";

        #endregion

        #region " Methods "

        /// <summary>
        /// Returns only unsold rows (fldTransactionSold = 0) in a table named "TRANSACTION", ready
        /// to pass to the Ordinals constructor.
        /// </summary>
        public static async Task<DataTable> GetDataTable(SqlConnection scConnection)
        {
            var strSQL =
                "SELECT " +
                "[fldTransactionID], " +
                "[fldProductCode], " +
                "[fldExternalSerial], " +
                "[fldTransactionExpiryDate], " +
                "[fldTransactionDateTime], " +
                "[fldTransactionPieces] " +
                "FROM [TRANSACTION] " +
                "WHERE [fldTransactionSold] = 0;";
            var dtTable = new DataTable("TRANSACTION");
            using (var scCommand = new SqlCommand(strSQL, scConnection))
            {
                using (var sdaAdapter = new SqlDataAdapter(scCommand))
                {
                    await sdaAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }


        /// <summary>
        /// Builds a new throwaway table on each call and returns a row that has its schema but is
        /// never added to the table's Rows. The column order here is the order of parameters from
        /// GetSqlParameters. fldTransactionID is never set by either GenerateRow, so it stays
        /// DBNull.
        /// </summary>
        public static DataRow CreateDataRow()
        {
            var dtTable = new DataTable
            {
                Columns =
                {
                    {"fldTransactionID", typeof(long)},
                    {"fldProductCode", typeof(string)},
                    {"fldGradeCode", typeof(string)},
                    {"fldTransactionFresh", typeof(bool)},
                    {"fldPackageCode", typeof(string)},
                    {"fldTransactionDateTime", typeof(DateTime)},
                    {"fldTransactionExpiryOffset", typeof(int)},
                    {"fldTransactionExpiryDate", typeof(DateTime)},
                    {"fldTransactionPieces", typeof(int)},
                    {"fldTransactionNetWeight", typeof(decimal)},
                    {"fldTransactionExport", typeof(bool)},
                    {"fldOperatorCode", typeof(int)},
                    {"fldTransactionCarton", typeof(bool)},
                    {"fldProductEAN", typeof(long)},
                    {"fldTransactionStateID", typeof(long)},
                    {"fldTransactionSold", typeof(bool)},
                    {"fldTransactionPC", typeof(string)},
                    {"fldBatchID", typeof(long)},
                    {"fldTrasnactionNote", typeof(string)},
                    {"fldTransactionSupplier", typeof(string)},
                    {"fldTransactionTareWeight", typeof(decimal)},
                    {"fldTransactionPrice", typeof(decimal)},
                    {"fldTransactionCustomer", typeof(string)},
                    {"fldExternalSerial", typeof(string)},
                    {"fldTransactionStateDescription", typeof(string)}
                }
            };
            return dtTable.NewRow();
        }


        /// <summary>
        /// Builds a stock row from a parsed barcode. Throws AlertException when the product or the
        /// "stock" state is missing from local data. The expiry offset starts at 365 days, is
        /// replaced by the product's best-before offset when an expiry record exists, and is
        /// replaced again by the barcode's own use-by when the barcode carries one.
        /// </summary>
        public static DataRow GenerateRow(ProductBarcodeEntity pbeBarcode, int intOperatorCode, string strDeviceName, long lngBatchID)
        {
            var drRow = CreateDataRow();
            var pProduct = App.Database.GetProduct(pbeBarcode.ProductCode, true);
            if (pProduct == null)
                throw new AlertException("Product Code (" + pbeBarcode.ProductCode + ") not found, Please Download Data!");
            var intExpiryOffset = 365;
            var peExpiry = App.Database.GetProductExpiry(pProduct);
            if (peExpiry != null)
                intExpiryOffset = peExpiry.fldProductBestBeforeOffset;
            var tsStock = App.Database.GetTransactionState("stock");
            if (tsStock == null)
                throw new AlertException("Transaction State (stock) not found, Please Download Data!");
            var dtTransDate = DateTime.Now;
            // Captured so a barcode date, which supplies only the day, can be given the current
            // time of day.
            var dtTime = DateTime.Now;
            // PackedDate wins over ProductionDate; with neither, the transaction date is simply
            // now.
            if (pbeBarcode.PackedDate.HasValue)
            {
                var dtPackedDate = pbeBarcode.PackedDate.Value;
                // Example: a packed date on day 3 scanned at 14:05:30 gives day 3 at 14:05:30, not
                // midnight.
                dtTransDate = new DateTime(dtPackedDate.Year, dtPackedDate.Month, dtPackedDate.Day, dtTime.Hour,
                    dtTime.Minute, dtTime.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                var dtProductionDate = pbeBarcode.ProductionDate.Value;
                dtTransDate = new DateTime(dtProductionDate.Year, dtProductionDate.Month, dtProductionDate.Day,
                    dtTime.Hour, dtTime.Minute, dtTime.Second);
            }

            DateTime dtUseBy;
            if (pbeBarcode.UseBy.HasValue)
            {
                dtUseBy = pbeBarcode.UseBy.Value;
                // The offset is recomputed from the barcode dates and truncated. Example: use-by
                // at midnight ten days after a transaction date set at 14:00 is 9.42 days, stored
                // as 9. Math.Abs keeps the offset positive even when the use-by falls before the
                // transaction date.
                intExpiryOffset = (int)Math.Abs((dtUseBy - dtTransDate).TotalDays);
            }
            else
            {
                // The time of day carries over from dtTransDate, so a 14:00 transaction with
                // offset 365 expires at 14:00.
                dtUseBy = dtTransDate.AddDays(intExpiryOffset);
            }

            drRow["fldProductCode"] = pProduct.ProductCode;
            drRow["fldGradeCode"] = pProduct.ProductGrade;
            // Fresh is stored as the inverse of the product's frozen flag.
            drRow["fldTransactionFresh"] = !pProduct.ProductFrozen;
            drRow["fldPackageCode"] = pProduct.ProductPackage;
            drRow["fldTransactionDateTime"] = dtTransDate;
            drRow["fldTransactionExpiryOffset"] = intExpiryOffset;
            drRow["fldTransactionExpiryDate"] = dtUseBy;
            drRow["fldTransactionPieces"] = pProduct.ProductPieces;
            // Weight comes from the scanned barcode, not from the product record.
            drRow["fldTransactionNetWeight"] = pbeBarcode.ProductWeight;
            drRow["fldTransactionExport"] = false;
            drRow["fldOperatorCode"] = intOperatorCode;
            drRow["fldTransactionCarton"] = true;
            // In this overload the EAN comes from the barcode; the serial overload takes it from
            // the product instead.
            drRow["fldProductEAN"] = pbeBarcode.ProductEANBarcode;
            drRow["fldTransactionStateID"] = tsStock.fldTransactionStateID;
            drRow["fldTransactionSold"] = false;
            drRow["fldTransactionPC"] = strDeviceName;
            drRow["fldBatchID"] = lngBatchID;
            drRow["fldTrasnactionNote"] = "";
            drRow["fldTransactionSupplier"] = "";
            drRow["fldTransactionTareWeight"] = pProduct.ProductTareWeight;
            drRow["fldTransactionPrice"] = pProduct.ProductPrice;
            drRow["fldTransactionCustomer"] = "";
            // The whole scanned barcode becomes the external serial, which is the value
            // GetDataTable later reads back into ExternalSerial.
            drRow["fldExternalSerial"] = pbeBarcode.FullBarcode;
            drRow["fldTransactionStateDescription"] = tsStock.fldTransactionStateDescription;

            return drRow;
        }


        /// <summary>
        /// Builds a stock row from a product serial. Unlike the barcode overload, both dates come
        /// straight from the serial, with no product-expiry lookup and no 365-day default.
        /// </summary>
        public static DataRow GenerateRow(ProductSerial psSerial, int intOperatorCode, string strDeviceName,
            long lngBatchID)
        {
            var drRow = CreateDataRow();

            var pProduct = App.Database.GetProduct(psSerial.ProductCode, true);
            if (pProduct == null)
                throw new AlertException("Product Code (" + psSerial.ProductCode + ") not found, Please Download Data!");

            // Example: an expiry 30.5 days after the transaction date stores 30. Math.Abs keeps
            // the result positive if the dates are reversed.
            var intExpiryOffset = (int)Math.Abs((psSerial.ProductExpiryDate - psSerial.TransactionDate).TotalDays);

            var tsStock = App.Database.GetTransactionState("stock");
            if (tsStock == null)
                throw new AlertException("Transaction State (stock) not found, Please Download Data!");

            drRow["fldProductCode"] = pProduct.ProductCode;
            drRow["fldGradeCode"] = pProduct.ProductGrade;
            drRow["fldTransactionFresh"] = !pProduct.ProductFrozen;
            drRow["fldPackageCode"] = pProduct.ProductPackage;
            drRow["fldTransactionDateTime"] = psSerial.TransactionDate;
            drRow["fldTransactionExpiryOffset"] = intExpiryOffset;
            drRow["fldTransactionExpiryDate"] = psSerial.ProductExpiryDate;
            drRow["fldTransactionPieces"] = pProduct.ProductPieces;
            drRow["fldTransactionNetWeight"] = psSerial.ProductWeight;
            drRow["fldTransactionExport"] = false;
            drRow["fldOperatorCode"] = intOperatorCode;
            drRow["fldTransactionCarton"] = true;
            // The EAN comes from the product record here because the serial path has no barcode
            // EAN.
            drRow["fldProductEAN"] = pProduct.ProductEANBarcode;
            drRow["fldTransactionStateID"] = tsStock.fldTransactionStateID;
            drRow["fldTransactionSold"] = false;
            drRow["fldTransactionPC"] = strDeviceName;
            drRow["fldBatchID"] = lngBatchID;
            drRow["fldTrasnactionNote"] = "";
            drRow["fldTransactionSupplier"] = "";
            drRow["fldTransactionTareWeight"] = pProduct.ProductTareWeight;
            drRow["fldTransactionPrice"] = pProduct.ProductPrice;
            drRow["fldTransactionCustomer"] = "";
            drRow["fldExternalSerial"] = psSerial.FullBarcode;
            drRow["fldTransactionStateDescription"] = tsStock.fldTransactionStateDescription;

            return drRow;
        }


        /// <summary>
        /// Makes one parameter per column, named "@" plus the column name, in column order, with
        /// the row's value as it stands. Unset columns such as fldTransactionID are passed as
        /// DBNull.
        /// </summary>
        public static SqlParameter[] GetSqlParameters(DataRow drRow)
        {
            var paramList = new List<SqlParameter>();
            foreach (DataColumn column in drRow.Table.Columns)
            {
                paramList.Add(new SqlParameter("@" + column.ColumnName, drRow[column.ColumnName]));
            }

            return paramList.ToArray();
        }


        /// <summary>
        /// Opens and closes its own connection from the connection string, unlike the other
        /// methods, which use a connection the caller supplies. The inner join means only
        /// transactions that have a TransactionAdditional row at the given pallet location, and are
        /// unsold, are returned.
        /// </summary>
        public static async Task<List<long>> GetAllAvailableIDs(string strConnection, string strProductCode, long lngLocationID)
        {
            var lstIDs = new List<long>();
            var strSQL =
                "SELECT t.[fldTransactionID] " +
                "FROM [TRANSACTION] t " +
                "INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] " +
                "WHERE t.[fldProductCode] = @ProductCode " +
                "AND ta.[fldPalletLocationID] = @LocationID " +
                "AND t.[fldTransactionSold] = 0;";
            using (var scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                using (var scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@ProductCode", strProductCode);
                    scCommand.Parameters.Add("@LocationID", lngLocationID);
                    using (var sdrReader = await scCommand.ExecuteReaderAsync())
                    {
                        if (sdrReader.HasRows)
                        {
                            while (await sdrReader.ReadAsync())
                            {
                                // The ID is read as text and converted; only values the conversion
                                // yields as 0 or higher are kept.
                                var lngID = sdrReader["fldTransactionID"].ToString().ConvertToLong();
                                if (lngID > -1)
                                    lstIDs.Add(lngID);
                            }
                        }
                    }
                }

                scConnection.Close();
            }

            return lstIDs;
        }


        /// <summary>
        /// Returns this one transaction to stock. The in-memory properties are set first so the
        /// object matches what is written. A null note is treated as empty; example: "Late [PRODUCT
        /// CHECK]" becomes "Late".
        /// </summary>
        public async Task<int> ProductUnCheck(SqlConnection scConnection)
        {
            var strSQL = "UPDATE [TRANSACTION] SET " +
                         "[fldTrasnactionNote] = @Note, " +
                         "[fldTransactionSold] = @Sold, " +
                         "[fldTransactionStateID] = @StateID " +
                         "WHERE [fldTransactionID] = @SerialNo;";
            TransactionSold = false;
            TransactionStateDescription = "Stock";
            // The state ID is looked up by the description just assigned, so the stored
            // description and the stored ID agree.
            var lngStateID = App.Database.GetTransactionStateID(TransactionStateDescription);
            return await DBSQLGeneral.RunSQL(scConnection, strSQL,
                new SqlParameter("@Note",
                    (TransactionNote ?? "").Replace("[PRODUCT CHECK]", "").Trim()),
                new SqlParameter("@Sold", TransactionSold),
                new SqlParameter("@StateID", lngStateID),
                new SqlParameter("@SerialNo", TransactionID));
        }


        /// <summary>
        /// Marks this one transaction as sold and appends " [PRODUCT CHECK]" to the note, the exact
        /// text the instance ProductUnCheck strips. With a null note, C# concatenation treats null
        /// as empty, giving " [PRODUCT CHECK]"; the leading space is removed later by Trim.
        /// </summary>
        public async Task<int> ProductCheck(SqlConnection scConnection)
        {
            var strSQL = "UPDATE [TRANSACTION] SET " +
                         "[fldTrasnactionNote] = @Note, " +
                         "[fldTransactionSold] = @Sold, " +
                         "[fldTransactionStateID] = @StateID " +
                         "WHERE [fldTransactionID] = @SerialNo;";
            TransactionSold = true;
            TransactionStateDescription = "Sold";
            var lngStateID = App.Database.GetTransactionStateID(TransactionStateDescription);
            return await DBSQLGeneral.RunSQL(scConnection, strSQL,
                new SqlParameter("@Note", TransactionNote + " [PRODUCT CHECK]"),
                new SqlParameter("@Sold", TransactionSold),
                new SqlParameter("@StateID", lngStateID),
                new SqlParameter("@SerialNo", TransactionID));
        }


        /// <summary>
        /// Returns every transaction of a product at a pallet location to stock, whatever its
        /// current sold flag. REPLACE removes each occurrence of the exact text "[PRODUCT CHECK]".
        /// The longer "[PRODUCT CHECK BY ...]" marker written by the ID-list ProductCheck does not
        /// match it and stays in the note.
        /// </summary>
        public static async Task<int> ProductUnCheck(SqlConnection scConnection, string strProductCode, long lngLocationID)
        {
            var strSQL = "UPDATE t SET " +
                        "t.[fldTrasnactionNote] = TRIM(REPLACE([fldTrasnactionNote], @Note, '')), " +
                        "t.[fldTransactionSold] = @Sold, " +
                        "t.[fldTransactionStateID] = @StateID " +
                        "FROM [TRANSACTION] t " +
                        "INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] " +
                        "WHERE t.[fldProductCode] = @ProductCode " +
                        "AND ta.[fldPalletLocationID] = @LocationID;";
            var lngStateID = App.Database.GetTransactionStateID("Stock");
            return await DBSQLGeneral.RunSQL(scConnection, strSQL,
                new SqlParameter("@Note", "[PRODUCT CHECK]"),
                new SqlParameter("@Sold", false),
                new SqlParameter("@StateID", lngStateID),
                new SqlParameter("@LocationID", lngLocationID),
                new SqlParameter("@ProductCode", strProductCode));
        }


        /// <summary>
        /// The list must hold at least one ID, because the IN list is built by joining the values
        /// and an empty list leaves nothing between the brackets. Two statements run in one batch:
        /// the first marks the rows as unsold stock; the second moves them to lngLocationID.
        /// Because SQL Server evaluates every right-hand side of SET against the row before the
        /// update, fldPreviousLocationID receives the old location.
        /// </summary>
        public static async Task<int> ProductUnSell(SqlConnection scConnection, List<long> lstIDs, long lngLocationID)
        {
            var strSql = "UPDATE [TRANSACTION] SET " +
                        "[fldTransactionSold] = @Sold, " +
                        "[fldTransactionStateID] = @StateID " +
                        "WHERE [fldTransactionID] IN (" + string.Join(",", lstIDs) + "); " +
                        "UPDATE [TransactionAdditional] SET " +
                        "[fldPreviousLocationID] = [fldPalletLocationID], " +
                        "[fldPalletLocationID] = @LocationID " +
                        "WHERE [fldTransactionID] IN (" + string.Join(",", lstIDs) + ");";
            var lngStateID = App.Database.GetTransactionStateID("Stock");
            return await DBSQLGeneral.RunSQL(scConnection, strSql,
                new SqlParameter("@Sold", false),
                new SqlParameter("@StateID", lngStateID),
                new SqlParameter("@LocationID", lngLocationID));
        }


        /// <summary>
        /// Marks every transaction of a product at a pallet location as sold, whatever its current
        /// state, and appends a space and "[PRODUCT CHECK]" to each note so the static
        /// ProductUnCheck can strip it.
        /// </summary>
        public static async Task<int> ProductCheck(SqlConnection scConnection, string strProductCode, long lngLocationID)
        {
            var strSQL = "UPDATE t SET " +
                         "t.[fldTrasnactionNote] = t.[fldTrasnactionNote] + ' ' + @Note, " +
                         "t.[fldTransactionSold] = @Sold, " +
                         "t.[fldTransactionStateID] = @StateID " +
                         "FROM [TRANSACTION] t " +
                         "INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] " +
                         "WHERE t.[fldProductCode] = @ProductCode " +
                         "AND ta.[fldPalletLocationID] = @LocationID;";
            var lngStateID = App.Database.GetTransactionStateID("Sold");
            return await DBSQLGeneral.RunSQL(scConnection, strSQL,
                new SqlParameter("@Note", "[PRODUCT CHECK]"),
                new SqlParameter("@Sold", true),
                new SqlParameter("@StateID", lngStateID),
                new SqlParameter("@LocationID", lngLocationID),
                new SqlParameter("@ProductCode", strProductCode));
        }

        /// <summary>
        /// Marks the listed transactions as sold. The inner join means an ID with no
        /// TransactionAdditional row is not updated. As with ProductUnSell, the list must not be
        /// empty.
        /// </summary>
        public static async Task<int> ProductCheck(SqlConnection scConnection, List<long> lstIDs)
        {
            var strSQL = "UPDATE t SET " +
                         "t.[fldTrasnactionNote] = (t.[fldTrasnactionNote] + ' ' + @Note), " +
                         "t.[fldTransactionSold] = @Sold, " +
                         "t.[fldTransactionStateID] = @StateID " +
                         "FROM [TRANSACTION] t " +
                         "INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] " +
                         "WHERE t.[fldTransactionID] IN (" + string.Join(",", lstIDs) + ");";
            var lngStateID = App.Database.GetTransactionStateID("Sold");
            return await DBSQLGeneral.RunSQL(scConnection, strSQL,
                new SqlParameter("@Note", $"[PRODUCT CHECK BY {AppSettings.Instance.Operator.OperatorName.ToUpper()} | {DateTime.Now}]"),
                new SqlParameter("@Sold", true),
                new SqlParameter("@StateID", lngStateID));
        }

        #endregion

        /// <summary>
        /// Holds column positions resolved once from a table's schema, so the DataRow constructor
        /// reads each row by index instead of looking up names. Build it from the same table whose
        /// rows are passed to that constructor.
        /// </summary>
        public class Ordinals
        {
            public readonly int fldTransactionID;
            public readonly int fldProductCode;
            public readonly int fldExternalSerial;
            public readonly int fldTransactionExpiryDate;
            public readonly int fldTransactionDateTime;

            public Ordinals(DataTable dtTable)
            {
                fldTransactionID = GetOrdinal(dtTable, "fldTransactionID");
                fldProductCode = GetOrdinal(dtTable, "fldProductCode");
                fldExternalSerial = GetOrdinal(dtTable, "fldExternalSerial");
                fldTransactionExpiryDate = GetOrdinal(dtTable, "fldTransactionExpiryDate");
                fldTransactionDateTime = GetOrdinal(dtTable, "fldTransactionDateTime");
            }
        }
    }
}
