/*
 * Sends a report request to a web service as a JSON body and returns the raw response bytes. The
 * invoice helper fills in the request for a Crystal Reports PDF keyed by order ID. PostRequest
 * serialises the request, builds the target URI and uploads it.
 */
using System;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Valtatia.PCS.Mobile.Models
{
    public class ReportServiceRequest
    {
        public const string CRYSTAL_REPORT = "CrystalReport";

        public const string ACTIVE_REPORT = "ActiveReport";

        public string ApiKey { get; set; }

        public string ReportFileType { get; set; }

        public string ExportFileType { get; set; }

        public string ReportPrimaryKey { get; set; }

        public static async Task<byte[]> GetInvoiceCrystalReportPDF(string strUrl, string strApiKey, long lngOrderID)
        {
            ReportServiceRequest request = new ReportServiceRequest();
            request.ApiKey = strApiKey;
            request.ReportFileType = CRYSTAL_REPORT;
            request.ExportFileType = ".pdf";
            request.ReportPrimaryKey = lngOrderID.ToString();

            // The endpoint is resolved relative to strUrl by ApiUriCombine.
            return await PostRequest(strUrl, "api/GetInvoiceReport", request);
        }

        internal static async Task<byte[]> PostRequest(string strApiUrl, string strEndpoint, ReportServiceRequest rsrRequest)
        {
            // The whole object is serialised into the body, including the API key.
            string strSerialise = JsonConvert.SerializeObject(rsrRequest);
            byte[] bData = Encoding.UTF8.GetBytes(strSerialise);

            // The client is disposed after the awaited upload. A failed HTTP status comes back as
            // a WebException from the await.
            using (WebClient wcClient = new WebClient())
            {
                wcClient.Encoding = Encoding.UTF8;
                wcClient.Headers.Add("Content-Type", "text/json");
                
                // Always return byte data regardless of report type requested.
                return await wcClient.UploadDataTaskAsync(ApiUriCombine(strApiUrl, strEndpoint), bData);
            }
        }

        /// <summary>
        /// Makes sure the base ends in a slash, so the endpoint is added after the last path
        /// segment instead of replacing it. For example, a base ending in /reports gives
        /// /reports/api/GetInvoiceReport. Without the added slash, Uri resolution would drop
        /// "reports".
        /// </summary>
        private static Uri ApiUriCombine(string strBase, string strEndpoint)
        {
            if(!strBase.EndsWith("/"))
            {
                return new Uri(new Uri(strBase + "/"), strEndpoint);
            }
            else
            {
                return new Uri(new Uri(strBase), strEndpoint);
            }
        }
    }
}
