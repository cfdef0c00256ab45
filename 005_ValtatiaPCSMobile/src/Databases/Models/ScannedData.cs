/*
 * Carries a scanned product's description with its quantity and weight.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ScannedData
    {
        public string ProductDescription { get; set; }
        public decimal ProductQty { get; set; }
        public decimal ProductWeight { get; set; }
    }
}
