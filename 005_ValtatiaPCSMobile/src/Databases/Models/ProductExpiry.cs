/*
 * Reads the whole ProductExpiry table from the server and maps each row onto an object holding a
 * product code, a fresh flag, a package code and a best-before offset. The static GetDataTable
 * fills a table named "ProductExpiry" with no filter, and an Ordinals built from it supplies
 * column positions. The row constructor reads each value through the inherited Get helpers, and
 * Compare tells whether two instances hold the same four values.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductExpiry : DBSQLGeneral
    {
        public string fldProductCode { get; set; }
        public bool fldProductFresh { get; set; }
        public string fldPackageCode { get; set; }
        public int fldProductBestBeforeOffset { get; set; }

        public ProductExpiry() { }
        public ProductExpiry(System.Data.DataRow drRow, Ordinals oOrds)
        {
            fldProductCode = GetString(drRow, oOrds.fldProductCode);
            fldProductFresh = GetBoolean(drRow, oOrds.fldProductFresh);
            fldPackageCode = GetString(drRow, oOrds.fldPackageCode);
            fldProductBestBeforeOffset = GetInt(drRow, oOrds.fldProductBestBeforeOffset);
        }

        #region Methods
        /// <summary>
        /// Returns true only when all four fields match. Strings use C# ordinal equality, so a
        /// difference in letter case counts as a change and two null codes count as equal. A null
        /// peItem throws on the first field access.
        /// </summary>
        public bool Compare(ProductExpiry peItem)
        {
            return fldProductCode == peItem.fldProductCode && fldProductFresh == peItem.fldProductFresh
                && fldPackageCode == peItem.fldPackageCode && fldProductBestBeforeOffset == peItem.fldProductBestBeforeOffset;
        }
        #endregion

        #region Database Calls
        /// <summary>
        /// Takes one argument, so it is a separate overload from the inherited two-argument
        /// GetDataTable that other models use. The command and adapter are disposed as soon as the
        /// fill completes.
        /// </summary>
        public static async Task<DataTable> GetDataTable(SqlConnection scConnection)
        {
            DataTable dtTable = new("ProductExpiry");

            string strSqlQuery = "SELECT [fldProductCode], [fldProductFresh], [fldPackageCode], [fldProductBestBeforeOffset] FROM [ProductExpiry];";
            using (SqlCommand scCommand = new(strSqlQuery, scConnection))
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
        public class Ordinals
        {
            public readonly int fldProductCode, fldProductFresh, fldPackageCode, fldProductBestBeforeOffset;
            public Ordinals(DataTable dtTable)
            {
                fldProductCode = GetOrdinal(dtTable, "fldProductCode");
                fldProductFresh = GetOrdinal(dtTable, "fldProductFresh");
                fldPackageCode = GetOrdinal(dtTable, "fldPackageCode");
                fldProductBestBeforeOffset = GetOrdinal(dtTable, "fldProductBestBeforeOffset");
            }
        }
        #endregion
    }
}
