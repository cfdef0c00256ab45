using System.Data;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// One order on a delivery run (SMS DeliveryDetails table). Load finds the row of this delivery
    /// and order, and can insert it when there is none, as SMSDelivery does for the run.
    /// </summary>
    public class SMSDeliveryDetails
    {
        public SMSDeliveryDetails()
        {
        }

        public SMSDeliveryDetails(int intDeliveryID, int intOrderID, int intDeliveryPriority, string strDeliveryInstructions, bool blnUploaded, int intDeliveryDetailsID, bool blnUpdated, string strDeliveryDetailsNote)
        {
            DeliveryID = intDeliveryID;
            OrderID = intOrderID;
            DeliveryPriority = intDeliveryPriority;
            DeliveryInstructions = strDeliveryInstructions;
            Uploaded = blnUploaded;
            DeliveryDetailsID = intDeliveryDetailsID;
            Updated = blnUpdated;
            DeliveryDetailsNote = strDeliveryDetailsNote;
        }

        public int DeliveryDetailsID { get; set; }
        public int DeliveryID { get; set; }
        public int OrderID { get; set; }
        public int DeliveryPriority { get; set; }
        public string DeliveryInstructions { get; set; } = string.Empty;
        public string DeliveryDetailsNote { get; set; } = string.Empty;
        public bool Uploaded { get; set; }
        public bool Updated { get; set; }

        /// <summary>
        /// Copies the row of this DeliveryID and OrderID into this object. When there is none and
        /// blnInsert is set, this object is inserted.
        /// </summary>
        public void Load(SqlConnection scConnection, bool blnInsert = false)
        {
            SMSDeliveryDetails sddRow = null;
            using (SqlCommand scCommand = new SqlCommand("SELECT * FROM [DeliveryDetails] WHERE [DeliveryID] = @DeliveryID AND [OrderID] = @OrderID;", scConnection))
            {
                scCommand.Parameters.Add("@DeliveryID", SqlDbType.Int).Value = DeliveryID;
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    if (sdrReader.Read())
                        sddRow = DBSQLSMSDeliveryDetails.FromReader(sdrReader);
                }
            }

            if (sddRow != null)
            {
                DeliveryDetailsID = sddRow.DeliveryDetailsID;
                DeliveryPriority = sddRow.DeliveryPriority;
                DeliveryInstructions = sddRow.DeliveryInstructions;
                DeliveryDetailsNote = sddRow.DeliveryDetailsNote;
                Uploaded = sddRow.Uploaded;
                Updated = sddRow.Updated;
            }
            else if (blnInsert)
            {
                Save(scConnection);
            }
        }

        /// <summary>
        /// Inserts this object and takes the new DeliveryDetailsID. Returns false when no ID came
        /// back.
        /// </summary>
        public bool Save(SqlConnection scConnection)
        {
            object objNewID = DBSQLGeneral.Insert(scConnection, "DeliveryDetails",
                new SqlParameter("@DeliveryID", DeliveryID),
                new SqlParameter("@OrderID", OrderID),
                new SqlParameter("@DeliveryPriority", DeliveryPriority),
                new SqlParameter("@DeliveryInstructions", DeliveryInstructions ?? string.Empty),
                new SqlParameter("@DeliveryDetailsNote", DeliveryDetailsNote ?? string.Empty),
                new SqlParameter("@Uploaded", Uploaded),
                new SqlParameter("@Updated", Updated),
                new SqlParameter("@DeliveryComplete", false));

            if (objNewID != null && int.TryParse(objNewID.ToString(), out int intNewID))
            {
                DeliveryDetailsID = intNewID;
                return true;
            }

            return false;
        }
    }
}
