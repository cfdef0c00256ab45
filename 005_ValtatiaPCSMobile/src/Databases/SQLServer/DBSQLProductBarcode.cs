/*
 * Reads and writes alternate product barcodes in the server's ProductBarcodes table. Operations
 * come in two forms: one takes a connection string and opens and closes its own connection, the
 * other takes a connection the caller owns and leaves it as it was. Table reads join PRODUCT and
 * keep only active products, while single-barcode lookups read ProductBarcodes alone. Inserts and
 * deletes change the server first, then repeat the same change through App.Database only when the
 * server reports at least one affected row, so that store follows the server. Lookups return null
 * or an empty list when nothing matches.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Establishes the db connection with the product barcode table
    /// </summary>
    public class DBSQLProductBarcode
    {
        #region methods

        #region product barcode table

        /// <summary>
        /// Gets the product barcode table
        /// </summary>
        /// <param name="strConnection">Represents the db connection string</param>
        public static DataTable GetProductBarcodeTable(string strConnection)
        {
            DataTable dt = new DataTable("ProductBarcode");
            // The inner join drops barcodes whose product code has no PRODUCT row, and the WHERE
            // clause keeps only products flagged active, so barcodes of inactive products are left
            // out of the table.
            string strQuery = "SELECT [ProductBarcodes].fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode FROM [ProductBarcodes] INNER JOIN [PRODUCT] ON [PRODUCT].fldProductCode = [ProductBarcodes].fldProductCode WHERE [PRODUCT].fldProductActive = 1; ";

            try
            {
                // The connection is created, opened and disposed inside this method, so the caller
                // only supplies the string and holds no connection afterwards.
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        using (SqlDataAdapter sqlDataAdapter = new SqlDataAdapter(scCommand))
                        {
                            // The query result is loaded into dt, which was created above, so the
                            // method returns a table object even when no barcode matches.
                            sqlDataAdapter.Fill(dt);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Nothing is handled here; failures while opening, querying or filling reach the
                // caller.
                throw ex;
            }

            return dt;
        }

        /// <summary>
        /// Gets the product barcode table
        /// </summary>
        /// <param name="cnn">Represents the sql data connection</param>
        public static DataTable GetProductBarcodeTable(SqlConnection cnn)
        {
            // This overload neither opens nor closes cnn, so several reads can share one
            // connection whose lifetime the caller manages.
            DataTable dt = new DataTable("ProductBarcode");
            string strQuery = "SELECT [ProductBarcodes].fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode FROM [ProductBarcodes] INNER JOIN [PRODUCT] ON [PRODUCT].fldProductCode = [ProductBarcodes].fldProductCode WHERE [PRODUCT].fldProductActive = 1; ";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, cnn))
                {
                    using (SqlDataAdapter sqlDataAdapter = new SqlDataAdapter(scCommand))
                    {
                        // Same query as the string overload; only the connection handling differs.
                        sqlDataAdapter.Fill(dt);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dt;
        }

        /// <summary>
        /// Gets the product barcode table
        /// </summary>
        /// <param name="cnn">Represents the sql data connection</param>
        public async static Task<DataTable> GetProductBarcodeTableAsync(SqlConnection cnn)
        {
            DataTable dt = new DataTable("ProductBarcode");
            string strQuery = "SELECT [ProductBarcodes].fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode FROM [ProductBarcodes] INNER JOIN [PRODUCT] ON [PRODUCT].fldProductCode = [ProductBarcodes].fldProductCode WHERE [PRODUCT].fldProductActive = 1; ";

            // The empty table created above is replaced by the result of
            // SqlDataTableReader.GetDataTableAsync, so the returned table is whatever that call
            // produces; without a try/catch, errors surface through the returned Task.
            using (var cmd = new SqlCommand(strQuery, cnn))
            using (var daAdapter = new SqlDataTableReader(cmd)) { dt = await daAdapter.GetDataTableAsync(); }

            return dt;
        }
        #endregion
        #region barcodes

        /// <summary>
        /// Inserts the barcodes
        /// </summary>
        /// <param name="strConnection">Represents the db connection string</param>
        /// <param name="objProductBarcode">Represents the product barcode</param>
        public async static Task<int> InsertProductBarcode(string strConnection, ProductBarcode objProductBarcode)
        {
            // Only a completed insert replaces this 0, because any exception leaves the method
            // before the return.
            int intRowsAffected = 0;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The values are bound through parameters, so product codes and supplier texts
                    // are sent as data and never spliced into the SQL text.
                    string strInsertQuery = "INSERT INTO [ProductBarcodes] ([fldProductCode], [fldProductAltBarcodes], [fldProductAltSupplier], [fldProductAltSupplierCode]) VALUES (@ProductCode, @ProductAltBarcodes, @ProductAltSupplier, @ProductAltSupplierCode);";

                    using (SqlCommand scCommand = new SqlCommand(strInsertQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = objProductBarcode.ProductCode;
                        // The barcode text is bound as BigInt, so it has to hold a whole number
                        // that fits in 64 bits for the insert to run; for example, "5012345678900"
                        // is sent as the number 5012345678900, and "0123" is stored as 123.
                        scCommand.Parameters.Add("@ProductAltBarcodes", SqlDbType.BigInt).Value = objProductBarcode.ProductAltEANBarcode;
                        scCommand.Parameters.Add("@ProductAltSupplier", SqlDbType.NVarChar).Value = objProductBarcode.ProductAltSupplier;
                        scCommand.Parameters.Add("@ProductAltSupplierCode", SqlDbType.NVarChar).Value = objProductBarcode.ProductAltSupplierCode;

                        // The server insert runs synchronously here; the only awaited step in this
                        // overload is the App.Database call below.
                        intRowsAffected = scCommand.ExecuteNonQuery();

                        // The row is copied into App.Database only after the server accepted it.
                        // If the insert throws, control leaves before this check, so neither side
                        // gains the row.
                        if (intRowsAffected > 0)
                        {
                            // This runs while the server connection is still open, because it sits
                            // inside the using block.
                            await App.Database.InsertProductBarcode(objProductBarcode);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // For this single-row insert the count is normally 1; callers can test for a value
            // above 0 to learn whether both stores were updated.
            return intRowsAffected;
        }
        /// <summary>
        /// Inserts the Product Barcode
        /// </summary>
        /// <param name="scConnection">Represents the sql data connection</param>
        /// <param name="objProductBarcode">Represents the product barcode</param>
        public async static Task<int> InsertProductBarcode(SqlConnection scConnection, ProductBarcode objProductBarcode)
        {
            // This overload uses the caller's connection and never opens or closes it, so a batch
            // of inserts can share one connection.
            int intRowsAffected = 0;

            string strQuery = "INSERT INTO [ProductBarcodes] ([fldProductCode], [fldProductAltBarcodes], [fldProductAltSupplier], [fldProductAltSupplierCode]) VALUES (@ProductCode, @ProductAltBarcodes, @ProductAltSupplier, @ProductAltSupplierCode);";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = objProductBarcode.ProductCode;
                scCommand.Parameters.Add("@ProductAltBarcodes", SqlDbType.BigInt).Value = objProductBarcode.ProductAltEANBarcode;
                scCommand.Parameters.Add("@ProductAltSupplier", SqlDbType.NVarChar).Value = objProductBarcode.ProductAltSupplier;
                scCommand.Parameters.Add("@ProductAltSupplierCode", SqlDbType.NVarChar).Value = objProductBarcode.ProductAltSupplierCode;

                // Unlike the string overload, the server insert is awaited here.
                intRowsAffected = await scCommand.ExecuteNonQueryAsync();

                // If the App.Database call below throws after the server insert succeeded, the
                // server row stays in place and the exception reaches the caller through the Task.
                if (intRowsAffected > 0)
                {
                    await App.Database.InsertProductBarcode(objProductBarcode);
                }
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Gets the product barcode
        /// </summary>
        /// <param name="strConnection">Represents the db connection string</param>
        /// <param name="lngProductEAN">Represents the product ean barcode</param>
        public static ProductBarcode GetProductBarcode(string strConnection, long lngProductEAN)
        {
            // null is the not-found result that callers check for.
            ProductBarcode objProductBarcode = null;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Unlike the table reads, this lookup does not join PRODUCT, so it also finds
                    // barcodes that belong to inactive products.
                    using (SqlCommand scCommand = new SqlCommand("SELECT fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode FROM [ProductBarcodes] WHERE fldProductAltBarcodes = @ProductEAN;", scConnection))
                    {
                        // This overload is chosen when the caller holds the EAN as a number, and
                        // the value is bound as BigInt to match how inserts store it.
                        scCommand.Parameters.Add("@ProductEAN", SqlDbType.BigInt).Value = lngProductEAN;

                        using (SqlDataReader sqlDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sqlDataReader.HasRows)
                                {
                                    // Only the first matching row is read. The query has no ORDER
                                    // BY, so if one barcode is stored against several products,
                                    // the server decides which of them is returned.
                                    if (sqlDataReader.Read())
                                    {
                                        // Every column is turned into text with ToString; for
                                        // example, a stored barcode of 5012345678900 comes back as
                                        // "5012345678900".
                                        objProductBarcode = new ProductBarcode
                                        {
                                            ProductCode = sqlDataReader["fldProductCode"].ToString(),
                                            ProductAltEANBarcode = sqlDataReader["fldProductAltBarcodes"].ToString(),
                                            ProductAltSupplier = sqlDataReader["fldProductAltSupplier"].ToString(),
                                            ProductAltSupplierCode = sqlDataReader["fldProductAltSupplierCode"].ToString()
                                        };
                                    }
                                }
                            }
                            finally
                            {
                                // Closing in finally releases the reader even when building the
                                // object throws.
                                sqlDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return objProductBarcode;
        }

        /// <summary>
        /// Gets the product barcode
        /// </summary>
        /// <param name="strConnection">Represents the db connection string</param>
        /// <param name="strProductEAN">Represents the product ean barcode</param>
        public static ProductBarcode GetProductBarcode(string strConnection, string strProductEAN)
        {
            // Same as the long overload except for the parameter type; a call with a string EAN
            // binds here.
            ProductBarcode objProductBarcode = null;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode FROM [ProductBarcodes] WHERE fldProductAltBarcodes = @ProductEAN;", scConnection))
                    {
                        // The EAN is bound as NVarChar text rather than BigInt, so any conversion
                        // needed to compare it with fldProductAltBarcodes happens on the server.
                        scCommand.Parameters.Add("@ProductEAN", SqlDbType.NVarChar).Value = strProductEAN;

                        using (SqlDataReader sqlDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sqlDataReader.HasRows)
                                {
                                    // As in the other lookups, only the first matching row becomes
                                    // the result.
                                    if (sqlDataReader.Read())
                                    {
                                        objProductBarcode = new ProductBarcode
                                        {
                                            ProductCode = sqlDataReader["fldProductCode"].ToString(),
                                            ProductAltEANBarcode = sqlDataReader["fldProductAltBarcodes"].ToString(),
                                            ProductAltSupplier = sqlDataReader["fldProductAltSupplier"].ToString(),
                                            ProductAltSupplierCode = sqlDataReader["fldProductAltSupplierCode"].ToString()
                                        };
                                    }
                                }
                            }
                            finally
                            {
                                sqlDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return objProductBarcode;
        }

        /// <summary>
        /// Gets the product barcode
        /// </summary>
        /// <param name="scConnection">Represents the sql data connection</param>
        /// <param name="strProductEAN">Represents the product ean barcode</param>
        public async static Task<ProductBarcode> GetProductBarcodeAsync(SqlConnection scConnection, string strProductEAN)
        {
            // The async counterpart of the string lookup, run on the caller's connection, which is
            // neither opened nor closed here.
            ProductBarcode objProductBarcode = null;

            string strQuery = "SELECT fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode FROM [ProductBarcodes] WHERE fldProductAltBarcodes = @ProductEAN;";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@ProductEAN", SqlDbType.NVarChar).Value = strProductEAN;

                // Only the command execution is awaited; the single Read below runs synchronously.
                using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (dr.HasRows)
                        {
                            if (dr.Read())
                            {
                                objProductBarcode = new ProductBarcode
                                {
                                    ProductCode = dr["fldProductCode"].ToString(),
                                    ProductAltEANBarcode = dr["fldProductAltBarcodes"].ToString(),
                                    ProductAltSupplier = dr["fldProductAltSupplier"].ToString(),
                                    ProductAltSupplierCode = dr["fldProductAltSupplierCode"].ToString()
                                };
                            }
                        }
                    }
                    finally
                    {
                        dr.Close();
                    }
                }
            }

            // null means no barcode row matched; errors are not caught, so they surface through
            // the Task.
            return objProductBarcode;
        }

        /// <summary>
        /// Gets the product barcodes
        /// </summary>
        /// <param name="strConnection">Represents the db connection string</param>
        /// <param name="strProductCode">Represents the product code</param>
        public static List<ProductBarcode> GetProductBarcodes(string strConnection, string strProductCode)
        {
            // The list starts empty, so a product with no barcodes, or an inactive product, yields
            // an empty list rather than null.
            List<ProductBarcode> objProductBarcodes = new List<ProductBarcode>();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Combines the active-product join with a product-code filter, so it returns
                    // every alternate barcode of one active product.
                    using (SqlCommand scCommand = new SqlCommand("SELECT [ProductBarcodes].fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode FROM [ProductBarcodes] INNER JOIN [PRODUCT] ON [PRODUCT].fldProductCode = [ProductBarcodes].fldProductCode WHERE [PRODUCT].fldProductActive = 1 AND [ProductBarcodes].fldProductCode = @ProductCode;", scConnection))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                        using (SqlDataReader sqlDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sqlDataReader.HasRows)
                                {
                                    // One ProductBarcode is added per row, in the order the server
                                    // returns them, because the query has no ORDER BY.
                                    while (sqlDataReader.Read())
                                    {
                                        ProductBarcode objProductBarcode = new ProductBarcode
                                        {
                                            ProductCode = sqlDataReader["fldProductCode"].ToString(),
                                            ProductAltEANBarcode = sqlDataReader["fldProductAltBarcodes"].ToString(),
                                            ProductAltSupplier = sqlDataReader["fldProductAltSupplier"].ToString(),
                                            ProductAltSupplierCode = sqlDataReader["fldProductAltSupplierCode"].ToString()
                                        };

                                        objProductBarcodes.Add(objProductBarcode);
                                    }
                                }
                            }
                            finally
                            {
                                sqlDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return objProductBarcodes;
        }

        /// <summary>
        /// Deletes the product barcodes
        /// </summary>
        /// <param name="strConnection">Represents the db connection string</param>
        /// <param name="objProductBarcode">Represents the product barcode</param>
        public async static Task<int> DeleteProductBarcode(string strConnection, ProductBarcode objProductBarcode)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Both the product code and the barcode must match, so only that pair is
                    // removed and the product's other barcodes remain.
                    string strQuery = "DELETE FROM [ProductBarcodes] WHERE [fldProductCode] = @ProductCode AND [fldProductAltBarcodes] = @ProductAltBarcodes;";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = objProductBarcode.ProductCode;
                        // As in the inserts, the barcode text is bound as BigInt, so it has to be
                        // numeric for the delete to run.
                        scCommand.Parameters.Add("@ProductAltBarcodes", SqlDbType.BigInt).Value = objProductBarcode.ProductAltEANBarcode;

                        // The server delete runs synchronously here; the App.Database call below
                        // is the only awaited step.
                        intRowsAffected = scCommand.ExecuteNonQuery();

                        // When the server removes no rows, for example because the pair is not on
                        // the server, the copy in App.Database is left untouched.
                        if (intRowsAffected > 0)
                        {
                            await App.Database.DeleteProductBarcode(objProductBarcode);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // A result of 0 tells the caller that nothing matched on the server and nothing was
            // mirrored.
            return intRowsAffected;
        }
        /// <summary>
        /// Deletes the product barcode
        /// </summary>
        /// <param name="scConnection">Represents the sql data connection</param>
        /// <param name="objProductBarcode">Represents the product barcode</param>
        public async static Task<int> DeleteProductBarcode(SqlConnection scConnection, ProductBarcode objProductBarcode)
        {
            // This overload runs on the caller's connection and leaves it open; the delete and the
            // mirror step follow the same order as in the string overload.
            int intRowsAffected = 0;

            string strQuery = "DELETE FROM [ProductBarcodes] WHERE [fldProductCode] = @ProductCode AND [fldProductAltBarcodes] = @ProductAltBarcodes;";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = objProductBarcode.ProductCode;
                scCommand.Parameters.Add("@ProductAltBarcodes", SqlDbType.BigInt).Value = objProductBarcode.ProductAltEANBarcode;

                // The server delete is awaited here, so it does not block the calling thread.
                intRowsAffected = await scCommand.ExecuteNonQueryAsync();

                if (intRowsAffected > 0)
                {
                    await App.Database.DeleteProductBarcode(objProductBarcode);
                }
            }

            // Errors from either store are not caught and reach the caller through the Task.
            return intRowsAffected;
        }

        #endregion
        #endregion
    }
}
