/*
 * Picks the data path: direct SQL (0) or web service (1).
 */
namespace Valtatia.PCS.Mobile.Enums
{
    public enum DataConnectionMethod
    {
        SQLDirect = 0,
        WebService = 1
    }
}
