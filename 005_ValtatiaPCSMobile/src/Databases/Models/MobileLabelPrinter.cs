/*
 * Loads enabled label printers from SQL Server and turns table rows into MobileLabelPrinter
 * objects. GetDataTable fetches the rows. An Ordinals instance, built once from that table, holds
 * each column's position. The row constructor then reads every field through those positions,
 * using helpers inherited from DBSQLGeneral.
 */
using Newtonsoft.Json;
using System;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class MobileLabelPrinter : DBSQLGeneral 
    {
        #region Public properties

        public int MobileLabelPrinterID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string WindowsName { get; set; }
        public bool Enabled { get; set; }
        public string Notes { get; set; }

        #endregion

        #region Constructor(s)

        public MobileLabelPrinter() { }
        /// <summary>
        /// Expects an Ordinals built from the same table as drRow; -1 and false are the fallback
        /// arguments passed for the ID and Enabled reads.
        /// </summary>
        public MobileLabelPrinter(System.Data.DataRow drRow, Ordinals oOrds)
        {
            MobileLabelPrinterID = GetInt(drRow, oOrds.MobileLabelPrinterID, -1);
            Name = GetString(drRow, oOrds.Name);
            Description = GetString(drRow, oOrds.Description);
            WindowsName = GetString(drRow, oOrds.WindowsName);
            Enabled = GetBoolean(drRow, oOrds.Enabled, false);
            Notes = GetString(drRow, oOrds.Notes);

        }

        #endregion

        #region Table related

        /// <summary>
        /// Looks up each column's position by name once, so building many rows does not repeat the
        /// name lookups.
        /// </summary>
        public class Ordinals
        {
            public readonly int MobileLabelPrinterID, Name, Description, WindowsName, Enabled, Notes;

            public Ordinals(System.Data.DataTable dtTable)
            {
                MobileLabelPrinterID = GetOrdinal(dtTable, "MobileLabelPrinterID");
                Name = GetOrdinal(dtTable, "Name");
                Description = GetOrdinal(dtTable, "Description");
                WindowsName = GetOrdinal(dtTable, "WindowsName");
                Enabled = GetOrdinal(dtTable, "Enabled");
                Notes = GetOrdinal(dtTable, "Notes");
            }
        }

        /// <summary>
        /// Opens its own connection, fills a table named MobileLabelPrinters with the enabled rows,
        /// and closes the connection before returning; strConnection is ignored whenever the
        /// SQLMPConnectionString setting is non-empty.
        /// </summary>
        public static async System.Threading.Tasks.Task<System.Data.DataTable> GetDataTable(string strConnection)
        {
            System.Data.DataTable dtTable = new System.Data.DataTable("MobileLabelPrinters");

            string strSQL = "SELECT * FROM [MobileLabelPrinters] WHERE [Enabled] = 1;";

            string mpConString = strConnection; 

            //if MP connection string is not blank, change it.
            if (!string.IsNullOrEmpty(Helpers.AppSettings.Instance.SQLMPConnectionString))
            {
                mpConString = Helpers.AppSettings.Instance.SQLMPConnectionString;
            }

            using (WebService.SqlConnection scConnection = new WebService.SqlConnection(mpConString))
            {
                await scConnection.OpenAsync();
                using (WebService.SqlCommand cmd = new WebService.SqlCommand(strSQL, scConnection))
                {
                    using (WebService.SqlDataAdapter daAdapter = new WebService.SqlDataAdapter(cmd))
                    {
                        await daAdapter.FillAsync(dtTable);
                    }
                }
                // Close is called explicitly on success; if the query throws, the using block
                // still disposes the connection.
                scConnection.Close();
            }

            return dtTable;
        }

        #endregion
    }
}
