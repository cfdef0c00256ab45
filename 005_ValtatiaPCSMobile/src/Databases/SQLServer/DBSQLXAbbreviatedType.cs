/*
 * Loads every row of xAbbreviatedType, with its FullString, AbbreviatedString and AbbreviatedType
 * columns, into a DataTable named xAbbreviatedType. The query has no filter, so all rows come
 * back. The three variants share one query. One opens and closes its own connection from a string,
 * one fills through a connection the caller owns, and one reads asynchronously through
 * SqlDataTableReader.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLXAbbreviatedType
    {
        /// <summary>
        /// Opens a new connection for this one query and closes it before returning the filled
        /// table. Any failure is rethrown to the caller.
        /// </summary>
        public static DataTable GetxAbbreviatedTypeTable(string strConnection)
        {
            DataTable dtAbbreviatedType = new DataTable("xAbbreviatedType");
            string strSql = "SELECT [AbbreviatedTypeID], [FullString], [AbbreviatedString], [AbbreviatedType] FROM [xAbbreviatedType]";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        using (SqlDataAdapter sqlAdapter = new SqlDataAdapter(scCommand))
                        {
                            sqlAdapter.Fill(dtAbbreviatedType);
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtAbbreviatedType;
        }

        /// <summary>
        /// Leaves the supplied connection as it is, so the caller owns opening and disposing it.
        /// </summary>
        public static DataTable GetxAbbreviatedTypeTable(SqlConnection cnn)
        {
            DataTable dtAbbreviatedType = new DataTable("xAbbreviatedType");
            string strSql = "SELECT [AbbreviatedTypeID], [FullString], [AbbreviatedString], [AbbreviatedType] FROM [xAbbreviatedType]";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSql, cnn))
                {
                    using (SqlDataAdapter sqlAdapter = new SqlDataAdapter(scCommand))
                    {
                        sqlAdapter.Fill(dtAbbreviatedType);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtAbbreviatedType;
        }

        /// <summary>
        /// No catch wraps the read, so exceptions propagate through the returned task. The first
        /// empty table is discarded in favour of the one the reader builds.
        /// </summary>
        public static async Task<DataTable> GetxAbbreviatedTypeTableAsync(SqlConnection cnn)
        {
            DataTable dtAbbreviatedType = new DataTable("xAbbreviatedType");
            string strSql = "SELECT [AbbreviatedTypeID], [FullString], [AbbreviatedString], [AbbreviatedType] FROM [xAbbreviatedType]";

            using (SqlCommand scCommand = new SqlCommand(strSql, cnn))
            {
                using (SqlDataTableReader daAdapter = new SqlDataTableReader(scCommand))
                {
                    dtAbbreviatedType = await daAdapter.GetDataTableAsync();
                }
            }

            return dtAbbreviatedType;
        }
    }
}
