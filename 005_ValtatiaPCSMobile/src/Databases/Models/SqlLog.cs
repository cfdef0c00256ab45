using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Threading.Tasks;
using SQLite;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// One SQL statement sent to SQL Server, kept in the local SqlLog table when the setting
    /// LogSqlQueries is on, with the page shown and the method that ran it.
    /// </summary>
    public class SqlLog
    {
        #region Properties
        [PrimaryKey]
        public Guid SqlLogID { get; set; } = Guid.NewGuid();
        public DateTime Timestamp { get; set; }
        public string Page { get; set; } = string.Empty;
        public string Method { get; set; } = string.Empty;
        public string Sql { get; set; } = string.Empty;
        public string Parameters { get; set; } = string.Empty;
        #endregion Properties

        #region Methods
        /// <summary>
        /// The statement followed by one "@name = value" line per parameter.
        /// </summary>
        public string Message()
        {
            return string.IsNullOrEmpty(Parameters) ? Sql : Sql + Environment.NewLine + Parameters;
        }

        static SqlLog Create(string strSql, SqlWebServiceParameterCollection swpcParameters)
        {
            List<string> lstParameters = new List<string>();
            if (swpcParameters != null)
            {
                foreach (SqlParameter spParameter in swpcParameters)
                    lstParameters.Add(spParameter.ParameterName + " = " + (spParameter.Value ?? "NULL"));
            }

            return new SqlLog
            {
                Timestamp = DateTime.Now,
                Page = GetPageName(),
                Method = GetCallerName(),
                Sql = strSql ?? string.Empty,
                Parameters = string.Join(Environment.NewLine, lstParameters)
            };
        }

        /// <summary>
        /// The page on top of the app's navigation, or empty when no page is shown.
        /// </summary>
        static string GetPageName()
        {
            try
            {
                Page pgPage = Application.Current?.MainPage;
                if (pgPage == null)
                    return string.Empty;
                IReadOnlyList<Page> lstStack = pgPage.Navigation?.NavigationStack;
                if (lstStack != null && lstStack.Count > 0 && lstStack[lstStack.Count - 1] != null)
                    pgPage = lstStack[lstStack.Count - 1];
                return pgPage.GetType().Name;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// The first method on the call stack outside the SQL wrapper classes and this class, as
        /// "Class.Method" (for an async method, the name of the method itself).
        /// </summary>
        static string GetCallerName()
        {
            foreach (StackFrame sfFrame in new StackTrace().GetFrames())
            {
                MethodBase mbMethod = sfFrame.GetMethod();
                Type tType = mbMethod?.DeclaringType;
                if (tType == null)
                    continue;

                string strMethod = mbMethod.Name;
                // An async method runs in a generated type "<Name>d__N" nested in its class.
                if (tType.Name.StartsWith("<") && tType.DeclaringType != null)
                {
                    strMethod = tType.Name.Substring(1, tType.Name.IndexOf('>') - 1);
                    tType = tType.DeclaringType;
                }
                if (tType == typeof(SqlLog) || tType.Namespace == typeof(SqlCommand).Namespace || tType.Namespace?.StartsWith("System") == true)
                    continue;

                return tType.Name + "." + strMethod;
            }

            return string.Empty;
        }

        public static void Log(string strSql, SqlWebServiceParameterCollection swpcParameters)
        {
            App.Database.InsertSqlLog(Create(strSql, swpcParameters));
        }

        public static async Task LogAsync(string strSql, SqlWebServiceParameterCollection swpcParameters)
        {
            await App.Database.InsertSqlLogAsync(Create(strSql, swpcParameters));
        }
        #endregion Methods
    }
}
