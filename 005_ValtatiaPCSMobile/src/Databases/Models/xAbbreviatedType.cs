/*
 * Holds a full string paired with its abbreviated form and a type label. The rows are loaded from
 * [xAbbreviatedType] into a DataTable of the same name with no filter, so every row in the table
 * comes back.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class xAbbreviatedType : DBSQLGeneral
    {
        public string FullString { get; set; }
        public string AbbreviatedString { get; set; }
        public string AbbreviatedType { get; set; }

        public xAbbreviatedType()
        {
        }
        /// <summary>
        /// Reads only the three string columns; the query also selects AbbreviatedTypeID, but
        /// neither Ordinals nor this constructor reads it, so objects built from rows carry no ID.
        /// </summary>
        public xAbbreviatedType(DataRow drRow, Ordinals oOrds)
        {
            FullString = GetString(drRow, oOrds.FullString);
            AbbreviatedString = GetString(drRow, oOrds.AbbreviatedString);
            AbbreviatedType = GetString(drRow, oOrds.AbbreviatedType);
        }

        public static async Task<DataTable> GetxAbbreviatedTypeTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("xAbbreviatedType");
            string strQuery = "SELECT [AbbreviatedTypeID], [FullString], [AbbreviatedString], [AbbreviatedType] " +
                "FROM [xAbbreviatedType]";
            using (SqlCommand cmd = new SqlCommand(strQuery, cnn))
            {
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }
            return dtTable;
        }

        /// <summary>
        /// Positions found by column name once per table, so the row constructor can read each row
        /// by index.
        /// </summary>
        public class Ordinals
        {
            public readonly int FullString;
            public readonly int AbbreviatedString;
            public readonly int AbbreviatedType;

            public Ordinals(DataTable dtTable)
            {
                FullString = GetOrdinal(dtTable, "FullString");
                AbbreviatedString = GetOrdinal(dtTable, "AbbreviatedString");
                AbbreviatedType = GetOrdinal(dtTable, "AbbreviatedType");
            }
        }
    }
}
