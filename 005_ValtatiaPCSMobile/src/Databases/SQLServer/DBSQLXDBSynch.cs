/*
 * Reads settings from the first active row of xDBSynch, using a connection that the caller has
 * already opened and keeps owning.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLXDBSynch
    {
        /// <summary>
        /// Returns that row's DBSynchSiteName, or an empty string when no row is active.
        /// </summary>
        public static string RemoteSite(SqlConnection scConnection)
        {
            string strReturnValue = "";

            string strSql = "SELECT TOP(1) DBSynchSiteName FROM [xDBSynch] WHERE DBSynchIsActive = 1;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                using (SqlDataReader reader = scCommand.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        strReturnValue = reader.GetString(0);
                    }
                }
            }

            return strReturnValue;
        }


        /// <summary>
        /// The result defaults to true. With no active row nothing is read, and a NULL
        /// DBSynchIsRemote becomes 1 through ISNULL, so only an explicit 0 gives false.
        /// </summary>
        public static bool IsRemote(SqlConnection scConnection)
        {
            bool blnReturnValue = true;

            string strSql = "SELECT TOP(1) ISNULL(DBSynchIsRemote, 1) AS DBSynchIsRemote FROM [xDBSynch] WHERE DBSynchIsActive = 1;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                using (SqlDataReader reader = scCommand.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        blnReturnValue = reader.GetBoolean(0);
                    }
                }
            }

            return blnReturnValue;
        }
    }
}
