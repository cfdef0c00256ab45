/*
 * Loads the configuration rows for one machine name from the xLocalConfig table into a DataTable,
 * and turns rows of such a table into typed objects. A caller first fills the table with
 * GetxLocalConfigTable. It then builds one Ordinals from that table so each column position is
 * looked up by name only once. Each DataRow is then passed, with that Ordinals, to the row
 * constructor. All column reads and position lookups go through the GetGuid, GetString, GetLong
 * and GetOrdinal helpers that the shown code calls without defining.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class xLocalConfig : DBSQLGeneral
    {
        #region Properties

        public Guid LocalConfigID { get; set; }
        public string LocalConfigKey { get; set; }
        public string LocalConfigValue { get; set; }
        public string LocalConfigDescription { get; set; }
        public string LocalConfigMachine { get; set; }
        public long EmployeeID { get; set; }
        public string LocalConfigGroup { get; set; }

        #endregion Properties

        #region Constructors

        public xLocalConfig() { }

        /// <summary>
        /// Copies one row into the properties by column position. The Ordinals must be built from
        /// the table this row belongs to, or the stored indexes will select the wrong columns.
        /// </summary>
        public xLocalConfig(DataRow drRow, Ordinals oOrds)
        {
            LocalConfigID = GetGuid(drRow, oOrds.LocalConfigID);
            LocalConfigKey = GetString(drRow, oOrds.LocalConfigKey);
            LocalConfigValue = GetString(drRow, oOrds.LocalConfigValue);
            LocalConfigDescription = GetString(drRow, oOrds.LocalConfigDescription);
            LocalConfigMachine = GetString(drRow, oOrds.LocalConfigMachine);
            EmployeeID = GetLong(drRow, oOrds.EmployeeID);
            LocalConfigGroup = GetString(drRow, oOrds.LocalConfigGroup);
        }

        #endregion Constructors

        #region Static Methods

        /// <summary>
        /// Returns only rows whose LocalConfigMachine equals the given name. The name is sent as an
        /// NVarChar parameter rather than joined into the SQL text. When nothing matches, the
        /// caller gets back an empty table named "xLocalConfig".
        /// </summary>
        public static async Task<DataTable> GetxLocalConfigTable(SqlConnection cnn, string strLocalConfigMachine)
        {
            DataTable dtTable = new DataTable("xLocalConfig");

            string strSql = @"SELECT [LocalConfigID],[LocalConfigKey],[LocalConfigValue],[LocalConfigDescription],[LocalConfigMachine],[EmployeeID],[LocalConfigGroup] FROM [xLocalConfig] WHERE LocalConfigMachine = @LocalConfigMachine;";

            using (SqlCommand cmd = new SqlCommand(strSql, cnn))
            {
                cmd.Parameters.Add("@LocalConfigMachine", SqlDbType.NVarChar).Value = strLocalConfigMachine;
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }

            }

            return dtTable;
        }

        #endregion Static Methods

        #region Supporting Classes 
        /// <summary>
        /// Holds the column index for each property, resolved by name from one DataTable. The
        /// fields are readonly, so the indexes are fixed once the constructor has run.
        /// </summary>
        public class Ordinals
        {
            #region Members

            /// <summary>
            /// Starts at -1 and is replaced by whatever GetOrdinal returns for the column name.
            /// </summary>
            public readonly int LocalConfigID = -1;
            public readonly int LocalConfigKey = -1;
            public readonly int LocalConfigValue = -1;
            public readonly int LocalConfigDescription = -1;
            public readonly int LocalConfigMachine = -1;
            public readonly int EmployeeID = -1;
            public readonly int LocalConfigGroup = -1;

            #endregion Members

            #region Constructors

            public Ordinals(DataTable dtTable)
            {
                LocalConfigID = GetOrdinal(dtTable, "LocalConfigID");
                LocalConfigKey = GetOrdinal(dtTable, "LocalConfigKey");
                LocalConfigValue = GetOrdinal(dtTable, "LocalConfigValue");
                LocalConfigDescription = GetOrdinal(dtTable, "LocalConfigDescription");
                LocalConfigMachine = GetOrdinal(dtTable, "LocalConfigMachine");
                EmployeeID = GetOrdinal(dtTable, "EmployeeID");
                LocalConfigGroup = GetOrdinal(dtTable, "LocalConfigGroup");
            }

            #endregion Constructors
        }
        #endregion Supporting Classes 
    }
}
