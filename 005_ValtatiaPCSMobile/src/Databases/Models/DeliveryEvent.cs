/*
 * Records acceptance of one delivery against one order in the SQL Server DeliveryEvent table, with
 * the accepting person, signature, payment, counts and device. Load looks up the row for the
 * current DeliveryID and OrderID and copies it in through FromReader, and can insert the event
 * when none exists. Save inserts when DeliveryEventID is not positive and updates otherwise, then
 * stores the ID the helper returns. SaveSign writes only the signature column of an event that
 * already has an ID. Callers therefore set DeliveryID and OrderID before Load, and need a positive
 * DeliveryEventID before SaveSign.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class DeliveryEvent : DBSQLGeneral
    {
        public int DeliveryEventID { get; set; }
        public int DeliveryID { get; set; }
        public int OrderID { get; set; }
        public string DeliveryAcceptPerson { get; set; }
        public byte[] DeliveryAcceptSignature { get; set; }
        public string PaymentType { get; set; }
        public decimal PaymentAmount { get; set; }
        public DateTime DeliveryAcceptTimestamp { get; set; }
        public int DeliverEmployeeID { get; set; }
        public int DeliveredCartonCount { get; set; }
        public int DeliveredHookCount { get; set; }
        public int HooksUsed { get; set; }
        public int HooksReturned { get; set; }
        public int DeviceID { get; set; }

        /// <summary>
        /// Every field starts at a neutral value. The signature is an empty array rather than null,
        /// and the timestamp is DateTime.MinValue. A DeliveryEventID of 0 means a later Save
        /// inserts.
        /// </summary>
        public DeliveryEvent()
        {
            this.DeliveryEventID = 0;
            this.DeliveryID = 0;
            this.OrderID = 0;
            this.DeliveryAcceptPerson = string.Empty;
            this.DeliveryAcceptSignature = new byte[] { };
            this.PaymentType = string.Empty;
            this.PaymentAmount = 0;
            this.DeliveryAcceptTimestamp = DateTime.MinValue;
            this.DeliverEmployeeID = 0;
            this.DeliveredCartonCount = 0;
            this.DeliveredHookCount = 0;
            this.HooksUsed = 0;
            this.HooksReturned = 0;
            this.DeviceID = 0;
        }

        /// <summary>
        /// DeliveryEventID is not among the arguments and stays 0, so the first Save of an instance
        /// built this way takes the insert branch.
        /// </summary>
        public DeliveryEvent(int deliveryID, int orderID, string deliveryAcceptPerson, byte[] bytDeliveryAcceptSignature,
                             string paymentType, decimal decPaymentAmount, DateTime deliveryAcceptTimestamp, int deliverEmployeeID,
                             int deliveredCartonCount, int deliveredHookCount, int hooksUsed, int hooksReturned, int deviceID)
        {
            this.DeliveryID = deliveryID;
            this.OrderID = orderID;
            this.DeliveryAcceptPerson = deliveryAcceptPerson;
            this.DeliveryAcceptSignature = bytDeliveryAcceptSignature;
            this.PaymentType = paymentType;
            this.PaymentAmount = decPaymentAmount;
            this.DeliveryAcceptTimestamp = deliveryAcceptTimestamp;
            this.DeliverEmployeeID = deliverEmployeeID;
            this.DeliveredCartonCount = deliveredCartonCount;
            this.DeliveredHookCount = deliveredHookCount;
            this.HooksUsed = hooksUsed;
            this.HooksReturned = hooksReturned;
            this.DeviceID = deviceID;
        }

        /// <summary>
        /// Reads columns by name from the reader's current row. DeliveryAcceptSignature is not
        /// read, so after a load the signature keeps whatever the instance held before.
        /// </summary>
        public void FromReader(SqlDataReader sdrReader)
        {
            this.DeliveryEventID = GetInt(sdrReader, "DeliveryEventID");
            this.DeliveryID = GetInt(sdrReader, "DeliveryID");
            this.OrderID = GetInt(sdrReader, "OrderID");
            this.DeliveryAcceptPerson = GetString(sdrReader, "DeliveryAcceptPerson");
            this.PaymentType = GetString(sdrReader, "PaymentType");
            this.PaymentAmount = GetDecimal(sdrReader, "PaymentAmount");
            this.DeliveryAcceptTimestamp = GetDateTime(sdrReader, "DeliveryAcceptTimestamp");
            this.DeliverEmployeeID = GetInt(sdrReader, "DeliverEmployeeID");
            this.DeliveredCartonCount = GetInt(sdrReader, "DeliveredCartonCount");
            this.DeliveredHookCount = GetInt(sdrReader, "DeliveredHookCount");
            this.HooksUsed = GetInt(sdrReader, "HooksUsed");
            this.HooksReturned = GetInt(sdrReader, "HooksReturned");
            this.DeviceID = GetInt(sdrReader, "DeviceID");
        }

        /// <summary>
        /// Only the first matching row is used; any further rows for the same delivery and order
        /// are ignored.
        /// </summary>
        public void Load(SqlConnection scConnection, bool blnInsert = false)
        {
            bool blnFound = false;

            // perform  the database load
            string strStatement = "SELECT * FROM DeliveryEvent WHERE DeliveryID = @DeliveryID AND OrderID = @OrderID;";

            using (SqlCommand scCommand = new SqlCommand(strStatement, scConnection))
            {
                scCommand.Parameters.Add(new SqlParameter("@DeliveryID", this.DeliveryID));
                scCommand.Parameters.Add(new SqlParameter("@OrderID", this.OrderID));

                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (sdrReader.Read())
                        {
                            this.FromReader(sdrReader);
                            blnFound = true;
                        }
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }

            // if the data was not found then save it 
            if (blnFound == false)
            {
                // When blnInsert is true and no row matched, Save runs. Whether it inserts or
                // updates still depends on DeliveryEventID, which is 0 for a fresh instance.
                if (blnInsert == true)
                    this.Save(scConnection);
            }
        }

        /// <summary>
        /// Returns true only when the helper's result converts to an int, which then replaces
        /// DeliveryEventID. For example, an unsaved event with ID 0 goes to Insert; a returned
        /// value of 57 parses, DeliveryEventID becomes 57 and Save returns true. A null or
        /// non-numeric result leaves the ID unchanged and returns false.
        /// </summary>
        public bool Save(SqlConnection scConnection)
        {
            bool blnSaved = false;

            object objNewID = null;

            // A positive ID selects the update path. The row is chosen by a DeliveryEventID
            // condition, and every column except the ID is sent as a parameter.
            if (this.DeliveryEventID > 0)
            {
                objNewID = Update(scConnection, "DeliveryEvent",
                    "DeliveryEventID = " + this.DeliveryEventID,
                    new SqlParameter[] {
                        new SqlParameter("@DeliveryID", this.DeliveryID),
                        new SqlParameter("@OrderID", this.OrderID),
                        new SqlParameter("@DeliveryAcceptPerson", this.DeliveryAcceptPerson),
                        new SqlParameter("@DeliveryAcceptSignature", this.DeliveryAcceptSignature),
                        new SqlParameter("@PaymentType", this.PaymentType),
                        new SqlParameter("@PaymentAmount", this.PaymentAmount),
                        new SqlParameter("@DeliveryAcceptTimestamp", this.DeliveryAcceptTimestamp),
                        new SqlParameter("@DeliverEmployeeID", this.DeliverEmployeeID),
                        new SqlParameter("@DeliveredCartonCount", this.DeliveredCartonCount),
                        new SqlParameter("@DeliveredHookCount", this.DeliveredHookCount),
                        new SqlParameter("@HooksUsed", this.HooksUsed),
                        new SqlParameter("@HooksReturned", this.HooksReturned),
                        new SqlParameter("@DeviceID", this.DeviceID) });
            }
            else
            {
                // The parameter list matches the update branch exactly, so a new column must be
                // added to both.
                objNewID = Insert(scConnection, "DeliveryEvent",
                    new SqlParameter[] {
                        new SqlParameter("@DeliveryID", this.DeliveryID),
                        new SqlParameter("@OrderID", this.OrderID),
                        new SqlParameter("@DeliveryAcceptPerson", this.DeliveryAcceptPerson),
                        new SqlParameter("@DeliveryAcceptSignature", this.DeliveryAcceptSignature),
                        new SqlParameter("@PaymentType", this.PaymentType),
                        new SqlParameter("@PaymentAmount", this.PaymentAmount),
                        new SqlParameter("@DeliveryAcceptTimestamp", this.DeliveryAcceptTimestamp),
                        new SqlParameter("@DeliverEmployeeID", this.DeliverEmployeeID),
                        new SqlParameter("@DeliveredCartonCount", this.DeliveredCartonCount),
                        new SqlParameter("@DeliveredHookCount", this.DeliveredHookCount),
                        new SqlParameter("@HooksUsed", this.HooksUsed),
                        new SqlParameter("@HooksReturned", this.HooksReturned),
                        new SqlParameter("@DeviceID", this.DeviceID) });
            }

            // The result is converted through its string form, so a value of any numeric type that
            // prints as an integer is accepted.
            if ((objNewID != null) &&
                (int.TryParse(objNewID.ToString(), out int intNewDeliveryEventID) == true))
            {
                this.DeliveryEventID = intNewDeliveryEventID;
                blnSaved = true;
            }

            return blnSaved;
        }

        /// <summary>
        /// Updates only the signature of the row identified by DeliveryEventID and leaves the other
        /// columns as they are. The instance's own DeliveryAcceptSignature is not changed.
        /// </summary>
        public bool SaveSign(SqlConnection scConnection, byte[] bytSignature)
        {
            // The Image type is set explicitly rather than inferred from the byte array.
            SqlParameter sqlByteSignature = new SqlParameter("@DeliveryAcceptSignature", SqlDbType.Image);
            sqlByteSignature.Value = bytSignature;

            // Returns true when the update helper reports a result greater than zero.
            return (Update(scConnection, "DeliveryEvent",
                    "DeliveryEventID = " + this.DeliveryEventID,
                    new SqlParameter[] { sqlByteSignature }) > 0);
        }
    }
}
