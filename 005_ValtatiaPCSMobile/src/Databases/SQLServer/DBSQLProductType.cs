/*
 * Loads the active product types whose fldProductTypeIsSubOp flag is 1, sorted by description,
 * into a DataTable. Three entry points run the same query: one opens and closes its own connection
 * from a string, one uses a caller's connection synchronously through SqlDataAdapter, and one uses
 * a caller's connection asynchronously through SqlDataTableReader. Only the string variant manages
 * a connection's lifetime.
 */
using System;
using System.Data;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLProductType
    {
        /// <summary>
        /// Fills a table named "ProductType" on a connection it opens and closes itself.
        /// </summary>
        public static DataTable GetProductTypeTable(string strConnection)
        {
            DataTable dtbl = new DataTable("ProductType");

            string strQry;

            // The WHERE clause keeps only rows whose fldProductTypeIsSubOp is 1, so the ISNULL
            // column is 1 in every returned row. Rows are sorted alphabetically by description
            // rather than by fldProductTypeOrder.
            strQry = @"SELECT fldProductTypeID, fldProductTypeDescription, fldProductTypeOrder, ISNULL(fldProductTypeIsSubOp, 0) as fldProductTypeIsSubOp "
             + $" FROM PRODUCTTYPE"
                + $" WHERE fldProductTypeActive = 1 AND fldProductTypeIsSubOp = 1"
                + $" ORDER BY fldProductTypeDescription ASC "
                ;


            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand(strQry, cnn))
                    {
                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                        {
                            daAdapter.Fill(dtbl);
                        }
                    }

                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl;
        }

        /// <summary>
        /// Same query and table as the string overload, but it runs on the caller's connection
        /// without opening or closing it.
        /// </summary>
        public static DataTable GetProductTypeTable(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("ProductType");

            string strQry;

            strQry = @"SELECT fldProductTypeID, fldProductTypeDescription, fldProductTypeOrder, ISNULL(fldProductTypeIsSubOp, 0) as fldProductTypeIsSubOp "
             + $" FROM PRODUCTTYPE"
                + $" WHERE fldProductTypeActive = 1 AND fldProductTypeIsSubOp = 1"
                + $" ORDER BY fldProductTypeDescription ASC "
                ;

            try
            {
                using (SqlCommand cmd = new SqlCommand(strQry, cnn))
                {
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    {
                        daAdapter.Fill(dtbl);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl;
        }

        /// <summary>
        /// Async form on the caller's connection. The returned DataTable is the one produced by
        /// SqlDataTableReader.GetDataTableAsync, which replaces the table created at the top of the
        /// method.
        /// </summary>
        public static async Task<DataTable> GetProductTypeTableAsync(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("ProductType");

            string strQry;

            strQry = @"SELECT fldProductTypeID, fldProductTypeDescription, fldProductTypeOrder, ISNULL(fldProductTypeIsSubOp, 0) as fldProductTypeIsSubOp "
             + $" FROM PRODUCTTYPE WHERE fldProductTypeActive = 1 AND fldProductTypeIsSubOp = 1"
                + $" ORDER BY fldProductTypeDescription ASC "
                ;

            using (SqlCommand cmd = new SqlCommand(strQry, cnn))
            {
                using (SqlDataTableReader daAdapter = new SqlDataTableReader(cmd))
                {
                    dtbl = await daAdapter.GetDataTableAsync();
                }
            }

            return dtbl;
        }
    }
}
