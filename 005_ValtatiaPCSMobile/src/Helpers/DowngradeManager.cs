/*
 * Downloads an app package for a chosen build by appending the build number to a fixed update
 * address and fetching the bytes synchronously with WebClient.
 */
using System.Net;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class DowngradeManager
    {
        private const string DOWNGRADE_URL = "https://updates.example/Android/UpdateDownload.ashx?package=com.valtatia.pcs.mobile&version=";

        private static string GetVersionUrl(double dblBuild)
        {
            // The double is formatted with the current culture, so the version text can differ
            // between devices.
            return $"{DOWNGRADE_URL}{dblBuild}";
        }

        public static byte[] GetDowngrade(double dblBuild)
        {
            string strURL = GetVersionUrl(dblBuild);

            if (!strURL.IsEmpty())
            {
                return new WebClient().DownloadData(strURL);
            }

            return null;
        }
    }
}
