/*
 * Loads active operators from SQL Server, maps rows to Operator objects, and records a device's
 * login time. GetOperatorsTableAsync fills the table on a connection the caller supplies. Ordinals
 * resolves the fld-prefixed column positions from that table, and the row constructor reads each
 * field through them. LogLogin works separately: it opens its own connection and updates the
 * TransactionPC row for the device.
 */
using Newtonsoft.Json;
using System;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Operator : DBSQLGeneral
    {
        #region Public properties

        public int OperatorCode { get; set; }
        public string OperatorName { get; set; }
        public string OperatorPassword { get; set; }
        public string OperatorMSAGraderCode { get; set; }
        public bool OperatorMaster { get; set; }

        #endregion

        #region Constructor(s)

        public Operator() { }
        public Operator(System.Data.DataRow drRow, Ordinals oOrds)
        {
            // OperatorCode is read through GetShort, with -1 passed as the fallback, and widened
            // into the int property.
            OperatorCode = GetShort(drRow, oOrds.OperatorCode, -1);
            OperatorName = GetString(drRow, oOrds.OperatorName);
            OperatorPassword = GetString(drRow, oOrds.OperatorPassword);
            OperatorMSAGraderCode = GetString(drRow, oOrds.OperatorMSAGraderCode);
            OperatorMaster = GetBoolean(drRow, oOrds.OperatorMaster, false);
        }
        #endregion

        #region Operator Functions
        #region Get a list of Operators
		/// <summary>
		/// Column names here carry the fld prefix used in the query, unlike the property names.
		/// </summary>
		public class Ordinals
        {
            public readonly int OperatorCode, OperatorName, OperatorPassword, OperatorMSAGraderCode, OperatorMaster;

            public Ordinals(System.Data.DataTable dtTable)
            {
                OperatorCode = GetOrdinal(dtTable, "fldOperatorCode");
                OperatorName = GetOrdinal(dtTable, "fldOperatorName");
                OperatorPassword = GetOrdinal(dtTable, "fldOperatorPassword");
                OperatorMSAGraderCode = GetOrdinal(dtTable, "fldOperatorMSAGraderCode");
                OperatorMaster = GetOrdinal(dtTable, "fldOperatorMaster");
            }
        }

        /// <summary>
        /// Only rows with fldOperatorActive = 1 are returned; the caller's connection is neither
        /// opened nor closed here.
        /// </summary>
        public static async System.Threading.Tasks.Task<System.Data.DataTable> GetOperatorsTableAsync(WebService.SqlConnection cnn)
        {
            System.Data.DataTable dtTable = new System.Data.DataTable("Operator");
            string strSQL = "SELECT fldOperatorCode, fldOperatorName, fldOperatorPassword, fldOperatorMSAGraderCode, fldOperatorMaster " +
                            " FROM OPERATOR " +
                            " WHERE (fldOperatorActive = 1)";
            using (WebService.SqlCommand cmd = new WebService.SqlCommand(strSQL, cnn))
            {
                using (WebService.SqlDataAdapter daAdapter = new WebService.SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }

        /// <summary>
        /// Because this is async void, callers cannot await it or observe its failures, so
        /// exceptions are handled inside.
        /// </summary>
        public async void LogLogin(string strConnection, string strDeviceName)
        {
            try
            {
                using (WebService.SqlConnection scConnection = new WebService.SqlConnection(strConnection))
                {
                    await scConnection.OpenAsync();
                    // Quotes in the device name are doubled, so Bay'3 is sent as 'Bay''3'; a null
                    // name becomes an empty string and matches only a blank fldTransactionPC.
                    await RunSQL(scConnection, "UPDATE TransactionPC SET TransactionPCLastLoggedOn = GETDATE() WHERE fldTransactionPC = '" + (strDeviceName ?? "").Replace("'", "''") + "';");
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                try
                {
                    // If writing the log to the app database also fails, the original exception,
                    // not the logging one, is passed to LogSqliteError.
                    await App.Database.AddLog(ex);
                }
                catch (Exception)
                {
                    Helpers.AppSettings.Instance.LogSqliteError(ex, "");
                }
            }
        }

        #endregion

        #endregion
    }
}
