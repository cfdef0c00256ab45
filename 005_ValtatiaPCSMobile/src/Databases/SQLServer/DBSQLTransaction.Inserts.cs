/*
 * Writes stock rows to the SQL Server [TRANSACTION] table in three ways: marking unsold rows of a
 * product as sold, copying a prepared DataRow in and reading back its new key, and creating a
 * stock row from a scanned barcode. The barcode path copies product data inside one INSERT ...
 * SELECT, so the app sends only scan data, operator, device, batch and dates. The four barcode
 * overloads differ only in who owns the connection, whether they are awaited, and whether the
 * caller fixes the expiry date. SetAllAsSold runs in the caller's transaction, while the insert
 * methods pass no transaction. No method here commits or rolls back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLTransaction
    {
        /// <summary>
        /// Marks every unsold row of strProductCode whose pallet location is in lstLocationIDs as
        /// sold, writes strNote into its note, and returns how many rows changed. It works inside
        /// stTransaction, so the change is kept only if the caller later commits that transaction.
        /// </summary>
        public static int SetAllAsSold(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, List<long> lstLocationIDs, string strNote)
        {
            // Builds one placeholder name per ID by position. For example, IDs [15, 22] give "@t0"
            // and "@t1", so the IN list reads "IN (@t0, @t1)". Only these generated names go into
            // the SQL text, and the ID values are bound below. The list needs at least one ID to
            // form a valid IN list. SQL Server allows 2100 parameters per command and two are used
            // for code and note, so at most 2098 IDs fit.
            string[] arrLocationIDs = lstLocationIDs.Select((s, i) => "@t" + i).ToArray();
            int result = 0;
            // The sold state is found by description. TOP (1) takes a state whose description
            // contains "sold", and with no ORDER BY it is not defined which one is taken if
            // several match. If none match, the subquery yields NULL and NULL is written. The join
            // to TransactionAdditional supplies the pallet location. The fldTransactionSold = 0
            // filter leaves sold rows alone, so repeating a call returns 0.
            using (SqlCommand scCommand = new SqlCommand(
                @"UPDATE t SET t.[fldTransactionStateID] = 
                    (SELECT TOP (1) [fldTransactionStateID] 
                    FROM [TRANSACTIONSTATE] 
                    WHERE [fldTransactionStateDescription] LIKE '%sold%'), 
                t.[fldTransactionSold] = 1, 
                t.[fldTrasnactionNote] = @Note 
                FROM [Transaction] t
                INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID]
                WHERE t.[fldProductCode] = @fldProductCode AND ta.[fldPalletLocationID] IN (" + string.Join(", ", arrLocationIDs) + @") 
                    AND [fldTransactionSold] = 0;", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote;
                // Binds each ID to the placeholder built at the same index, so arrLocationIDs and
                // lstLocationIDs must stay in step.
                for (int i = 0; i < lstLocationIDs.Count; i++)
                {
                    scCommand.Parameters.Add(arrLocationIDs[i], SqlDbType.BigInt).Value = lstLocationIDs[i];
                }
                // ExecuteNonQuery reports the rows the UPDATE changed, and that count is the
                // method's result.
                result = scCommand.ExecuteNonQuery();
            }
            return result;
        }

        /// <summary>
        /// Marks up to intLimit stock rows of one product at a single location as sold and returns
        /// how many changed. Like the list overload, it skips rows that are already sold, but it
        /// does not change the note. Because UPDATE TOP has no ORDER BY, which rows are
        /// chosen is not defined.
        /// </summary>
        public static int SetAllAsSold(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngLocationID, int intLimit)
        {
            int result = 0;
            // intLimit goes into the text as an int, so it can only add digits. A limit of 0
            // changes no rows. The sold state is looked up the same way as in the list overload,
            // including the NULL result when no description matches.
            using (SqlCommand scCommand = new SqlCommand(
                $@"UPDATE TOP({intLimit}) t SET " +
                @"t.[fldTransactionStateID] = 
                    (SELECT TOP (1) [fldTransactionStateID] 
                    FROM [TRANSACTIONSTATE] 
                    WHERE [fldTransactionStateDescription] LIKE '%sold%'), 
                t.[fldTransactionSold] = 1
                FROM [Transaction] t
                INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID]
                WHERE t.[fldProductCode] = @fldProductCode AND ta.[fldPalletLocationID] = @LocationID 
                    AND t.[fldTransactionSold] = 0;", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;
                // One location is compared with =, so no placeholder list is built here.
                scCommand.Parameters.Add("@LocationID", SqlDbType.BigInt).Value = lngLocationID;
                // Returns at most intLimit, and fewer when fewer unsold rows exist at that
                // location.
                result = scCommand.ExecuteNonQuery();
            }
            return result;
        }

        /// <summary>
        /// Inserts one [TRANSACTION] row whose values all come from drRow, then reads the new
        /// identity, writes it into drRow["fldTransactionID"] and returns it. drRow must have every
        /// column read below plus fldTransactionID. A DBNull cell is passed through and inserts
        /// NULL.
        /// </summary>
        public async static Task<long> InsertAsync(SqlConnection scConnection, DataRow drRow)
        {
            // The column list and the VALUES list are in the same order, and each parameter is
            // bound by name below. A new column has to be added in all three places.
            string strQueryString = @"INSERT INTO [TRANSACTION] 
                ([fldProductCode], 
                [fldGradeCode], 
                [fldTransactionFresh], 
                [fldPackageCode], 
                [fldTransactionDateTime], 
                [fldTransactionExpiryOffset], 
                [fldTransactionExpiryDate], 
                [fldTransactionPieces], 
                [fldTransactionNetWeight], 
                [fldTransactionExport], 
                [fldOperatorCode], 
                [fldTransactionCarton], 
                [fldProductEAN], 
                [fldTransactionStateID], 
                [fldTransactionSold], 
                [fldTransactionPC], 
                [fldBatchID], 
                [fldTrasnactionMark], 
                [fldTrasnactionNote], 
                [fldTransactionSupplier], 
                [fldTransactionTareWeight], 
                [fldTransactionPrice], 
                [fldTransactionCustomer], 
                [fldExternalSerial])  
                VALUES 
                (@fldProductCode, 
                @fldGradeCode, 
                @fldTransactionFresh, 
                @fldPackageCode, 
                @fldTransactionDateTime, 
                @fldTransactionExpiryOffset, 
                @fldTransactionExpiryDate, 
                @fldTransactionPieces, 
                @fldTransactionNetWeight, 
                @fldTransactionExport, 
                @fldOperatorCode, 
                @fldTransactionCarton, 
                @fldProductEAN, 
                @fldTransactionStateID, 
                @fldTransactionSold, 
                @fldTransactionPC, 
                @fldBatchID, 
                @fldTrasnactionMark, 
                @fldTrasnactionNote, 
                @fldTransactionSupplier, 
                @fldTransactionTareWeight, 
                @fldTransactionPrice, 
                @fldTransactionCustomer, 
                @fldExternalSerial)";
            // A null transaction runs the command outside any transaction. SqlClient rejects this
            // when the connection has a pending local transaction, so this method cannot be called
            // inside one. The connection must already be open.
            using (SqlCommand scCommand = new SqlCommand(strQueryString, scConnection, null))
            {
                // Each of the two commands gets 30 seconds.
                scCommand.CommandTimeout = 30;
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = drRow["fldProductCode"];
                scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar).Value = drRow["fldGradeCode"];
                scCommand.Parameters.Add("@fldTransactionFresh", SqlDbType.Bit).Value = drRow["fldTransactionFresh"];
                scCommand.Parameters.Add("@fldPackageCode", SqlDbType.NVarChar).Value = drRow["fldPackageCode"];
                scCommand.Parameters.Add("@fldTransactionDateTime", SqlDbType.DateTime).Value = drRow["fldTransactionDateTime"];
                scCommand.Parameters.Add("@fldTransactionExpiryOffset", SqlDbType.Int).Value = drRow["fldTransactionExpiryOffset"];
                scCommand.Parameters.Add("@fldTransactionExpiryDate", SqlDbType.DateTime).Value = drRow["fldTransactionExpiryDate"];
                scCommand.Parameters.Add("@fldTransactionPieces", SqlDbType.Int).Value = drRow["fldTransactionPieces"];
                // Net weight, tare weight and price are bound as Money, which keeps four decimal
                // places.
                scCommand.Parameters.Add("@fldTransactionNetWeight", SqlDbType.Money).Value = drRow["fldTransactionNetWeight"];
                scCommand.Parameters.Add("@fldTransactionExport", SqlDbType.Bit).Value = drRow["fldTransactionExport"];
                // Operator code is a SmallInt, so the value must fit in -32768 to 32767.
                scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value = drRow["fldOperatorCode"];
                scCommand.Parameters.Add("@fldTransactionCarton", SqlDbType.Bit).Value = drRow["fldTransactionCarton"];
                scCommand.Parameters.Add("@fldProductEAN", SqlDbType.BigInt).Value = drRow["fldProductEAN"];
                scCommand.Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt).Value = drRow["fldTransactionStateID"];
                scCommand.Parameters.Add("@fldTransactionSold", SqlDbType.Bit).Value = drRow["fldTransactionSold"];
                scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = drRow["fldTransactionPC"];
                scCommand.Parameters.Add("@fldBatchID", SqlDbType.BigInt).Value = drRow["fldBatchID"];
                scCommand.Parameters.Add("@fldTrasnactionMark", SqlDbType.Bit).Value = drRow["fldTrasnactionMark"];
                scCommand.Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar).Value = drRow["fldTrasnactionNote"];
                scCommand.Parameters.Add("@fldTransactionSupplier", SqlDbType.NVarChar).Value = drRow["fldTransactionSupplier"];
                scCommand.Parameters.Add("@fldTransactionTareWeight", SqlDbType.Money).Value = drRow["fldTransactionTareWeight"];
                scCommand.Parameters.Add("@fldTransactionPrice", SqlDbType.Money).Value = drRow["fldTransactionPrice"];
                scCommand.Parameters.Add("@fldTransactionCustomer", SqlDbType.NVarChar).Value = drRow["fldTransactionCustomer"];
                scCommand.Parameters.Add("@fldExternalSerial", SqlDbType.NVarChar).Value = drRow["fldExternalSerial"];
                // The insert has to complete before the identity is read, and the await ensures
                // that order.
                await scCommand.ExecuteNonQueryAsync();
            }
            long result;
            // @@Identity reports the last identity value created on this session. That is why this
            // second command reuses the same connection right after the insert.
            using (SqlCommand scCommand = new SqlCommand("SELECT @@Identity", scConnection, null))
            {
                scCommand.CommandTimeout = 30;
                // The scalar is turned into text and then into a long by Converters.ConvertToLong.
                // It is written back so the caller's row now carries its database key.
                result = Converters.ConvertToLong((await scCommand.ExecuteScalarAsync()).ToString());
                drRow["fldTransactionID"] = result;
            }
            return result;
        }

        /// <summary>
        /// Creates one stock row for a scanned barcode, opening and closing its own connection from
        /// strConnection. Returns 1 when the product code and barcode matched a product and 0 when
        /// nothing matched. An unknown barcode raises no error, so callers have to check the count.
        /// </summary>
        public static int InsertTransaction(string strConnection, ProductBarcodeEntity barcode, long batchID, DateTime dteProductionDate)
        {
            int result = 0;

            try
            {
                // The using statement disposes the connection even if the insert throws. The
                // explicit Close below runs only on success.
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The fresh flag is the product's frozen bit flipped with ^1, so frozen 1
                    // gives fresh 0. The same flipped value, together with code and package, picks
                    // the PRODUCTEXPIRY row. Without a matching expiry row the offset is 7, and
                    // the expiry is @TransactionDate plus 7 days. A NULL package never matches, so
                    // it also gets 7 and stores ''. An offset of 10 gives plus 10 days. Pieces of
                    // 0 or NULL become 1.
                    using (SqlCommand scCommand = new SqlCommand(
                        @"INSERT INTO [TRANSACTION] 
                        ([fldProductCode], 
                        [fldGradeCode], 
                        [fldTransactionFresh], 
                        [fldPackageCode], 
                        [fldTransactionDateTime], 
                        [fldTransactionExpiryOffset], 
                        [fldTransactionExpiryDate], 
                        [fldTransactionPieces], 
                        [fldTransactionExport], 
                        [fldTransactionCarton], 
                        [fldProductEAN], 
                        [fldExternalSerial], 
                        [fldOperatorCode], 
                        [fldTransactionNetWeight], 
                        [fldTransactionPC], 
                        [fldBatchID], 
                        [fldTransactionSold], 
                        [fldTransactionStateID], 
                        [fldTransactionCustomer], 
                        [fldTransactionTareWeight], 
                        [fldTrasnactionNote], 
                        [fldTransactionSupplier], 
                        [fldTransactionPrice])  
                        SELECT TOP (1) PRODUCT.fldProductCode, 
                        PRODUCT.fldProductGrade, 
                        PRODUCT.fldProductFrozen ^1 as fldProductFrozen, 
                        ISNULL(PRODUCT.fldProductPackage, ''), 
                        @TransactionDate, 
                        ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), 
                        DATEADD(day,ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7),@TransactionDate), 
                        IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces],
                        PRODUCT.fldProductExport, 
                        1, 
                        PRODUCT.fldProductEANBarcode, 
                        @ExernalSerial,
						@OperatorCode, 
						@ProductWeight, 
                        @TransactionPC,
						@BatchID,
						0,
                        (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'),
						'',
						0.0000,
						'',
						'',
						PRODUCT.fldProductPrice
                        FROM PRODUCT 
                            LEFT JOIN PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode 
                            AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh 
                            LEFT JOIN ProductBarcodes ON PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
                        GROUP BY PRODUCT.fldProductCode, 
                            PRODUCT.fldProductPackage, 
                            PRODUCT.fldProductFrozen, 
                            PRODUCT.fldProductGrade, 
                            PRODUCTEXPIRY.fldProductBestBeforeOffset, 
                            PRODUCT.fldProductPieces,
                            PRODUCT.fldProductExport,
                            PRODUCT.fldProductPiecesDependent,
                            PRODUCT.fldProductEANBarcode,
                            PRODUCT.fldProductPrice,
                            ProductBarcodes.fldProductAltBarcodes
                        HAVING (PRODUCT.fldProductCode = @ProductCode 
                        AND (PRODUCT.fldProductEANBarcode = @EANBarcode OR ProductBarcodes.fldProductAltBarcodes = @EANBarcode))", scConnection, null))
                    {
                        // New rows are carton 1, unsold, and in a state whose description contains
                        // "stock". Customer, note and supplier are empty, tare is 0, and price is
                        // copied from PRODUCT.
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = barcode.ProductCode;
                        // The whole scanned barcode is stored as the external serial.
                        scCommand.Parameters.Add("@ExernalSerial", SqlDbType.NVarChar).Value = barcode.FullBarcode;
                        scCommand.Parameters.Add("@SerialNo", SqlDbType.NVarChar).Value = barcode.ProductSerialNo;
                        // The HAVING keeps only groups for @ProductCode whose main EAN or one of
                        // its ProductBarcodes alternates equals this value. A code and barcode
                        // that do not belong together therefore insert nothing. Grouping by
                        // alternate barcode and expiry offset can leave several matching groups.
                        // TOP (1) with no ORDER BY inserts one of them, and which one is not
                        // defined.
                        scCommand.Parameters.Add("@EANBarcode", SqlDbType.BigInt).Value = Converters.ConvertToLong(barcode.ProductEANBarcode);
                        scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = barcode.ProductWeight;
                        // Operator and device name come from the shared AppSettings instance, so
                        // AppSettings.Instance.Operator must be set before this runs.
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                        scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                        scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = batchID;
                        // The production date becomes both the transaction date and the base of
                        // the computed expiry date.
                        scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                        // TOP (1) limits this to one inserted row, so the result is 0 or 1.
                        result = scCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (SqlException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Reached only when nothing threw, and holds ExecuteNonQuery's count.
            return result;
        }

        /// <summary>
        /// Same insert and 0-or-1 result as the string-connection overload, but it uses a
        /// connection the caller has already opened. It passes no transaction and leaves the
        /// connection open afterwards.
        /// </summary>
        public static int InsertTransaction(SqlConnection scConnection, ProductBarcodeEntity barcode, long batchID, DateTime dteProductionDate)
        {
            int result = 0;

            try
            {
                // The SQL text is identical to the first barcode insert. A change to the column
                // mapping has to be repeated in each InsertTransaction overload and in
                // InsertTransactionAsync.
                using (SqlCommand scCommand = new SqlCommand(
                    @"INSERT INTO [TRANSACTION] 
                    ([fldProductCode], 
                    [fldGradeCode], 
                    [fldTransactionFresh], 
                    [fldPackageCode], 
                    [fldTransactionDateTime], 
                    [fldTransactionExpiryOffset], 
                    [fldTransactionExpiryDate], 
                    [fldTransactionPieces], 
                    [fldTransactionExport], 
                    [fldTransactionCarton], 
                    [fldProductEAN], 
                    [fldExternalSerial], 
                    [fldOperatorCode], 
                    [fldTransactionNetWeight], 
                    [fldTransactionPC], 
                    [fldBatchID], 
                    [fldTransactionSold], 
                    [fldTransactionStateID], 
                    [fldTransactionCustomer], 
                    [fldTransactionTareWeight], 
                    [fldTrasnactionNote], 
                    [fldTransactionSupplier], 
                    [fldTransactionPrice])  
                    SELECT TOP (1) PRODUCT.fldProductCode, 
                    PRODUCT.fldProductGrade, 
                    PRODUCT.fldProductFrozen ^1 as fldProductFrozen, 
                    ISNULL(PRODUCT.fldProductPackage, ''), 
                    @TransactionDate, 
                    ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), 
                    DATEADD(day,ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7),@TransactionDate), 
                    IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces],
                    PRODUCT.fldProductExport, 
                    1, 
                    PRODUCT.fldProductEANBarcode, 
                    @ExernalSerial,
					@OperatorCode, 
					@ProductWeight, 
                    @TransactionPC,
					@BatchID,
					0,
                    (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'),
					'',
					0.0000,
					'',
					'',
					PRODUCT.fldProductPrice
                    FROM PRODUCT 
                        LEFT JOIN PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode 
                        AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh 
                        LEFT JOIN ProductBarcodes ON PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
                    GROUP BY PRODUCT.fldProductCode, 
                        PRODUCT.fldProductPackage, 
                        PRODUCT.fldProductFrozen, 
                        PRODUCT.fldProductGrade, 
                        PRODUCTEXPIRY.fldProductBestBeforeOffset, 
                        PRODUCT.fldProductPieces,
                        PRODUCT.fldProductExport,
                        PRODUCT.fldProductPiecesDependent,
                        PRODUCT.fldProductEANBarcode,
                        PRODUCT.fldProductPrice,
                        ProductBarcodes.fldProductAltBarcodes
                    HAVING (PRODUCT.fldProductCode = @ProductCode 
                    AND (PRODUCT.fldProductEANBarcode = @EANBarcode OR ProductBarcodes.fldProductAltBarcodes = @EANBarcode))", scConnection, null))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = barcode.ProductCode;
                    scCommand.Parameters.Add("@ExernalSerial", SqlDbType.NVarChar).Value = barcode.FullBarcode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.NVarChar).Value = barcode.ProductSerialNo;
                    scCommand.Parameters.Add("@EANBarcode", SqlDbType.BigInt).Value = Converters.ConvertToLong(barcode.ProductEANBarcode);
                    scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = barcode.ProductWeight;
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = batchID;
                    scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                    // Returns 1 when a product matched the code and barcode, 0 otherwise.
                    result = scCommand.ExecuteNonQuery();
                }
            }
            catch (SqlException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return result;
        }

        /// <summary>
        /// Awaitable form of the SqlConnection overload, with the same SQL, parameters and 0-or-1
        /// result. It needs the caller's open connection and runs with no transaction.
        /// </summary>
        public static async Task<int> InsertTransactionAsync(SqlConnection scConnection, ProductBarcodeEntity barcode, long batchID, DateTime dteProductionDate)
        {
            int result = 0;
          
            try
            {
                // The SQL text is held in a local but is the same as the other computed-expiry
                // inserts, including the 7-day fallback.
                string stmInsertQuery = @"INSERT INTO [TRANSACTION] 
                    ([fldProductCode], 
                    [fldGradeCode], 
                    [fldTransactionFresh], 
                    [fldPackageCode], 
                    [fldTransactionDateTime], 
                    [fldTransactionExpiryOffset], 
                    [fldTransactionExpiryDate], 
                    [fldTransactionPieces], 
                    [fldTransactionExport], 
                    [fldTransactionCarton], 
                    [fldProductEAN], 
                    [fldExternalSerial], 
                    [fldOperatorCode], 
                    [fldTransactionNetWeight], 
                    [fldTransactionPC], 
                    [fldBatchID], 
                    [fldTransactionSold], 
                    [fldTransactionStateID], 
                    [fldTransactionCustomer], 
                    [fldTransactionTareWeight], 
                    [fldTrasnactionNote], 
                    [fldTransactionSupplier], 
                    [fldTransactionPrice])  
                    SELECT TOP (1) PRODUCT.fldProductCode, 
                    PRODUCT.fldProductGrade, 
                    PRODUCT.fldProductFrozen ^1 as fldProductFrozen, 
                    ISNULL(PRODUCT.fldProductPackage, ''), 
                    @TransactionDate, 
                    ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), 
                    DATEADD(day,ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7),@TransactionDate), 
                    IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces],
                    PRODUCT.fldProductExport, 
                    1, 
                    PRODUCT.fldProductEANBarcode, 
                    @ExernalSerial,
					@OperatorCode, 
					@ProductWeight, 
                    @TransactionPC,
					@BatchID,
					0,
                    (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'),
					'',
					0.0000,
					'',
					'',
					PRODUCT.fldProductPrice
                    FROM PRODUCT 
                        LEFT JOIN PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode 
                        AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh 
                        LEFT JOIN ProductBarcodes ON PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
                    GROUP BY PRODUCT.fldProductCode, 
                        PRODUCT.fldProductPackage, 
                        PRODUCT.fldProductFrozen, 
                        PRODUCT.fldProductGrade, 
                        PRODUCTEXPIRY.fldProductBestBeforeOffset, 
                        PRODUCT.fldProductPieces,
                        PRODUCT.fldProductExport,
                        PRODUCT.fldProductPiecesDependent,
                        PRODUCT.fldProductEANBarcode,
                        PRODUCT.fldProductPrice,
                        ProductBarcodes.fldProductAltBarcodes
                    HAVING (PRODUCT.fldProductCode = @ProductCode 
                    AND (PRODUCT.fldProductEANBarcode = @EANBarcode OR ProductBarcodes.fldProductAltBarcodes = @EANBarcode))";

                using (SqlCommand scCommand = new SqlCommand(stmInsertQuery, scConnection, null))
                {
                     scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = barcode.ProductCode;
                    scCommand.Parameters.Add("@ExernalSerial", SqlDbType.NVarChar).Value = barcode.FullBarcode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.NVarChar).Value = barcode.ProductSerialNo;
                    scCommand.Parameters.Add("@EANBarcode", SqlDbType.BigInt).Value = Converters.ConvertToLong(barcode.ProductEANBarcode);
                    scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = barcode.ProductWeight;
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = batchID;
                    scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                    // Awaiting the insert keeps the calling thread free while the server works.
                    // The row count is returned after the await completes.
                    result = await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch (SqlException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return result;
        }

        /// <summary>
        /// Works like the string-connection overload, but the caller supplies the expiry date,
        /// which is stored as given instead of computed. The offset column is still filled from
        /// PRODUCTEXPIRY or 7, so it need not match the gap between the two dates. For example,
        /// production plus 30 days can be stored with an offset of 7.
        /// </summary>
        public static int InsertTransaction(string strConnection, ProductBarcodeEntity barcode, long batchID, DateTime dteProductionDate, DateTime dtExpiryDate)
        {
            int result = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Identical to the first barcode insert except that @ExpiryDate replaces the
                    // DATEADD expression.
                    using (SqlCommand scCommand = new SqlCommand(
                        @"INSERT INTO [TRANSACTION] 
                        ([fldProductCode], 
                        [fldGradeCode], 
                        [fldTransactionFresh], 
                        [fldPackageCode], 
                        [fldTransactionDateTime], 
                        [fldTransactionExpiryOffset], 
                        [fldTransactionExpiryDate], 
                        [fldTransactionPieces], 
                        [fldTransactionExport], 
                        [fldTransactionCarton], 
                        [fldProductEAN], 
                        [fldExternalSerial], 
                        [fldOperatorCode], 
                        [fldTransactionNetWeight], 
                        [fldTransactionPC], 
                        [fldBatchID], 
                        [fldTransactionSold], 
                        [fldTransactionStateID], 
                        [fldTransactionCustomer], 
                        [fldTransactionTareWeight], 
                        [fldTrasnactionNote], 
                        [fldTransactionSupplier], 
                        [fldTransactionPrice])  
                        SELECT TOP (1) PRODUCT.fldProductCode, 
                        PRODUCT.fldProductGrade, 
                        PRODUCT.fldProductFrozen ^1 as fldProductFrozen, 
                        ISNULL(PRODUCT.fldProductPackage, ''), 
                        @TransactionDate, 
                        ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), 
                        @ExpiryDate, 
                        IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces],
                        PRODUCT.fldProductExport, 
                        1, 
                        PRODUCT.fldProductEANBarcode, 
                        @ExernalSerial,
						@OperatorCode, 
						@ProductWeight, 
                        @TransactionPC,
						@BatchID,
						0,
                        (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'),
						'',
						0.0000,
						'',
						'',
						PRODUCT.fldProductPrice
                        FROM PRODUCT 
                            LEFT JOIN PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode 
                            AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh 
                            LEFT JOIN ProductBarcodes ON PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
                        GROUP BY PRODUCT.fldProductCode, 
                            PRODUCT.fldProductPackage, 
                            PRODUCT.fldProductFrozen, 
                            PRODUCT.fldProductGrade, 
                            PRODUCTEXPIRY.fldProductBestBeforeOffset, 
                            PRODUCT.fldProductPieces,
                            PRODUCT.fldProductExport,
                            PRODUCT.fldProductPiecesDependent,
                            PRODUCT.fldProductEANBarcode,
                            PRODUCT.fldProductPrice,
                            ProductBarcodes.fldProductAltBarcodes
                        HAVING (PRODUCT.fldProductCode = @ProductCode 
                        AND (PRODUCT.fldProductEANBarcode = @EANBarcode OR ProductBarcodes.fldProductAltBarcodes = @EANBarcode))", scConnection, null))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = barcode.ProductCode;
                        scCommand.Parameters.Add("@ExernalSerial", SqlDbType.NVarChar).Value = barcode.FullBarcode;
                        scCommand.Parameters.Add("@SerialNo", SqlDbType.NVarChar).Value = barcode.ProductSerialNo;
                        scCommand.Parameters.Add("@EANBarcode", SqlDbType.BigInt).Value = Converters.ConvertToLong(barcode.ProductEANBarcode);
                        scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = barcode.ProductWeight;
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                        scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                        scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = batchID;
                        scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                        // Only this overload binds @ExpiryDate, and the value goes straight into
                        // fldTransactionExpiryDate.
                        scCommand.Parameters.Add("@ExpiryDate", SqlDbType.DateTime).Value = dtExpiryDate;
                        result = scCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (SqlException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Holds 1 when a product matched and 0 when none did.
            return result;
        }
    }
}
