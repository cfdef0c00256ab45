/*
 * A single bulk-copy option, Default, for the web-service database code.
 */
namespace Valtatia.PCS.Mobile.Databases.SQLServer.WebService
{
    public enum SqlBulkCopyOptions
    {
        Default
    }
}
