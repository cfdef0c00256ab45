/*
 * Writes exception details to the server's xDebugLog table and falls back to the app's local log
 * when that write fails. LogException takes the first frame of the exception's stack trace for a
 * source file name and a method name. It passes these to InsertAsync with the current time, the
 * exception's stack trace text and the device name from AppSettings. InsertAsync opens its own
 * connection, turns every null argument into a database NULL, and returns the key it generated for
 * the row.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Diagnostics;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLXDebugLog
    {
        /// <summary>
        /// A failure of the server write does not reach the caller as such. Any exception inside
        /// the try, whether from reading the frame or from InsertAsync, is caught and recorded
        /// through App.Database.AddLog instead.
        /// </summary>
        public static async Task LogException(Exception exException)
        {
            try
            {
                // Passing true asks for file and line details. When no file name is available,
                // GetFileName yields null, Path.GetFileName passes the null on, and the form
                // column is then stored as NULL.
                StackTrace objStackTrace = new StackTrace(exException, true);

                string strDebugLogForm = System.IO.Path.GetFileName(objStackTrace.GetFrame(0).GetFileName());
                string strDebugLogFunction = objStackTrace.GetFrame(0).GetMethod().Name;
                string strDebugLogLineNumber = objStackTrace.GetFrame(0).GetFileLineNumber().ToString();
                string strDebugLogColumnNumber = objStackTrace.GetFrame(0).GetFileColumnNumber().ToString();

                // The error-message column receives the exception's StackTrace text, not its
                // Message. The connection string and device name both come from the shared
                // AppSettings instance.
                await InsertAsync(AppSettings.Instance.SQLConnectionString, DateTime.Now, strDebugLogForm, strDebugLogFunction, exException.StackTrace, AppSettings.Instance.DeviceName);
            }
            catch (Exception ex)
            {
                // An exception that was never thrown has no frame for the local log to read, so
                // only the failure it caused is logged then.
                if (exException.StackTrace != null)
                {
                    await App.Database.AddLog(exException);
                }
                await App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Inserts one xDebugLog row and returns its key. The Guid is created on the client before
        /// the insert, so the caller has the ID without reading it back. There is no catch here, so
        /// connection or command failures reach the caller, which for LogException means the local
        /// fallback.
        /// </summary>
        public static async Task<Guid> InsertAsync(string strConnection, DateTime? dtDebugLogDate, string strDebugLogForm, string strDebugLogFunction, string strDebugLogErrorMessage, string strDebugLogMachineName)
        {
            string strSql = "INSERT INTO [xDebugLog] ([DebugLogID], [DebugLogDate], [DebugLogForm], [DebugLogFunction], [DebugLogErrorMessage], [DebugLogMachineName]) VALUES (@DebugLogID, @DebugLogDate, @DebugLogForm, @DebugLogFunction, @DebugLogErrorMessage, @DebugLogMachineName)";

            Guid guidDebugLogID = Guid.NewGuid();

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    // Sets CommandTimeout to 30, so a stalled server ends the insert with an error
                    // instead of leaving the logging task waiting.
                    scCommand.CommandTimeout = 30;
                    scCommand.Parameters.Add("@DebugLogID", System.Data.SqlDbType.UniqueIdentifier).Value = guidDebugLogID;
                    // Each optional value follows the same rule: null becomes DBNull.Value, so the
                    // column is stored as SQL NULL. For example, a null strDebugLogForm from a
                    // frame without a file name still inserts a row, with that column empty.
                    if (dtDebugLogDate == null)
                    {
                        scCommand.Parameters.Add("@DebugLogDate", System.Data.SqlDbType.DateTime).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@DebugLogDate", System.Data.SqlDbType.DateTime).Value = dtDebugLogDate;
                    }

                    if (strDebugLogForm == null)
                    {
                        scCommand.Parameters.Add("@DebugLogForm", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@DebugLogForm", System.Data.SqlDbType.NVarChar).Value = strDebugLogForm;
                    }

                    if (strDebugLogFunction == null)
                    {
                        scCommand.Parameters.Add("@DebugLogFunction", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@DebugLogFunction", System.Data.SqlDbType.NVarChar).Value = strDebugLogFunction;
                    }

                    if (strDebugLogErrorMessage == null)
                    {
                        scCommand.Parameters.Add("@DebugLogErrorMessage", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@DebugLogErrorMessage", System.Data.SqlDbType.NVarChar).Value = strDebugLogErrorMessage;
                    }

                    if (strDebugLogMachineName == null)
                    {
                        scCommand.Parameters.Add("@DebugLogMachineName", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@DebugLogMachineName", System.Data.SqlDbType.NVarChar).Value = strDebugLogMachineName;
                    }

                    await scCommand.ExecuteNonQueryAsync();
                }

                scConnection.Close();
            }

            return guidDebugLogID;
        }
    }
}
