/*
 * Records a stock row in the [TRANSACTION] table for a product using one INSERT ... SELECT that
 * copies grade, package, freshness, piece count, export flag, EAN and price from PRODUCT, and
 * fills the other columns from the arguments and from AppSettings (operator code and device name).
 * InsertTransaction and InsertTransactionAsync take a scanned ProductBarcodeEntity, require its
 * EAN to match the product's main or alternative barcode, and return the count from the command.
 * InsertNewTransaction and InsertNewExternalTransaction take only a product code, compute the
 * expiry date in SQL and return the new identity as a string. The three-argument InsertTransaction
 * overloads work out a production date from the barcode and then call the longer overloads.
 * Overloads given a connection string open and dispose their own connection, while those given a
 * SqlConnection expect it to be open already and leave it open.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLTransaction
    {
        /// <summary>
        /// Inserts one transaction for a scanned barcode on the caller's open connection and writes
        /// the given production and expiry dates as they are, while the expiry offset column still
        /// comes from PRODUCTEXPIRY or defaults to 7. A row is written only when a PRODUCT row has
        /// the barcode's product code and either its main EAN or one of its ProductBarcodes
        /// alternatives equals the barcode's EAN. A mismatched scan therefore inserts nothing
        /// instead of raising an error.
        /// </summary>
        public static int InsertTransaction(SqlConnection scConnection, ProductBarcodeEntity barcode, long batchID, DateTime dteProductionDate, DateTime dtExpiryDate)
        {
            int result = 0;
            try
            {
                // Selected values line up with the column list by position, so adding or moving a
                // column means editing both lists. fldProductFrozen ^1 flips a 0/1 flag: a frozen
                // product (1) is stored as fresh 0, and the same flipped value picks the matching
                // PRODUCTEXPIRY row. With no expiry row the offset is 7 days. A piece count of
                // zero or less becomes 1, carton is 1 and sold is 0. The state is the first
                // TRANSACTIONSTATE whose description contains 'stock', or NULL when none does.
                const string SQL_QUERY = @"INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldExternalSerial], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionCustomer], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionPrice])
                                        SELECT TOP (1) PRODUCT.fldProductCode, PRODUCT.fldProductGrade, PRODUCT.fldProductFrozen ^1 as fldProductFrozen, ISNULL(PRODUCT.fldProductPackage, ''), @TransactionDate, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), @ExpiryDate, IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces], PRODUCT.fldProductExport, 1, PRODUCT.fldProductEANBarcode, 
                                        @ExernalSerial, @OperatorCode, @ProductWeight, @TransactionPC, @BatchID, 0, (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'), '', 0.0000, '', '', PRODUCT.fldProductPrice
                                        FROM PRODUCT LEFT JOIN
                                        PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh
                                        LEFT Join ProductBarcodes on PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
                                        GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductPackage, PRODUCT.fldProductFrozen, PRODUCT.fldProductGrade, PRODUCTEXPIRY.fldProductBestBeforeOffset, PRODUCT.fldProductPieces, PRODUCT.fldProductExport,
                                        PRODUCT.fldProductPiecesDependent, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductPrice, ProductBarcodes.fldProductAltBarcodes
                                        HAVING PRODUCT.fldProductCode = @ProductCode
										and (
                                        PRODUCT.fldProductEANBarcode = @EANBarcode
                                        or ProductBarcodes.fldProductAltBarcodes = @EANBarcode
                                        ) ";
                // The LEFT JOIN to ProductBarcodes gives one row per alternative barcode. GROUP BY
                // merges rows that agree on every grouped column, and HAVING keeps those for the
                // product whose main or alternative EAN matches. TOP (1) then keeps a single row,
                // so a product with several surviving rows, such as two PRODUCTEXPIRY offsets for
                // the same package and freshness, still gets one insert, and no ORDER BY decides
                // which row that is.
                using (SqlCommand scCommand = new SqlCommand(SQL_QUERY, scConnection))
                {
                    // Parameter names must match the placeholders in SQL_QUERY exactly; the full
                    // scanned barcode text is what lands in fldExternalSerial.
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = barcode.ProductCode;
                    scCommand.Parameters.Add("@ExernalSerial", SqlDbType.NVarChar).Value = barcode.FullBarcode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.NVarChar).Value = barcode.ProductSerialNo;
                    // Bound as BigInt because the EAN is compared as a 64-bit integer with both
                    // PRODUCT.fldProductEANBarcode and ProductBarcodes.fldProductAltBarcodes, and
                    // the conversion runs on the client before the command is sent.
                    scCommand.Parameters.Add("@EANBarcode", SqlDbType.BigInt).Value = barcode.ProductEANBarcode.ConvertToLong();
                    scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = barcode.ProductWeight;
                    // Operator and device name are read from the shared AppSettings singleton, so
                    // an operator must be set before any insert; a null Operator throws here
                    // before the database is reached.
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = batchID;
                    scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                    scCommand.Parameters.Add("@ExpiryDate", SqlDbType.DateTime).Value = dtExpiryDate;

                    result = scCommand.ExecuteNonQuery();
                }
            }
            catch (SqlException)
            {
                // Both handlers rethrow with the original stack trace, so SQL and other errors
                // reach the caller exactly as raised.
                throw;
            }
            catch (Exception)
            {
                throw;
            }
            return result;
        }

        /// <summary>
        /// Asynchronous twin of the barcode insert above, with the same SQL, parameters and EAN
        /// matching rule. The command is awaited instead of blocking, on a connection the caller
        /// has already opened.
        /// </summary>
        public static async Task<int> InsertTransactionAsync(SqlConnection scConnection, ProductBarcodeEntity barcode, long batchID, DateTime dteProductionDate, DateTime dtExpiryDate)
        {
            int result = 0;
            try
            {
                // Identical to the synchronous query. Any change to one copy needs the same change
                // in the other, or the two paths will write different rows for the same scan.
                const string SQL_QUERY = @"INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldExternalSerial], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionCustomer], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionPrice])
                                        SELECT TOP (1) PRODUCT.fldProductCode, PRODUCT.fldProductGrade, PRODUCT.fldProductFrozen ^1 as fldProductFrozen, ISNULL(PRODUCT.fldProductPackage, ''), @TransactionDate, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), @ExpiryDate, IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces], PRODUCT.fldProductExport, 1, PRODUCT.fldProductEANBarcode, 
                                        @ExernalSerial, @OperatorCode, @ProductWeight, @TransactionPC, @BatchID, 0, (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'), '', 0.0000, '', '', PRODUCT.fldProductPrice
                                        FROM PRODUCT LEFT JOIN
                                        PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh
                                        LEFT Join ProductBarcodes on PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
                                        GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductPackage, PRODUCT.fldProductFrozen, PRODUCT.fldProductGrade, PRODUCTEXPIRY.fldProductBestBeforeOffset, PRODUCT.fldProductPieces, PRODUCT.fldProductExport,
                                        PRODUCT.fldProductPiecesDependent, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductPrice, ProductBarcodes.fldProductAltBarcodes
                                        HAVING PRODUCT.fldProductCode = @ProductCode
										and (
                                        PRODUCT.fldProductEANBarcode = @EANBarcode
                                        or ProductBarcodes.fldProductAltBarcodes = @EANBarcode
                                        ) ";
                using (SqlCommand scCommand = new SqlCommand(SQL_QUERY, scConnection))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = barcode.ProductCode;
                    scCommand.Parameters.Add("@ExernalSerial", SqlDbType.NVarChar).Value = barcode.FullBarcode;
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.NVarChar).Value = barcode.ProductSerialNo;
                    scCommand.Parameters.Add("@EANBarcode", SqlDbType.BigInt).Value = barcode.ProductEANBarcode.ConvertToLong();
                    scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = barcode.ProductWeight;
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = batchID;
                    scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                    scCommand.Parameters.Add("@ExpiryDate", SqlDbType.DateTime).Value = dtExpiryDate;

                    // Because the call is awaited inside the using block, the command is disposed
                    // only after the database call has completed.
                    result = await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch (SqlException)
            {
                throw;
            }
            catch (Exception)
            {
                throw;
            }
            return result;
        }

        /// <summary>
        /// Creates a stock transaction from a product code alone, with no barcode check, on a
        /// connection it opens and disposes itself, and returns the new row's identity as text.
        /// Unlike the barcode inserts, it computes the expiry date in SQL from the production date
        /// plus the product's best-before offset. It stores the supplier and leaves customer,
        /// external serial and note empty, with tare at 0.
        /// </summary>
        public static string InsertNewTransaction(string strConnection, string strProductCode, decimal decProductWeight, long lngBatchID, string strSupplier, DateTime dteProductionDate)
        {
            string strNewOrderNo = "";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // DATEADD keeps the time of day, so a production time of 10:15 with an offset
                    // of 5 gives an expiry five days later at 10:15. With no PRODUCTEXPIRY row,
                    // the 7-day default applies to both the offset and the expiry date. HAVING
                    // filters only on product code here. The trailing SELECT SCOPE_IDENTITY()
                    // returns the identity created in this batch, or NULL when no product matched
                    // and nothing was inserted.
                    const string SQL_QUERY = @"INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionSupplier], [fldTransactionCustomer], [fldExternalSerial], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionPrice])
											SELECT TOP (1) PRODUCT.fldProductCode, PRODUCT.fldProductGrade, PRODUCT.fldProductFrozen ^1 as fldProductFrozen, ISNULL(PRODUCT.fldProductPackage, ''), @TransactionDate, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), DATEADD(day, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), @TransactionDate), IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces], PRODUCT.fldProductExport, 1, PRODUCT.fldProductEANBarcode, 
											@OperatorCode, @ProductWeight, @TransactionPC, @BatchID, 0, (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'), @Supplier, '', '', 0.0000, '', PRODUCT.fldProductPrice
											FROM PRODUCT LEFT JOIN
											PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh
											LEFT Join ProductBarcodes on PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
											GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductPackage, PRODUCT.fldProductFrozen, PRODUCT.fldProductGrade, PRODUCTEXPIRY.fldProductBestBeforeOffset, PRODUCT.fldProductPieces, PRODUCT.fldProductExport,
											PRODUCT.fldProductPiecesDependent, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductPrice, ProductBarcodes.fldProductAltBarcodes, PRODUCT.fldProductFixWeight
											HAVING PRODUCT.fldProductCode = @ProductCode;SELECT SCOPE_IDENTITY();";

                    using (SqlCommand scCommand = new SqlCommand(SQL_QUERY, scConnection))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                        scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                        scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = lngBatchID;
                        scCommand.Parameters.Add("@Supplier", SqlDbType.NVarChar).Value = strSupplier;
                        scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                        scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = decProductWeight;

                        // The scalar is the value of SELECT SCOPE_IDENTITY(), the identity of the
                        // inserted row, turned into a string for the caller.
                        strNewOrderNo = scCommand.ExecuteScalar().ToString();
                    }

                    // The using block's dispose also closes the connection, and it still runs when
                    // an exception skips this line.
                    scConnection.Close();
                }
            }
            catch (Exception)
            {
                throw;
            }

            return strNewOrderNo;
        }

        /// <summary>
        /// Same insert as the connection-string overload above, but on a connection the caller has
        /// opened; it neither opens nor closes it, so the caller controls its lifetime.
        /// </summary>
        public static string InsertNewTransaction(SqlConnection scConnection, string strProductCode, decimal decProductWeight, long lngBatchID, string strSupplier, DateTime dteProductionDate)
        {
            string strNewOrderNo = "";
            try
            {
                // Must stay identical to the query in the connection-string overload so both paths
                // fill the same columns the same way; the product code is the only filter.
                const string SQL_QUERY = @"INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionSupplier], [fldTransactionCustomer], [fldExternalSerial], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionPrice])
											SELECT TOP (1) PRODUCT.fldProductCode, PRODUCT.fldProductGrade, PRODUCT.fldProductFrozen ^1 as fldProductFrozen, ISNULL(PRODUCT.fldProductPackage, ''), @TransactionDate, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), DATEADD(day, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), @TransactionDate), IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces], PRODUCT.fldProductExport, 1, PRODUCT.fldProductEANBarcode, 
											@OperatorCode, @ProductWeight, @TransactionPC, @BatchID, 0, (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'), @Supplier, '', '', 0.0000, '', PRODUCT.fldProductPrice
											FROM PRODUCT LEFT JOIN
											PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh
											LEFT Join ProductBarcodes on PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
											GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductPackage, PRODUCT.fldProductFrozen, PRODUCT.fldProductGrade, PRODUCTEXPIRY.fldProductBestBeforeOffset, PRODUCT.fldProductPieces, PRODUCT.fldProductExport,
											PRODUCT.fldProductPiecesDependent, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductPrice, ProductBarcodes.fldProductAltBarcodes, PRODUCT.fldProductFixWeight
											HAVING PRODUCT.fldProductCode = @ProductCode;SELECT SCOPE_IDENTITY();";
                using (SqlCommand scCommand = new SqlCommand(SQL_QUERY, scConnection))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                    scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = lngBatchID;
                    scCommand.Parameters.Add("@Supplier", SqlDbType.NVarChar).Value = strSupplier;
                    scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                    scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = decProductWeight;

                    // Returns the new row's identity as text and leaves the caller's connection
                    // open.
                    strNewOrderNo = scCommand.ExecuteScalar().ToString();
                }
            }
            catch (Exception)
            {
                throw;
            }

            return strNewOrderNo;
        }

        /// <summary>
        /// Variant of the connection-string insert that stores a tare weight and a note from its
        /// arguments, in place of the fixed 0.0000 and empty string used by the other product-code
        /// inserts.
        /// </summary>
        public static string InsertNewTransaction(string strConnection, string strProductCode, decimal decProductWeight, long lngBatchID, string strSupplier, DateTime dteProductionDate, decimal decTareWeight, string strNote)
        {
            string strNewOrderNo = "";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Differs from the other product-code queries only in the values for
                    // fldTransactionTareWeight and fldTrasnactionNote, which sit third and second
                    // from the end of both lists.
                    const string SQL_QUERY = @"INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionSupplier], [fldTransactionCustomer], [fldExternalSerial], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionPrice])
											SELECT TOP (1) PRODUCT.fldProductCode, PRODUCT.fldProductGrade, PRODUCT.fldProductFrozen ^1 as fldProductFrozen, ISNULL(PRODUCT.fldProductPackage, ''), @TransactionDate, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), DATEADD(day, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), @TransactionDate), IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces], PRODUCT.fldProductExport, 1, PRODUCT.fldProductEANBarcode, 
											@OperatorCode, @ProductWeight, @TransactionPC, @BatchID, 0, (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'), @Supplier, '', '', @TareWeight, @Note, PRODUCT.fldProductPrice
											FROM PRODUCT LEFT JOIN
											PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh
											LEFT Join ProductBarcodes on PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
											GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductPackage, PRODUCT.fldProductFrozen, PRODUCT.fldProductGrade, PRODUCTEXPIRY.fldProductBestBeforeOffset, PRODUCT.fldProductPieces, PRODUCT.fldProductExport,
											PRODUCT.fldProductPiecesDependent, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductPrice, ProductBarcodes.fldProductAltBarcodes, PRODUCT.fldProductFixWeight
											HAVING PRODUCT.fldProductCode = @ProductCode;SELECT SCOPE_IDENTITY();";

                    using (SqlCommand scCommand = new SqlCommand(SQL_QUERY, scConnection))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                        scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                        scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = lngBatchID;
                        scCommand.Parameters.Add("@Supplier", SqlDbType.NVarChar).Value = strSupplier;
                        scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                        scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = decProductWeight;
                        // The tare weight is stored as given next to the net weight in
                        // @ProductWeight; nothing here subtracts one from the other or checks them
                        // against each other.
                        scCommand.Parameters.Add("@TareWeight", SqlDbType.Decimal).Value = decTareWeight;
                        scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote;

                        strNewOrderNo = scCommand.ExecuteScalar().ToString();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception)
            {
                throw;
            }

            return strNewOrderNo;
        }

        /// <summary>
        /// Product-code insert that records a serial from an outside source in fldExternalSerial,
        /// with tare 0 and an empty note. Otherwise it behaves like the connection-string
        /// InsertNewTransaction and returns the new identity as text.
        /// </summary>
        public static string InsertNewExternalTransaction(string strConnection, string strProductCode, decimal decProductWeight, long lngBatchID, string strSupplier, DateTime dteProductionDate, string strExternalSerialNo)
        {
            string strNewOrderNo = "";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // @ExternalSerialNo takes the fldExternalSerial position, where the other
                    // product-code queries put an empty string. No check for an existing row with
                    // the same serial happens before the insert.
                    const string SQL_QUERY = @"INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionSupplier], [fldTransactionCustomer], [fldExternalSerial], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionPrice])
											SELECT TOP (1) PRODUCT.fldProductCode, PRODUCT.fldProductGrade, PRODUCT.fldProductFrozen ^1 as fldProductFrozen, ISNULL(PRODUCT.fldProductPackage, ''), @TransactionDate, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), DATEADD(day, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), @TransactionDate), IIF(PRODUCT.fldProductPieces > 0, PRODUCT.fldProductPieces, 1) AS [fldProductPieces], PRODUCT.fldProductExport, 1, PRODUCT.fldProductEANBarcode, 
											@OperatorCode, @ProductWeight, @TransactionPC, @BatchID, 0, (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'), @Supplier, '', @ExternalSerialNo, 0.0000, '', PRODUCT.fldProductPrice
											FROM PRODUCT LEFT JOIN
											PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh
											LEFT Join ProductBarcodes on PRODUCT.fldProductCode = ProductBarcodes.fldProductCode
											GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductPackage, PRODUCT.fldProductFrozen, PRODUCT.fldProductGrade, PRODUCTEXPIRY.fldProductBestBeforeOffset, PRODUCT.fldProductPieces, PRODUCT.fldProductExport,
											PRODUCT.fldProductPiecesDependent, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductPrice, ProductBarcodes.fldProductAltBarcodes, PRODUCT.fldProductFixWeight
											HAVING PRODUCT.fldProductCode = @ProductCode;SELECT SCOPE_IDENTITY();";

                    using (SqlCommand scCommand = new SqlCommand(SQL_QUERY, scConnection))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                        scCommand.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                        scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = lngBatchID;
                        scCommand.Parameters.Add("@Supplier", SqlDbType.NVarChar).Value = strSupplier;
                        scCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = dteProductionDate;
                        scCommand.Parameters.Add("@ProductWeight", SqlDbType.Decimal).Value = decProductWeight;
                        scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = strExternalSerialNo;

                        strNewOrderNo = scCommand.ExecuteScalar().ToString();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception)
            {
                throw;
            }

            return strNewOrderNo;
        }

        /// <summary>
        /// Works out a production date from the scanned barcode, then calls the connection-string
        /// overloads that take explicit dates. The date part comes from PackedDate when present,
        /// otherwise from ProductionDate, otherwise from today. When either barcode date is used,
        /// the time part is the current clock time cut to whole seconds.
        /// </summary>
        public static int InsertTransaction(string strConnection, ProductBarcodeEntity objBarcode, long lngDefaultBatch)
        {
            try
            {
                // Used when the barcode has neither date: the full current time, milliseconds
                // included.
                DateTime dteProductionDate = DateTime.Now;
                DateTime? dteUseBy = objBarcode.UseBy;

                // A separate clock read that supplies only the time of day; the barcode dates
                // contribute just year, month and day.
                DateTime dteTime = DateTime.Now;
                if (objBarcode.PackedDate != null)
                {
                    DateTime dtePackDate = objBarcode.PackedDate.Value;
                    // Example: a packed date of day D read at 14:05:09.750 becomes D at 14:05:09,
                    // and any time stored in PackedDate is dropped.
                    dteProductionDate = new DateTime(dtePackDate.Year, dtePackDate.Month, dtePackDate.Day, dteTime.Hour, dteTime.Minute, dteTime.Second);
                }
                else if (objBarcode.ProductionDate != null)
                {
                    // ProductionDate is read only when PackedDate is null, so a barcode carrying
                    // both dates uses the packed one.
                    DateTime dteProdDate = objBarcode.ProductionDate.Value;
                    dteProductionDate = new DateTime(dteProdDate.Year, dteProdDate.Month, dteProdDate.Day, dteTime.Hour, dteTime.Minute, dteTime.Second);
                }

                // A use-by date on the barcode is passed on as the expiry date; without one, the
                // overload that takes only a production date is called.
                if (dteUseBy != null)
                    return InsertTransaction(strConnection, objBarcode, lngDefaultBatch, dteProductionDate, dteUseBy.Value);
                else
                    return InsertTransaction(strConnection, objBarcode, lngDefaultBatch, dteProductionDate);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same date derivation as the connection-string overload, on the caller's open connection.
        /// With a use-by date it ends in the barcode insert at the top of this file, where the
        /// barcode's EAN must match the product before a row is written.
        /// </summary>
        public static int InsertTransaction(SqlConnection scConnection, ProductBarcodeEntity objBarcode, long lngDefaultBatch)
        {
            try
            {
                DateTime dteProductionDate = DateTime.Now;
                DateTime? dteUseBy = objBarcode.UseBy;

                DateTime dteTime = DateTime.Now;
                if (objBarcode.PackedDate != null)
                {
                    DateTime dtePackDate = objBarcode.PackedDate.Value;
                    dteProductionDate = new DateTime(dtePackDate.Year, dtePackDate.Month, dtePackDate.Day, dteTime.Hour, dteTime.Minute, dteTime.Second);
                }
                else if (objBarcode.ProductionDate != null)
                {
                    DateTime dteProdDate = objBarcode.ProductionDate.Value;
                    dteProductionDate = new DateTime(dteProdDate.Year, dteProdDate.Month, dteProdDate.Day, dteTime.Hour, dteTime.Minute, dteTime.Second);
                }

                // With UseBy set, the five-argument overload writes it unchanged into
                // fldTransactionExpiryDate, while the offset column is still read from
                // PRODUCTEXPIRY independently of it.
                if (dteUseBy != null)
                    return InsertTransaction(scConnection, objBarcode, lngDefaultBatch, dteProductionDate, dteUseBy.Value);
                else
                    return InsertTransaction(scConnection, objBarcode, lngDefaultBatch, dteProductionDate);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Asynchronous form of the date derivation above; both branches await an
        /// InsertTransactionAsync overload on the caller's open connection and return its count.
        /// </summary>
        public static async Task<int> InsertTransactionAsync(SqlConnection scConnection, ProductBarcodeEntity objBarcode, long lngDefaultBatch)
        {
            try
            {
                DateTime dteProductionDate = DateTime.Now;
                DateTime? dteUseBy = objBarcode.UseBy;

                DateTime dteTime = DateTime.Now;
                if (objBarcode.PackedDate != null)
                {
                    DateTime dtePackDate = objBarcode.PackedDate.Value;
                    dteProductionDate = new DateTime(dtePackDate.Year, dtePackDate.Month, dtePackDate.Day, dteTime.Hour, dteTime.Minute, dteTime.Second);
                }
                else if (objBarcode.ProductionDate != null)
                {
                    DateTime dteProdDate = objBarcode.ProductionDate.Value;
                    dteProductionDate = new DateTime(dteProdDate.Year, dteProdDate.Month, dteProdDate.Day, dteTime.Hour, dteTime.Minute, dteTime.Second);
                }

                // The use-by branch reaches the asynchronous barcode insert defined earlier, so
                // the same EAN match decides whether a row is written.
                if (dteUseBy != null)
                    return await InsertTransactionAsync(scConnection, objBarcode, lngDefaultBatch, dteProductionDate, dteUseBy.Value);
                else
                    return await InsertTransactionAsync(scConnection, objBarcode, lngDefaultBatch, dteProductionDate);
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
