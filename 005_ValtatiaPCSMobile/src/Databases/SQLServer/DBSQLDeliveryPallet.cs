/*
 * Stores and reads rows of the DeliveryPallet table; each row places a pallet on a named vehicle
 * for a destination and a delivery date. Insert returns the identity value the server generated
 * for the new row. GetDeliveryByPalletID maps a pallet back to its DeliveryID. The two
 * GetDeliveryPallets overloads list the rows for one calendar day, with or without a vehicle and
 * destination filter, and Delete removes rows by DeliveryID. Each method opens its own connection
 * from the connection string, disposes it at the end of its using block, and rethrows any
 * exception.
 */
using System;
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLDeliveryPallet
    {
        /// <summary>
        /// Sends the INSERT and SELECT SCOPE_IDENTITY() as one batch. The value read back is
        /// therefore the identity generated by this insert in this scope, not one made by a trigger
        /// or another session.
        /// </summary>
        public static long Insert(string strConnection, string strVehicleName, long lngPalletID, DateTime dtDeliveryDate, long lngDeliveryDestinationID)
        {
            long result = -1;

            try
            {
                string SQL = "INSERT INTO [DeliveryPallet] ([VehicleName],[PalletID],[DeliveryDate],[DeliveryDestinationID])" +
                " VALUES (@VehicleName,@PalletID,@DeliveryDate,@DeliveryDestinationID); SELECT SCOPE_IDENTITY();";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        _Command.CommandTimeout = 30;
                        _Command.Parameters.Add("@VehicleName", System.Data.SqlDbType.NVarChar).Value = strVehicleName;
                        _Command.Parameters.Add("@PalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                        // The DateTime parameter keeps the full time of dtDeliveryDate. The
                        // readers below compare only the date part.
                        _Command.Parameters.Add("@DeliveryDate", System.Data.SqlDbType.DateTime).Value = dtDeliveryDate;
                        _Command.Parameters.Add("@DeliveryDestinationID", System.Data.SqlDbType.BigInt).Value = lngDeliveryDestinationID;

                        // ExecuteScalar takes the first column of the first row; here that row
                        // comes from the trailing SELECT SCOPE_IDENTITY(), because the INSERT
                        // returns no rows. That value is passed to ConvertToLong as text.
                        result = Converters.ConvertToLong(_Command.ExecuteScalar().ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Returns the DeliveryID of the first row for the pallet, or -1 when the pallet is not in
        /// the table. If one pallet has several rows, which one is returned is not fixed, because
        /// the query has no ORDER BY.
        /// </summary>
        public static long GetDeliveryByPalletID(string strConnection, long lngPalletID)
        {
            long result = -1;

            try
            {
                string SQL = "SELECT DeliveryID FROM DeliveryPallet WHERE PalletID = @PalletID;";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        _Command.CommandTimeout = 30;
                        _Command.Parameters.Add("@PalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;

                        using (SqlDataReader dr = _Command.ExecuteReader())
                        {
                            if (dr.HasRows && dr.Read())
                            {
                                result = Converters.ConvertToLong(dr["DeliveryID"].ToString());
                            }

                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Lists the pallets for one vehicle, destination and day. Both sides are cut to a date:
        /// the column through Convert(date, ...) and the parameter through dtDeliveryDate.Date. So
        /// a row stored at 14:30 on a day matches a call that passes 08:00 of the same day.
        /// </summary>
        public static List<DeliveryPallet> GetDeliveryPallets(string strConnection, string strVehicleName, long lngDeliveryDestinationID, DateTime dtDeliveryDate)
        {
            List<DeliveryPallet> result = new List<DeliveryPallet>();

            try
            {
                // SELECT * needs the table to have the DeliveryID, VehicleName, PalletID,
                // DeliveryDate and DeliveryDestinationID columns, which are read by name below;
                // any other columns are ignored.
                string SQL = "SELECT * FROM DeliveryPallet WHERE VehicleName = @VehicleName AND DeliveryDestinationID = @DeliveryDestinationID AND Convert(date, DeliveryDate) = @DeliveryDate;";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        _Command.CommandTimeout = 30;
                        _Command.Parameters.Add("@VehicleName", System.Data.SqlDbType.NVarChar).Value = strVehicleName;
                        _Command.Parameters.Add("@DeliveryDestinationID", System.Data.SqlDbType.BigInt).Value = lngDeliveryDestinationID;
                        _Command.Parameters.Add("@DeliveryDate", System.Data.SqlDbType.Date).Value = dtDeliveryDate.Date;

                        using (SqlDataReader dr = _Command.ExecuteReader())
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    // DeliveryDate is turned into text and parsed back with
                                    // Convert.ToDateTime, which uses the current culture's date
                                    // format.
                                    DeliveryPallet deliveryPallets = new DeliveryPallet()
                                    {
                                        DeliveryID = Converters.ConvertToLong(dr["DeliveryID"].ToString()),
                                        VehicleName = dr["VehicleName"].ToString(),
                                        PalletID = Converters.ConvertToLong(dr["PalletID"].ToString()),
                                        DeliveryDate = Convert.ToDateTime(dr["DeliveryDate"].ToString()),
                                        DeliveryDestinationID = Converters.ConvertToLong(dr["DeliveryDestinationID"].ToString())
                                    };

                                    result.Add(deliveryPallets);
                                }
                            }

                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Uses the same day match without the vehicle and destination filter, so it returns every
        /// pallet row for that date, in no fixed order.
        /// </summary>
        public static List<DeliveryPallet> GetDeliveryPallets(string strConnection, DateTime dtDeliveryDate)
        {
            List<DeliveryPallet> result = new List<DeliveryPallet>();

            try
            {
                string SQL = "SELECT * FROM DeliveryPallet WHERE Convert(date, DeliveryDate) = @DeliveryDate;";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        _Command.CommandTimeout = 30;
                        _Command.Parameters.Add("@DeliveryDate", System.Data.SqlDbType.Date).Value = dtDeliveryDate.Date;

                        using (SqlDataReader dr = _Command.ExecuteReader())
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    DeliveryPallet deliveryPallets = new DeliveryPallet()
                                    {
                                        DeliveryID = Converters.ConvertToLong(dr["DeliveryID"].ToString()),
                                        VehicleName = dr["VehicleName"].ToString(),
                                        PalletID = Converters.ConvertToLong(dr["PalletID"].ToString()),
                                        DeliveryDate = Convert.ToDateTime(dr["DeliveryDate"].ToString()),
                                        DeliveryDestinationID = Converters.ConvertToLong(dr["DeliveryDestinationID"].ToString())
                                    };

                                    result.Add(deliveryPallets);
                                }
                            }

                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Removes all rows with that DeliveryID and returns the count from ExecuteNonQuery, which
        /// is 0 when none exist.
        /// </summary>
        public static int Delete(string strConnection, long lngDeliveryID)
        {
            int result = 0;

            try
            {
                string SQL = "DELETE FROM [DeliveryPallet] WHERE [DeliveryID] = @DeliveryID;";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        _Command.CommandTimeout = 30;
                        _Command.Parameters.Add("@DeliveryID", System.Data.SqlDbType.BigInt).Value = lngDeliveryID;

                        result = _Command.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }


            return result;
        }
    }
}
