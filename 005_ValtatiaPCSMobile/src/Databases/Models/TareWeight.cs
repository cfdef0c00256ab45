/*
 * Plain data holder pairing a tare code with its weight and description, with no behaviour.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.SQLServer;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class TareWeight
    {
        public string Tare { get; set; }
        public decimal Weight { get; set; }
        public string TareDesc { get; set; }
    }
}
