/*
 * Reads the active vehicles, those with VehicleInactive = 0, from the Vehicle table into a
 * DataTable named Vehicle, with the same seven columns in every variant. One overload opens and
 * closes its own connection from a connection string. The second runs on a connection the caller
 * supplies. The async version runs on a caller's connection and reads through SqlDataTableReader.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLVehicle
    {
        /// <summary>
        /// Opens a new connection just for this query and closes it after the adapter has filled
        /// the table.
        /// </summary>
        public static DataTable GetVehicleTable(string strConnection)
        {
            DataTable dtVehicle = new DataTable("Vehicle");
            string strSql = "SELECT [VehicleID],[CarPlate],[VehicleModel],[VehicleNote],[VehicleInactive],[VehicleCapacity],[Modified] FROM [Vehicle] WHERE [VehicleInactive] = 0;";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        using (SqlDataAdapter sqlAdapter = new SqlDataAdapter(scCommand))
                        {
                            sqlAdapter.Fill(dtVehicle);
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtVehicle;
        }

        /// <summary>
        /// Runs on the caller's connection and never opens or closes it, so the caller controls its
        /// state and lifetime.
        /// </summary>
        public static DataTable GetVehicleTable(SqlConnection cnn)
        {
            DataTable dtVehicle = new DataTable("Vehicle");
            string strSql = "SELECT [VehicleID],[CarPlate],[VehicleModel],[VehicleNote],[VehicleInactive],[VehicleCapacity],[Modified] FROM [Vehicle] WHERE [VehicleInactive] = 0;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSql, cnn))
                {
                    using (SqlDataAdapter sqlAdapter = new SqlDataAdapter(scCommand))
                    {
                        sqlAdapter.Fill(dtVehicle);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtVehicle;
        }

        /// <summary>
        /// The empty table made first is replaced by the one GetDataTableAsync returns. No catch
        /// wraps the read, so failures surface through the returned task.
        /// </summary>
        public static async Task<DataTable> GetVehicleTableAsync(SqlConnection cnn)
        {
            DataTable dtVehicle = new DataTable("Vehicle");
            string strSql = "SELECT [VehicleID],[CarPlate],[VehicleModel],[VehicleNote],[VehicleInactive],[VehicleCapacity],[Modified] FROM [Vehicle] WHERE [VehicleInactive] = 0;";

            using (SqlCommand scCommand = new SqlCommand(strSql, cnn))
            {
                using (SqlDataTableReader daAdapter = new SqlDataTableReader(scCommand))
                {
                    dtVehicle = await daAdapter.GetDataTableAsync();
                }
            }

            return dtVehicle;
        }
    }
}
