/*
 * Reads, inserts and updates rows of the Delivery table, and looks up order lines whose note text
 * contains a serial or pallet value. Every Delivery read query joins Vehicle to get CarPlate and
 * passes each row to FromReader, so the list, date-filtered and single-row methods share one
 * mapping into SMSDelivery. Methods that take a SqlConnection run on the caller's connection and
 * neither open nor close it. Methods that take a connection string open their own connection and
 * close it in finally. Update builds its SET list from the names of the parameters it is given,
 * and both inserts return the new key from SCOPE_IDENTITY.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Static-only helper that relies on GetInt, GetString, GetDateTime, GetBoolean and GetDecimal
    /// from DBSQLGeneral to read each column by name.
    /// </summary>
    public class DBSQLSMSDelivery : DBSQLGeneral
    {
        #region Methods
        /// <summary>
        /// Maps the reader's current row to a new SMSDelivery, so the caller must have moved the
        /// reader onto a row with Read first. Column names must match the query output exactly:
        /// five fields carry the fld prefix in the table, and Vehicle is filled from CarPlate. Any
        /// query whose rows reach this method must therefore select v.[CarPlate] alongside d.*.
        /// </summary>
        public static SMSDelivery FromReader(SqlDataReader dr)
        {
            return new SMSDelivery
            {
                DeliveryID = GetInt(dr, "DeliveryID"),
                VehicleID = GetInt(dr, "VehicleID"),
                EmployeeID = GetInt(dr, "EmployeeID"),
                DeliveryDate = GetDateTime(dr, "DeliveryDate"),
                DeliveryInactive = GetBoolean(dr, "DeliveryInactive"),
                DeliveryNote = GetString(dr, "DeliveryNote"),
                DeliveryLocation = GetString(dr, "fldDeliveryLocation"),
                DeliveryTransportCompany = GetString(dr, "fldDeliveryTransportCompany"),
                DeliveryTemp = GetDecimal(dr, "fldDeliveryTemp"),
                DeliveryTrailerHygieneSatisfactory = GetBoolean(dr, "fldDeliveryTrailerHygieneSatisfactory"),
                Vehicle = GetString(dr, "CarPlate")
            };
        }

        /// <summary>
        /// Returns the deliveries whose DeliveryInactive flag equals blnInactive. The default call
        /// returns active deliveries, and passing true returns only inactive ones. The inner join
        /// leaves out any delivery whose VehicleID has no matching Vehicle row.
        /// </summary>
        public static List<SMSDelivery> GetDeliveries(SqlConnection scConnection, bool blnInactive = false)
        {
            List<SMSDelivery> lstDeliveries = new List<SMSDelivery>();

            string query = "SELECT d.*, v.[CarPlate] FROM [Delivery] d INNER JOIN [Vehicle] v ON v.[VehicleID] = d.[VehicleID] WHERE d.[DeliveryInactive] = @DeliveryInactive;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(query, scConnection))
                {
                    // This parameter is built from the bool value alone, with no explicit
                    // SqlDbType, unlike the typed parameters in the other methods.
                    scCommand.Parameters.Add(new SqlParameter("@DeliveryInactive", blnInactive));

                    using (SqlDataReader dr = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // HasRows only decides whether the loop runs. With no rows the list
                            // stays empty and is still returned, so callers get an empty list
                            // rather than null.
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    lstDeliveries.Add(FromReader(dr));
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstDeliveries;
        }

        /// <summary>
        /// Returns one vehicle's deliveries on one calendar day. Both sides of the date test are
        /// cut to a date, so a row stored at 14:30 matches a call made for the same day at 09:00,
        /// and the time of day in either value never counts. The query has no ORDER BY, so row
        /// order is left to the server.
        /// </summary>
        public static List<SMSDelivery> GetDeliveries(SqlConnection scConnection, int intVehicleID, DateTime dtDeliveryDate)
        {
            List<SMSDelivery> lstDeliveries = new List<SMSDelivery>();

            string query = "SELECT d.*, v.[CarPlate] FROM [Delivery] d INNER JOIN [Vehicle] v ON v.[VehicleID] = d.[VehicleID] WHERE d.[VehicleID] = @VehicleID AND CONVERT(date, d.[DeliveryDate]) = @DeliveryDate;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(query, scConnection))
                {
                    scCommand.Parameters.Add("@VehicleID", SqlDbType.Int).Value = intVehicleID;
                    // Date drops the time on the client, and SqlDbType.Date sends only the day.
                    // This matches CONVERT(date, ...) on the column side of the comparison.
                    scCommand.Parameters.Add("@DeliveryDate", SqlDbType.Date).Value = dtDeliveryDate.Date;

                    using (SqlDataReader dr = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    lstDeliveries.Add(FromReader(dr));
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstDeliveries;
        }

        /// <summary>
        /// Async form that returns every delivery on the given day across all vehicles, sorted by
        /// DeliveryID descending so the highest key comes first. The reader is opened
        /// asynchronously, but its rows are then read with the synchronous Read.
        /// </summary>
        public static async Task<List<SMSDelivery>> GetDeliveriesAsync(SqlConnection scConnection, DateTime dtDeliveryDate)
        {
            List<SMSDelivery> lstDeliveries = new List<SMSDelivery>();

            string query = "SELECT d.*, v.[CarPlate] FROM [Delivery] d INNER JOIN [Vehicle] v ON v.[VehicleID] = d.[VehicleID] WHERE CONVERT(date, d.[DeliveryDate]) = @DeliveryDate ORDER BY d.[DeliveryID] DESC;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(query, scConnection))
                {
                    scCommand.Parameters.Add("@DeliveryDate", SqlDbType.Date).Value = dtDeliveryDate.Date;

                    using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    lstDeliveries.Add(FromReader(dr));
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstDeliveries;
        }

        /// <summary>
        /// Async twin of the vehicle-and-day overload. It runs the same query with the same two
        /// parameters, and its result order is likewise left to the server.
        /// </summary>
        public static async Task<List<SMSDelivery>> GetDeliveriesAsync(SqlConnection scConnection, int intVehicleID, DateTime dtDeliveryDate)
        {
            List<SMSDelivery> lstDeliveries = new List<SMSDelivery>();

            string query = "SELECT d.*, v.[CarPlate] FROM [Delivery] d INNER JOIN [Vehicle] v ON v.[VehicleID] = d.[VehicleID] WHERE d.[VehicleID] = @VehicleID AND CONVERT(date, d.[DeliveryDate]) = @DeliveryDate;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(query, scConnection))
                {
                    scCommand.Parameters.Add("@VehicleID", SqlDbType.Int).Value = intVehicleID;
                    scCommand.Parameters.Add("@DeliveryDate", SqlDbType.Date).Value = dtDeliveryDate.Date;

                    using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    lstDeliveries.Add(FromReader(dr));
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstDeliveries;
        }

        /// <summary>
        /// Updates one Delivery row on the caller's connection and sets only the columns named by
        /// aspParams. Each parameter name, without its leading @, becomes the column name. The
        /// names must therefore match Delivery columns exactly, including the fld prefix where the
        /// table uses one. The method returns whatever ExecuteNonQuery reports.
        /// </summary>
        public static int Update(SqlConnection scConnection, int intDeliveryID, params SqlParameter[] aspParams)
        {
            int intResult = 0;
            List<string> lstColumns = new List<string>();

            try
            {
                foreach (SqlParameter sqlParam in aspParams)
                {
                    // A name without @ throws AlertException before any SQL is built or run. This
                    // keeps the column text and the parameter placeholder in step for every entry.
                    if (!sqlParam.ParameterName.StartsWith("@"))
                    {
                        throw new AlertException("Parameter name missing leading '@'. Parameter: " + sqlParam.ParameterName);
                    }

                    // For parameters @DeliveryNote and @fldDeliveryTemp, this adds [DeliveryNote]
                    // = @DeliveryNote and [fldDeliveryTemp] = @fldDeliveryTemp. The join below
                    // then gives SET [DeliveryNote] = @DeliveryNote, [fldDeliveryTemp] =
                    // @fldDeliveryTemp.
                    lstColumns.Add("[" + sqlParam.ParameterName.TrimStart('@') + "] = " + sqlParam.ParameterName);
                }

                string strCommand = "UPDATE [Delivery] SET " + string.Join(", ", lstColumns.ToArray()) + " WHERE ([DeliveryID] = @DeliveryID);";
                using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection))
                {
                    scCommand.CommandTimeout = 30;

                    // The row key always comes from intDeliveryID through this separately added
                    // @DeliveryID. Callers pass only the columns they want to change in aspParams.
                    scCommand.Parameters.Add("@DeliveryID", SqlDbType.BigInt).Value = intDeliveryID;

                    // The caller's SqlParameter objects are attached as they are, so the type and
                    // value the caller set on each one are what the command sends.
                    scCommand.Parameters.AddRange(aspParams);

                    intResult = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Same SET-list building and checks as the overload above. The difference is that this
        /// overload opens its own connection from strConnection and closes it in finally, so the
        /// caller does not need an open connection.
        /// </summary>
        public static int Update(string strConnection, int intDeliveryID, params SqlParameter[] aspParams)
        {
            int intResult = 0;
            List<string> lstColumns = new List<string>();

            try
            {
                foreach (SqlParameter sqlParam in aspParams)
                {
                    if (!sqlParam.ParameterName.StartsWith("@"))
                    {
                        throw new AlertException("Parameter name missing leading '@'. Parameter: " + sqlParam.ParameterName);
                    }

                    lstColumns.Add("[" + sqlParam.ParameterName.TrimStart('@') + "] = " + sqlParam.ParameterName);
                }

                string strCommand = "UPDATE [Delivery] SET " + string.Join(", ", lstColumns.ToArray()) + " WHERE ([DeliveryID] = @DeliveryID);";
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    try
                    {
                        using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection))
                        {
                            scCommand.CommandTimeout = 30;

                            scCommand.Parameters.Add("@DeliveryID", SqlDbType.BigInt).Value = intDeliveryID;

                            scCommand.Parameters.AddRange(aspParams);

                            intResult = scCommand.ExecuteNonQuery();
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Inserts one delivery on a connection it opens itself and returns the new DeliveryID.
        /// DeliveryID is not in the column list, so the table assigns it. intResult stays -1 unless
        /// the scalar result is converted.
        /// </summary>
        public static int Insert(string strConnection, SMSDelivery sdDelivery)
        {
            int intResult = -1;

            try
            {
                // The INSERT and SELECT SCOPE_IDENTITY() run in one batch, so the identity read
                // back is the one produced by this INSERT in the same scope.
                string strCommand = "INSERT INTO [Delivery] ([VehicleID],[EmployeeID],[DeliveryDate],[DeliveryInactive],[DeliveryNote],[fldDeliveryLocation],[fldDeliveryTransportCompany],[fldDeliveryTemp],[fldDeliveryTrailerHygieneSatisfactory]) VALUES (@VehicleID,@EmployeeID,@DeliveryDate,@DeliveryInactive,@DeliveryNote,@fldDeliveryLocation,@fldDeliveryTransportCompany,@fldDeliveryTemp,@fldDeliveryTrailerHygieneSatisfactory); SELECT SCOPE_IDENTITY();";
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    try
                    {
                        using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection))
                        {
                            scCommand.CommandTimeout = 30;

                            scCommand.Parameters.Add("@VehicleID", SqlDbType.Int).Value = sdDelivery.VehicleID;
                            scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = sdDelivery.EmployeeID;
                            scCommand.Parameters.Add("@DeliveryDate", SqlDbType.DateTime).Value = sdDelivery.DeliveryDate;
                            scCommand.Parameters.Add("@DeliveryInactive", SqlDbType.Bit).Value = sdDelivery.DeliveryInactive;
                            scCommand.Parameters.Add("@DeliveryNote", SqlDbType.NVarChar).Value = sdDelivery.DeliveryNote;
                            scCommand.Parameters.Add("@fldDeliveryLocation", SqlDbType.NVarChar).Value = sdDelivery.DeliveryLocation;
                            scCommand.Parameters.Add("@fldDeliveryTransportCompany", SqlDbType.NVarChar).Value = sdDelivery.DeliveryTransportCompany;
                            scCommand.Parameters.Add("@fldDeliveryTemp", SqlDbType.Decimal).Value = sdDelivery.DeliveryTemp;
                            scCommand.Parameters.Add("@fldDeliveryTrailerHygieneSatisfactory", SqlDbType.Bit).Value = sdDelivery.DeliveryTrailerHygieneSatisfactory;

                            // The scalar key comes back as text, and Converters.ConvertToInteger
                            // turns it into the int that is returned.
                            string strResult = scCommand.ExecuteScalar().ToString();
                            if (strResult != null)
                            {
                                intResult = Converters.ConvertToInteger(strResult);
                            }
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Async insert on the caller's connection, using the same column list and parameter types
        /// as Insert. It has no try block, so any error reaches the caller straight from the
        /// awaited call. The result stays -1 when the scalar comes back null.
        /// </summary>
        public static async Task<int> InsertAsync(SqlConnection scConnection, SMSDelivery sdDelivery)
        {
            int intDeliveryID = -1;

            string strCommand = "INSERT INTO [Delivery] ([VehicleID],[EmployeeID],[DeliveryDate],[DeliveryInactive],[DeliveryNote],[fldDeliveryLocation],[fldDeliveryTransportCompany],[fldDeliveryTemp],[fldDeliveryTrailerHygieneSatisfactory]) VALUES (@VehicleID,@EmployeeID,@DeliveryDate,@DeliveryInactive,@DeliveryNote,@fldDeliveryLocation,@fldDeliveryTransportCompany,@fldDeliveryTemp,@fldDeliveryTrailerHygieneSatisfactory); SELECT SCOPE_IDENTITY();";
            using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection))
            {
                scCommand.CommandTimeout = 30;

                scCommand.Parameters.Add("@VehicleID", SqlDbType.Int).Value = sdDelivery.VehicleID;
                scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = sdDelivery.EmployeeID;
                scCommand.Parameters.Add("@DeliveryDate", SqlDbType.DateTime).Value = sdDelivery.DeliveryDate;
                scCommand.Parameters.Add("@DeliveryInactive", SqlDbType.Bit).Value = sdDelivery.DeliveryInactive;
                scCommand.Parameters.Add("@DeliveryNote", SqlDbType.NVarChar).Value = sdDelivery.DeliveryNote;
                scCommand.Parameters.Add("@fldDeliveryLocation", SqlDbType.NVarChar).Value = sdDelivery.DeliveryLocation;
                scCommand.Parameters.Add("@fldDeliveryTransportCompany", SqlDbType.NVarChar).Value = sdDelivery.DeliveryTransportCompany;
                scCommand.Parameters.Add("@fldDeliveryTemp", SqlDbType.Decimal).Value = sdDelivery.DeliveryTemp;
                scCommand.Parameters.Add("@fldDeliveryTrailerHygieneSatisfactory", SqlDbType.Bit).Value = sdDelivery.DeliveryTrailerHygieneSatisfactory;

                object objResult = await scCommand.ExecuteScalarAsync();
                if (objResult != null)
                {
                    intDeliveryID = Converters.ConvertToInteger(objResult.ToString());
                }
            }

            return intDeliveryID;
        }

        /// <summary>
        /// Chooses a search based on which inputs have text. A serial alone runs the single-pattern
        /// search on strSerial, and a pallet alone runs that same search on strPallet. When both
        /// are filled, or both are blank, the two-pattern query runs. With both blank, both
        /// patterns become %%, which matches every non-null OrderItemNote.
        /// </summary>
        public async static Task<DataTable> CheckSerialPalletAsync(SqlConnection scConnection, string strSerial = "", string strPallet = "")
        {
            if (!string.IsNullOrWhiteSpace(strSerial) && string.IsNullOrWhiteSpace(strPallet))
            {
                return await CheckSerialAsync(scConnection, strSerial);
            }
            else if (string.IsNullOrWhiteSpace(strSerial) && !string.IsNullOrWhiteSpace(strPallet))
            {
                // The pallet text goes into the single-value overload, where it is bound as
                // @Serial. The query matches OrderItemNote either way, so the parameter name makes
                // no difference to the result.
                return await CheckSerialAsync(scConnection, strPallet);
            }
            else
            {
                return await CheckSerialAsync(scConnection, strSerial, strPallet);
            }
        }

        /// <summary>
        /// Finds order lines whose OrderItemNote contains strSerial anywhere. The value is wrapped
        /// as %value%, so A12 becomes %A12% and matches notes such as XA12Y as well as A12 alone.
        /// The result is the DataTable that SqlDataTableReader fills with the OrderID and
        /// OrderItemNote columns.
        /// </summary>
        public async static Task<DataTable> CheckSerialAsync(SqlConnection scConnection, string strSerial)
        {
            DataTable dt = new DataTable();

            try
            {
                string query = "SELECT [OrderID], [OrderItemNote] FROM [OrdersDetails] WHERE [OrderItemNote] LIKE @Serial;";

                using (SqlCommand scCommand = new SqlCommand(query, scConnection))
                {
                    scCommand.Parameters.Add("@Serial", SqlDbType.NVarChar).Value = "%" + strSerial + "%";

                    using (Helpers.SqlDataTableReader sdtrReader = new Helpers.SqlDataTableReader(scCommand))
                    {
                        dt = await sdtrReader.GetDataTableAsync();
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
        /// Returns order lines whose note contains either value. Because the OR is tested once per
        /// row, a note that holds both values still gives one row, not two.
        /// </summary>
        public async static Task<DataTable> CheckSerialAsync(SqlConnection scConnection, string strSerial, string strPallet)
        {
            DataTable dt = new DataTable();

            try
            {
                string query = "SELECT [OrderID], [OrderItemNote] FROM [OrdersDetails] WHERE [OrderItemNote] LIKE @Serial OR [OrderItemNote] LIKE @Pallet;";

                using (SqlCommand scCommand = new SqlCommand(query, scConnection))
                {
                    scCommand.Parameters.Add("@Serial", SqlDbType.NVarChar).Value = "%" + strSerial + "%";
                    scCommand.Parameters.Add("@Pallet", SqlDbType.NVarChar).Value = "%" + strPallet + "%";

                    using (Helpers.SqlDataTableReader sdtrReader = new Helpers.SqlDataTableReader(scCommand))
                    {
                        dt = await sdtrReader.GetDataTableAsync();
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
        /// Finds the deliveries linked to an order through DeliveryDetails and returns the one with
        /// the latest DeliveryDate. It returns null when the order has no linked delivery, or when
        /// that delivery's vehicle has no Vehicle row. If an order appears in several deliveries,
        /// TOP(1) with the descending sort keeps only the newest, and ties on DeliveryDate are left
        /// to the server.
        /// </summary>
        public async static Task<SMSDelivery> GetDeliveryAsync(SqlConnection scConnection, int intOrderID)
        {
            SMSDelivery dDelivery = null;
            string query = "SELECT TOP(1) d.*, v.[CarPlate] FROM [Delivery] d INNER JOIN [DeliveryDetails] dd ON dd.[DeliveryID] = d.[DeliveryID] INNER JOIN [Vehicle] v ON v.[VehicleID] = d.[VehicleID] WHERE dd.[OrderID] = @OrderID ORDER BY [DeliveryDate] DESC;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(query, scConnection))
                {
                    scCommand.Parameters.Add(new SqlParameter("@OrderID", intOrderID));

                    using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                // A single Read is enough here because TOP(1) returns at most one
                                // row. dDelivery stays null when nothing is read.
                                if (dr.Read())
                                {
                                    dDelivery = FromReader(dr);
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dDelivery;
        }         
        #endregion
    }
}
