/*
 * Plain record for one item on a delivery, linking it to the delivery, kill, transaction, lot and
 * body number. It also holds quantity, weight, side, price and an uploaded flag.
 */
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class DeliveryItems
    {

        public Guid PrimaryKey { get; set; }
        public long DeliveryID { get; set; }
        public int ID { get; set; }
        public long KillNumber { get; set; }
        public long TransactionID { get; set; }
        public decimal ProductDeliveryQty { get; set; }
        public decimal DeliveryWeight { get; set; }
        public string Side { get; set; }
        public decimal DeliveryPrice { get; set; }
        public bool IsUploaded { get; set; }
        public int LotNumber { get; set; }
        public int BodyNo { get; set; }
    }
}
