/*
 * Reads the active product locations from the server's ProductLocation table, either as a
 * DataTable through SqlDataTableReader or as a list of ProductLocation objects. All three methods
 * run the same query, keeping rows with ProductLocationActive = 1 in ascending ID order. The
 * connection-string overload opens and closes its own connection; the other two use a connection
 * the caller owns and leave it as they found it.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Data;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Establishes the db connection with the products locations table
    /// </summary>
    public class DBSQLProductLocation
    {
        #region methods

        #region default

        #region product locations table
        /// <summary>
        /// Gets the products locations table
        /// </summary>
        /// <param name="cnn">Represents the sql data connection</param>
        public async static Task<DataTable> GetProductLocationTableAsync(SqlConnection cnn)
        {
            // The empty table is replaced by the result of GetDataTableAsync, so this name only
            // describes the table until that call returns.
            DataTable dt = new DataTable("ProductLocation");
            string strQuery = "SELECT [ProductLocationID],[ProductLocationDescription],[ProductLocationActive] FROM [ProductLocation] WHERE [ProductLocationActive] = 1 ORDER BY [ProductLocationID];";

            // cnn is neither opened nor closed here, and errors surface through the returned Task.
            using (var cmd = new SqlCommand(strQuery, cnn))
            using (var daAdapter = new SqlDataTableReader(cmd)) { dt = await daAdapter.GetDataTableAsync(); }

            return dt;
        }
        #endregion
        #region product locations

        /// <summary>
        /// Gets the product locations
        /// </summary>
        /// <param name="strConnection">Represents the db connection string</param>
        public static List<ProductLocation> GetProductLocations(string strConnection)
        {
            // The list starts empty, so when no active locations exist the caller gets an empty
            // list rather than null.
            List<ProductLocation> objProductLocations = new List<ProductLocation>();

            try
            {
                // The connection opened here is disposed by the using block, even on error.
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The ORDER BY keeps the list in ascending ProductLocationID order, so
                    // repeated reads give the same sequence.
                    using (SqlCommand scCommand = new SqlCommand("SELECT [ProductLocationID],[ProductLocationDescription],[ProductLocationActive] FROM [ProductLocation] WHERE [ProductLocationActive] = 1 ORDER BY [ProductLocationID];", scConnection))
                    {
                        using (SqlDataReader sqlDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sqlDataReader.HasRows)
                                {
                                    while (sqlDataReader.Read())
                                    {
                                        // The ID and the active flag are read as text and
                                        // converted with Converters.ConvertToInteger and
                                        // ConvertToBoolean. Since the query keeps only rows whose
                                        // flag is 1, every location in the list comes from an
                                        // active row.
                                        ProductLocation objProductLocation = new ProductLocation
                                        {
                                            ProductLocationID = Converters.ConvertToInteger(sqlDataReader["ProductLocationID"].ToString()),
                                            ProductLocationDescription = sqlDataReader["ProductLocationDescription"].ToString(),
                                            ProductLocationActive = Converters.ConvertToBoolean(sqlDataReader["ProductLocationActive"].ToString())
                                        };

                                        objProductLocations.Add(objProductLocation);
                                    }
                                }
                            }
                            finally
                            {
                                // Closing in finally releases the reader even when a conversion
                                // throws partway through the rows.
                                sqlDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (System.Exception ex)
            {
                // Failures are not handled here and reach the caller.
                throw ex;
            }

            return objProductLocations;
        }

        /// <summary>
        /// Gets the product locations
        /// </summary>
        /// <param name="scConnection">Represents the sql data connection</param>
        public static List<ProductLocation> GetProductLocations(SqlConnection scConnection)
        {
            // This overload runs the same query on the caller's connection, which it neither opens
            // nor closes.
            List<ProductLocation> objProductLocations = new List<ProductLocation>();

            try
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT [ProductLocationID],[ProductLocationDescription],[ProductLocationActive] FROM [ProductLocation] WHERE [ProductLocationActive] = 1 ORDER BY [ProductLocationID];", scConnection))
                {
                    using (SqlDataReader sqlDataReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sqlDataReader.HasRows)
                            {
                                // One ProductLocation is added per row, in ascending ID order.
                                while (sqlDataReader.Read())
                                {
                                    ProductLocation objProductLocation = new ProductLocation
                                    {
                                        ProductLocationID = Converters.ConvertToInteger(sqlDataReader["ProductLocationID"].ToString()),
                                        ProductLocationDescription = sqlDataReader["ProductLocationDescription"].ToString(),
                                        ProductLocationActive = Converters.ConvertToBoolean(sqlDataReader["ProductLocationActive"].ToString())
                                    };

                                    objProductLocations.Add(objProductLocation);
                                }
                            }
                        }
                        finally
                        {
                            sqlDataReader.Close();
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            // The list is empty when no active location exists.
            return objProductLocations;
        }
        #endregion

        #endregion
        #endregion
    }
}
