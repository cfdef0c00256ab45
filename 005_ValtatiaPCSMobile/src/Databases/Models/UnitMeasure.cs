/*
 * Describes a unit of measure and loads the active ones from [UnitMeasure] into a DataTable named
 * UnitMeasure; rows are then turned into objects using one Ordinals built for the table.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using SQLite;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class UnitMeasure : DBSQLGeneral
    {
        /// <summary>
        /// The SQLite PrimaryKey attribute makes the code the key when this type is stored in a
        /// local SQLite table, so two units cannot share a code there.
        /// </summary>
        [PrimaryKey]
        public string fldUnitMeasure { get; set; }
        public bool fldUnitMeasureActive { get; set; }

        public UnitMeasure()
        {
        }

        public UnitMeasure(DataRow drRow, Ordinals oOrds)
        {
            fldUnitMeasure = GetString(drRow, oOrds.fldUnitMeasure);
            fldUnitMeasureActive = GetBoolean(drRow, oOrds.fldUnitMeasureActive, false);
        }

        /// <summary>
        /// Both selected columns match the names Ordinals looks up, so any change to the query must
        /// keep those names.
        /// </summary>
        public static async Task<DataTable> GetDataTable(SqlConnection scConnection)
        {
            string strQuery = "SELECT [fldUnitMeasure], [fldUnitMeasureActive] FROM [UnitMeasure] WHERE fldUnitMeasureActive = 1;";
            DataTable dtTable = new DataTable("UnitMeasure");
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scCommand))
                {
                    await sdaAdapter.FillAsync(dtTable);
                }
            }
            return dtTable;
        }

        public class Ordinals
        {
            public readonly int fldUnitMeasure;
            public readonly int fldUnitMeasureActive;

            public Ordinals(DataTable dtTable)
            {
                fldUnitMeasure = GetOrdinal(dtTable, "fldUnitMeasure");
                fldUnitMeasureActive = GetOrdinal(dtTable, "fldUnitMeasureActive");
            }
        }
    }
}
