/*
 * Reads the ID and name columns of the whole CUSTOMER table into a DataTable, in three forms. One
 * opens and closes its own connection from a connection string. One uses a SqlConnection the
 * caller has opened and leaves it open. One is async and also uses a connection the caller has
 * opened. All three run the same unfiltered SELECT, so every customer row is loaded.
 */
using System;
using System.Data;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLCustomer
    {

        /// <summary>
        /// The using block disposes the connection even if Fill throws and the Close further down
        /// is skipped.
        /// </summary>
        public static DataTable GetCustomerTable(string strConnection)
        {
            DataTable dtbl = new DataTable("Customer");
            string strQuery = "SELECT [fldCustomerID], [fldCustomerName] FROM [CUSTOMER]";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {

                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {

                        using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scCommand))
                        {

                            sdaAdapter.Fill(dtbl);

                        }

                    }

                    scConnection.Close();

                }

            }
            catch (Exception ex)
            {

                throw ex;

            }

            return dtbl;

        }

        /// <summary>
        /// Same query on a connection the caller has already opened; it is neither opened nor
        /// closed here.
        /// </summary>
        public static DataTable GetCustomerTable(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("Customer");
            string strQuery = "SELECT [fldCustomerID], [fldCustomerName] FROM [CUSTOMER]";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strQuery, cnn))
                {
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                        daAdapter.Fill(dtbl);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return dtbl;
        }

        /// <summary>
        /// The table created first is replaced by the result of
        /// SqlDataTableReader.GetDataTableAsync, so the returned table's name and columns come from
        /// that reader. There is no try/catch, so failures reach the caller unchanged.
        /// </summary>
        public static async Task<DataTable> GetCustomerTableAsync(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("Customer");
            string strQuery = "SELECT [fldCustomerID], [fldCustomerName] FROM [CUSTOMER]";

            using (SqlCommand cmd = new SqlCommand(strQuery, cnn))
            {
                using (SqlDataTableReader daAdapter = new SqlDataTableReader(cmd))
                    dtbl = await daAdapter.GetDataTableAsync();
            }

            return dtbl;
        }

    }
}
