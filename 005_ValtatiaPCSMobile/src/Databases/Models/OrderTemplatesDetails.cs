/*
 * Plain value holder for one template line's product, description, price, quantity and type; it
 * has no database access and raises no change events.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Class mirrors the PCS Database [OrderTemplateDetails] Table
    /// </summary>
    public class OrderTemplatesDetails
    {
        public int OrderTemplateID { get; set; }
        public string ProductCode { get; set; }
        public string ProductDescription { get; set; }
        public decimal OrderTemplatePrice { get; set; }
        public decimal OrderTemplateQty { get; set; }
        public string OrderTemplateType { get; set; }

        public OrderTemplatesDetails(){}
    }
}
