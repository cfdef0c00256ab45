/*
 * Loads the active entries of the Size lookup table into a DataTable and maps each row to a
 * PCSSize that includes a decimal size value. GetSizeTableAsync supplies the table, one Ordinals
 * built from it resolves the column positions, and the row constructor reads each row through
 * those positions.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class PCSSize : DBSQLGeneral
    {
        public long SizeID { get; set; }
        public string SizeDescription { get; set; }
        public bool SizeActive { get; set; }
        public decimal SizeValue { get; set; }
        public PCSSize()
        {

        }
        /// <summary>
        /// The property names drop the fld prefix while the Ordinals fields keep it; this
        /// constructor is where the two are paired.
        /// </summary>
        public PCSSize(DataRow drRow, Ordinals oOrds)
        {
            this.SizeID = GetLong(drRow, oOrds.fldSizeID);
            this.SizeDescription = GetString(drRow, oOrds.fldSizeDescription);
            this.SizeActive = GetBoolean(drRow, oOrds.fldSizeActive);
            this.SizeValue = GetDecimal(drRow, oOrds.fldSizeValue);
        }

        /// <summary>
        /// Only rows with fldSizeActive = 1 are selected, so inactive sizes never reach the row
        /// constructor through this path. The table is named "Size" and is returned even when
        /// empty.
        /// </summary>
        public static async Task<DataTable> GetSizeTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("Size");
            string strSelectSQL = "SELECT [fldSizeID], [fldSizeDescription], [fldSizeActive], [fldSizeValue] FROM [Size] WHERE [fldSizeActive] = 1;";

            using (SqlCommand cmd = new SqlCommand(strSelectSQL, cnn))
            {
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    await daAdapter.FillAsync(dtTable);
            }

            return dtTable;
        }

        public class Ordinals
        {
            public readonly int fldSizeID;
            public readonly int fldSizeDescription;
            public readonly int fldSizeActive;
            public readonly int fldSizeValue;

            /// <summary>
            /// The table must contain all four column names, since each position is looked up by
            /// name.
            /// </summary>
            public Ordinals(DataTable dtTable)
            {
                fldSizeID = GetOrdinal(dtTable, "fldSizeID");
                fldSizeDescription = GetOrdinal(dtTable, "fldSizeDescription");
                fldSizeActive = GetOrdinal(dtTable, "fldSizeActive");
                fldSizeValue = GetOrdinal(dtTable, "fldSizeValue");
            }
        }
    }
}
