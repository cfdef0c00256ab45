/*
 * Loads product types from the server and maps each row onto a ProductType with id, description,
 * order and a nullable sub-op flag. The caller fills a table with GetProductTypeTableAsync, builds
 * an Ordinals from it, and constructs one object per row.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductType : DBSQLGeneral
    {
        public int ProductTypeID { get; set; }
        public string ProductTypeDescription { get; set; }
        public int ProductTypeOrder { get; set; }
        public bool? ProductTypeIsSubOp { get; set; }


        public ProductType() { }
        public ProductType(System.Data.DataRow drRow, Ordinals oOrds)
        {
            ProductTypeID = GetInt(drRow, oOrds.ProductTypeID);
            ProductTypeDescription = GetString(drRow, oOrds.ProductTypeDescription);
            ProductTypeOrder = GetInt(drRow, oOrds.ProductTypeOrder);

            ProductTypeIsSubOp = GetBooleanNullable(drRow, oOrds.ProductTypeIsSubOp);
        }

        #region Database Calls
        /// <summary>
        /// Returns only active types whose fldProductTypeIsSubOp is 1, sorted by description.
        /// Because of that filter, the ISNULL never turns a NULL into 0 here, and every returned
        /// row carries 1.
        /// </summary>
        public static async Task<DataTable> GetProductTypeTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new("ProductType");
            string strSql = "SELECT fldProductTypeID, fldProductTypeDescription, fldProductTypeOrder, ISNULL(fldProductTypeIsSubOp, 0) as fldProductTypeIsSubOp  FROM PRODUCTTYPE WHERE fldProductTypeActive = 1 " +
                "AND fldProductTypeIsSubOp = 1 ORDER BY fldProductTypeDescription ASC ";

            using (SqlCommand cmd = new(strSql, cnn))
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
        /// Maps the server's fld-prefixed column names onto the shorter field names used by the
        /// properties.
        /// </summary>
        public class Ordinals
        {
            public readonly int ProductTypeID, ProductTypeDescription, ProductTypeOrder, ProductTypeIsSubOp;
            public Ordinals(DataTable dtTable)
            {
                ProductTypeID = GetOrdinal(dtTable, "fldProductTypeID");
                ProductTypeDescription = GetOrdinal(dtTable, "fldProductTypeDescription");
                ProductTypeOrder = GetOrdinal(dtTable, "fldProductTypeOrder");
                ProductTypeIsSubOp = GetOrdinal(dtTable, "fldProductTypeIsSubOp");
            }
        }
        #endregion
    }
}
