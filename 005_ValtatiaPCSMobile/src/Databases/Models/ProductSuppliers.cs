/*
 * Loads active product-supplier links from the server and maps each row onto a ProductSuppliers
 * object. Each object holds the product and supplier codes, an order, a suppliers code, an active
 * flag and a price. GetDataTable fills a table named "ProductSuppliers", an Ordinals resolves
 * positions from it, and the row constructor reads each value by those positions.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductSuppliers : DBSQLGeneral
    {
        public Guid ProductSuppliersID { get; set; }
        public string ProductCode { get; set; }
        public string SupplierCode { get; set; }
        public int ProductSuppliersOrder { get; set; }
        public string ProductSuppliersCode { get; set; }
        public bool ProductSuppliersIsActive { get; set; }
        public decimal fldProductSupplierPrice { get; set; }

        public ProductSuppliers() { }
        /// <summary>
        /// The fldProductCode and fldSupplierCode columns feed the ProductCode and SupplierCode
        /// properties, so property names and column names differ for these two.
        /// </summary>
        public ProductSuppliers(System.Data.DataRow drRow, Ordinals oOrds)
        {
            ProductSuppliersID = GetGuid(drRow, oOrds.ProductSuppliersID);
            ProductCode = GetString(drRow, oOrds.fldProductCode);
            SupplierCode = GetString(drRow, oOrds.fldSupplierCode);
            ProductSuppliersOrder = GetInt(drRow, oOrds.ProductSuppliersOrder);
            ProductSuppliersCode = GetString(drRow, oOrds.ProductSuppliersCode);
            ProductSuppliersIsActive = GetBoolean(drRow, oOrds.ProductSuppliersIsActive);
            fldProductSupplierPrice = GetDecimal(drRow, oOrds.fldProductSupplierPrice);
        }

        #region Database Calls
        /// <summary>
        /// Selects every column, so the table's shape follows the server schema. The row
        /// constructor only needs the seven columns named in Ordinals to be present among them.
        /// </summary>
        public static async Task<DataTable> GetDataTable(SqlConnection scConnection)
        {
            string strSQLQuery = "SELECT * FROM [ProductSuppliers] WHERE [ProductSuppliersIsActive] = 1;";
            DataTable dtTable = new("ProductSuppliers");
            using (SqlCommand scCommand = new(strSQLQuery, scConnection))
            {
                using (SqlDataAdapter sdaAdapter = new(scCommand))
                {
                    await sdaAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }
        #endregion

        #region Ordinals Class
        /// <summary>
        /// Looks up by column name rather than fixed position, so extra or reordered columns from
        /// SELECT * do not shift what each field points to.
        /// </summary>
        public class Ordinals
        {
            public readonly int ProductSuppliersID, fldProductCode, fldSupplierCode, ProductSuppliersOrder, ProductSuppliersCode, ProductSuppliersIsActive, fldProductSupplierPrice;
            public Ordinals(DataTable dtTable)
            {
                ProductSuppliersID = GetOrdinal(dtTable, "ProductSuppliersID");
                fldProductCode = GetOrdinal(dtTable, "fldProductCode");
                fldSupplierCode = GetOrdinal(dtTable, "fldSupplierCode");
                ProductSuppliersOrder = GetOrdinal(dtTable, "ProductSuppliersOrder");
                ProductSuppliersCode = GetOrdinal(dtTable, "ProductSuppliersCode");
                ProductSuppliersIsActive = GetOrdinal(dtTable, "ProductSuppliersIsActive");
                fldProductSupplierPrice = GetOrdinal(dtTable, "fldProductSupplierPrice");
            }
        }
        #endregion
    }
}
