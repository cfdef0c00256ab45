/*
 * Reads the key/value rows of the server's Config table into objects. GetSMSConfigTableAsync fills
 * a DataTable with the two columns. An Ordinals instance is built once from that table to hold
 * their column positions. The DataRow constructor then reads each row through those cached
 * positions, so the rows and the Ordinals must come from the same query.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Config table from SMS database.
    /// </summary>
    public class SMSConfig : DBSQLGeneral
    {
        // Properties
        public string ConfigKey { get; set; }
        public string ConfigValue { get; set; }

        // Constructors
        public SMSConfig() { }

        // Load from DataRow (for server-side data)
        public SMSConfig(DataRow drRow, Ordinals oOrds)
        {
            // Columns are read by cached position rather than by name, so oOrds must have been
            // built from the table this row belongs to.
            ConfigKey = GetString(drRow, oOrds.ConfigKey);
            ConfigValue = GetString(drRow, oOrds.ConfigValue);
        }

        // For server-side data
        public static async Task<DataTable> GetSMSConfigTableAsync(SqlConnection cnn)
        {
            // Create table
            DataTable dtTable = new DataTable("SMSConfig");

            // SQL string
            string strSQL = $"SELECT [fldConfigKey], [fldConfigValue] FROM [Config]";

            using (SqlCommand cmd = new SqlCommand(strSQL, cnn))
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    await daAdapter.FillAsync(dtTable);

            return dtTable;
        }

        // Ordinals class (column index cache)
        public class Ordinals
        {
            public readonly int ConfigKey;
            public readonly int ConfigValue;

            public Ordinals(DataTable dtTable)
            {
                ConfigKey = GetOrdinal(dtTable, "fldConfigKey");
                ConfigValue = GetOrdinal(dtTable, "fldConfigValue");
            }
        }
    }
}
