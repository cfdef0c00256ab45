/*
 * Plain pair of a delivery destination's ID and name.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class DeliveryDestination
    {
        public long DeliveryDestinationID { get; set; }
        public string DeliveryDestinationName { get; set; }
    }
}
