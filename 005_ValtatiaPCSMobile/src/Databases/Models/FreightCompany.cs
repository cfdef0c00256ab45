/*
 * Holds only the description of a freight company.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class FreightCompany
    {
        public string FreightCompanyDescription { get; set; }
    }
}
