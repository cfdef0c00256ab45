/*
 * Loads the active operators into a DataTable named "Operator", with each operator's code, name,
 * password, grader code and master flag. All three entry points run the same query. One overload
 * builds and disposes its own connection from a connection string. The other two work on a
 * connection the caller supplies and leave its lifetime to the caller. The async variant reads
 * through SqlDataTableReader instead of an adapter.
 */
using System;
using System.Data;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLOperator
    {
        /// <summary>
        /// Opens a connection from the given string and fills the table. The using block disposes
        /// the connection on both success and failure, so the caller never sees it.
        /// </summary>
        public static DataTable GetOperatorsTable(string strConnection)
        {
            DataTable dt = new DataTable("Operator");

            // Only rows whose fldOperatorActive equals 1 are returned; if none match, the empty
            // named table is still returned.
            string strQuery = "SELECT fldOperatorCode, fldOperatorName, fldOperatorPassword, fldOperatorMSAGraderCode, fldOperatorMaster  FROM OPERATOR " +
                              " WHERE (fldOperatorActive = 1)";

            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(strQuery, cnn, null))
                    {
                        using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                        {
                            da.Fill(dt);
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return dt;
        }

        /// <summary>
        /// Runs on the caller's connection as given, neither opening nor closing it.
        /// </summary>
        public static DataTable GetOperatorsTable(SqlConnection cnn)
        {
            DataTable dt = new DataTable("Operator");

            string strQuery = "SELECT fldOperatorCode, fldOperatorName, fldOperatorPassword, fldOperatorMSAGraderCode, fldOperatorMaster  FROM OPERATOR " +
                              " WHERE (fldOperatorActive = 1)";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strQuery, cnn, null))
                {
                    using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                    {
                        da.Fill(dt);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return dt;
        }

        /// <summary>
        /// Has no try block, so any failure reaches the caller directly.
        /// </summary>
        public static async Task<DataTable> GetOperatorsTableAsync(SqlConnection cnn)
        {
            DataTable dt = new DataTable("Operator");

            // This query text is repeated in the other two methods, so a change here must be made
            // in all three to keep their results alike.
            string strQuery = "SELECT fldOperatorCode, fldOperatorName, fldOperatorPassword, fldOperatorMSAGraderCode, fldOperatorMaster  FROM OPERATOR " +
                              " WHERE (fldOperatorActive = 1)";

            using (SqlCommand cmd = new SqlCommand(strQuery, cnn, null))
            {
                using (SqlDataTableReader daAdapter = new SqlDataTableReader(cmd))
                {
                    // The table created above is replaced by whatever the reader returns.
                    dt = await daAdapter.GetDataTableAsync();
                }
            }

            return dt;
        }
    }
}
