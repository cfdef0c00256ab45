/*
 * Reads active suppliers from SQL Server into a DataTable and turns its rows into Supplier
 * objects. A caller fills the table with GetSupplierTableAsync, builds one Ordinals from it so
 * column positions are found once, then passes each DataRow with that Ordinals to the row
 * constructor.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.SQLServer;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Supplier : DBSQLGeneral
    {
        public string SupplierCode { get; set; }
        public string SupplierName { get; set; }
        /// <summary>
        /// For name "North" and code "N01" this gives "North (N01)".
        /// </summary>
        public string Display => SupplierName + " (" + SupplierCode + ")";

        public Supplier()
        {
        }

        public Supplier(DataRow drRow, Ordinals oOrds)
        {
            SupplierCode = GetString(drRow, oOrds.SupplierCode);
            SupplierName = GetString(drRow, oOrds.SupplierName);
        }

        public class Ordinals
        {
            /// <summary>
            /// Column positions for the two supplier fields, set once per table and reused for
            /// every row.
            /// </summary>
            public readonly int SupplierCode, SupplierName;

            public Ordinals(DataTable dtTable)
            {
                SupplierCode = GetOrdinal(dtTable, "fldSupplierCode");
                SupplierName = GetOrdinal(dtTable, "fldSupplierName");
            }
        }

        public static async Task<DataTable> GetSupplierTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("Supplier");
            // Returns only active suppliers and only the two columns that Ordinals looks up.
            string sSQL = "SELECT [fldSupplierCode], [fldSupplierName] FROM [Supplier] WHERE [fldSupplierActive] = 1;";
            // The command and adapter are disposed once the fill ends; the connection stays owned
            // by the caller.
            using (var cmd = new SqlCommand(sSQL, cnn))
            using (var daAdapter = new SqlDataAdapter(cmd))
                await daAdapter.FillAsync(dtTable);
            return dtTable;
        }
    }
}
