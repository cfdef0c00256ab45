/*
 * Reads skip bin numbers and descriptions from the server's SkipBin table. GetSkipBinTableAsync
 * fills a DataTable with the two columns, Ordinals caches their positions once per table, and the
 * DataRow constructor reads each row through that cache.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class SkipBin : DBSQLGeneral
    {
        // Properties
        public string SkipBinNo { get; set; }
        public string SkipBinDescription { get; set; }
        public long PalletID { get; set; }

        // Constructors
        public SkipBin() { }

        // Load from DataRow (for server-side data)
        public SkipBin(DataRow drRow, Ordinals oOrds)
        {
            // Only the number and description are read; PalletID is not among the selected
            // columns.
            SkipBinNo = GetString(drRow, oOrds.SkipBinNo);
            SkipBinDescription = GetString(drRow, oOrds.SkipBinDescription);
        }

        // For server-side data
        public static async Task<DataTable> GetSkipBinTableAsync(SqlConnection cnn)
        {
            // Create table
            DataTable dtTable = new DataTable("SKIPBIN");

            // SQL string
            string strSQL = $"SELECT [SkipBinNo], [SkipBinDescription] FROM [SkipBin]";

            using (SqlCommand cmd = new SqlCommand(strSQL, cnn))
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    await daAdapter.FillAsync(dtTable);

            return dtTable;
        }

        // Ordinals class (column index cache)
        public class Ordinals
        {
            public readonly int SkipBinNo;
            public readonly int SkipBinDescription;

            public Ordinals(DataTable dtTable)
            {
                // nameof yields the field names, which match the selected column names, so
                // renaming these fields changes the column looked up.
                SkipBinNo = GetOrdinal(dtTable, nameof(SkipBinNo));
                SkipBinDescription = GetOrdinal(dtTable, nameof(SkipBinDescription));
            }
        }
    }
}
