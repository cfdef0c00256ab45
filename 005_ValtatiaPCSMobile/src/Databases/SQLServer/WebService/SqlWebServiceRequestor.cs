/*
 * Sends database requests to a remote web service as JSON over HTTP POST and reads the JSON
 * replies. Each of the four Execute methods serializes the request object and posts it with a new
 * WebClient to a URL built by ApiUriCombine. The result is either deserialized into the caller's
 * type or ignored. A WebException from the call is rethrown as a SqlException, with its message
 * taken by GetError from the server's error body when one can be read. The nested classes are the
 * request, response and error shapes carried as that JSON.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Valtatia.PCS.Mobile.Databases.SQLServer.WebService
{
    internal static class SqlWebServiceRequestor
    {
        /// <summary>
        /// Runs once, before the first request, and changes the process-wide default so POST bodies
        /// are sent at once instead of first waiting for a 100 Continue reply; every later HTTP
        /// connection in the process is affected, not only these calls.
        /// </summary>
        static SqlWebServiceRequestor() => ServicePointManager.Expect100Continue = false;

        /// <summary>
        /// Blocks until the reply arrives. Only WebException is converted; an exception thrown
        /// while deserializing the reply reaches the caller unchanged.
        /// </summary>
        internal static Tresponse Execute<Tresponse>(string strApiUrl, string strEndpoint, object objRequest)
        {
            string strJson = JsonConvert.SerializeObject(objRequest);

            using (WebClient wcClient = new WebClient())
            {
                wcClient.Encoding = Encoding.UTF8;
                // Together with the UTF-8 encoding set above, the body goes out as UTF-8 text
                // tagged text/json.
                wcClient.Headers.Add("Content-Type", "text/json");

                try
                {
                    string strResponseJson = wcClient.UploadString(ApiUriCombine(strApiUrl, strEndpoint), strJson);

                    return JsonConvert.DeserializeObject<Tresponse>(strResponseJson);
                }
                catch(WebException ex)
                {
                    throw new SqlException(GetError(ex));
                }
            }
        }

        /// <summary>
        /// The await sits inside the try, so a faulted upload task surfaces here as WebException
        /// and is converted like the synchronous path.
        /// </summary>
        internal static async Task<Tresponse> ExecuteAsync<Tresponse>(string strApiUrl, string strEndpoint, object objRequest)
        {
            string strJson = JsonConvert.SerializeObject(objRequest);

            using (WebClient wcClient = new WebClient())
            {
                wcClient.Encoding = Encoding.UTF8;
                wcClient.Headers.Add("Content-Type", "text/json");

                try
                {
                    string strResponseJson = await wcClient.UploadStringTaskAsync(ApiUriCombine(strApiUrl, strEndpoint), strJson);

                    return JsonConvert.DeserializeObject<Tresponse>(strResponseJson);
                }
                catch (WebException ex)
                {
                    throw new SqlException(GetError(ex));
                }
            }
        }

        /// <summary>
        /// Used when the caller needs no result: the reply body is received but discarded, while
        /// HTTP errors still become SqlException.
        /// </summary>
        internal static void ExecuteNoResponse(string strApiUrl, string strEndpoint, object objRequest)
        {
            string strJson = JsonConvert.SerializeObject(objRequest);

            using (WebClient wcClient = new WebClient())
            {
                wcClient.Encoding = Encoding.UTF8;
                wcClient.Headers.Add("Content-Type", "text/json");

                try
                {
                    wcClient.UploadString(ApiUriCombine(strApiUrl, strEndpoint), strJson);
                }
                catch (WebException ex)
                {
                    throw new SqlException(GetError(ex));
                }
            }
        }

        /// <summary>
        /// Async form of ExecuteNoResponse, with the same await-inside-try conversion of failures.
        /// </summary>
        internal static async Task ExecuteNoResponseAsync(string strApiUrl, string strEndpoint, object objRequest)
        {
            string strJson = JsonConvert.SerializeObject(objRequest);

            using (WebClient wcClient = new WebClient())
            {
                wcClient.Encoding = Encoding.UTF8;
                wcClient.Headers.Add("Content-Type", "text/json");

                try
                {
                    await wcClient.UploadStringTaskAsync(ApiUriCombine(strApiUrl, strEndpoint), strJson);
                }
                catch (WebException ex)
                {
                    throw new SqlException(GetError(ex));
                }
            }
        }

        /// <summary>
        /// Uri resolution replaces the last path segment of a base without a trailing slash, so
        /// base ".../api" with endpoint "query" would give ".../query"; appending "/" first yields
        /// ".../api/query". An endpoint starting with "/" still resolves from the host root.
        /// </summary>
        private static string ApiUriCombine(string strBase, string strEndpoint)
        {
            if (!strBase.EndsWith("/")) return (new Uri(new Uri(strBase + "/"), strEndpoint)).ToString();
            else return (new Uri(new Uri(strBase), strEndpoint)).ToString();
        }

        /// <summary>
        /// A null Response means no HTTP reply was received, such as a failed connection, so only
        /// the transport message is available.
        /// </summary>
        private static string GetError(WebException ex)
        {
            if (ex.Response == null) return ex.Message;

            string json_response;
            // The whole error body is read into memory before parsing.
            using (StreamReader sr = new StreamReader(ex.Response.GetResponseStream()))
            {
                json_response = sr.ReadToEnd();
            }

            // An error body is read as the service's JSON exception shape, and its
            // ExceptionMessage is passed on when present, so callers see the server's text rather
            // than the HTTP status; otherwise the transport message is used.
            WebServiceException wsEx = null;
            try
            {
                // A body that is not JSON, such as a plain-text or HTML error page, makes this
                // throw JsonException, which is swallowed so the fallback below applies.
                wsEx = JsonConvert.DeserializeObject<WebServiceException>(json_response);
            }
            catch (JsonException)
            {
            }

            return wsEx?.ExceptionMessage ?? ex.Message;
        }

        /// <summary>
        /// ApiKey and ConnectionString travel in the body of each request. Parameters has no setter
        /// and starts empty, so callers add to the existing list.
        /// </summary>
        internal class SqlWebServiceRequest
        {
            public string ApiKey { get; set; }
            public string ConnectionString { get; set; }
            public string Sql { get; set; }
            public CommandType CommandType { get; set; }
            public List<SqlWebServiceParam> Parameters { get; } = new List<SqlWebServiceParam>();
        }

        /// <summary>
        /// One reply shape holds both the affected-row count and a table result: column names and
        /// types as string arrays and each row as an object array.
        /// </summary>
        internal class SqlWebServiceResponse
        {
            public int RowsAffected { get; set; }
            public string[] ColumnNames { get; set; }
            public string[] ColumnTypes { get; set; }
            public List<object[]> Rows { get; set; }
        }

        /// <summary>
        /// Sends a whole set of rows to DestTable in a single request body, described by the same
        /// names, types and rows layout as the query response.
        /// </summary>
        internal class SqlWebServiceBulkCopyRequest
        {
            public string ApiKey { get; set; }
            public string ConnectionString { get; set; }
            public string DestTable { get; set; }
            public CommandType CommandType { get; set; }
            public string[] ColumnNames { get; set; }
            public string[] ColumnTypes { get; set; }
            public List<object[]> Rows { get; set; }
        }

        /// <summary>
        /// Like the bulk copy request but with Source-prefixed members, plus ReturnColumnNames
        /// naming the columns to send back.
        /// </summary>
        internal class SqlWebServiceBulkInsertRequest
        {
            public string ApiKey { get; set; }
            public string ConnectionString { get; set; }
            public string DestTable { get; set; }
            public CommandType CommandType { get; set; }
            public string[] SourceColumnNames { get; set; }
            public string[] SourceColumnTypes { get; set; }
            public List<object[]> SourceRows { get; set; }
            public string[] ReturnColumnNames { get; set; }
        }

        internal class SqlWebServiceBulkInsertResponse
        {
            public string[] ColumnNames { get; set; }
            public string[] ColumnTypes { get; set; }
            public List<object[]> Rows { get; set; }
        }

        /// <summary>
        /// Same shape as the bulk insert request, with JoinColumnNames in place of
        /// ReturnColumnNames.
        /// </summary>
        internal class SqlWebServiceBulkUpdateRequest
        {
            public string ApiKey { get; set; }
            public string ConnectionString { get; set; }
            public string DestTable { get; set; }
            public CommandType CommandType { get; set; }
            public string[] SourceColumnNames { get; set; }
            public string[] SourceColumnTypes { get; set; }
            public List<object[]> SourceRows { get; set; }
            public string[] JoinColumnNames { get; set; }
        }

        /// <summary>
        /// Only a row count comes back for a bulk update.
        /// </summary>
        internal class SqlWebServiceBulkUpdateResponse
        {
            public int RowsAffected { get; set; }
        }

        internal class SqlWebServiceParam
        {
            public string Name { get; set; }
            public SqlDbType Type { get; set; }
            public object Value { get; set; }

            /// <summary>
            /// Copies name, type and value from an existing SqlParameter; a null value is replaced
            /// by DBNull.Value.
            /// </summary>
            public SqlWebServiceParam(SqlParameter spParam)
            {
                Name = spParam.ParameterName;
                Type = spParam.SqlDbType;
                Value = spParam.Value ?? DBNull.Value;
            }
        }

        /// <summary>
        /// Shape of the service's JSON error body; GetError reads only ExceptionMessage.
        /// </summary>
        private class WebServiceException
        {
            public string ExceptionMessage { get; set; }
            public string ExceptionType { get; set; }
            public string Message { get; set; }
            public string StackTrace { get; set; }
        }
    }
}
