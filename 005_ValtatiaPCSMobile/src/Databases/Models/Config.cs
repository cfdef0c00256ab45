/*
 * Reads the CONFIG key/value table from SQL Server and maps each row to a Config object, either
 * from a filled DataTable or straight from an open SqlDataReader. Each source has its own Ordinals
 * constructor, which looks up column positions by name once so that building each row only
 * indexes. Key and value come from the fld-prefixed columns while the description column has no
 * prefix, so the names in the query and in Ordinals must change together.
 */
using System.Data;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Config : DBSQLGeneral
    {
        #region Class Properties

        public string ConfigKey { get; set; }

        public string ConfigValue { get; set; }

        public string ConfigDescription { get; set; }

        #endregion

        #region Constructors

        public Config()
        {
        }

        /// <summary>
        /// Creates a new instance from given reader
        /// </summary>
        public Config(SqlDataReader drReader, Ordinals oOrds)
        {
            // Expects the reader to be positioned on a row and the ordinals to have been taken
            // from the same reader.
            this.ConfigKey = DBSQLGeneral.GetString(drReader, oOrds.ConfigKey);
            this.ConfigValue = DBSQLGeneral.GetString(drReader, oOrds.ConfigValue);
            this.ConfigDescription = DBSQLGeneral.GetString(drReader, oOrds.ConfigDescription);
        }

        /// <summary>
        /// Creates a new instance from given data row
        /// </summary>
        public Config(DataRow drRow, Ordinals oOrds)
        {
            this.ConfigKey = DBSQLGeneral.GetString(drRow, oOrds.ConfigKey);
            this.ConfigValue = DBSQLGeneral.GetString(drRow, oOrds.ConfigValue);
            this.ConfigDescription = DBSQLGeneral.GetString(drRow, oOrds.ConfigDescription);
        }

        #endregion

        #region Database Methods

        public static async Task<DataTable> GetConfigTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("Config");

            // There is no filter or ORDER BY, so every row comes back in whatever order the server
            // returns.
            string strStatement = "SELECT [fldConfigKey], [fldConfigValue], [ConfigDescription] FROM [CONFIG]";

            using (SqlCommand cmd = new SqlCommand(strStatement, cnn))
            using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
            {
                await daAdapter.FillAsync(dtTable);
            }

            return dtTable;
        }

        #endregion

        #region Ordinals

        public class Ordinals
        {
            public readonly int ConfigKey;
            public readonly int ConfigValue;
            public readonly int ConfigDescription;

            public Ordinals(DataTable dtTable)
            {
                this.ConfigKey = DBSQLGeneral.GetOrdinal(dtTable, "fldConfigKey");
                this.ConfigValue = DBSQLGeneral.GetOrdinal(dtTable, "fldConfigValue");
                // GetOrdinal is called unqualified here and still resolves to the inherited static
                // helper, because Ordinals is nested inside a class that derives from
                // DBSQLGeneral.
                this.ConfigDescription = GetOrdinal(dtTable, "ConfigDescription");
            }

            public Ordinals(SqlDataReader drReader)
            {
                this.ConfigKey = DBSQLGeneral.GetOrdinal(drReader, "fldConfigKey");
                this.ConfigValue = DBSQLGeneral.GetOrdinal(drReader, "fldConfigValue");
                this.ConfigDescription = GetOrdinal(drReader, "ConfigDescription");
            }
        }

        #endregion
    }
}
