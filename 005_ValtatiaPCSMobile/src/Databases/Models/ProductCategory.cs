/*
 * Loads active product categories from the server into a DataTable and turns each row into a
 * ProductCategory object. A caller first fetches the table with ProductCategories, then builds one
 * Ordinals from that table. It then passes each DataRow with those ordinals to the row
 * constructor, which reads every column by position through the inherited Get helpers.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Runtime.ConstrainedExecution;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductCategory : DBSQLGeneral
    {
        public long fldProductCategoryID { get; set; }
        public string? fldProductCategoryDescription { get; set; }
        public bool fldProductCategoryActive { get; set; }
        public int ProductCategorySortOrder { get; set; }
        public string? ProductCategoryDescription { get; set; }
        public decimal ProductID { get; set; }
        public bool ProductCategoryActive { get; set; }
        public int fldProductCategoryGroup { get; set; }

        public ProductCategory() { }
        /// <summary>
        /// Each property is filled from the column index held in oOrds, so the Ordinals must come
        /// from a table with the same column names as this row's table. The table built by
        /// ProductCategories selects all eight columns read here.
        /// </summary>
        public ProductCategory(DataRow drRow, Ordinals oOrds)
        {
            fldProductCategoryID = GetLong(drRow, oOrds.fldProductCategoryID);
            fldProductCategoryDescription = GetString(drRow, oOrds.fldProductCategoryDescription);
            fldProductCategoryActive = GetBoolean(drRow, oOrds.fldProductCategoryActive);
            ProductCategorySortOrder = GetInt(drRow, oOrds.ProductCategorySortOrder);
            ProductCategoryDescription = GetString(drRow, oOrds.ProductCategoryDescription);
            ProductID = GetDecimal(drRow, oOrds.ProductID);
            ProductCategoryActive = GetBoolean(drRow, oOrds.ProductCategoryActive);
            fldProductCategoryGroup = GetInt(drRow, oOrds.fldProductCategoryGroup);
        }

        #region Web Service Calls
        /// <summary>
        /// The query is handed to the inherited two-argument GetDataTable with the caller's
        /// connection. Only rows whose fldProductCategoryActive is 1 come back; the second flag,
        /// ProductCategoryActive, is not filtered and is loaded as stored.
        /// </summary>
        public static async Task<DataTable> ProductCategories(SqlConnection scConnection)
        {
            string strSQlQuery = "SELECT [fldProductCategoryID], [fldProductCategoryDescription], [fldProductCategoryActive], [ProductCategorySortOrder], [ProductCategoryDescription], [ProductID], [ProductCategoryActive], [fldProductCategoryGroup]" +
                "FROM [ProductCategory] WHERE [fldProductCategoryActive] = 1";
            return await GetDataTable(scConnection, strSQlQuery);
        }
        #endregion

        #region Ordinals Class
        /// <summary>
        /// Resolves each column's position once per table, so building many rows reads by index
        /// instead of looking up a name on every row.
        /// </summary>
        public class Ordinals
        {
            public readonly int fldProductCategoryID, fldProductCategoryDescription, fldProductCategoryActive,
                ProductCategorySortOrder, ProductCategoryDescription, ProductID, ProductCategoryActive, fldProductCategoryGroup;
            public Ordinals(DataTable dtTable)
            {
                fldProductCategoryID = GetOrdinal(dtTable, "fldProductCategoryID");
                fldProductCategoryDescription = GetOrdinal(dtTable, "fldProductCategoryDescription");
                fldProductCategoryActive = GetOrdinal(dtTable, "fldProductCategoryActive");
                ProductCategorySortOrder = GetOrdinal(dtTable, "ProductCategorySortOrder");
                ProductCategoryDescription = GetOrdinal(dtTable, "ProductCategoryDescription");
                ProductID = GetOrdinal(dtTable, "ProductID");
                ProductCategoryActive = GetOrdinal(dtTable, "ProductCategoryActive");
                fldProductCategoryGroup = GetOrdinal(dtTable, "fldProductCategoryGroup");
            }
        }
        #endregion
    }
}
