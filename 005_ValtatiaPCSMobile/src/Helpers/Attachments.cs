/*
 * Holds one attachment record and wraps the SMS attachment endpoints of a remote web API. Each
 * public static method either puts its arguments into a NameValueCollection or passes the whole
 * record to a generic helper. The helper resolves the endpoint against the caller's base URL, adds
 * the ApiKey header and sends the request with HttpWebRequest. It then deserializes the JSON
 * response body into the requested type with Json.NET. Sync and async variants build the same
 * requests, and every request is built from its arguments alone with no state shared between
 * calls.
 */
using System;
using System.Net;
using System.Text;
using System.Web;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Collections.Specialized;

using Valtatia.PCS.Mobile.Models;

using Newtonsoft.Json;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class Attachments
    {
        /// <summary>
        /// Each new instance gets a fresh random ID. Json.NET replaces it whenever a response
        /// carries an AttachmentID value.
        /// </summary>
        public Guid AttachmentID { get; set; } = Guid.NewGuid();
        public string TransactionType { get; set; } = string.Empty;
        public string TransactionID { get; set; } = string.Empty;
        public string FileName { get; set; } = string.Empty;
        public string FileType { get; set; } = string.Empty;
        public int FileIndex { get; set; }
        public byte[] FileData { get; set; }
        /// <summary>
        /// Local time, not UTC, taken when the instance is constructed.
        /// </summary>
        public DateTime CreatedDate { get; set; } = DateTime.Now;

        /// <summary>
        /// Fetches one attachment by ID; the Guid is sent as the ID query parameter in its default
        /// hyphenated text form.
        /// </summary>
        public static async Task<Attachments> GetAttachmentAsync(string strUrl, string strApiKey, Guid gAttachmentID)
        {
            NameValueCollection nvcData = new NameValueCollection();
            nvcData.Add("ID", gAttachmentID.ToString());

            return await GetAsync<Attachments>(strUrl, $"SMS/GetAttachedImage", strApiKey, nvcData);
        }
        /// <summary>
        /// Blocking variant: the calling thread waits for the whole response, so a call from the UI
        /// thread stalls it until the server answers or the request throws.
        /// </summary>
        public static List<Attachments> GetAttachedImages(string strUrl, string strApiKey, long lngOrderID)
        {
            NameValueCollection nvcData = new NameValueCollection();

            nvcData.Add("OrderID", lngOrderID.ToString());

            return Get<List<Attachments>>(strUrl, $"SMS/GetAttachedImages", strApiKey, nvcData);
        }
        /// <summary>
        /// Same request as GetAttachedImages; the order number is sent as its decimal text under
        /// the OrderID key.
        /// </summary>
        public static async Task<List<Attachments>> GetAttachedImagesAsync(string strUrl, string strApiKey, long lngOrderID)
        {
            NameValueCollection nvcData = new NameValueCollection();

            nvcData.Add("OrderID", lngOrderID.ToString());

            return await GetAsync<List<Attachments>>(strUrl, $"SMS/GetAttachedImages", strApiKey, nvcData);
        }
        /// <summary>
        /// Sends an HTTP DELETE with the ID in the query string and reads the JSON response body as
        /// a bool, so the result is whatever true or false the server writes.
        /// </summary>
        public static bool DeleteAttachedImage(string strUrl, string strApiKey, Guid gAttachmentID)
        {
            NameValueCollection nvcData = new NameValueCollection();

            nvcData.Add("ID", gAttachmentID.ToString());

            return Delete<bool>(strUrl, $"SMS/DeleteAttachedImage", strApiKey, nvcData);
        }
        public static async Task<bool> DeleteAttachedImageAsync(string strUrl, string strApiKey, Guid gAttachmentID)
        {
            NameValueCollection nvcData = new NameValueCollection();

            nvcData.Add("ID", gAttachmentID.ToString());

            return await DeleteAsync<bool>(strUrl, $"SMS/DeleteAttachedImage", strApiKey, nvcData);
        }
        /// <summary>
        /// Posts only the record's metadata as form fields: TransactionID goes under the OrderID
        /// key and FileIndex as its text. The file bytes are not part of this form body;
        /// AttachImageAsync is the path that sends FileData, inside the JSON of the whole record.
        /// </summary>
        public static ApiResult AttachImage(string strUrl, string strApiKey, Attachments aAttachment, byte[] arrFile)
        {
            NameValueCollection nvcData = new NameValueCollection();

            nvcData.Add("OrderID", aAttachment.TransactionID);
            nvcData.Add("FileName", aAttachment.FileName);
            nvcData.Add("FileType", aAttachment.FileType);
            nvcData.Add("FileIndex", aAttachment.FileIndex.ToString());

            return Post<ApiResult>(strUrl, $"SMS/AttachImage", strApiKey, nvcData);
        }
        /// <summary>
        /// Serializes the entire record, including AttachmentID, CreatedDate and FileData, into one
        /// JSON body.
        /// </summary>
        public static async Task<ApiResult> AttachImageAsync(string strUrl, string strApiKey, Attachments aAttachment)
        {
            return await PostDataAsync<ApiResult>(strUrl, $"SMS/AttachImage", strApiKey, aAttachment);
        }

        #region HTML Helper Methods
        /// <summary>
        /// Pattern shared by every helper below: resolve the relative path against the base, send,
        /// read the whole body as text and deserialize it as T. Resolution follows standard URI
        /// rules, so a base ending in /api/ keeps /api in the result, while a base ending in /api
        /// loses that last segment.
        /// </summary>
        private static T Post<T>(string strBaseUri, string strUri, string strApiKey, NameValueCollection nvcData = null)
        {
            Uri uri = new Uri(new Uri(strBaseUri), strUri);
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri);

            string strData = string.Empty;

            if (nvcData != null)
            {
                // Keys are joined as they are and values are URL-encoded, giving for example
                // FileName=a+b.jpg&FileIndex=2; a null collection leaves the body empty.
                strData = string.Join("&", nvcData.AllKeys.Select(a => a + "=" + HttpUtility.UrlEncode(nvcData[a])));
            }

            // UrlEncode has already turned any non-ASCII value into percent escapes, so ASCII
            // encoding loses nothing here.
            byte[] data = Encoding.ASCII.GetBytes(strData);

            httpWebRequest.AutomaticDecompression = DecompressionMethods.Deflate | DecompressionMethods.GZip;

            // ContentLength has to equal the exact byte count and be set before the request stream
            // is opened, so that the declared length matches what is written.
            httpWebRequest.ContentLength = data.Length;
            httpWebRequest.ContentType = "application/x-www-form-urlencoded";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("ApiKey", strApiKey);

            // Disposing the request stream completes the body; the response is requested only
            // after that.
            using (var requestStream = httpWebRequest.GetRequestStream())
            {
                requestStream.Write(data, 0, data.Length);
            }

            // An HTTP error status makes GetResponse throw WebException, and none of these helpers
            // catch it, so callers get the exception rather than a default T.
            using (HttpWebResponse httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            using (System.IO.Stream stream = httpWebResponse.GetResponseStream())
            using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
            {
                var result = reader.ReadToEnd();

                return JsonConvert.DeserializeObject<T>(result);
            }
        }
        /// <summary>
        /// Builds the same request as Post; only the response wait is awaited, while the body write
        /// and ReadToEnd still run synchronously.
        /// </summary>
        private static async Task<T> PostAsync<T>(string strBaseUri, string strUri, string strApiKey, NameValueCollection nvcData = null)
        {
            Uri uri = new Uri(new Uri(strBaseUri), strUri);
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri);

            string strData = string.Empty;

            if (nvcData != null)
            {
                strData = string.Join("&", nvcData.AllKeys.Select(a => a + "=" + HttpUtility.UrlEncode(nvcData[a])));
            }

            byte[] data = Encoding.ASCII.GetBytes(strData);

            httpWebRequest.AutomaticDecompression = DecompressionMethods.Deflate | DecompressionMethods.GZip;

            httpWebRequest.ContentLength = data.Length;
            httpWebRequest.ContentType = "application/x-www-form-urlencoded";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("ApiKey", strApiKey);

            using (var requestStream = httpWebRequest.GetRequestStream())
            {
                requestStream.Write(data, 0, data.Length);
            }

            using (HttpWebResponse httpWebResponse = (HttpWebResponse)await httpWebRequest.GetResponseAsync())
            using (System.IO.Stream stream = httpWebResponse.GetResponseStream())
            using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
            {
                var result = reader.ReadToEnd();

                return JsonConvert.DeserializeObject<T>(result);
            }
        }
        /// <summary>
        /// Unlike Post, the body is the JSON text of oObject rather than form fields.
        /// </summary>
        private static async Task<T> PostDataAsync<T>(string strBaseUri, string strUri, string strApiKey, Object oObject)
        {
            Uri uri = new Uri(new Uri(strBaseUri), strUri);
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri);

            string strData = JsonConvert.SerializeObject(oObject, new JsonSerializerSettings { StringEscapeHandling = StringEscapeHandling.EscapeNonAscii });
            // Non-ASCII characters are written as \u escapes, so ASCII encoding keeps the JSON intact;
            // base64 byte data is not affected.
            byte[] data = Encoding.ASCII.GetBytes(strData);

            httpWebRequest.AutomaticDecompression = DecompressionMethods.Deflate | DecompressionMethods.GZip;

            httpWebRequest.ContentLength = data.Length;
            httpWebRequest.ContentType = "application/x-www-form-urlencoded";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("ApiKey", strApiKey);

            using (var requestStream = httpWebRequest.GetRequestStream())
            {
                requestStream.Write(data, 0, data.Length);
            }

            using (HttpWebResponse httpWebResponse = (HttpWebResponse)await httpWebRequest.GetResponseAsync())
            using (System.IO.Stream stream = httpWebResponse.GetResponseStream())
            using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
            {
                var result = reader.ReadToEnd();

                return JsonConvert.DeserializeObject<T>(result);
            }
        }

        /// <summary>
        /// Arguments travel in the query string instead of a body; UriBuilder.Query supplies the
        /// leading question mark, giving SMS/GetAttachedImages?OrderID=42.
        /// </summary>
        public static T Get<T>(string strBaseUri, string strUri, string strApiKey, NameValueCollection nvcQuery = null)
        {
            UriBuilder uri = new UriBuilder(new Uri(new Uri(strBaseUri), strUri));

            if (nvcQuery != null)
            {
                uri.Query = string.Join("&", nvcQuery.AllKeys.Select(a => a + "=" + HttpUtility.UrlEncode(nvcQuery[a])));
            }

            // The request is created from the finished builder, so any change to the query has to
            // be made on the builder before this point.
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri.Uri);

            httpWebRequest.Method = "GET";
            httpWebRequest.ContentType = "text/plain";
            httpWebRequest.Headers.Add("ApiKey", strApiKey);

            using (HttpWebResponse httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            using (System.IO.Stream stream = httpWebResponse.GetResponseStream())
            using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
            {
                var result = reader.ReadToEnd();

                return JsonConvert.DeserializeObject<T>(result);
            }
        }
        public static async Task<T> GetAsync<T>(string strBaseUri, string strUri, string strApiKey, NameValueCollection nvcQuery = null)
        {
            UriBuilder uri = new UriBuilder(new Uri(new Uri(strBaseUri), strUri));

            if (nvcQuery != null)
            {
                uri.Query = string.Join("&", nvcQuery.AllKeys.Select(a => a + "=" + HttpUtility.UrlEncode(nvcQuery[a])));
            }

            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri.Uri);

            httpWebRequest.Method = "GET";
            httpWebRequest.ContentType = "text/plain";
            httpWebRequest.Headers.Add("ApiKey", strApiKey);

            using (HttpWebResponse httpWebResponse = (HttpWebResponse)await httpWebRequest.GetResponseAsync())
            using (System.IO.Stream stream = httpWebResponse.GetResponseStream())
            using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
            {
                var result = reader.ReadToEnd();

                return JsonConvert.DeserializeObject<T>(result);
            }
        }

        /// <summary>
        /// Same as Get except that it uses the DELETE verb.
        /// </summary>
        public static T Delete<T>(string strBaseUri, string strUri, string strApiKey, NameValueCollection nvcQuery = null)
        {
            UriBuilder uri = new UriBuilder(new Uri(new Uri(strBaseUri), strUri));

            if (nvcQuery != null)
            {
                uri.Query = string.Join("&", nvcQuery.AllKeys.Select(a => a + "=" + HttpUtility.UrlEncode(nvcQuery[a])));
            }

            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri.Uri);

            httpWebRequest.Method = "DELETE";
            httpWebRequest.ContentType = "text/plain";
            httpWebRequest.Headers.Add("ApiKey", strApiKey);

            using (HttpWebResponse httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            using (System.IO.Stream stream = httpWebResponse.GetResponseStream())
            using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
            {
                var result = reader.ReadToEnd();

                return JsonConvert.DeserializeObject<T>(result);
            }
        }
        /// <summary>
        /// Async form of Delete; only the wait for the response is asynchronous.
        /// </summary>
        public static async Task<T> DeleteAsync<T>(string strBaseUri, string strUri, string strApiKey, NameValueCollection nvcQuery = null)
        {
            UriBuilder uri = new UriBuilder(new Uri(new Uri(strBaseUri), strUri));

            if (nvcQuery != null)
            {
                uri.Query = string.Join("&", nvcQuery.AllKeys.Select(a => a + "=" + HttpUtility.UrlEncode(nvcQuery[a])));
            }

            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri.Uri);

            httpWebRequest.Method = "DELETE";
            httpWebRequest.ContentType = "text/plain";
            httpWebRequest.Headers.Add("ApiKey", strApiKey);

            using (HttpWebResponse httpWebResponse = (HttpWebResponse)await httpWebRequest.GetResponseAsync())
            using (System.IO.Stream stream = httpWebResponse.GetResponseStream())
            using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
            {
                var result = reader.ReadToEnd();

                return JsonConvert.DeserializeObject<T>(result);
            }
        }
        #endregion
    }
}
