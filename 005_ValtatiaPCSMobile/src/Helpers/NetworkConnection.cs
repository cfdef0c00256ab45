/*
 * Answers connectivity questions: whether the device has internet access, whether the configured
 * SQL Server answers, how long a connection or ping takes, and what the device's IPv4 address is.
 * The check methods consult Xamarin.Essentials first and only then try the database, so an offline
 * device returns false with no connection attempt. The two test methods catch every failure and
 * return its message in a result object rather than throwing.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading.Tasks;
using Xamarin.Essentials;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class NetworkConnection
    {
        /// <summary>
        /// ErrorMessage stays "None" unless a test throws, and the elapsed time is filled in on
        /// both success and failure.
        /// </summary>
        public class NetworkResult
        {
            public double PingSeconds { get; set; } = 0;
            public String ErrorMessage { get; set; } = "None";
        }

        public static Boolean CheckNetwork()
        {
            // Only NetworkAccess.Internet counts; ConstrainedInternet, Local, None and Unknown all
            // give false.
            Boolean blnResult = global::Xamarin.Essentials.Connectivity.NetworkAccess == global::Xamarin.Essentials.NetworkAccess.Internet;

            if(blnResult)
                blnResult = DBSQLGeneral.TestConnection(AppSettings.Instance.SQLConnectionString + "; Connection Timeout = 10", false);

            return blnResult;
        }
        /// <summary>
        /// Same logic as CheckNetwork, but it awaits the database test instead of blocking.
        /// </summary>
        public static async Task<Boolean> CheckNetworkAsync()
        {
            Boolean blnResult = global::Xamarin.Essentials.Connectivity.NetworkAccess == global::Xamarin.Essentials.NetworkAccess.Internet;

            if(blnResult)
                blnResult = await DBSQLGeneral.TestConnectionAsync(AppSettings.Instance.SQLConnectionString + "; Connection Timeout = 10", false);

            return blnResult;
        }
        /// <summary>
        /// Despite its name, this returns true on any connection type that has internet access, not
        /// only Wi-Fi.
        /// </summary>
        public static Boolean CheckWifi()
        {
            return global::Xamarin.Essentials.Connectivity.NetworkAccess == global::Xamarin.Essentials.NetworkAccess.Internet;
        }

        /// <summary>
        /// Opens and immediately closes a connection; on failure, the time recorded is how long it
        /// took to fail.
        /// </summary>
        public static NetworkResult TestSQLConnection(String strConnection)
        {
            DateTime dStartTime = DateTime.Now;

            NetworkResult nrResult = new NetworkResult();

            try
            {
                using (SqlConnection conn = new SqlConnection(strConnection))
                {
                    conn.Open();
                    conn.Close();

                    nrResult.PingSeconds = (DateTime.Now - dStartTime).TotalMilliseconds;
                }
            }
            catch (Exception ex)
            {
                nrResult.PingSeconds = (DateTime.Now - dStartTime).TotalMilliseconds;
                nrResult.ErrorMessage = ex.Message;
            }

            return nrResult;
        }

        /// <summary>
        /// Send blocks the calling thread until a reply arrives or its default timeout passes.
        /// </summary>
        public static NetworkResult TestPingHost(String nameOrAddress)
        {
            DateTime dStartTime = DateTime.Now;
            Ping pPing = null;

            NetworkResult nrResult = new NetworkResult();

            try
            {
                pPing = new Ping();
                pPing.Send(nameOrAddress);
                nrResult.PingSeconds = (DateTime.Now - dStartTime).TotalMilliseconds;
            }
            catch (Exception ex)
            {
                nrResult.PingSeconds = (DateTime.Now - dStartTime).TotalMilliseconds;
                nrResult.ErrorMessage = ex.Message;
            }
            finally
            {
                // pPing is still null if the Ping constructor threw.
                pPing?.Dispose();
            }

            return nrResult;
        }

        /// <summary>
        /// Returns the first IPv4 address in the host's own DNS entry, or an empty string if there
        /// is none; IPv6 addresses are skipped, and DNS errors are not caught.
        /// </summary>
        public static String GetLocalIPAddress()
        {
            var host = Dns.GetHostEntry(Dns.GetHostName());
            foreach (var ip in host.AddressList)
            {
                if (ip.AddressFamily == AddressFamily.InterNetwork)
                {
                    return ip.ToString();
                }
            }

            return "";
        }
    }
}
