/*
 * Loads the LogType lookup table into a DataTable and turns each row into a PCSLogType. Callers
 * fetch the table with GetLogTypeTableAsync and build one Ordinals from it. They then pass each
 * DataRow with that Ordinals to the row constructor, so column positions are resolved once per
 * table instead of once per row.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class PCSLogType : DBSQLGeneral
    {
        public long fldLogTypeID { get; set; }
        public string fldLogTypeDescription { get; set; }
        public bool fldLogTypeActive { get; set; }
        public PCSLogType()
        {

        }
        public PCSLogType(DataRow drRow, Ordinals oOrds)
        {
            this.fldLogTypeID = GetLong(drRow, oOrds.fldLogTypeID);
            this.fldLogTypeDescription = GetString(drRow, oOrds.fldLogTypeDescription);
            this.fldLogTypeActive = GetBoolean(drRow, oOrds.fldLogTypeActive);
        }

        /// <summary>
        /// Has no WHERE clause, so it loads every log type, active or not. The returned DataTable
        /// is named "LogType" and is returned even when it is empty.
        /// </summary>
        public static async Task<DataTable> GetLogTypeTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("LogType");
            string strSelectSQL = "SELECT [fldLogTypeID],[fldLogTypeDescription],[fldLogTypeActive] FROM [LogType];";

            using (SqlCommand cmd = new SqlCommand(strSelectSQL, cnn))
            {
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    await daAdapter.FillAsync(dtTable);
            }

            return dtTable;
        }

        public class Ordinals
        {
            public readonly int fldLogTypeID;
            public readonly int fldLogTypeDescription;
            public readonly int fldLogTypeActive;

            /// <summary>
            /// Looks up each column position by name once; the table must come from a query that
            /// selects these three column names.
            /// </summary>
            public Ordinals(DataTable dtTable)
            {
                fldLogTypeID = GetOrdinal(dtTable, "fldLogTypeID");
                fldLogTypeDescription = GetOrdinal(dtTable, "fldLogTypeDescription");
                fldLogTypeActive = GetOrdinal(dtTable, "fldLogTypeActive");
            }
        }
    }
}
