/*
 * Lists the names of the active delivery days from xDeliveryDays, in the order the server returns
 * them. One overload opens and closes its own connection from a connection string, and the other
 * runs on a connection the caller has opened and keeps. Both return an empty list, not null, when
 * no day is active, and both rethrow any failure.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Collections.Generic;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLXDeliveryDays
    {
        /// <summary>
        /// Opens a connection just for this query. The reader is closed in the finally before the
        /// connection is closed.
        /// </summary>
        public static List<string> GetDeliveryDays(string strConnection)
        {
            List<string> lstReturnValue = new List<string>();

            string strSql = "SELECT [DeliveryDaysName] FROM [xDeliveryDays] WHERE [DeliveryDaysIsActive] = 1;";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        using (SqlDataReader reader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        // Each row adds one entry, so a name stored on two active
                                        // rows appears twice in the list.
                                        lstReturnValue.Add(reader["DeliveryDaysName"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstReturnValue;
        }

        /// <summary>
        /// Runs on the caller's connection and leaves it open. The finally closes the reader even
        /// when reading fails, so the connection is not left holding it.
        /// </summary>
        public static List<string> GetDeliveryDays(SqlConnection scConnection)
        {
            List<string> lstReturnValue = new List<string>();

            string strSql = "SELECT [DeliveryDaysName] FROM [xDeliveryDays] WHERE [DeliveryDaysIsActive] = 1;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    using (SqlDataReader reader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    // Same per-row rule as the other overload: one list entry per
                                    // active row, with duplicates kept.
                                    lstReturnValue.Add(reader["DeliveryDaysName"].ToString());
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstReturnValue;
        }
    }
}
