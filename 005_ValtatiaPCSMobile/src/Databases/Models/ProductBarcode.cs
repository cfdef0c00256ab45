/*
 * Holds one alternate barcode for a product, together with the supplier it belongs to and that
 * supplier's price, and loads these rows from SQL Server. GetProductBarcodeTableAsync returns the
 * raw table. A caller builds one Ordinals from it and passes it with each row to the row
 * constructor, which reads the five columns by index.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductBarcode : DBSQLGeneral
    {
        // Properties
        public string ProductCode { get; set; }
        /// <summary>
        /// Filled from the fldProductAltBarcodes column.
        /// </summary>
        public string ProductAltEANBarcode { get; set; }
        public string ProductAltSupplier { get; set; }
        public string ProductAltSupplierCode { get; set; }
        /// <summary>
        /// Non-nullable decimal named after its source column.
        /// </summary>
        public decimal fldProductSupplierPrice { get; set; }

        // Constructor
        public ProductBarcode() { }

        /// <summary>
        /// Uses an Ordinals built from the same table as drRow.
        /// </summary>
        public ProductBarcode(DataRow drRow, Ordinals oOrds)
        {
            ProductCode = GetString(drRow, oOrds.ProductCode);
            ProductAltEANBarcode = GetString(drRow, oOrds.ProductAltEANBarcode);
            ProductAltSupplier = GetString(drRow, oOrds.ProductAltSupplier);
            ProductAltSupplierCode = GetString(drRow, oOrds.ProductAltSupplierCode);
            fldProductSupplierPrice = GetDecimal(drRow, oOrds.fldProductSupplierPrice);
        }

        public static async Task<DataTable> GetProductBarcodeTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("ProductBarcode");
            // The inner join keeps only barcodes whose product exists and is active, so barcodes
            // of deactivated products are left out.
            string strSql = @"SELECT [ProductBarcodes].fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode, fldProductSupplierPrice FROM [ProductBarcodes] INNER JOIN [PRODUCT] ON [PRODUCT].fldProductCode = [ProductBarcodes].fldProductCode WHERE [PRODUCT].fldProductActive = 1; ";

            // No CommandTimeout is set here, unlike the full product read.
            using (SqlCommand cmd = new SqlCommand(strSql, cnn, null))
            {
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }

        // Ordinals class
        public class Ordinals
        {
            public readonly int ProductCode;
            public readonly int ProductAltEANBarcode;
            public readonly int ProductAltSupplier;
            public readonly int ProductAltSupplierCode;
            public readonly int fldProductSupplierPrice;

            public Ordinals(DataTable dtTable)
            {
                // The SELECT qualifies fldProductCode with [ProductBarcodes], so the result holds
                // a single column of that name for this lookup to find.
                ProductCode = GetOrdinal(dtTable, "fldProductCode");
                ProductAltEANBarcode = GetOrdinal(dtTable, "fldProductAltBarcodes");
                ProductAltSupplier = GetOrdinal(dtTable, "fldProductAltSupplier");
                ProductAltSupplierCode = GetOrdinal(dtTable, "fldProductAltSupplierCode");
                fldProductSupplierPrice = GetOrdinal(dtTable, "fldProductSupplierPrice");
            }
        }
    }
}
