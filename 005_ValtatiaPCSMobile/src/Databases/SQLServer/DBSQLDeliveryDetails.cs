/*
 * Writes and checks rows of the DeliveryDetails table through parameterised SQL commands. Insert
 * adds one row linking a delivery to an order, with its priority, instructions and the Uploaded
 * and Updated flags. CheckCompanyOrder joins DeliveryDetails to Orders to find an order of the
 * delivery that belongs to the given company. Each method opens its own connection from the
 * connection string, disposes it at the end of its using block, and rethrows any exception to its
 * caller.
 */
using System;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLDeliveryDetails
    {
        /// <summary>
        /// Returns what ExecuteNonQuery reports for the single-row INSERT. Any failure is rethrown,
        /// so a caller never gets the initial 0 back from a failed insert.
        /// </summary>
        public static int Insert(string strConnection, int intDeliveryID, int intOrderID, int intDeliveryPriority, string strDeliveryInstructions, bool blnUploaded, bool blnUpdated)
        {
            string SQL;
            int result = 0;

            try
            {
                SQL = "INSERT INTO [DeliveryDetails] ([DeliveryID],[OrderID],[DeliveryPriority],[DeliveryInstructions],[Uploaded],[Updated]) VALUES (@DeliveryID, @OrderID, @DeliveryPriority, @DeliveryInstructions, @Uploaded, @Updated);";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        _Command.Parameters.Add("@DeliveryID", System.Data.SqlDbType.Int).Value = intDeliveryID;
                        _Command.Parameters.Add("@OrderID", System.Data.SqlDbType.Int).Value = intOrderID;
                        // DeliveryPriority is taken as int but sent as SmallInt, so the value must
                        // fit the range -32768 to 32767.
                        _Command.Parameters.Add("@DeliveryPriority", System.Data.SqlDbType.SmallInt).Value = intDeliveryPriority;
                        _Command.Parameters.Add("@DeliveryInstructions", System.Data.SqlDbType.NVarChar).Value = strDeliveryInstructions;
                        _Command.Parameters.Add("@Uploaded", System.Data.SqlDbType.Bit).Value = blnUploaded;
                        _Command.Parameters.Add("@Updated", System.Data.SqlDbType.Bit).Value = blnUpdated;

                        result = _Command.ExecuteNonQuery();
                    }

                    _con.Close();
                }

                return result;
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns the OrderID of a detail row for this delivery whose order has the given
        /// CompanyID. If no row matches, result stays -1, so any other value shows the delivery is
        /// linked to that company.
        /// </summary>
        public static int CheckCompanyOrder(string strConnection, int intDeliveryID, int intCompanyID)
        {
            string SQL;
            int result = -1;

            try
            {
                SQL = "SELECT Orders.OrderID FROM DeliveryDetails INNER JOIN Orders ON Orders.OrderID = DeliveryDetails.OrderID WHERE Orders.CompanyID = @CompanyID AND DeliveryDetails.DeliveryID = @DeliveryID; ";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        _Command.Parameters.Add("@DeliveryID", System.Data.SqlDbType.Int).Value = intDeliveryID;
                        _Command.Parameters.Add("@CompanyID", System.Data.SqlDbType.Int).Value = intCompanyID;

                        using (SqlDataReader dr = _Command.ExecuteReader())
                        {
                            // Only the first matching row is read. If several detail rows of the
                            // delivery point to the company's orders, which OrderID comes back is
                            // not fixed, because the query has no ORDER BY.
                            if (dr.HasRows && dr.Read())
                            {
                                result = Converters.ConvertToInteger(dr["OrderID"].ToString());
                            }
                            dr.Close();
                        }
                    }

                    _con.Close();
                }

                return result;
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }
    }
}
