/*
 * Pairs a template name with its supplier code; a plain value holder.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class OrderTemplateName
    {
        public string TemplateName { get; set; }
        public string SupplierCode { get; set; }

        public OrderTemplateName(){}
    }
}
