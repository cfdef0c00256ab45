/*
 * Reads and updates products on SQL Server through static ADO.NET calls, returning DataTables,
 * model objects, plain values or changes to order lines passed in. Most queries come in several
 * overloads: some open and dispose their own connection from a connection string, and others run
 * on a connection the caller owns, sometimes inside the caller's SqlTransaction, with async twins
 * of many. Stock figures exist in two forms. One is stored in PRODUCT (fldProductLevel and
 * fldProductLevelWeight), which the GetCurrentLevel and UpdateProductLevel families read and
 * write. The other is computed on demand from unsold TRANSACTION rows, which the location-aware
 * and GetNew methods do. The class holds no state, so for the transaction overloads the caller
 * must open the connection and begin the transaction before calling, then commit or roll back
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Every member is static and each call builds its own command and reader, so two calls have
    /// nothing in common except a connection the caller chooses to pass to both.
    /// </summary>
    public class DBSQLProduct
    {
        /// <summary>
        /// Opens a connection from the given string, fills one table with every active product and
        /// its category description, and disposes the connection before returning. The LEFT JOIN
        /// keeps products that have no category, which get a null description, and without an ORDER
        /// BY the row order is whatever the server returns.
        /// </summary>
        public static DataTable GetProductTable(string strConnection)
        {
            DataTable dtbProduct = new DataTable("Product");
            // ISNULL makes fldProductTareWeight zero instead of null for every row of this result,
            // so readers of that column always get a number even when the product has no tare
            // recorded.
            var strSelect = "SELECT fldProductCode, fldProductEANBarcode, fldProductDescription, fldProductPrice, fldProductCustCode, fldProductGrade, fldProductPackage, fldProductWeightBase, "
                          + "fldPriceRetailPrice1, fldPriceRetailPrice2, fldPriceRetailPrice3, fldPriceRetailPrice4, fldPriceRetailPrice5, fldPriceRetailPrice6, fldPriceRetailPrice7, fldPriceRetailPrice8, "
                          + "fldPriceRetailPrice9, fldPriceRetailPrice10, fldProductFixWeight, fldProductPieces, fldProductWarningDays, ISNULL(fldProductTareWeight, 0) AS fldProductTareWeight, fldProductPiecesDependent, "
                          + "fldSpecieCode, fldProductCategoryDescription "
                          + "FROM PRODUCT LEFT JOIN ProductCategory ON ProductCategory.fldProductCategoryID = PRODUCT.fldProductCategoryID "
                          + "WHERE fldProductActive = 1";

            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                    {
                        using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                        {
                            da.Fill(dtbProduct);
                        }
                    }
                    cnn.Close();
                }

            }
            catch (Exception ex)
            {
                // Any failure to open, run the command or fill the table reaches the caller from
                // here; nothing is logged or replaced with a default result.
                throw ex;
            }

            return dtbProduct;
        }
        #region GetProductTable
        /// <summary>
        /// Same product list as the string overload, run on a connection the caller owns; this
        /// method does not dispose that connection. It also adds ProductTraceble and
        /// fldProductExport. Products without a ProductAdditional row keep their row with nulls in
        /// those columns, and a product with more than one ProductAdditional row would appear once
        /// for each of them.
        /// </summary>
        public static DataTable GetProductTable(SqlConnection cnn)
        {
            DataTable dtbProduct = new DataTable("Product");
            var strSelect = "SELECT fldProductCode, fldProductEANBarcode, fldProductDescription, fldProductPrice, fldProductCustCode, fldProductGrade, fldProductPackage, fldProductWeightBase, "
                          + "fldPriceRetailPrice1, fldPriceRetailPrice2, fldPriceRetailPrice3, fldPriceRetailPrice4, fldPriceRetailPrice5, fldPriceRetailPrice6, fldPriceRetailPrice7, fldPriceRetailPrice8, "
                          + "fldPriceRetailPrice9, fldPriceRetailPrice10, fldProductFixWeight, fldProductPieces, fldProductWarningDays, ISNULL(fldProductTareWeight, 0) AS fldProductTareWeight, fldProductPiecesDependent, "
                          + "fldSpecieCode, fldProductCategoryDescription,ProductTraceble, fldProductExport "
                          + "FROM PRODUCT LEFT JOIN ProductCategory "
                          + "ON ProductCategory.fldProductCategoryID = PRODUCT.fldProductCategoryID "
                          + "LEFT OUTER JOIN ProductAdditional ON ProductAdditional.ProductCode = PRODUCT.fldProductCode "
                          + "WHERE fldProductActive = 1";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                {
                    // The full active-product list can be large, so the command gets 60 seconds
                    // instead of the SqlCommand default of 30.
                    cmd.CommandTimeout = 60;
                    using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                    {
                        da.Fill(dtbProduct);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbProduct;
        }

        /// <summary>
        /// Widest product list in this class: on top of the synchronous connection overload it adds
        /// fldProductMinWeight, fldProductFrozen and ProductDefaultLocationID. There is no
        /// try/catch here, so SQL errors and timeouts surface when the caller awaits the task.
        /// </summary>
        public static async Task<DataTable> GetProductTableAsync(SqlConnection cnn)
        {
            DataTable dtbProduct = new DataTable("Product");
            var strSelect = "SELECT fldProductCode, fldProductEANBarcode, fldProductDescription, fldProductPrice, fldProductCustCode, fldProductGrade, fldProductPackage, fldProductWeightBase, "
                          + "fldPriceRetailPrice1, fldPriceRetailPrice2, fldPriceRetailPrice3, fldPriceRetailPrice4, fldPriceRetailPrice5, fldPriceRetailPrice6, fldPriceRetailPrice7, fldPriceRetailPrice8, "
                          + "fldPriceRetailPrice9, fldPriceRetailPrice10, fldProductFixWeight, fldProductMinWeight, fldProductPieces, fldProductWarningDays, ISNULL(fldProductTareWeight, 0) AS fldProductTareWeight, fldProductPiecesDependent, "
                          + "fldSpecieCode, fldProductCategoryDescription,ProductTraceble, fldProductExport, fldProductFrozen, ProductAdditional.ProductDefaultLocationID "
                          + "FROM PRODUCT LEFT JOIN ProductCategory "
                          + "ON ProductCategory.fldProductCategoryID = PRODUCT.fldProductCategoryID "
                          + "LEFT OUTER JOIN ProductAdditional ON ProductAdditional.ProductCode = PRODUCT.fldProductCode "
                          + "WHERE fldProductActive = 1";


            using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
            {
                cmd.CommandTimeout = 60;
                using (var daAdapter = new SqlDataTableReader(cmd))
                {
                    // The empty "Product" table created above is replaced by whatever
                    // GetDataTableAsync returns for this command.
                    dtbProduct = await daAdapter.GetDataTableAsync();
                }
            }

            return dtbProduct;
        }

        #endregion GetProductTable

        #region GetProductByProductCode
        /// <summary>
        /// Looks up one product by code on a new connection built from
        /// MyDeclaration.SQLConnectionString. Unlike the list queries it includes the stored
        /// fldProductLevel and fldProductLevelWeight. An unknown or inactive code gives a table
        /// with its columns but no rows, not null and not an exception.
        /// </summary>
        public static DataTable GetProductByProductCode(string strProductCode)
        {
            DataTable dtbProduct = new DataTable("PRODUCT");
            var strSelect = "SELECT fldProductCode, fldProductEANBarcode, fldProductDescription, fldProductPrice, fldProductCustCode, fldProductGrade, fldProductPackage, fldProductWeightBase, fldProductLevel, fldProductLevelWeight,"
                          + " fldPriceRetailPrice1, fldPriceRetailPrice2 , fldPriceRetailPrice3, fldPriceRetailPrice4, fldPriceRetailPrice5, fldPriceRetailPrice6, fldPriceRetailPrice7, fldPriceRetailPrice8, fldPriceRetailPrice9, fldPriceRetailPrice10, "
                          + "fldProductFixWeight, fldProductWarningDays"
                          + " FROM PRODUCT WHERE fldProductActive = 1 AND (fldProductCode=@fldProductCode)";

            try
            {
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                    {
                        // The code is bound as a parameter, so any value, including one holding
                        // quotes, is compared as data and never becomes part of the SQL text.
                        cmd.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                        using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                        {
                            da.Fill(dtbProduct);
                        }
                    }
                    cnn.Close();
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbProduct;
        }
        #endregion GetProductByProductCode

        #region GetProductByEAN
        /// <summary>
        /// Returns a Product holding only code, description and barcode, or null when no active
        /// product has that barcode. This method takes its connection string from
        /// AppSettings.Instance rather than MyDeclaration, and it has no try/catch, so connection
        /// and query errors reach the caller directly.
        /// </summary>
        public static Product GetProductByEAN(string strProductEAN)
        {
            Product product = null;
            var strSelect = "SELECT fldProductCode, fldProductEANBarcode, fldProductDescription"
                          + " FROM PRODUCT WHERE fldProductActive = 1 AND (fldProductEANBarcode=@fldProductEANBarcode)";

            using (SqlConnection cnn = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                cnn.Open();
                using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldProductEANBarcode", strProductEAN));
                    using (SqlDataReader drdResults = cmd.ExecuteReader())
                    {
                        // Only the first row is read; if several active products share the
                        // barcode, which one is returned depends on the order the server produces.
                        if (drdResults.Read())
                        {
                            // ToString on a DBNull column gives an empty string, so a product with
                            // no description or barcode still yields a Product with non-null
                            // strings.
                            product = new Product
                            {
                                ProductCode = drdResults["fldProductCode"].ToString(),
                                ProductDescription = drdResults["fldProductDescription"].ToString(),
                                ProductEANBarcode = drdResults["fldProductEANBarcode"].ToString()
                            };
                        }
                    }
                }
                cnn.Close();
            }
            return product;
        }

        #endregion GetProductByEAN

        #region GetProduct
        /// <summary>
        /// Returns at most one active product with every PRODUCT column, so the table's columns
        /// follow the current table definition, plus the category description. TOP(1) has no ORDER
        /// BY, so if several active rows share the code, which one comes back is the server's
        /// choice.
        /// </summary>
        public static DataTable GetProduct(string strProductCode)
        {
            DataTable dtbPrinter = new DataTable("PRODUCT");
            var strSelect = "SELECT TOP(1) PRODUCT.*, ProductCategory.fldProductCategoryDescription"
                          + " FROM PRODUCT"
                          + " LEFT JOIN ProductCategory ON ProductCategory.fldProductCategoryID = PRODUCT.fldProductCategoryID"
                          + " WHERE fldProductActive = 1 AND (fldProductCode=@fldProductCode)";

            try
            {
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                    {
                        cmd.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                        using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                        {
                            da.Fill(dtbPrinter);

                        }
                    }
                    cnn.Close();
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbPrinter;
        }

        /// <summary>
        /// Same single-product query as the overload above, run on the caller's connection, which
        /// is left open and undisposed for the caller to manage.
        /// </summary>
        public static DataTable GetProduct(SqlConnection cnn, string strProductCode)
        {
            DataTable dtbPrinter = new DataTable("PRODUCT");
            var strSelect = "SELECT TOP(1) PRODUCT.*, ProductCategory.fldProductCategoryDescription"
                          + " FROM PRODUCT"
                          + " LEFT JOIN ProductCategory ON ProductCategory.fldProductCategoryID = PRODUCT.fldProductCategoryID"
                          + " WHERE fldProductActive = 1 AND (fldProductCode=@fldProductCode)";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                    using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                    {
                        da.Fill(dtbPrinter);

                    }
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbPrinter;
        }

        /// <summary>
        /// Awaitable form of the connection overload; the result table comes from GetDataTableAsync
        /// and replaces the empty one created on the first line.
        /// </summary>
        public static async Task<DataTable> GetProductAsync(SqlConnection cnn, string strProductCode)
        {
            DataTable dtbPrinter = new DataTable("PRODUCT");
            var strSelect = "SELECT TOP(1) PRODUCT.*, ProductCategory.fldProductCategoryDescription"
                          + " FROM PRODUCT"
                          + " LEFT JOIN ProductCategory ON ProductCategory.fldProductCategoryID = PRODUCT.fldProductCategoryID"
                          + " WHERE fldProductActive = 1 AND (fldProductCode=@fldProductCode)";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                    using (var daAdapter = new SqlDataTableReader(cmd))
                    {
                        dtbPrinter = await daAdapter.GetDataTableAsync();

                    }
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbPrinter;
        }

        #endregion  GetProduct

        #region GetFullProductByProductCode
        /// <summary>
        /// Fetches one product joined to its active suppliers, its active package description and
        /// its ProductAdditional settings. Because the supplier join can match more than once, a
        /// product with three active suppliers yields three rows that differ only in
        /// fldSupplierName, while a product with none yields one row with a null supplier name.
        /// </summary>
        public static DataTable GetFullProductByProductCode(string strProductCode)
        {
            DataTable dtbProduct = new DataTable("PRODUCT");
            // The active flags sit in the ON clauses, not in the WHERE clause, so an inactive
            // supplier link or package only blanks the joined columns instead of removing the
            // product row.
            var strSelect = "SELECT PRODUCT.fldProductCode, fldProductEANBarcode, fldProductDescription, fldProductPrice, fldProductValue, fldProductCustCode, fldProductGrade, fldProductPackage, fldProductWeightBase, "
                          + " fldProductLevel, fldProductLevelWeight, fldPriceRetailPrice1, fldPriceRetailPrice2, fldPriceRetailPrice3, fldPriceRetailPrice4, fldPriceRetailPrice5, fldPriceRetailPrice6, fldPriceRetailPrice7,"
                          + " fldPriceRetailPrice8, fldPriceRetailPrice9, fldPriceRetailPrice10, fldProductFixWeight, fldProductWarningDays, Supplier.fldSupplierName,PRODUCT.fldProductShelfSize,PACKAGE.fldPackageDescription, PRODUCT.fldProductPieces, PRODUCT.fldProductPiecesDependent,"
                          + " pa.ProductTraceble, pa.ProductDefaultLocationID "
                          + " FROM PRODUCT LEFT JOIN ProductSuppliers"
                          + " ON ProductSuppliers.fldProductCode = PRODUCT.fldProductCode"
                          + " AND ProductSuppliers.ProductSuppliersIsActive = 1"
                          + " LEFT JOIN Supplier ON ProductSuppliers.fldSupplierCode = Supplier.fldSupplierCode"
                          + " LEFT JOIN PACKAGE ON PACKAGE.fldPackageCode = PRODUCT.fldProductPackage AND PACKAGE.fldPackageActive = 1"
                          + " LEFT JOIN ProductAdditional pa ON pa.ProductCode = PRODUCT.fldProductCode"
                          + " WHERE fldProductActive = 1 AND (PRODUCT.fldProductCode=@fldProductCode)";

            try
            {
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                    {
                        cmd.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                        using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                        {
                            da.Fill(dtbProduct);
                        }
                    }
                    cnn.Close();
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbProduct;
        }

        /// <summary>
        /// Caller-connection twin of the method above, but without the ProductAdditional join, so
        /// ProductTraceble and ProductDefaultLocationID are not in its result and code reading them
        /// must use the string-based overload.
        /// </summary>
        public static DataTable GetFullProductByProductCode(SqlConnection cnn, string strProductCode)
        {
            DataTable dtbProduct = new DataTable("PRODUCT");
            var strSelect = "SELECT PRODUCT.fldProductCode, fldProductEANBarcode, fldProductDescription, fldProductPrice, fldProductValue, fldProductCustCode, fldProductGrade, fldProductPackage, fldProductWeightBase, "
                          + " fldProductLevel, fldProductLevelWeight, fldPriceRetailPrice1, fldPriceRetailPrice2, fldPriceRetailPrice3, fldPriceRetailPrice4, fldPriceRetailPrice5, fldPriceRetailPrice6, fldPriceRetailPrice7,"
                          + " fldPriceRetailPrice8, fldPriceRetailPrice9, fldPriceRetailPrice10, fldProductFixWeight, fldProductWarningDays, Supplier.fldSupplierName,PRODUCT.fldProductShelfSize,PACKAGE.fldPackageDescription, PRODUCT.fldProductPieces, PRODUCT.fldProductPiecesDependent"
                          + " FROM PRODUCT LEFT JOIN ProductSuppliers"
                          + " ON ProductSuppliers.fldProductCode = PRODUCT.fldProductCode"
                          + " AND ProductSuppliers.ProductSuppliersIsActive = 1"
                          + " LEFT JOIN Supplier ON ProductSuppliers.fldSupplierCode = Supplier.fldSupplierCode"
                          + " LEFT JOIN PACKAGE ON PACKAGE.fldPackageCode = PRODUCT.fldProductPackage AND PACKAGE.fldPackageActive = 1"
                          + " WHERE fldProductActive = 1 AND (PRODUCT.fldProductCode=@fldProductCode)";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                    using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                    {
                        da.Fill(dtbProduct);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbProduct;
        }

        #endregion GetFullProductByProductCode

        #region GetCurrentLevel
        /// <summary>
        /// Computes, rather than reads, the unsold stock of one product at one pallet location,
        /// using only transactions that have a TransactionAdditional row for that location. The
        /// result is a piece total for pieces-dependent products and a transaction count for all
        /// others, clamped at zero.
        /// </summary>
        public static async Task<decimal> GetCurrentLevelAsync(SqlConnection scConnection, string strProductCode, long lngLocationID)
        {
            decimal decLevel = 0;
            // Worked example: three unsold transactions at the location carrying 4, 5 and 6 pieces
            // give 15 when fldProductPiecesDependent is 1 and 3 otherwise. Grouping by that flag
            // lets IIF read it next to the aggregates; with one product code the query yields one
            // row or none.
            string strSelect = @"SELECT IIF(p.[fldProductPiecesDependent] = 1, SUM(t.[fldTransactionPieces]), COUNT(t.[fldTransactionID])) AS [fldProductLevel]
FROM [TransactionAdditional] AS ta
INNER JOIN [TRANSACTION] AS t ON t.[fldTransactionID] = ta.[fldTransactionID] AND t.[fldProductCode] = @ProductCode
INNER JOIN [Product] p ON p.[fldProductCode] = t.[fldProductCode]
WHERE ta.[fldPalletLocationID] = @LocationID
	AND t.[fldTransactionSold] = 0
GROUP BY p.[fldProductPiecesDependent];";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection))
            {
                // Explicit NVarChar and BigInt types keep the parameters matched to the columns
                // instead of leaving the provider to infer them from the .NET values.
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@LocationID", SqlDbType.BigInt).Value = lngLocationID;
                using (SqlDataReader drdReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        // No unsold transaction at the location means no group and so no row,
                        // which leaves the result at 0.
                        if (drdReader.HasRows)
                        {
                            #region WhileRead
                            if (drdReader.Read())
                            {
                                decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevel"].ToString());
                                // A negative figure, such as a sum over negative piece counts, is
                                // reported as zero stock.
                                if (decLevel < 0) { decLevel = 0; }
                            }
                            #endregion  WhileRead
                        }
                    }
                    finally
                    {
                        drdReader.Close();
                    }
                }
            }
            return decLevel;
        }

        /// <summary>
        /// Computes the unsold net weight of one product at one pallet location from the same
        /// transaction and location join as the count above, clamped at zero.
        /// </summary>
        public static async Task<decimal> GetCurrentWeightLevelAsync(SqlConnection scConnection, string strProductCode, long lngLocationID)
        {
            decimal decLevel = 0;
            // An aggregate without GROUP BY always returns exactly one row, so HasRows is true
            // even with no matching transactions; in that case the single value is NULL.
            string strSelect = @"SELECT SUM(t.[fldTransactionNetWeight]) AS [fldProductWeight] FROM [TransactionAdditional] AS ta
INNER JOIN [TRANSACTION] AS t ON t.[fldTransactionID] = ta.[fldTransactionID] AND t.[fldProductCode] = @ProductCode
WHERE ta.[fldPalletLocationID] = @LocationID AND t.[fldTransactionSold] = 0;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@LocationID", SqlDbType.BigInt).Value = lngLocationID;
                using (SqlDataReader drdReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (drdReader.HasRows)
                        {
                            #region WhileRead
                            if (drdReader.Read())
                            {
                                decLevel = Converters.ConvertToDecimal(drdReader["fldProductWeight"].ToString());
                                if (decLevel < 0) { decLevel = 0; }
                            }
                            #endregion  WhileRead
                        }
                    }
                    finally
                    {
                        drdReader.Close();
                    }
                }
            }
            return decLevel;
        }
        #endregion GetCurrentLevel



        #region GetNewLevel
        /// <summary>
        /// Computes the unsold stock of one product over every location, running inside the
        /// caller's transaction. As with the location-aware version, pieces-dependent products
        /// return a piece total and others a transaction count, never below zero.
        /// </summary>
        public static decimal GetNewLevel(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode)
        {
            decimal decLevel = 0;
            string strSelect = @"SELECT IIF(p.[fldProductPiecesDependent] = 1, SUM(t.[fldTransactionPieces]), COUNT(t.[fldTransactionID])) AS [fldProductLevel]
FROM [TRANSACTION] t
INNER JOIN [Product] p ON p.[fldProductCode] = t.[fldProductCode]
WHERE t.[fldTransactionSold] = 0 AND t.[fldProductCode] = @ProductCode
GROUP BY p.[fldProductPiecesDependent];";

            // Passing the transaction lets the query see rows written earlier in the same
            // transaction; SqlClient also rejects a command on a connection with a pending local
            // transaction unless that transaction is attached.
            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                using (SqlDataReader drdReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (drdReader.HasRows)
                        {
                            if (drdReader.Read())
                            {
                                decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevel"].ToString());
                                if (decLevel < 0) { decLevel = 0; }
                            }
                        }
                    }
                    finally
                    {
                        drdReader.Close();
                    }
                }
            }
            return decLevel;
        }

        /// <summary>
        /// Computes the total unsold net weight of one product across all locations inside the
        /// caller's transaction. Worked example: unsold rows of 12.5 and 7.25 give 19.75, and a
        /// negative total would be reported as 0.
        /// </summary>
        public static decimal GetNewWeightLevel(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode)
        {
            decimal decLevel = 0;
            string strSelect = @"SELECT SUM([fldTransactionNetWeight]) AS [fldProductWeight] FROM [TRANSACTION] WHERE [fldTransactionSold] = 0 AND [fldProductCode] = @ProductCode;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                using (SqlDataReader drdReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (drdReader.HasRows)
                        {
                            if (drdReader.Read())
                            {
                                decLevel = Converters.ConvertToDecimal(drdReader["fldProductWeight"].ToString());
                                if (decLevel < 0) { decLevel = 0; }
                            }
                        }
                    }
                    finally
                    {
                        drdReader.Close();
                    }
                }
            }
            return decLevel;
        }
        #endregion GetNewLevel

        #region GetCurrentLevel
        /// <summary>
        /// Reads the stored level from PRODUCT inside the caller's transaction, so it sees updates
        /// that transaction has made but not yet committed. Unlike the computed methods it does not
        /// clamp a negative stored value, and an unknown code returns 0.
        /// </summary>
        public static decimal GetCurrentLevel(SqlConnection scConnection, SqlTransaction sTransaction, string strProductCode)
        {
            decimal decLevel = 0;
            string strSelect = @"SELECT fldProductLevel FROM [PRODUCT] WHERE fldProductCode = @ProductCode;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection, sTransaction))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    using (SqlDataReader drdReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drdReader.HasRows)
                            {
                                #region WhileRead
                                if (drdReader.Read())
                                {
                                    decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevel"].ToString());
                                }
                                #endregion  WhileRead
                            }
                        }
                        finally
                        {
                            drdReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return decLevel;
        }

        /// <summary>
        /// Awaitable version of the transactional stored-level read; an unknown code returns 0 and
        /// a negative stored value is returned as it is.
        /// </summary>
        public static async Task<decimal> GetCurrentLevelAsync(SqlConnection scConnection, SqlTransaction sTransaction, string strProductCode)
        {
            decimal decLevel = 0;
            string strSelect = @"SELECT fldProductLevel FROM [PRODUCT] WHERE fldProductCode = @ProductCode;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection, sTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                using (SqlDataReader drdReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (drdReader.HasRows)
                        {
                            #region WhileRead
                            if (drdReader.Read())
                            {
                                decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevel"].ToString());
                            }
                            #endregion  WhileRead
                        }
                    }
                    finally
                    {
                        drdReader.Close();
                    }
                }
            }
            return decLevel;
        }

        /// <summary>
        /// Reads the stored fldProductLevel on a caller connection without a transaction; only for
        /// use on a connection that has no local transaction pending.
        /// </summary>
        public static decimal GetCurrentLevel(SqlConnection scConnection, string strProductCode)
        {
            decimal decLevel = 0;
            string strSelect = @"SELECT fldProductLevel FROM [PRODUCT] WHERE fldProductCode = @ProductCode;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    using (SqlDataReader drdReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drdReader.HasRows)
                            {
                                #region WhileRead
                                if (drdReader.Read())
                                {
                                    decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevel"].ToString());
                                }
                                #endregion  WhileRead
                            }
                        }
                        finally
                        {
                            drdReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return decLevel;
        }

        /// <summary>
        /// Awaitable stored-level read without a transaction; it returns 0 when the product code
        /// has no row.
        /// </summary>
        public static async Task<decimal> GetCurrentLevelAsync(SqlConnection scConnection, string strProductCode)
        {
            decimal decLevel = 0;
            string strSelect = @"SELECT fldProductLevel FROM [PRODUCT] WHERE fldProductCode = @ProductCode;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                using (SqlDataReader drdReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (drdReader.HasRows)
                        {
                            #region WhileRead
                            if (drdReader.Read())
                            {
                                decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevel"].ToString());
                            }
                            #endregion  WhileRead
                        }
                    }

                    finally
                    {
                        drdReader.Close();
                    }
                }
            }
            return decLevel;
        }

        /// <summary>
        /// Reads the stored fldProductLevelWeight inside the caller's transaction, without clamping
        /// and with 0 for an unknown code.
        /// </summary>
        public static decimal GetCurrentWeightLevel(SqlConnection scConnection, SqlTransaction sTransaction, string strProductCode)
        {
            decimal decLevel = 0;
            string strSelect = @"SELECT fldProductLevelWeight FROM [PRODUCT] WHERE fldProductCode = @ProductCode;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection, sTransaction))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    using (SqlDataReader drdReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drdReader.HasRows)
                            {
                                #region WhileRead
                                if (drdReader.Read())
                                {
                                    decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevelWeight"].ToString());
                                }
                                #endregion  WhileRead
                            }
                        }
                        finally
                        {
                            drdReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return decLevel;
        }

        /// <summary>
        /// Awaitable transactional read of the stored weight level; an unknown code returns 0.
        /// </summary>
        public static async Task<decimal> GetCurrentWeightLevelAsync(SqlConnection scConnection, SqlTransaction sTransaction, string strProductCode)
        {
            decimal decWeightLevel = 0;
            string strSelect = @"SELECT fldProductLevelWeight FROM [PRODUCT] WHERE fldProductCode = @ProductCode;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection, sTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                using (SqlDataReader drdReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (drdReader.HasRows)
                        {
                            #region WhileRead
                            if (drdReader.Read())
                            {
                                decWeightLevel = Converters.ConvertToDecimal(drdReader["fldProductLevelWeight"].ToString());
                            }
                            #endregion  WhileRead
                        }
                    }
                    finally
                    {
                        drdReader.Close();
                    }
                }
            }
            return decWeightLevel;
        }

        /// <summary>
        /// Reads the stored weight level without a transaction, on a connection that must have no
        /// local transaction pending.
        /// </summary>
        public static decimal GetCurrentWeightLevel(SqlConnection scConnection, string strProductCode)
        {
            decimal decLevel = 0;
            string strSelect = @"SELECT fldProductLevelWeight FROM [PRODUCT] WHERE fldProductCode = @ProductCode;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    using (SqlDataReader drdReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drdReader.HasRows)
                            {
                                #region WhileRead
                                if (drdReader.Read())
                                {
                                    decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevelWeight"].ToString());
                                }
                                #endregion  WhileRead
                            }
                        }
                        finally
                        {
                            drdReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return decLevel;
        }

        /// <summary>
        /// Awaitable stored-weight read without a transaction; a missing product returns 0.
        /// </summary>
        public static async Task<decimal> GetCurrentWeightLevelAsync(SqlConnection scConnection, string strProductCode)
        {
            decimal decWeightLevel = 0;
            string strSelect = @"SELECT fldProductLevelWeight FROM [PRODUCT] WHERE fldProductCode = @ProductCode;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                using (SqlDataReader drdReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (drdReader.HasRows)
                        {
                            #region WhileRead
                            if (drdReader.Read())
                            {
                                decWeightLevel = Converters.ConvertToDecimal(drdReader["fldProductLevelWeight"].ToString());
                            }
                            #endregion  WhileRead
                        }
                    }
                    finally
                    {
                        drdReader.Close();
                    }
                }
            }
            return decWeightLevel;
        }
        #endregion GetCurrentLevel

        #region UpdateProductLevel
        /// <summary>
        /// Overwrites both stored levels with the given absolute values inside the caller's
        /// transaction. An unknown code updates no rows and raises no error, because the
        /// affected-row count is discarded. A typical sequence is to compute figures with
        /// GetNewLevel and GetNewWeightLevel in the same transaction and then store them here.
        /// </summary>
        public static void UpdateProductLevel(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, decimal decQty, decimal decWeight)
        {
            string strInsert = "UPDATE PRODUCT SET fldProductLevel=@fldProductLevel, fldProductLevelWeight=@fldProductLevelWeight";
            strInsert += " WHERE fldProductCode=@fldProductCode";

            try
            {
                using (SqlCommand cmdInsert = new SqlCommand(strInsert, scConnection, stTransaction))
                {
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevel", decQty));
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevelWeight", decWeight));
                    cmdInsert.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

        }

        /// <summary>
        /// Awaitable overwrite of both stored levels within the caller's transaction; it has no
        /// try/catch, so failures surface on await.
        /// </summary>
        public static async Task UpdateProductLevelAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, decimal decQty, decimal decWeight)
        {
            string strInsert = "UPDATE PRODUCT SET fldProductLevel=@fldProductLevel, fldProductLevelWeight=@fldProductLevelWeight";
            strInsert += " WHERE fldProductCode=@fldProductCode";

            using (SqlCommand cmdInsert = new SqlCommand(strInsert, scConnection, stTransaction))
            {
                cmdInsert.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevel", decQty));
                cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevelWeight", decWeight));
                await cmdInsert.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Overwrites both stored levels as its own autocommitted statement, with no transaction
        /// attached.
        /// </summary>
        public static void UpdateProductLevel(SqlConnection scConnection, string strProductCode, decimal decQty, decimal decWeight)
        {
            string strInsert = "UPDATE PRODUCT SET fldProductLevel=@fldProductLevel, fldProductLevelWeight=@fldProductLevelWeight";
            strInsert += " WHERE fldProductCode=@fldProductCode";

            try
            {
                using (SqlCommand cmdInsert = new SqlCommand(strInsert, scConnection))
                {
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevel", decQty));
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevelWeight", decWeight));
                    cmdInsert.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Awaitable autocommitted overwrite of both stored levels; an unknown code changes nothing
        /// and is not reported.
        /// </summary>
        public static async Task UpdateProductLevelAsync(SqlConnection scConnection, string strProductCode, decimal decQty, decimal decWeight)
        {
            string strInsert = "UPDATE PRODUCT SET fldProductLevel=@fldProductLevel, fldProductLevelWeight=@fldProductLevelWeight";
            strInsert += " WHERE fldProductCode=@fldProductCode";

            try
            {
                using (SqlCommand cmdInsert = new SqlCommand(strInsert, scConnection))
                {
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevel", decQty));
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevelWeight", decWeight));
                    await cmdInsert.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Recomputes both stored levels from unsold transactions in one statement, outside any
        /// transaction. The level written is always a transaction count, even for pieces-dependent
        /// products, so for those it can differ from what GetNewLevel returns: 3 transactions of 5
        /// pieces store 3, where GetNewLevel gives 15.
        /// </summary>
        public static async Task UpdateProductLevelByCode(SqlConnection scConnection, string strProductCode)
        {
            // When the product has no unsold transactions, the CTE is empty and both stored
            // levels are set to zero.
            string strInsert = @"WITH cteLevel AS
( SELECT p.[fldProductCode] AS [Code], COUNT(t.[fldTransactionID]) AS [Count], SUM(t.[fldTransactionNetWeight]) AS [Weight] FROM [TRANSACTION] t
INNER JOIN [Product] p ON p.[fldProductCode] = t.[fldProductCode]
WHERE p.[fldProductCode] = @fldProductCode AND t.[fldTransactionSold] = 0
GROUP BY p.[fldProductCode])
UPDATE p SET p.[fldProductLevel] = ISNULL(cl.[Count], 0), p.[fldProductLevelWeight] = ISNULL(cl.[Weight], 0)
FROM [Product] p
LEFT JOIN [cteLevel] cl ON cl.[Code] = p.[fldProductCode]
WHERE p.[fldProductCode] = @fldProductCode;";

            using (SqlCommand cmdInsert = new SqlCommand(strInsert, scConnection))
            {
                cmdInsert.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                await cmdInsert.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Adds the given quantity and weight to the stored levels inside the caller's transaction.
        /// Because the read and the write happen in a single UPDATE, concurrent adjustments do not
        /// overwrite each other. Worked example: level 10 and weight 25.5 plus 2 and 4.0 become 12
        /// and 29.5. A NULL stored level stays NULL, because NULL plus a number is NULL in SQL.
        /// </summary>
        public static void UpdateProductLevelAddIn(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, decimal decQty, decimal decWeight)
        {
            string strInsert = "UPDATE PRODUCT SET fldProductLevel= fldProductLevel + @fldProductLevel, fldProductLevelWeight=fldProductLevelWeight + @fldProductLevelWeight";
            strInsert += " WHERE fldProductCode=@fldProductCode";

            try
            {
                using (SqlCommand cmdInsert = new SqlCommand(strInsert, scConnection, stTransaction))
                {
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevel", decQty));
                    cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevelWeight", decWeight));
                    cmdInsert.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Subtracts the given quantity and weight from the stored levels inside the caller's
        /// transaction. Nothing clamps the result, so a level of 3 minus 5 is stored as -2; the
        /// stored-level readers return that as it is, while the computed readers never go below
        /// zero.
        /// </summary>
        public static void UpdateProductLevelSubtract(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, decimal decQty, decimal decWeight)
        {
            string strInsert = "UPDATE PRODUCT SET fldProductLevel= fldProductLevel - @fldProductLevel, fldProductLevelWeight=fldProductLevelWeight - @fldProductLevelWeight";
            strInsert += " WHERE fldProductCode=@fldProductCode";

            using (SqlCommand cmdInsert = new SqlCommand(strInsert, scConnection, stTransaction))
            {
                cmdInsert.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevel", decQty));
                cmdInsert.Parameters.Add(new SqlParameter("@fldProductLevelWeight", decWeight));
                cmdInsert.ExecuteNonQuery();
            }
        }
        #endregion UpdateProductLevel

        /// <summary>
        /// Lists the suppliers linked to a product on a connection it opens and disposes itself. It
        /// returns an empty list, never null, when no supplier is linked.
        /// </summary>
        public static List<Supplier> GetSupplier(string strConnection, string strProductCode)
        {
            List<Supplier> lstSuppliers = new List<Supplier>();

            try
            {
                using (SqlConnection sconSQL = new SqlConnection(strConnection))
                {
                    sconSQL.Open();
                    // Filtering on ProductSuppliers in the WHERE clause drops the unmatched rows
                    // the LEFT JOIN would keep, so only linked suppliers come back. Neither the
                    // link nor the supplier is filtered on an active flag here, unlike
                    // GetFullProductByProductCode.
                    using (SqlCommand scmSQL = new SqlCommand("SELECT Supplier.[fldSupplierCode], Supplier.[fldSupplierName], ProductSuppliers.[fldProductCode] FROM [Supplier] LEFT JOIN ProductSuppliers ON ProductSuppliers.[fldSupplierCode] = Supplier.[fldSupplierCode] WHERE ProductSuppliers.[fldProductCode] = @ProductCode;", sconSQL))
                    {
                        scmSQL.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        using (SqlDataReader drdReader = scmSQL.ExecuteReader())
                        {
                            try
                            {
                                if (drdReader.HasRows)
                                {
                                    while (drdReader.Read())
                                    {
                                        Supplier suplSupplier = new Supplier
                                        {
                                            SupplierCode = drdReader["fldSupplierCode"].ToString(),
                                            SupplierName = drdReader["fldSupplierName"].ToString()
                                        };
                                        lstSuppliers.Add(suplSupplier);
                                    }
                                }
                            }
                            finally
                            {
                                drdReader.Close();
                            }
                        }
                    }
                    sconSQL.Close();
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstSuppliers;
        }

        #region UpdateProductEAN
        /// <summary>
        /// Sets the barcode of one product, active or not, and returns the number of rows changed:
        /// 0 for an unknown code, otherwise one for each PRODUCT row holding that code.
        /// </summary>
        public static int UpdateProductEAN(string strConnection, string strProductCode, string strProductEANBarcode)
        {
            int intRowsUpdated;
            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand("UPDATE PRODUCT SET fldProductEANBarcode = @fldProductEANBarcode WHERE fldProductCode = @fldProductCode", cnn))
                    {
                        cmd.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        // The barcode is stored in a BIGINT column, so the string is sent as a
                        // number; leading zeros carry no value there, and a code written as "0123"
                        // and one written as "123" are stored the same way.
                        cmd.Parameters.Add("@fldProductEANBarcode", SqlDbType.BigInt).Value = Converters.ConvertToLong(strProductEANBarcode);
                        intRowsUpdated = cmd.ExecuteNonQuery();
                    }
                    cnn.Close();
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRowsUpdated;
        }
        #endregion

        /// <summary>
        /// Finds the product code for a scanned barcode by trying it both with and without a
        /// trailing check digit, and returns an empty string when nothing matches. A null argument
        /// ends in an exception before the connection is opened.
        /// </summary>
        public static string CheckEANBarcode(string strConnection, string strfldProductEANBarcode)
        {
            string strfldProductCode = string.Empty;
            long lngfldProductEANBarcode1 = Converters.ConvertToLong(strfldProductEANBarcode);
            long lngfldProductEANBarcode2 = Converters.ConvertToLong(strfldProductEANBarcode);
            // Worked example: for "5012345678900" (13 characters) the no-check-digit value is
            // 501234567890 (the first 12 digits) and the check-digit value is 5012345678900. For
            // input of 12 characters or fewer both parameters hold the whole string's value, and
            // anything past 13 characters is dropped.
            if (strfldProductEANBarcode.Length > 11)
            {
                lngfldProductEANBarcode1 = Converters.ConvertToLong(strfldProductEANBarcode.Substring(0, 12));
            }
            if (strfldProductEANBarcode.Length > 12)
            {
                lngfldProductEANBarcode2 = Converters.ConvertToLong(strfldProductEANBarcode.Substring(0, 13));
            }

            try
            {
                using (SqlConnection sconSQL = new SqlConnection(strConnection))
                {
                    sconSQL.Open();
                    // Unlike GetProductByEAN this lookup ignores fldProductActive, so inactive
                    // products can match. TOP(1) without ORDER BY means that when both forms, or
                    // several products, match, the code returned is the server's choice.
                    using (SqlCommand scmSQL = new SqlCommand("SELECT TOP(1) [fldProductCode] FROM [Product] WHERE fldProductEANBarcode = @EANBarcodeCheckDigit OR fldProductEANBarcode = @EANBarcodeNoCheckDigit;", sconSQL))
                    {
                        scmSQL.Parameters.Add("@EANBarcodeCheckDigit", SqlDbType.BigInt).Value = lngfldProductEANBarcode2;
                        scmSQL.Parameters.Add("@EANBarcodeNoCheckDigit", SqlDbType.BigInt).Value = lngfldProductEANBarcode1;
                        using (SqlDataReader drdReader = scmSQL.ExecuteReader())
                        {
                            try
                            {
                                if (drdReader.HasRows)
                                {
                                    if (drdReader.Read())
                                    {
                                        strfldProductCode = drdReader["fldProductCode"].ToString();
                                    }
                                }
                            }
                            finally
                            {
                                drdReader.Close();
                            }
                        }
                    }
                    sconSQL.Close();
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return strfldProductCode;
        }

        /// <summary>
        /// Fills in ProductBinNo on each order line from a single query over all the lines' product
        /// codes; the lines in the list are changed in place and the method returns nothing. A line
        /// is matched on its product code together with a location description, and lines with no
        /// match keep whatever ProductBinNo they already had.
        /// </summary>
        public static void SetProductBinNos(SqlConnection cnn, string strLocation, ref List<SMSOrderDetail> lstOrderDetails)
        {
            DataTable dtbProductLocation = new DataTable("Product");
            var strBinNo = string.Empty;
            var lstProductCodes = lstOrderDetails.Cast<SMSOrderDetail>().Select(sodOrder => sodOrder.ProductCode).ToList();
            // One numbered parameter per line, for example
            // "@ProductCode0,@ProductCode1,@ProductCode2" for three lines, so the codes are never
            // put into the SQL text. SQL Server allows at most 2100 parameters in a command, which
            // limits how many lines one call can handle.
            var strCodeParams = string.Join(",", lstProductCodes.Select((strCode, intIndex) => "@ProductCode" + intIndex));
            // An empty order list would otherwise produce "IN ()", which SQL Server rejects, so a
            // literal value keeps the statement valid and it returns no rows.
            if (string.IsNullOrEmpty(strCodeParams)) { strCodeParams = "''"; }
            var strSelect = "SELECT fldProductCode, ISNULL(BinNo, '') AS ProductBinNo, PalletLocation.fldPalletLocationDescription " +
                "FROM ProductLocation " +
                "INNER JOIN PalletLocation ON PalletLocation.fldPalletLocationID = ProductLocation.fldPalletLocationID " +
                "WHERE fldProductCode IN (" + strCodeParams + ") " +
                "AND fldProductLocationActive = 1;";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                {
                    for (int intIndex = 0; intIndex < lstProductCodes.Count; intIndex++)
                    {
                        // A null product code is sent as an empty string, because a parameter
                        // holding a plain null reference would not be sent as a value.
                        cmd.Parameters.Add(new SqlParameter("@ProductCode" + intIndex, lstProductCodes[intIndex] ?? string.Empty));
                    }
                    using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                    {
                        da.Fill(dtbProductLocation);

                        foreach (SMSOrderDetail sodOrder in lstOrderDetails)
                        {
                            strBinNo = sodOrder.ItemLocation;
                            // A line without its own ItemLocation is matched against the caller's
                            // default location instead; the comparison with
                            // fldPalletLocationDescription is an exact, case-sensitive string
                            // match.
                            if (string.IsNullOrWhiteSpace(strBinNo)) { strBinNo = strLocation; }

                            // Every row is scanned without stopping at the first match, so when
                            // several active ProductLocation rows match, the last one in the table
                            // sets the bin number.
                            foreach (DataRow drwRow in dtbProductLocation.Rows)
                            {
                                if (drwRow["fldProductCode"].ToString() == sodOrder.ProductCode && drwRow["fldPalletLocationDescription"].ToString() == strBinNo)
                                {
                                    sodOrder.ProductBinNo = drwRow["ProductBinNo"].ToString();
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Fills in ProductStockOnHand on each order line, matching on product code and location
        /// description the same way SetProductBinNos does; lines without a matching row keep their
        /// earlier value.
        /// </summary>
        public static void SetStockOnHand(SqlConnection cnn, string strLocation, ref List<SMSOrderDetail> lstOrderDetails)
        {
            DataTable dtbProductLocation = new DataTable("Product");
            var strBinNo = string.Empty;
            var lstProductCodes = lstOrderDetails.Cast<SMSOrderDetail>().Select(sodOrder => sodOrder.ProductCode).ToList();
            var strCodeParams = string.Join(",", lstProductCodes.Select((strCode, intIndex) => "@ProductCode" + intIndex));
            if (string.IsNullOrEmpty(strCodeParams)) { strCodeParams = "''"; }

            // The base query comes from the Xamarin.Forms application resources, so
            // Application.Current must exist and hold that key. A HAVING clause is appended
            // directly, so the stored text must end where HAVING is valid, use the alias t, and
            // return fldProductCode, fldPalletLocationDescription and SOH.
            var strSelect = global::Xamarin.Forms.Application.Current.Resources["ProductStockOnHandByLocation"].ToString();
            strSelect += " HAVING t.fldProductCode IN (" + strCodeParams + ");";
            try
            {
                using (SqlCommand cmd = new SqlCommand(strSelect, cnn))
                {
                    for (int intIndex = 0; intIndex < lstProductCodes.Count; intIndex++)
                    {
                        cmd.Parameters.Add(new SqlParameter("@ProductCode" + intIndex, lstProductCodes[intIndex] ?? string.Empty));
                    }
                    using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                    {
                        da.Fill(dtbProductLocation);

                        foreach (SMSOrderDetail sodOrder in lstOrderDetails)
                        {
                            strBinNo = sodOrder.ItemLocation;
                            if (string.IsNullOrWhiteSpace(strBinNo)) { strBinNo = strLocation; }

                            foreach (DataRow drwRow in dtbProductLocation.Rows)
                            {
                                if (drwRow["fldProductCode"].ToString() == sodOrder.ProductCode && drwRow["fldPalletLocationDescription"].ToString() == strBinNo)
                                {
                                    // When several rows match a line, the last one read sets
                                    // ProductStockOnHand.
                                    sodOrder.ProductStockOnHand = Converters.ConvertToDecimal(drwRow["SOH"].ToString());
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #region GetProductTypeOrder
        /// <summary>
        /// Returns the stored ProductTypeOrder for a product, or "CARTON" when no row matches. A
        /// matching row whose column is NULL still replaces the default, because only a missing row
        /// keeps it.
        /// </summary>
        public static string GetProductTypeOrder(SqlConnection scConnection, string strProductCode)
        {
            string strProductTypeOrder = "CARTON";
            // The match is on ProductPLUCode, not fldProductCode, so the value passed must be the
            // PLU code, even though the parameter is named @ProductCode.
            string strSelect = @"SELECT [ProductTypeOrder] FROM [Product] WHERE [ProductPLUCode] = @ProductCode;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    using (SqlDataReader drdReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drdReader.HasRows)
                            {
                                #region WhileRead
                                if (drdReader.Read())
                                {
                                    strProductTypeOrder = drdReader["ProductTypeOrder"].ToString();
                                }
                                #endregion  WhileRead
                            }
                        }
                        finally
                        {
                            drdReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return strProductTypeOrder;
        }
        #endregion GetProductTypeOrder

        #region GetLevels
        /// <summary>
        /// Returns the stored level and weight of every active product, keyed by product code, read
        /// inside the caller's transaction so that it reflects that transaction's own uncommitted
        /// updates. An empty product table gives an empty dictionary, not null.
        /// </summary>
        public static Dictionary<string, Tuple<int, decimal>> GetLevels(SqlConnection scConnection, SqlTransaction stTransaction)
        {
            Dictionary<string, Tuple<int, decimal>> dicLevels = new Dictionary<string, Tuple<int, decimal>>();
            string strSelect = @"SELECT fldProductCode, fldProductLevel, fldProductLevelWeight FROM [PRODUCT] WHERE fldProductActive = 1;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection, stTransaction))
            {
                using (SqlDataReader drdReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (drdReader.HasRows)
                        {
                            #region WhileRead

                            string strProductCode;
                            decimal decLevel;
                            decimal decLevelWeight;
                            while (drdReader.Read())
                            {
                                strProductCode = drdReader["fldProductCode"].ToString();
                                decLevel = Converters.ConvertToDecimal(drdReader["fldProductLevel"].ToString());
                                decLevelWeight = Converters.ConvertToDecimal(drdReader["fldProductLevelWeight"].ToString());
                                // If the query returns the same code twice, only the first row
                                // read is kept, which prevents Add from throwing on a duplicate
                                // key.
                                if (!dicLevels.ContainsKey(strProductCode))
                                {
                                    // The level is cast to int, which cuts off any fraction, so
                                    // 7.9 becomes 7. A stored level outside the int range makes
                                    // the explicit decimal-to-int conversion throw an
                                    // OverflowException; the weight keeps its full decimal value.
                                    dicLevels.Add(strProductCode, new Tuple<int, decimal>((int)decLevel, decLevelWeight));
                                }
                            }
                            #endregion  WhileRead
                        }
                    }
                    finally
                    {
                        drdReader.Close();
                    }
                }
            }

            return dicLevels;
        }
        #endregion GetLevels
    }
}
