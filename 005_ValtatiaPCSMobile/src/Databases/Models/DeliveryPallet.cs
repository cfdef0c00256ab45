/*
 * Plain record tying a pallet to a delivery, its vehicle and date, and the destination's ID and
 * name.
 */
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class DeliveryPallet
    {
        public long DeliveryID { get; set; }
        public string VehicleName { get; set; }
        public long PalletID { get; set; }
        public DateTime DeliveryDate { get; set; }
        public long DeliveryDestinationID { get; set; }
        public string DeliveryDestinationName { get; set; }
    }
}
