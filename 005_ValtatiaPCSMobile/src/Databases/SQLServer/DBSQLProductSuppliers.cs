/*
 * Reads and writes rows of the ProductSuppliers table, which links a product code to a supplier
 * code along with an order number, the supplier's own product code and an active flag.
 * AddProductSupplier is the upsert path: it calls GetProductSupplier to find the row's ID for the
 * product/supplier pair, then calls UpdateProductSuppliers when an ID is found and the async
 * InsertProductSuppliers when none is. The async methods run on a connection the caller passes in
 * and never open or close it. The synchronous insert instead builds, opens and closes its own
 * connection from a connection string.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public static class DBSQLProductSuppliers
    {
        /// <summary>
        /// Opens its own connection from the string, inserts one row and returns the count reported
        /// by ExecuteNonQuery. It does not look for an existing row for the same product and
        /// supplier; AddProductSupplier does that check.
        /// </summary>
        public static int InsertProductSuppliers(string strConnection, string strProductCode, string strSupplierCode, int intOrder, string strSupplierProductCode, bool blnIsActive)
        {
            int iReturn = 0;

            using (SqlConnection cnn = new SqlConnection(strConnection))
            {
                cnn.Open();

                // The supplier's product code is stored in ProductSuppliersCode. No
                // ProductSuppliersID value is supplied, so this statement does not set the ID that
                // GetProductSupplier later reads.
                string strQry = @"INSERT INTO [ProductSuppliers]([fldProductCode],[fldSupplierCode],[ProductSuppliersOrder],[ProductSuppliersCode],[ProductSuppliersIsActive]) VALUES(@ProductCode, @SupplierCode, @Order, @ProductSupplierCode, @IsActive);";

                using (SqlCommand cmd = new SqlCommand(strQry, cnn))
                {
                    cmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    cmd.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = strSupplierCode;
                    cmd.Parameters.Add("@Order", SqlDbType.Int).Value = intOrder;
                    cmd.Parameters.Add("@ProductSupplierCode", SqlDbType.NVarChar).Value = strSupplierProductCode;
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive;

                    iReturn = cmd.ExecuteNonQuery();
                }

                cnn.Close();
            }

            return iReturn;
        }
        /// <summary>
        /// Returns the ProductSuppliersID of the row matching both codes, or Guid.Empty when the
        /// scalar query gives null. The caller's connection is used as it is, so the caller decides
        /// when it is opened and closed.
        /// </summary>
        public static async Task<Guid> GetProductSupplier(SqlConnection scConnection, string strProductCode, string strSupplierCode)
        {
            object oReturn = null;
            Guid gResult = Guid.Empty;

            string strQry = "SELECT [ProductSuppliersID] " +
                            "FROM [ProductSuppliers] " +
                            "WHERE [fldProductCode] = @fldProductCode " +
                            "AND [fldSupplierCode] = @fldSupplierCode;";

            using (SqlCommand scCommand = new SqlCommand(strQry, scConnection))
            {
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@fldSupplierCode", SqlDbType.NVarChar).Value = strSupplierCode;

                // ExecuteScalarAsync yields only the first column of the first row, so if several
                // rows share the same pair, just one ID comes back.
                oReturn = await scCommand.ExecuteScalarAsync();

                // Guid.Empty is the "not found" signal that AddProductSupplier tests. A found
                // value is parsed from its string form.
                if (oReturn != null)
                {
                    gResult = Guid.Parse(oReturn.ToString());
                }
            }

            return gResult;
        }


        /// <summary>
        /// Upserts on the product/supplier pair. For example, if ("P1","S1") already has a row,
        /// only the order, the supplier product code and the active flag change on that row;
        /// otherwise a new row is inserted. Either way, the result is the count from the statement
        /// that ran.
        /// </summary>
        public static async Task<int> AddProductSupplier(SqlConnection scConnection, string strProductCode, string strSupplierCode, int intOrder, string strSupplierProductCode, bool blnIsActive)
        {
            Guid gProductSupplierId;
            int nResult = 0;

            gProductSupplierId = await GetProductSupplier(scConnection, strProductCode, strSupplierCode);

            // If exists update else insert
            if (gProductSupplierId != Guid.Empty)
            {
                nResult = await UpdateProductSuppliers(scConnection, gProductSupplierId, strProductCode, strSupplierCode, intOrder, strSupplierProductCode, blnIsActive);
            }
            else
            {
                // The SqlConnection argument picks the async overload, not the string-based
                // synchronous one.
                nResult = await InsertProductSuppliers(scConnection, strProductCode, strSupplierCode, intOrder, strSupplierProductCode, blnIsActive);
            }

            return nResult;
        }

        /// <summary>
        /// Same insert as the synchronous overload, but it runs on the caller's connection and
        /// awaits ExecuteNonQueryAsync.
        /// </summary>
        public static async Task<int> InsertProductSuppliers(SqlConnection scConnection, string strProductCode, string strSupplierCode, int intOrder, string strSupplierProductCode, bool blnIsActive)
        {
            string strQry;
            int nResult = 0;

            strQry = @"INSERT INTO [ProductSuppliers]([fldProductCode],[fldSupplierCode],[ProductSuppliersOrder],[ProductSuppliersCode],[ProductSuppliersIsActive]) VALUES(@ProductCode, @SupplierCode, @Order, @ProductSupplierCode, @IsActive);";

            using (SqlCommand scCommand = new SqlCommand(strQry, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = strSupplierCode;
                scCommand.Parameters.Add("@Order", SqlDbType.Int).Value = intOrder;
                scCommand.Parameters.Add("@ProductSupplierCode", SqlDbType.NVarChar).Value = strSupplierProductCode;
                scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive;

                nResult = await scCommand.ExecuteNonQueryAsync();
            }

            return nResult;
        }

        /// <summary>
        /// Rewrites all five data columns of the row with this ID, including both codes. When
        /// AddProductSupplier calls it, it passes the pair it just matched, so the codes stay the
        /// same.
        /// </summary>
        public static async Task<int> UpdateProductSuppliers(SqlConnection scConnection, Guid gProductSuppliersID, string strProductCode, string strSupplierCode, int intOrder, string strSupplierProductCode, bool blnIsActive)
        {
            string strQry;
            int nResult = 0;

            strQry = @"UPDATE [ProductSuppliers] SET " +
                        "[fldProductCode] = @fldProductCode" +
                        ",[fldSupplierCode] = @fldSupplierCode" +
                        ",[ProductSuppliersOrder] = @ProductSuppliersOrder" +
                        ",[ProductSuppliersCode] = @ProductSuppliersCode" +
                        ",[ProductSuppliersIsActive] = @ProductSuppliersIsActive " +
                        "WHERE [ProductSuppliersID] = @ProductSuppliersID;";

            using (SqlCommand scCommand = new SqlCommand(strQry, scConnection))
            {
                // This ID parameter feeds the WHERE clause. The other parameters supply the SET
                // values.
                scCommand.Parameters.Add("@ProductSuppliersID", SqlDbType.UniqueIdentifier).Value = gProductSuppliersID;

                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@fldSupplierCode", SqlDbType.NVarChar).Value = strSupplierCode;
                scCommand.Parameters.Add("@ProductSuppliersOrder", SqlDbType.Int).Value = intOrder;
                scCommand.Parameters.Add("@ProductSuppliersCode", SqlDbType.NVarChar).Value = strSupplierProductCode;
                scCommand.Parameters.Add("@ProductSuppliersIsActive", SqlDbType.Bit).Value = blnIsActive;

                nResult = await scCommand.ExecuteNonQueryAsync();
            }

            return nResult;
        }
    }

}
