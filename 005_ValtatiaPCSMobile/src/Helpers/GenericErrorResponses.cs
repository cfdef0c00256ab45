/*
 * Turns exceptions into short messages for display. SqlError searches the lowercased message of a
 * SqlException for certain error numbers and returns fixed text for each match, passing any other
 * message through unchanged.
 */
using System;
using System.Linq;

using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

using SQLite;

namespace Valtatia.PCS.Mobile.Helpers
{
    public static class GenericErrorResponses
    {
        public static string GenericError(Exception ex)
        {
            // Uses an exact type comparison, so a subclass of SQLiteException gets its own Message
            // rather than the fixed text.
            if (ex.GetType() == typeof(SQLiteException))
            {
                return "Sqlite Error: Sqlite database ";
            }
            else
            {
                return ex.Message;
            }
        }
        public static string SqlError(Exception ex)
        {
            string strMessage = ex.Message.ToLower();
            if (ex is SqlException)
            {
                // These are plain substring checks run in this order, and the first match wins;
                // lowercasing lets Error: 40 match as well.
                if (strMessage.Contains("error: 25"))
                {
                    return "SQL Server Connection string is not valid!";
                }
                else if (strMessage.Contains("error: 35"))
                {
                    return "The server was not found or was not accessible!";
                }
                else if (strMessage.Contains("error: 40"))
                {
                    return "Could not open a connection to SQL Server!";
                }
                else if (strMessage.Contains("error: 50"))
                {
                    return "Unable to locate a Local Database Runtime installation. Verify that SQL Service is running or firewall ports are configured!";
                }
                else if (strMessage.Contains("error: 52"))
                {
                    return "Unable to locate a Local Database Runtime installation. Verify that SQL Server Express is properly installed and that the Local Database Runtime feature is enabled!";
                }
                else
                {
                    return ex.Message;
                }
            }
            else
            {
                return ex.Message;
            }
        }
    }
}
