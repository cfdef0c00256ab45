/*
 * Loads the active rows of the Product table (ProductInactive = 0) into a DataTable named
 * SMSProduct, in three ways. The first takes a connection string and opens and disposes its own
 * connection. The second uses a connection the caller supplies. The third runs asynchronously
 * through the SqlDataTableReader helper. Both synchronous variants select the same eleven columns,
 * and the async one adds PriceLvl1 through PriceLvl20. Every method is static and shares no state,
 * so they can be called in any order.
 */
using System;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.Models;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLSMSProduct
    {
        public static DataTable GetSMSProductTable(string strConnection)
        {
            DataTable tblProduct = new DataTable("SMSProduct");

            // The filter on ProductInactive = 0 means the ProductInactive column of every returned
            // row holds 0, and rows where it is NULL are excluded too.
            string strQuery = "SELECT [ProductID],[ProductPLUCode],[ProductDescription],[ProductPrice],[ProductInactive], " +
                                 "[ProductWeightBased],[ProductLocationID],[ProductWeight],[ProductTypeOrder],[ProductCost], " +
                                 "[ProductEANBarcode] " +
                                 "FROM [Product] WHERE [ProductInactive] = 0";

            try
            {
                // The connection is created, opened and disposed here, so callers pass only a
                // connection string, and the using block disposes it even when Fill throws.
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand(strQuery, cnn, null))
                    {
                        using (SqlDataAdapter adpView = new SqlDataAdapter(cmd))
                        {
                            adpView.Fill(tblProduct);
                        }
                    }

                    cnn.Close();
                }
            }
            catch(Exception ex)
            {
                // A failure in opening, querying or filling is rethrown to the caller, so no
                // partially filled table is returned.
                throw ex;
            }

            return tblProduct;
        }

        /// <summary>
        /// Works on a connection owned by the caller, which is neither opened nor closed here, so
        /// the caller controls its state and lifetime.
        /// </summary>
        public static DataTable GetSMSProductTable(SqlConnection cnn)
        {
            DataTable tblProduct = new DataTable("SMSProduct");

            string strQuery = "SELECT [ProductID],[ProductPLUCode],[ProductDescription],[ProductPrice],[ProductInactive], " +
                                 "[ProductWeightBased],[ProductLocationID],[ProductWeight],[ProductTypeOrder],[ProductCost], " +
                                 "[ProductEANBarcode] " +
                                 "FROM [Product] WHERE [ProductInactive] = 0";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strQuery, cnn, null))
                {
                    using (SqlDataAdapter adpView = new SqlDataAdapter(cmd))
                    {
                        adpView.Fill(tblProduct);
                    }
                }
            }
            catch(Exception ex)
            {
                throw ex;
            }

            return tblProduct;
        }

        public static async Task<DataTable> GetSMSProductTableAsync(SqlConnection cnn)
        {
            DataTable tblProduct = new DataTable("SMSProduct");

            // Same filter and base columns as the synchronous versions, plus twenty price-level
            // columns, PriceLvl1 to PriceLvl20.
            string sqlQuery = "SELECT [ProductID],[ProductPLUCode],[ProductDescription],[ProductPrice],[ProductInactive], " +
                              "[ProductWeightBased],[ProductLocationID],[ProductWeight],[ProductTypeOrder],[ProductCost], " +
                              "[ProductEANBarcode], [PriceLvl1], [PriceLvl2], [PriceLvl3], [PriceLvl4], [PriceLvl5], [PriceLvl6], "+
                              "[PriceLvl7], [PriceLvl8], [PriceLvl9], [PriceLvl10], [PriceLvl11], [PriceLvl12], [PriceLvl13], [PriceLvl14], [PriceLvl15], "+
                              "[PriceLvl16], [PriceLvl17], [PriceLvl18], [PriceLvl19], [PriceLvl20] "+
                              "FROM [Product] WHERE [ProductInactive] = 0";

            // Unlike the synchronous versions there is no catch block, so any exception surfaces
            // through the awaited task.
            using (SqlCommand cmd = new SqlCommand(sqlQuery, cnn, null))
            {
                using (Valtatia.PCS.Mobile.Helpers.SqlDataTableReader daAdapter = new Valtatia.PCS.Mobile.Helpers.SqlDataTableReader(cmd))
                {
                    // The empty SMSProduct table created above is discarded and replaced by
                    // whatever table the helper returns.
                    tblProduct = await daAdapter.GetDataTableAsync();
                }
            }

            return tblProduct;
        }
    }
}
