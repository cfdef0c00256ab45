/*
 * Appends one line to the in-memory log text held in AppSettings.
 */
namespace Valtatia.PCS.Mobile.Helpers
{
    public class DebugLog
    {
        public static void Log(string strLog)
        {
            AppSettings.Instance.Logs += strLog + "\n";
        }
    }
}
