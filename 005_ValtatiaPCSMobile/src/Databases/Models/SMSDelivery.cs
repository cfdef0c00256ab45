/*
 * Holds one delivery record from the server's Delivery table and moves it to and from SQL Server.
 * Load looks up a delivery on the calendar day of DeliveryDate, joined to its vehicle's car plate,
 * and copies the first matching row through FromReader. When nothing matches and insertion is
 * allowed, it falls back to Save, which inserts the current values and keeps the new key in
 * DeliveryID. Both calls use the connection passed in and run synchronously.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;
using System.Data.Common;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class SMSDelivery : DBSQLGeneral
    {
        public SMSDelivery() : base()
        {
            // Convert.ToDateTime on a DateTime returns the same value, so a new delivery starts at
            // the current local date and time; Load later compares only its date part.
            DeliveryDate = Convert.ToDateTime(DateTime.Now);
            DeliveryInactive = false;
            DeliveryNote = string.Empty;
            DeliveryLocation = string.Empty;
            DeliveryTransportCompany = string.Empty;
            DeliveryTemp = decimal.Zero;
            DeliveryTrailerHygieneSatisfactory = true;
            Vehicle = string.Empty;
        }

        /// <summary>
        /// Unlike the parameterless constructor, this leaves the location, transport company and
        /// vehicle strings null, DeliveryTemp at zero and the hygiene flag false.
        /// </summary>
        public SMSDelivery(int vehicleID, int employeeID, DateTime deliveryDate, bool deliveryInactive, string deliveryNote)
        {
            VehicleID = vehicleID;
            EmployeeID = employeeID;
            DeliveryDate = deliveryDate;
            DeliveryInactive = deliveryInactive;
            DeliveryNote = deliveryNote;
        }

        public int DeliveryID { get; set; }
        public int VehicleID { get; set; }
        public int EmployeeID { get; set; }
        public DateTime DeliveryDate { get; set; }
        public bool DeliveryInactive { get; set; }
        public string DeliveryNote { get; set; }
        public string DeliveryLocation { get; set; }
        public string DeliveryTransportCompany { get; set; }
        public decimal DeliveryTemp { get; set; }
        public bool DeliveryTrailerHygieneSatisfactory { get; set; }
        public string Vehicle { get; set; } //Car Plate of Vehicle

        /// <summary>
        /// Only these seven columns are copied. All other properties keep whatever they held before
        /// the load.
        /// </summary>
        private void FromReader(SqlDataReader dr)
        {
            DeliveryID = GetInt(dr, "DeliveryID");
            VehicleID = GetInt(dr, "VehicleID");
            EmployeeID = GetInt(dr, "EmployeeID");
            DeliveryDate = GetDateTime(dr, "DeliveryDate");
            DeliveryInactive = GetBoolean(dr, "DeliveryInactive");
            DeliveryNote = GetString(dr, "DeliveryNote");
            Vehicle = GetString(dr, "CarPlate");
        }

        public void Load(SqlConnection scConnection, bool blnInsert = false)
        {
            bool blnRecordFound = false;

            // Only the date part is compared on both sides, so a DeliveryDate of 14:30 on a given
            // day matches any delivery stored on that day; the query has no ORDER BY, so when
            // several match, which one is read first is not set by the query.
            using (var command = new SqlCommand("SELECT d.*, v.[CarPlate] FROM [Delivery] d INNER JOIN [Vehicle] v ON v.[VehicleID] = d.[VehicleID] WHERE CONVERT(DATE, d.[DeliveryDate]) = @DeliveryDate;", scConnection))
            {
                command.CommandTimeout = 30;

                command.Parameters.Add("@DeliveryDate", SqlDbType.Date).Value = DeliveryDate.Date;

                using (var reader = command.ExecuteReader())
                {
                    try
                    {
                        //Read the first record from the reader
                        if (reader.Read())
                        {
                            FromReader(reader); //Load properties

                            //Record was found
                            blnRecordFound = true;
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }

            //Check if the record could not be found
            if (!blnRecordFound)
            {
                //Check if the inserting of a new record is allowed
                if (blnInsert)
                {
                    //Insert this record into the table
                    Save(scConnection);
                }
            }
        }

        /// <summary>
        /// Only five columns are written; location, transport company, temperature and hygiene
        /// values are not part of the insert. Returns true only when the identity value comes back
        /// as an integer.
        /// </summary>
        public bool Save(SqlConnection scConnection)
        {
            bool blnSuccess = false;

            string strCommandText = "INSERT INTO [Delivery] ([VehicleID],[EmployeeID],[DeliveryDate],[DeliveryInactive],[DeliveryNote]) VALUES (@VehicleID,@EmployeeID,@DeliveryDate,@DeliveryInactive,@DeliveryNote); SELECT SCOPE_IDENTITY();";

            using (var commandin = new SqlCommand(strCommandText, scConnection))
            {
                commandin.CommandTimeout = 30;

                commandin.Parameters.Add("@VehicleID", SqlDbType.Int).Value = VehicleID;
                commandin.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = EmployeeID;
                commandin.Parameters.Add("@DeliveryDate", SqlDbType.DateTime).Value = DeliveryDate;
                commandin.Parameters.Add("@DeliveryInactive", SqlDbType.Bit).Value = DeliveryInactive;
                commandin.Parameters.Add("@DeliveryNote", SqlDbType.NVarChar).Value = DeliveryNote;

                object oResult = commandin.ExecuteScalar();

                // SCOPE_IDENTITY returns a numeric value, so it is turned to text and parsed; a
                // null identity comes back as DBNull, whose text is empty, so parsing fails and
                // DeliveryID keeps its old value.
                if (oResult != null && int.TryParse(oResult.ToString(), out int iValue))
                {
                    //Store the key value because the 'SELECT SCOPE_IDENTITY()' query returns the primary key value of the new record inserted into the table
                    DeliveryID = iValue;

                    //Success
                    blnSuccess = true;
                }
            }

            //Successful?
            return blnSuccess;
        }
    }
}
