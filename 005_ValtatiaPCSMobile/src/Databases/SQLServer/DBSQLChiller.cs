/*
 * Looks up a chiller by a single code that may be either its numeric reference ID or its
 * ChillerCode. Both methods work on a connection the caller has already opened, and neither opens
 * nor closes it. GetChillerName returns only the description, or an empty string when nothing
 * matches, and ignores whether the chiller is active. GetChiller returns a Chiller only for an
 * active match, and null otherwise.
 */
using System;
using System.Data;
using System.Threading.Tasks;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLChiller
    {
        public static async Task<string> GetChillerName(WebService.SqlConnection scConnection, string strChillerCode)
        {
            string strChillerName = string.Empty;
            try
            {
                // CONVERT(VARCHAR, ...) lets one text parameter match a reference ID, for example
                // input "12" matches ChillerRefID 12, as well as a ChillerCode. If the two tests
                // match different rows, TOP(1) without ORDER BY does not fix which row is
                // returned.
                string strSql = "SELECT TOP(1) c.[ChillerDescription] " +
                                "FROM [Chiller] c " +
                                "WHERE CONVERT(VARCHAR, c.[ChillerRefID]) = @ChillerCode OR c.[ChillerCode] = @ChillerCode;";

                using (var scCommand = new WebService.SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@ChillerCode", SqlDbType.NVarChar).Value = strChillerCode;

                    using (var drReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            // With no matching row, ReadAsync returns false and the method returns
                            // the empty string.
                            if (await drReader.ReadAsync() && drReader.HasRows)
                            {
                                strChillerName = drReader["ChillerDescription"].ToString();
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return strChillerName;
        }

        public static async Task<Chiller> GetChiller(WebService.SqlConnection scConnection, string strChillerCode)
        {
            // Null is the result when no active chiller matches the code.
            Chiller cChiller = null;

            try
            {
                // The OR is in parentheses so that ChillerActive = 1 applies to both kinds of
                // match. All columns are selected, but only four are mapped below.
                string strSql = "SELECT TOP(1) c.* " +
                                "FROM [Chiller] c " +
                                "WHERE (CONVERT(VARCHAR, c.[ChillerRefID]) = @ChillerCode OR c.[ChillerCode] = @ChillerCode) " +
                                "AND c.[ChillerActive] = 1;";

                using (var scCommand = new WebService.SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@ChillerCode", SqlDbType.NVarChar).Value = strChillerCode;

                    using (var drReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (await drReader.ReadAsync() && drReader.HasRows)
                            {
                                // Guid.Parse throws if the ChillerID text is not a GUID, and that
                                // exception propagates to the caller.
                                cChiller = new Chiller
                                {
                                    ChillerID = Guid.Parse(drReader["ChillerID"].ToString()),
                                    ChillerCode = drReader["ChillerCode"].ToString(),
                                    ChillerDescription = drReader["ChillerDescription"].ToString(),
                                    ChillerRefID = Converters.ConvertToInteger(drReader["ChillerRefID"].ToString())
                                };
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures from the query, the reader or the mapping all reach the caller through
                // the task.
                throw ex;
            }

            return cChiller;
        }
    }
}
