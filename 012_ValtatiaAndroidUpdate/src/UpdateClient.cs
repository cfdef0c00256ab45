using System;
using System.Threading.Tasks;
using System.Net;
using System.IO;
using System.Text;
using Valtatia.AndroidUpdate.Logging;
using System.Collections.Generic;

namespace Valtatia.AndroidUpdate
{
    /// <summary>
    /// Allows the client .NET client library to reach out to the server update endpoint and do there things.
    /// </summary>
    internal class UpdateClient
    {
        #region Private Members

        private const int STREAM_CHUNK_SIZE = 4096;

        /// <summary>
        /// The URL that the update API is available at.
        /// </summary>
        private const string UPDATE_URL = "https://updates.example/Android/";

        /// <summary>
        /// Definition for a parameter to be included in the request.
        /// </summary>
        private class Param
        {
            public string Name;
            public string Value;

            /// <summary>
            /// Allows for the easy construction of a parameter used in the query.
            /// </summary>
            /// <param name="strName">The name of the parameter.</param>
            /// <param name="strValue">The value of the parameter.</param>
            public Param (string strName, string strValue)
            {
                Name = strName;
                Value = strValue;
            }

            /// <summary>
            /// Output as a URL-encoded parameter query string.
            /// </summary>
            /// <returns>The encoded parameter.</returns>
            public string AsQuery ()
            {
                return string.Format ("{0}={1}", Java.Net.URLEncoder.Encode (Name, "utf-8"),
                    Java.Net.URLEncoder.Encode (Value, "utf-8"));
            }
        }

        #endregion

        #region Public Classes

        /// <summary>
        /// Enriched event data for the download progress event handler.
        /// </summary>
        public class DownloadProgressEventArgs : EventArgs
        {
            public long Progress { get; }
            public long Total { get; }

            /// <summary>
            /// Constructor.
            /// </summary>
            /// <param name="lngProgress">The number of bytes that have been downloaded.</param>
            /// <param name="lngTotal">The total number of bytes to be downloaded.</param>
            public DownloadProgressEventArgs (long lngProgress, long lngTotal)
            {
                Progress = lngProgress;
                Total = lngTotal;
            }
        }

        /// <summary>
        /// The delegate callback for the download progress event.
        /// </summary>
        /// <param name="sender">The object sending the message.</param>
        /// <param name="e">Data arguments included in the event message for the event.</param>
        public delegate void DownloadProgressEventHandler (object sender, DownloadProgressEventArgs e);

        #endregion

        #region Events

        /// <summary>
        /// A delegate to be fired whenever the download progress gets an update.
        /// </summary>
        public event DownloadProgressEventHandler DownloadProgress;

        #endregion

        #region Properties

        public string UpdateUrlOverride { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// Asynchronously checks if there is an update to the application.  Will throw an exception if there's a failure.
        /// </summary>
        /// <returns>True if an update is available.  False if there is no update.</returns>
        /// <param name="strPackageName">The update package name.</param>
        /// <param name="lngVersion">The version of the package on this device.</param>
        public async Task<bool> CheckUpdate (string strPackageName, long lngVersion)
        {
            try
            {
                byte[] abytResult = await ProcessHttpQuery ("UpdateCheck.ashx",
                    new Param ("package", strPackageName),
                    new Param ("version", lngVersion.ToString ()));

                return Encoding.UTF8.GetString (abytResult) == "1";
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Download the update APK from the server.
        /// </summary>
        /// <returns>The bytes of the update APK.</returns>
        /// <param name="strPackageName">The update package name to download.</param>
        public async Task<byte[]> DownloadUpdate (string strPackageName)
        {
            try
            {
                return await ProcessHttpQueryWithProgress ("UpdateDownload.ashx",
                    new Param ("package", strPackageName));
            }
            catch (Exception)
            {
                return null;
            }
        }


        #endregion

        #region Private Methods

        /// <summary>
        /// Process the HTTP query by reading out the result asynchronously, without progress.
        /// </summary>
        /// <returns>The HTTP query.</returns>
        /// <param name="strEndpoint">The API endpoint to connect to.</param>
        /// <param name="apParams">Query parameters to add on the end (if any).</param>
        private async Task<byte[]> ProcessHttpQuery (string strEndpoint, params Param [] apParams)
        {
            WebClient wcClient = new WebClient ();

            #region Build the request URI

            Uri uriRequest = new Uri ((UpdateUrlOverride ?? UPDATE_URL) + strEndpoint);
            string strBase = string.Format ("{0}{1}{2}{3}", uriRequest.Scheme, Uri.SchemeDelimiter, uriRequest.Authority, uriRequest.AbsolutePath);

            if (apParams != null && apParams.Length > 0)
            {
                List<string> lstQuery = new List<string> ();
                foreach (Param p in apParams)
                {
                    lstQuery.Add (p.AsQuery ());
                }

                uriRequest = new Uri (strBase + "?" + string.Join ("&", lstQuery));
            }

            #endregion

            using (Stream sStream = await wcClient.OpenReadTaskAsync (uriRequest))
            {
                using (MemoryStream msOut = new MemoryStream ())
                {
                    sStream.CopyTo (msOut);

                    return msOut.ToArray ();
                }
            }
        }

        /// <summary>
        /// Process the HTTP query by reading out the result in chunks, firing off progress events as we go.  Use
        /// this for large outputs, where you're lighting things up on the UI after.
        /// </summary>
        /// <returns>The HTTP query with progress.</returns>
        /// <param name="strEndpoint">Endpoint to process the query on.</param>
        /// <param name="apParams">Query string arguments to send.</param>
        private async Task<byte[]> ProcessHttpQueryWithProgress (string strEndpoint, params Param [] apParams)
        {
            WebClient wcClient = new WebClient ();

            int intReceivedBytes = 0;
            DateTime dtLastEvent = DateTime.UtcNow;

            #region Build the request URI

            Uri uriRequest = new Uri ((UpdateUrlOverride ?? UPDATE_URL) + strEndpoint);
            string strBase = string.Format ("{0}{1}{2}{3}", uriRequest.Scheme, Uri.SchemeDelimiter, uriRequest.Authority, uriRequest.AbsolutePath);

            if (apParams != null && apParams.Length > 0)
            {
                List<string> lstQuery = new List<string> ();
                foreach (Param p in apParams)
                {
                    lstQuery.Add (p.AsQuery ());
                }

                uriRequest = new Uri (strBase + "?" + string.Join ("&", lstQuery));
            }

            #endregion

            byte[] abytOutput;
            using (Stream sStream = await wcClient.OpenReadTaskAsync (uriRequest))
            {
                string strSize = wcClient.ResponseHeaders [HttpResponseHeader.ContentLength];
                if (strSize != null)
                {
                    int intTotalBytes = int.Parse (strSize);

                    // Let the event subscriber know of where we are
                    DownloadProgress?.Invoke (this, new DownloadProgressEventArgs (0, intTotalBytes));

                    abytOutput = new byte [intTotalBytes];

                    while (intReceivedBytes < intTotalBytes)
                    {
                        int intRead = await sStream.ReadAsync (abytOutput,
                            intReceivedBytes,
                            Math.Min (abytOutput.Length - intReceivedBytes, STREAM_CHUNK_SIZE));

                        if (intRead == 0)
                        {
                            DownloadProgress?.Invoke (this, new DownloadProgressEventArgs (intReceivedBytes, intTotalBytes));
                            await Task.Yield ();

                            throw new EndOfStreamException ("The connection closed before the full content was received.");
                        }

                        intReceivedBytes += intRead;

                        // Avoiding sending too many updates or wasting time sending them, just send them every second
                        if (Math.Abs ((DateTime.UtcNow - dtLastEvent).TotalMilliseconds) >= 1000.0)
                        {
                            DownloadProgress?.Invoke (this, new DownloadProgressEventArgs (intReceivedBytes, intTotalBytes));
                            dtLastEvent = DateTime.UtcNow;
                        }
                    }
                }
                else
                {
                    byte[] abytBuffer = new byte [STREAM_CHUNK_SIZE];
                    abytOutput = new byte [0];

                    int intRead;
                    do
                    {
                        intRead = await sStream.ReadAsync (abytBuffer, 0, abytBuffer.Length);
                        if (intRead == 0)
                        {
                            await Task.Yield ();

                            break;
                        }

                        Array.Resize (ref abytOutput, abytOutput.Length + intRead);
                        Array.Copy (abytBuffer, 0, abytOutput, intReceivedBytes, intRead);

                        intReceivedBytes += intRead;
                    }
                    while (intRead != 0);
                }
            }

            return abytOutput;
        }

        #endregion
    }
}
