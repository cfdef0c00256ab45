/*
 * Reads enabled label types from SQL Server into a DataTable and maps each row to a
 * MobileLabelTypes object through column positions cached in Ordinals; the ID also carries a
 * sqlite-net primary key attribute.
 */
using SQLite;
using System;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class MobileLabelTypes : DBSQLGeneral
    {
        #region Public properties

        /// <summary>
        /// sqlite-net treats MobileLabelTypeID as the table key, so two rows with the same ID
        /// cannot both be inserted.
        /// </summary>
        [PrimaryKey]
        public int MobileLabelTypeID { get; set; }
        public string LabelName { get; set; }

        #endregion

        #region Constructor(s)

        public MobileLabelTypes() { }
        public MobileLabelTypes(System.Data.DataRow drRow, Ordinals oOrds)
        {
            MobileLabelTypeID = GetInt(drRow, oOrds.MobileLabelTypeID, -1);
            LabelName = GetString(drRow, oOrds.LabelName);
        }

        #endregion

        #region Table functions

        public class Ordinals
        {
            public readonly int MobileLabelTypeID, LabelName;

            public Ordinals(System.Data.DataTable dtTable)
            {
                MobileLabelTypeID = GetOrdinal(dtTable, "MobileLabelTypeID");
                LabelName = GetOrdinal(dtTable, "LabelName");
            }
        }

        /// <summary>
        /// Uses the caller's connection without opening or closing it; the empty table created
        /// first is discarded and replaced by the table the reader returns.
        /// </summary>
        public static async System.Threading.Tasks.Task<System.Data.DataTable> GetDataTable(WebService.SqlConnection scConnection)
        {
            System.Data.DataTable dtTable = new System.Data.DataTable("MobileLabelTypes");
            string strSQL = "SELECT * FROM [MobileLabelTypes] WHERE [Enabled] = 1;";

            using (WebService.SqlCommand cmd = new WebService.SqlCommand(strSQL, scConnection))
            {
                using (Helpers.SqlDataTableReader daAdapter = new Helpers.SqlDataTableReader(cmd))
                {
                    dtTable = await daAdapter.GetDataTableAsync();
                }
            }

            return dtTable;
        }

        #endregion
    }
}
