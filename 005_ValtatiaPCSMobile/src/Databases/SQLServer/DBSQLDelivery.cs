/*
 * Reads and writes DELIVERY header rows in four ways: a raw table load, a per-day list of Delivery
 * objects with item totals summed from DELIVERYITEMS, an insert that returns the new identity, and
 * an update of one delivery by ID. Null truck registrations and delivery notes are sent as
 * DBNull.Value, so those columns receive SQL NULL. Methods that take a connection string manage
 * their own connection. The SqlConnection overload of UpdateDelivery expects an open connection
 * and leaves it open.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLDelivery
    {

        /// <summary>
        /// Loads the six header columns of every DELIVERY row into a DataTable named "Delivery",
        /// without item totals.
        /// </summary>
        public static DataTable GetDeliveryTable(string strConnection)
        {
            DataTable dtbl = new DataTable("Delivery");
            string strQuery = "SELECT fldDeliveryID, fldDeliveryTruckRegNo, fldOperatorCode, fldCustomerID, fldDeliveryNote, fldDeliveryDespatchDate FROM DELIVERY;";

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
        /// Returns one Delivery for each delivery despatched on the calendar day of dtDate.
        /// DeliveryQty and DeliveryWeight are summed over that delivery's DELIVERYITEMS rows.
        /// </summary>
        public static List<Delivery> GetDeliveriesByDate(string strConnection, DateTime dtDate)
        {

            List<Delivery> lstDeliveries = new List<Delivery>();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {

                    scConnection.Open();

                    // The LEFT JOIN keeps deliveries that have no items, and ISNULL turns their
                    // missing quantities into 0 before SUM, so such a delivery is returned with
                    // quantity 0 and weight 0 instead of being dropped. CONVERT(date, ...) ignores
                    // the time of day, so despatches at 06:10 and 23:50 on the requested day both
                    // match. Grouping by every header column gives one row per delivery; for
                    // example, items of 3 and 2 units give DeliveryQty 5.
                    using (SqlCommand scCommand = new SqlCommand("SELECT DELIVERY.fldDeliveryID, DELIVERY.fldDeliveryTruckRegNo, DELIVERY.fldOperatorCode, DELIVERY.fldCustomerID, DELIVERY.fldDeliveryNote, DELIVERY.fldDeliveryDespatchDate, SUM(ISNULL(DELIVERYITEMS.fldProductDeliveryQty, 0)) AS DeliveryQty, SUM(ISNULL(DELIVERYITEMS.fldDeliveryWeight, 0)) AS DeliveryWeight FROM DELIVERY LEFT JOIN DELIVERYITEMS ON DELIVERY.fldDeliveryID = DELIVERYITEMS.fldDeliveryID WHERE(CONVERT(date, DELIVERY.fldDeliveryDespatchDate) = CONVERT(date, @Date)) GROUP BY DELIVERY.fldDeliveryID, DELIVERY.fldDeliveryTruckRegNo, DELIVERY.fldOperatorCode, DELIVERY.fldCustomerID, DELIVERY.fldDeliveryNote, DELIVERY.fldDeliveryDespatchDate;", scConnection))
                    {
                        // .Date removes the time part before the value is sent, in line with the
                        // date-only comparison in the query.
                        scCommand.Parameters.Add("@Date", SqlDbType.Date).Value = dtDate.Date;

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {

                            try
                            {

                                // When there are no rows the loop is skipped and the empty list is
                                // returned.
                                if (sdrReader.HasRows == true)
                                {

                                    while (sdrReader.Read() == true)
                                    {

                                        // Each column is turned into text with ToString and then
                                        // parsed by the Converters helpers. The despatch date is
                                        // parsed by Convert.ToDateTime from that text, which
                                        // follows the current culture's date format.
                                        Delivery objDelivery = new Delivery
                                        {
                                            DeliveryID = Converters.ConvertToLong(sdrReader["fldDeliveryID"].ToString()),
                                            DeliveryTruckRegNo = sdrReader["fldDeliveryTruckRegNo"].ToString(),
                                            OperatorCode = Converters.ConvertToInteger(sdrReader["fldOperatorCode"].ToString()),
                                            CustomerID = Converters.ConvertToLong(sdrReader["fldCustomerID"].ToString()),
                                            DeliveryNote = sdrReader["fldDeliveryNote"].ToString(),
                                            DeliveryDespatchDate = Convert.ToDateTime(sdrReader["fldDeliveryDespatchDate"].ToString()),
                                            DeliveryQty = Converters.ConvertToDecimal(sdrReader["DeliveryQty"].ToString()),
                                            DeliveryWeight = Converters.ConvertToDecimal(sdrReader["DeliveryWeight"].ToString())
                                        };

                                        lstDeliveries.Add(objDelivery);

                                    }

                                }

                            }
                            finally
                            {

                                sdrReader.Close();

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

            return lstDeliveries;

        }

        /// <summary>
        /// Inserts a delivery header and returns its new fldDeliveryID. DeliveryQty and
        /// DeliveryWeight are not written here; GetDeliveriesByDate computes them from
        /// DELIVERYITEMS.
        /// </summary>
        public static long InsertDelivery(string strConnection, Delivery objDelivery)
        {

            string strQuery;
            long lngDeliveryID = -1;

            try
            {
                // SELECT SCOPE_IDENTITY() in the same batch returns the identity created by this
                // INSERT in this scope. ExecuteScalar therefore yields the new ID, for example
                // "42", which ConvertToLong turns into 42.
                strQuery = "INSERT INTO [DELIVERY]([fldDeliveryTruckRegNo],[fldOperatorCode],[fldCustomerID],[fldDeliveryNote],[fldDeliveryDespatchDate]) " +
                    "VALUES(@fldDeliveryTruckRegNo, @fldOperatorCode, @fldCustomerID, @fldDeliveryNote, @fldDeliveryDespatchDate); SELECT SCOPE_IDENTITY();";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {

                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        // Both UpdateDelivery overloads set the same timeout of 30.
                        scCommand.CommandTimeout = 30;

                        // A null registration is sent as DBNull.Value, so the column gets SQL
                        // NULL.
                        if (objDelivery.DeliveryTruckRegNo != null)
                        {
                            scCommand.Parameters.Add("@fldDeliveryTruckRegNo", System.Data.SqlDbType.NVarChar).Value = objDelivery.DeliveryTruckRegNo;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@fldDeliveryTruckRegNo", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                        }

                        // OperatorCode is an int on Delivery but is sent as SmallInt, so its value
                        // has to fit the 16-bit range -32768 to 32767.
                        scCommand.Parameters.Add("@fldOperatorCode", System.Data.SqlDbType.SmallInt).Value = objDelivery.OperatorCode;
                        scCommand.Parameters.Add("@fldCustomerID", System.Data.SqlDbType.BigInt).Value = objDelivery.CustomerID;

                        if (objDelivery.DeliveryNote != null)
                        {
                            scCommand.Parameters.Add("@fldDeliveryNote", SqlDbType.NVarChar).Value = objDelivery.DeliveryNote;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@fldDeliveryNote", SqlDbType.NVarChar).Value = DBNull.Value;
                        }

                        scCommand.Parameters.Add("@fldDeliveryDespatchDate", SqlDbType.DateTime).Value = objDelivery.DeliveryDespatchDate;

                        lngDeliveryID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());

                    }

                    scConnection.Close();

                }

            }
            catch (Exception ex)
            {

                throw ex;

            }

            return lngDeliveryID;

        }

        /// <summary>
        /// Overwrites all five header columns of the delivery whose fldDeliveryID equals
        /// lngDeliveryID, on a connection it opens itself, and returns the affected-row count. If
        /// no delivery has that ID the count is 0 and nothing is inserted.
        /// </summary>
        public static int UpdateDelivery(string strConnection, long lngDeliveryID, string strDeliveryTruckRegNo, int intOperatorCode, long lngCustomerID, string strDeliveryNote, DateTime dtDeliveryDespatchDate)
        {

            string strQuery;
            int intRowsAffected = 0;

            try
            {
                strQuery = "UPDATE [DELIVERY] SET [fldDeliveryTruckRegNo] = @fldDeliveryTruckRegNo, [fldOperatorCode] = @fldOperatorCode, [fldCustomerID] = @fldCustomerID, [fldDeliveryNote] = @fldDeliveryNote, [fldDeliveryDespatchDate] = @fldDeliveryDespatchDate WHERE [fldDeliveryID] = @DeliveryID;";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {

                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.CommandTimeout = 30;

                        scCommand.Parameters.Add("@DeliveryID", System.Data.SqlDbType.BigInt).Value = lngDeliveryID;

                        // As in InsertDelivery, a null registration or note is sent as
                        // DBNull.Value, so the column is cleared to SQL NULL rather than left
                        // unchanged.
                        if (strDeliveryTruckRegNo != null)
                        {
                            scCommand.Parameters.Add("@fldDeliveryTruckRegNo", System.Data.SqlDbType.NVarChar).Value = strDeliveryTruckRegNo;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@fldDeliveryTruckRegNo", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                        }

                        scCommand.Parameters.Add("@fldOperatorCode", System.Data.SqlDbType.SmallInt).Value = intOperatorCode;
                        scCommand.Parameters.Add("@fldCustomerID", System.Data.SqlDbType.BigInt).Value = lngCustomerID;

                        if (strDeliveryNote != null)
                        {
                            scCommand.Parameters.Add("@fldDeliveryNote", SqlDbType.NVarChar).Value = strDeliveryNote;
                        }
                        else
                        {
                            scCommand.Parameters.Add("@fldDeliveryNote", SqlDbType.NVarChar).Value = DBNull.Value;
                        }

                        scCommand.Parameters.Add("@fldDeliveryDespatchDate", SqlDbType.DateTime).Value = dtDeliveryDespatchDate;

                        intRowsAffected = scCommand.ExecuteNonQuery();

                    }

                    scConnection.Close();

                }

            }
            catch (Exception ex)
            {

                throw ex;

            }

            return intRowsAffected;

        }

        /// <summary>
        /// Runs the same update on a connection the caller has already opened, with the same
        /// null-to-DBNull mapping. The connection is left open for the caller.
        /// </summary>
        public static int UpdateDelivery(SqlConnection scConnection, long lngDeliveryID, string strDeliveryTruckRegNo, int intOperatorCode, long lngCustomerID, string strDeliveryNote, DateTime dtDeliveryDespatchDate)
        {

            int intRowsAffected = 0;

            try
            {

                using (SqlCommand scCommand = new SqlCommand("UPDATE [DELIVERY] SET [fldDeliveryTruckRegNo] = @fldDeliveryTruckRegNo, [fldOperatorCode] = @fldOperatorCode, [fldCustomerID] = @fldCustomerID, [fldDeliveryNote] = @fldDeliveryNote, [fldDeliveryDespatchDate] = @fldDeliveryDespatchDate WHERE [fldDeliveryID] = @DeliveryID;", scConnection))
                {
                    scCommand.CommandTimeout = 30;

                    scCommand.Parameters.Add("@DeliveryID", System.Data.SqlDbType.BigInt).Value = lngDeliveryID;

                    if (strDeliveryTruckRegNo != null)
                    {
                        scCommand.Parameters.Add("@fldDeliveryTruckRegNo", System.Data.SqlDbType.NVarChar).Value = strDeliveryTruckRegNo;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldDeliveryTruckRegNo", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                    }

                    scCommand.Parameters.Add("@fldOperatorCode", System.Data.SqlDbType.SmallInt).Value = intOperatorCode;
                    scCommand.Parameters.Add("@fldCustomerID", System.Data.SqlDbType.BigInt).Value = lngCustomerID;

                    if (strDeliveryNote != null)
                    {
                        scCommand.Parameters.Add("@fldDeliveryNote", SqlDbType.NVarChar).Value = strDeliveryNote;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldDeliveryNote", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    scCommand.Parameters.Add("@fldDeliveryDespatchDate", SqlDbType.DateTime).Value = dtDeliveryDespatchDate;

                    // Returns 0 when no delivery has lngDeliveryID; the caller has to check this,
                    // because no error is raised.
                    intRowsAffected = scCommand.ExecuteNonQuery();

                }

            }
            catch (Exception ex)
            {

                throw ex;

            }

            return intRowsAffected;

        }

    }
}
