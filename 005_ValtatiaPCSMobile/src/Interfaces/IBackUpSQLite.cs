/*
 * Contract with one BackUp call taking a source and file name, returning a string.
 */
namespace Valtatia.PCS.Mobile.Interfaces
{
    public interface IBackUpSQLite
    {
        string BackUp(string strSource, string strFilename);
    }
}
