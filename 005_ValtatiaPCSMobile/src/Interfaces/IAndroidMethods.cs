/*
 * Platform contract for closing the app and copying files. It also covers writing text or bytes to
 * files, appending to and reading from files, reading the database connection from a file, and
 * reporting the app version and serial number.
 */
namespace Valtatia.PCS.Mobile.Interfaces
{
    public interface IAndroidMethods
    {
        void CloseApp();
        void Copy(string fromFile, string toFile);
        string WriteToFile(string strFileName, string strText);
        string WriteBytesToFile(string strFileName, byte[] abtBytes);
        string AppendToFile(string strFileName, string strText);
        string ReadFromFile(string strFileName);
        string GetDatabaseConnectionFromFile();
        double GetAppVersion();
        string GetSerialNumber();
    }
}
