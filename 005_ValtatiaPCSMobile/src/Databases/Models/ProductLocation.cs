/*
 * Loads active product locations from the server, sorted by ProductLocationID, and maps each row
 * to a ProductLocation with id, description and active flag. The caller fills a table with
 * GetProductLocationTableAsync and builds one Ordinals from it. It then constructs one object per
 * row, reading by those column positions.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductLocation : DBSQLGeneral
    {
        public int ProductLocationID { get; set; }
        public string ProductLocationDescription { get; set; }
        public bool ProductLocationActive { get; set; }

        public ProductLocation() { }
        public ProductLocation(System.Data.DataRow drRow, Ordinals oOrds)
        {
            ProductLocationID = GetInt(drRow, oOrds.ProductLocationID);
            ProductLocationDescription = GetString(drRow, oOrds.ProductLocationDescription);
            ProductLocationActive = GetBoolean(drRow, oOrds.ProductLocationActive);
        }

        #region Database Calls
        /// <summary>
        /// Uses the connection it is given and disposes only its own command and adapter. Because
        /// inactive rows are filtered out, ProductLocationActive is true on every row returned
        /// here.
        /// </summary>
        public static async Task<DataTable> GetProductLocationTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new("ProductLocation");
            string strSql = "SELECT [ProductLocationID],[ProductLocationDescription],[ProductLocationActive] FROM [ProductLocation] " +
                "WHERE [ProductLocationActive] = 1 ORDER BY [ProductLocationID];";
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
        /// The names looked up here match the query's selected column names exactly, so this
        /// Ordinals fits tables built by GetProductLocationTableAsync.
        /// </summary>
        public class Ordinals
        {
            public readonly int ProductLocationID, ProductLocationDescription, ProductLocationActive;
            public Ordinals(DataTable dtTable)
            {
                ProductLocationID = GetOrdinal(dtTable, "ProductLocationID");
                ProductLocationDescription = GetOrdinal(dtTable, "ProductLocationDescription");
                ProductLocationActive = GetOrdinal(dtTable, "ProductLocationActive");
            }
        }
        #endregion
    }
}
