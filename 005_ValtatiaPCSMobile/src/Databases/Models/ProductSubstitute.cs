/*
 * Loads active product substitutions from the server, each linking a product to a substitute
 * product with a sort order, and maps rows onto ProductSubstitute objects.
 * GetProductSubstituteTable fills a table, and an Ordinals built from it resolves column
 * positions. The row constructor then reads each value by position through the inherited Get
 * helpers, including the Guid and both timestamps.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductSubstitute : DBSQLGeneral
    {
        public Guid ProductSubstituteID { get; set; }
        public int ProductID { get; set; }
        public string ProductCode { get; set; }
        public int SubstituteOrder { get; set; }
        public int SubstituteID { get; set; }
        public string SubstituteCode { get; set; }
        public bool ProductSubstituteActive { get; set; }
        public DateTime Created { get; set; }
        public DateTime Modified { get; set; }

        public ProductSubstitute() { }
        public ProductSubstitute(System.Data.DataRow drRow, Ordinals oOrds)
        {
            ProductSubstituteID = GetGuid(drRow, oOrds.ProductSubstituteID);
            ProductID = GetInt(drRow, oOrds.ProductID);
            ProductCode = GetString(drRow, oOrds.ProductCode);
            SubstituteOrder = GetInt(drRow, oOrds.SubstituteOrder);
            SubstituteID = GetInt(drRow, oOrds.SubstituteID);
            SubstituteCode = GetString(drRow, oOrds.SubstituteCode);
            ProductSubstituteActive = GetBoolean(drRow, oOrds.ProductSubstituteActive);
            Created = GetDateTime(drRow, oOrds.Created);
            Modified = GetDateTime(drRow, oOrds.Modified);
        }

        #region Database Calls
        /// <summary>
        /// Joins Product twice: once on ProductID to supply ProductCode and once on SubstituteID to
        /// supply SubstituteCode, both taken from ProductPLUCode. The inner joins drop any
        /// substitution whose product or substitute has no Product row. Rows come back ascending by
        /// SubstituteOrder across all products, so each product's substitutes appear in
        /// SubstituteOrder order.
        /// </summary>
        public static async Task<DataTable> GetProductSubstituteTable(SqlConnection cnn)
        {
            DataTable dtTable = new("ProductSubstitute");
            string strSqlQuery = "SELECT ps.ProductSubstituteID, ps.ProductID, p.ProductPLUCode AS ProductCode, ps.SubstituteOrder, ps.SubstituteID, p2.ProductPLUCode AS SubstituteCode, " +
                "ps.ProductSubstituteActive, ps.Created, ps.Modified FROM ProductSubstitute AS ps INNER JOIN Product AS p ON p.ProductID = ps.ProductID " +
                "INNER JOIN Product AS p2 ON p2.ProductID = ps.SubstituteID WHERE ps.ProductSubstituteActive = 1 ORDER BY ps.SubstituteOrder ASC;";
            using (SqlCommand cmd = new(strSqlQuery, cnn))
            {
                using (SqlDataAdapter daAdapter = new(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }
        #endregion

        #region Ordinals Class
        /// <summary>
        /// ProductCode and SubstituteCode are aliases produced by the query, not columns of the
        /// ProductSubstitute table itself. These names therefore resolve only on a table built by
        /// GetProductSubstituteTable.
        /// </summary>
        public class Ordinals
        {
            public readonly int ProductSubstituteID, ProductID, ProductCode, SubstituteOrder, SubstituteID, SubstituteCode, ProductSubstituteActive, Created, Modified;

            public Ordinals(DataTable dtTable)
            {
                ProductSubstituteID = GetOrdinal(dtTable, "ProductSubstituteID");
                ProductID = GetOrdinal(dtTable, "ProductID");
                ProductCode = GetOrdinal(dtTable, "ProductCode");
                SubstituteOrder = GetOrdinal(dtTable, "SubstituteOrder");
                SubstituteID = GetOrdinal(dtTable, "SubstituteID");
                SubstituteCode = GetOrdinal(dtTable, "SubstituteCode");
                ProductSubstituteActive = GetOrdinal(dtTable, "ProductSubstituteActive");
                Created = GetOrdinal(dtTable, "Created");
                Modified = GetOrdinal(dtTable, "Modified");
            }
        }
        #endregion
    }
}
