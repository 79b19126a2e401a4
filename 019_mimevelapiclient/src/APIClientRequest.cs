/*
 * Describes one HTTP call to a remote API as a method attribute and then executes it. A client
 * method carries the attribute with verb, path, content type and log level. The static Get reads
 * that attribute instance from the calling method via the stack, and the caller then adds path,
 * query and header values before one of the Fetch methods sends it. All instance Fetch methods end
 * in FetchBinary_int, which builds the URL, applies the client's auth, header, signing and
 * manipulation hooks, and writes the body. It then reads the response or error, logs it, and
 * either throws APIClientException or returns the bytes or status code. Query, header and
 * response-header collections live on the instance and accumulate across calls on it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Serialization;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using mimevel.interfaces;
using static mimevel.common.GlobalTypes;
using static mimevel.common.mdCommonTypes;
using static mimevel.common.mdCommonTools;
using static mimevel.common.Globals;



namespace mimevel.apiclient
{
    /// <summary>
    /// Applied only to methods; the constructor arguments become the defaults for the request that
    /// Get later pulls from the decorated method.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class APIClientRequest : Attribute
    {
        /// <summary>
        /// Placeholder written into the logged URL instead of a query value when AddQueryParam is
        /// called with anonymise set; the real value still goes into the sent URL.
        /// </summary>
        private const string ANONYMISED_ARG = "xxxxxxxxxx";
        private const char urlDelimiter = '/';

        private string method = "GET";
        private string path;
        private string contentType;
        private RequestLogLevel logLevel;
        private bool authNeeded;
        private bool signRequest;
        /// <summary>
        /// Multipart separator, made unique per instance from the current tick count in hex. The
        /// body builder and the Content-Type header must use this same value, which is why callers
        /// read Boundary before building the payload.
        /// </summary>
        private string boundary = "---------------------------" + DateTime.Now.Ticks.ToString("x");
        /// <summary>
        /// Kept in parallel: queryParams goes into the real URL and queryParamsToLog into the
        /// logged URL, so both lists get one entry per AddQueryParam call.
        /// </summary>
        private List<string> queryParams = new List<string>();
        private List<string> queryParamsToLog = new List<string>();

        /// <summary>
        /// Keys are placeholders in braces such as {id}, values already escaped; they are
        /// substituted into the path text, and with it the query string, before the request is
        /// sent.
        /// </summary>
        private Dictionary<string, string> pathParameter = new Dictionary<string, string>();
        private Dictionary<string, string> header = new Dictionary<string, string>();
        /// <summary>
        /// Filled from each response, keeping the first value seen for a header name; it is never
        /// cleared, so a later fetch on the same instance does not overwrite earlier values.
        /// </summary>
        private Dictionary<string, string> responseHeader = new Dictionary<string, string>();
        /// <summary>
        /// Headers as recorded for logging, including Content-Type and Content-Length entries added
        /// while the body is prepared.
        /// </summary>
        private List<LogHeader> logHeader = new List<LogHeader>();

        /// <summary>
        /// Level passed to the logger for both logged and traced requests; Information unless
        /// changed through TraceLevel.
        /// </summary>
        private LogLevel traceLevel = LogLevel.Information;

        private string spoolerId;
        private string baseUrl;
        private IAPIClient apiClient;
        private byte[] payload;
        private string payloadToLog;
        private object relation;
        /// <summary>
        /// Reset to the client's encoding at the start of each fetch and replaced by the response
        /// charset when one is sent; the string and JSON Fetch helpers decode with it after the
        /// fetch.
        /// </summary>
        private Encoding responseEncoding = Encoding.UTF8;

        /// <summary>
        /// Constructors chain from most to fewest arguments, each setting one more flag after the
        /// shorter one has set method, path, content type and log level.
        /// </summary>
        public APIClientRequest(string method, string path, string contentType, bool authNeeded, bool signRequest, RequestLogLevel logLevel) : this(method, path, contentType, authNeeded, logLevel)
        {
            this.signRequest = signRequest;
        }

        public APIClientRequest(string method, string path, string contentType, bool authNeeded, RequestLogLevel logLevel) : this(method, path, contentType, logLevel)
        {
            this.authNeeded = authNeeded;
        }

        /// <summary>
        /// A null or empty method keeps the GET default.
        /// </summary>
        public APIClientRequest(string method, string path, string contentType, RequestLogLevel logLevel = RequestLogLevel.EveryRequest)
        {
            if (!string.IsNullOrEmpty(method))
            {
                this.method = method;
            }

            this.path = path;
            this.contentType = contentType;
            this.logLevel = logLevel;
        }

        /// <summary>
        /// Variant without a content type; contentType stays null, so a payload is sent without
        /// setting Content-Type.
        /// </summary>
        public APIClientRequest(string method, string path, RequestLogLevel logLevel)
        {
            if (!string.IsNullOrEmpty(method))
            {
                this.method = method;
            }

            this.path = path;
            this.logLevel = logLevel;
        }

        public bool AuthNeeded
        {
            get { return authNeeded; }
            set { authNeeded = value; }
        }

        public bool SignRequest
        {
            get { return signRequest; }
            set { signRequest = value; }
        }

        public string ContentType
        {
            get { return contentType; }
            set { contentType = value; }
        }

        public string Boundary
        {
            get { return boundary; }
            set { boundary = value; }
        }

        public LogLevel TraceLevel
        {
            get { return traceLevel; }
            set { traceLevel = value; }
        }

        /// <summary>
        /// Newtonsoft converter for nullable dates written as plain yyyy-MM-dd in the invariant
        /// culture. On write the time part is dropped; on read a JSON null gives null, and any
        /// string must match the format exactly or ParseExact throws.
        /// </summary>
        public class DateOnlyJsonConverter : JsonConverter<DateTime?>
        {
            private const string Format = "yyyy-MM-dd";

            public override DateTime? ReadJson(JsonReader reader, Type objectType, DateTime? existingValue, bool hasExistingValue, JsonSerializer serializer)
            {
                return reader.Value == null ? null : DateTime.ParseExact((string)reader.Value, Format, System.Globalization.CultureInfo.InvariantCulture);
            }

            public override void WriteJson(JsonWriter writer, DateTime? value, JsonSerializer serializer)
            {
                if (value.HasValue)
                {
                    writer.WriteValue(value.Value.ToString(Format, System.Globalization.CultureInfo.InvariantCulture));
                }
                else
                {
                    writer.WriteNull();
                }
            }
        }

        /// <summary>
        /// NoInlining keeps this method as its own frame so StackFrame(1) is the caller. The caller
        /// needs the same option, otherwise it could be inlined and frame 1 would point to a method
        /// without the attribute.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static APIClientRequest Get(APIClient apiClient, object relation)
        {
            StackFrame stackFrame = new StackFrame(1);
            // Takes the first custom attribute of the calling method and casts it, so the caller
            // must carry APIClientRequest as its first reflected attribute. Reflection creates a
            // new attribute instance on each such call, which keeps values added afterwards apart
            // from other requests.
            APIClientRequest request = (APIClientRequest)stackFrame.GetMethod().GetCustomAttributes(false)[0];
            request.apiClient = apiClient;
            // The relation is handed to the logger; when left null, a placeholder relation is
            // fetched at log time.
            request.relation = relation;
            return request;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static APIClientRequest Get(APIClient apiClient)
        {
            StackFrame stackFrame = new StackFrame(1);
            APIClientRequest request = (APIClientRequest)stackFrame.GetMethod().GetCustomAttributes(false)[0];
            request.apiClient = apiClient;
            return request;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static APIClientRequest Get()
        {
            // Leaves apiClient unset; SetApiClient must be called before any fetch, since
            // FetchBinary_int reads the client first.
            StackFrame stackFrame = new StackFrame(1);
            APIClientRequest request = (APIClientRequest)stackFrame.GetMethod().GetCustomAttributes(false)[0];
            return request;
        }

        /// <summary>
        /// When set, this overrides the client's URL as the base in FetchBinary_int.
        /// </summary>
        public void SetBaseUrl(string baseUrl)
        {
            this.baseUrl = baseUrl;
        }

        public void SetPath(string path)
        {
            this.path = path;
        }

        public void SetApiClient(IAPIClient apiClient)
        {
            this.apiClient = apiClient;
        }

        public void SetRelation(object relation)
        {
            this.relation = relation;
        }

        public void SetSpoolerId(string spoolerId)
        {
            this.spoolerId = spoolerId;
        }
        public APIClientRequest AddPathParam(string name, string value)
        {
            // The name is wrapped in braces after trimming, and the value is escaped with
            // Uri.EscapeDataString, e.g. AddPathParam("id", "a b") maps {id} to a%20b. A repeated
            // name throws from Dictionary.Add.
            pathParameter.Add("{" + name.TrimStart('{').TrimEnd('{') + "}", Uri.EscapeDataString(value));
            return this;
        }

        public APIClientRequest AddPathParam(string name, int value)
        {
            // Integer values are turned to text without escaping; the same key form and duplicate
            // rule apply as in the string overload.
            pathParameter.Add("{" + name.TrimStart('{').TrimEnd('{') + "}", mimevel.common.mdCommonTypes.MakeText(value));
            return this;
        }

        public APIClientRequest AddQueryParam(string name, string value, bool anonymise = false)
        {
            // Name and value are form-encoded with WebUtility.UrlEncode, so a space becomes + and
            // & becomes %26; the entry is kept as name=value for joining with & later.
            queryParams.Add(WebUtility.UrlEncode(name) + "=" + WebUtility.UrlEncode(value));
            if (anonymise)
            {
                queryParamsToLog.Add(WebUtility.UrlEncode(name) + "=" + WebUtility.UrlEncode(ANONYMISED_ARG));
            }
            else
            {
                queryParamsToLog.Add(WebUtility.UrlEncode(name) + "=" + WebUtility.UrlEncode(value));
            }
            return this;
        }

        public APIClientRequest AddQueryParam(string name, int value, bool anonymise = false)
        {
            // Integer values need no encoding; the logged copy holds the placeholder instead when
            // anonymise is set.
            queryParams.Add(WebUtility.UrlEncode(name) + "=" + value.ToString());
            if (anonymise)
            {
                queryParamsToLog.Add(WebUtility.UrlEncode(name) + "=" + WebUtility.UrlEncode(ANONYMISED_ARG));
            }
            else
            {
                queryParamsToLog.Add(WebUtility.UrlEncode(name) + "=" + value.ToString());
            }
            return this;
        }

        public APIClientRequest AddQueryParam(string name, int? value, bool anonymise = false)
        {
            // A null value adds nothing to either list, so the parameter is left out of the URL
            // entirely.
            if (value.HasValue)
            {
                queryParams.Add(WebUtility.UrlEncode(name) + "=" + value.Value.ToString());
                if (anonymise)
                {
                    queryParamsToLog.Add(WebUtility.UrlEncode(name) + "=" + WebUtility.UrlEncode(ANONYMISED_ARG));
                }
                else
                {
                    queryParamsToLog.Add(WebUtility.UrlEncode(name) + "=" + value.ToString());
                }
            }
            return this;
        }

        public void AddHeader(string name, string value, InterfaceLogHeaderAction logType)
        {
            // Dictionary.Add throws on a repeated header name; the log action travels with the
            // value to the logger.
            header.Add(name, value);
            logHeader.Add(new LogHeader(name, value, logType));
        }

        public Dictionary<string, string> GetResponseHeader()
        {
            return responseHeader;
        }

        /// <summary>
        /// Universal method for fetching a json object from the API with a Request-Body to send to the Server
        /// </summary>
        public T FetchJsonObject<T>(byte[] payload, string payloadToLog, string path)
        {
            // Decodes with responseEncoding, which the fetch just set from the client or the
            // response charset, then deserialises leniently via DeserializeJsonObject.
            byte[] resultBinary = FetchBinary(payload, payloadToLog, path);
            string result = responseEncoding.GetString(resultBinary);
            T returnObject = DeserializeJsonObject<T>(result);
            return returnObject;
        }



        /// <summary>
        /// Universal method for fetching a json object from the API with a Request-Body to send to the Server
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public T FetchJsonObject<T>(byte[] payload, string payloadToLog)
        {
            // A null path keeps the path from the attribute or from SetPath.
            return FetchJsonObject<T>(payload, payloadToLog, null);
        }

        /// <summary>
        /// Universal method for fetching a json object from the API
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public T FetchJsonObject<T>()
        {
            return FetchJsonObject<T>(null, null, null);
        }

        /// <summary>
        /// Universal method for fetching a json string from the API with a Request-Body to send to the Server
        /// </summary>
        public string FetchJsonString(byte[] payload, string payloadToLog, string path)
        {
            byte[] resultBinary = FetchBinary(payload, payloadToLog, path);
            string result = responseEncoding.GetString(resultBinary);
            // Returns the body re-indented when it parses as a JSON array or object, otherwise as
            // trimmed text.
            return FixJsonResponse(result);
        }

        /// <summary>
        /// Universal method for fetching a json string from the API with a Request-Body to send to the Server
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public string FetchJsonString(byte[] payload, string payloadToLog)
        {
            return FetchJsonString(payload, payloadToLog, null);
        }

        /// <summary>
        /// Universal method for fetching a json string from the API 
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public string FetchJsonString()
        {
            return FetchJsonString(null, null, null);
        }

        /// <summary>
        /// Universal method for fetching a string from the API with a Request-Body to send to the Server
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public string FetchString(byte[] payload, string payloadToLog)
        {
            byte[] resultBinary = FetchBinary(payload, payloadToLog, null);
            return responseEncoding.GetString(resultBinary);
        }

        /// <summary>
        /// Universal method for fetching a string from the API with a Request-Body to send to the Server
        /// </summary>
        public string FetchString(byte[] payload, string payloadToLog, string path)
        {
            byte[] resultBinary = FetchBinary(payload, payloadToLog, path);
            return responseEncoding.GetString(resultBinary);
        }

        /// <summary>
        /// Universal method for fetching a string from the API
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public string FetchString()
        {
            return FetchString(null, null, null);
        }

        #region --- binary -------------------

        /// <summary>
        /// Universal method for fetching a byte[] from the API with a Request-Body to send to the Server
        /// </summary>
        public byte[] FetchBinary(byte[] payload, string payloadToLog, string path)
        {
            // A non-empty path replaces the stored one for this fetch and for later fetches on the
            // instance.
            if (!string.IsNullOrEmpty(path))
            {
                this.path = path;
            }

            this.payload = payload;
            this.payloadToLog = payloadToLog;
            try
            {
                // The async core runs on the thread pool and is waited on with Result, giving a
                // blocking call; running it via Task.Run keeps its continuations off the caller's
                // synchronization context, so blocking here does not deadlock.
                Task<object> searchTask = Task.Run(() =>
                {
                    return FetchBinary_int(false);
                });
                return (byte[])searchTask.Result;
            }
            catch (AggregateException ex)
            {
                // Result wraps failures in AggregateException. A single inner exception, such as
                // the APIClientException from a failed call, is rethrown directly; several are
                // rethrown wrapped.
                if (ex.InnerExceptions.Count == 1)
                {
                    throw ex.InnerExceptions[0];
                }
                else
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Universal method for fetching a byte[] from the API with a Request-Body to send to the Server
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public byte[] FetchBinary(byte[] payload, string payloadToLog)
        {
            return FetchBinary(payload, payloadToLog, null);
        }

        /// <summary>
        /// Universal method for fetching a byte[] from the API 
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public byte[] FetchBinary()
        {

            return FetchBinary(null, null);
        }

        /// <summary>
        /// Universal method for fetching a byte[] from the API  with a Request-Body to send to the Server
        /// </summary>
        public async Task<byte[]> FetchBinaryAsync(byte[] payload, string payloadToLog, string path)
        {
            // Awaited directly, without the thread-pool hop used by the blocking variants.
            if (!string.IsNullOrEmpty(path))
            {
                this.path = path;
            }

            this.payload = payload;
            this.payloadToLog = payloadToLog;

            return await FetchBinary_int();

        }

        /// <summary>
        /// Universal method for fetching a byte[] from the API with a Request-Body to send to the Server
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public async Task<byte[]> FetchBinaryAsync(byte[] payload, string payloadToLog)
        {
            return await FetchBinaryAsync(payload, payloadToLog, null);
        }

        /// <summary>
        /// Universal method for fetching a byte[] from the API 
        /// 
        /// path parameter comes from method-name;
        /// </summary>
        public async Task<byte[]> FetchBinaryAsync()
        {
            return await FetchBinaryAsync(null, null);
        }

        #endregion

        #region --- status code   -------------------

        /// <summary>
        /// Sends without a body and returns the HTTP status code instead of the body; the path
        /// comes only from the attribute or SetPath, and an error status with a non-empty body
        /// still throws.
        /// </summary>
        public int FetchStatusCode()
        {
            return FetchStatusCode(null, null);
        }

        /// <summary>
        /// Universal method for fetching the status code from the API  with a Request-Body to send to the Server
        /// </summary>
        public int FetchStatusCode(byte[] payload, string payloadToLog)
        {
            try
            {
                this.payload = payload;
                this.payloadToLog = payloadToLog;
                // FetchBinary_int(true) returns the status code boxed, which MakeInt converts to
                // int.
                Task<object> searchTask = Task.Run(() =>
                {
                    return FetchBinary_int(true);
                });
                return MakeInt(searchTask.Result);
            }
            catch (AggregateException ex)
            {
                if (ex.InnerExceptions.Count == 1)
                {
                    throw ex.InnerExceptions[0];
                }
                else
                {
                    throw;
                }
            }
        }

        #endregion

        /// <summary>
        /// Static shortcut that bypasses this class's URL building, headers and logging, delegating
        /// straight to WebRequestCreatorSite.
        /// </summary>
        public static string SimpleFetchString(string url, string method = "GET")
        {
            return WebRequestCreatorSite.FetchString(url, method);
        }

        public static byte[] SimpleFetchBinary(string url, string method = "GET")
        {
            return WebRequestCreatorSite.FetchBinary(url, method);
        }

        /// <summary>
        /// Typed wrapper for the async path: asks the core for the body and casts the boxed result
        /// back to byte[].
        /// </summary>
        private async Task<byte[]> FetchBinary_int()
        {
            return (byte[])await FetchBinary_int(false);
        }

        /// <summary>
        /// Universal intern method for fetching the status code or whole byte[] array from the API.
        /// To avoid code redundancy in method FetchStatusCode and FetchBinary
        /// </summary>
        /// <param name="returnStatusCode"></param>
        /// <returns></returns>
        private async Task<object> FetchBinary_int(bool returnStatusCode)
        {
            Exception exception = null;
            int? responseCode = null;
            responseEncoding = apiClient.Encoding;
            byte[] responseData = null;

            //replace parameters
            string fullPath = apiClient.ReplacePathParameters(path);
            string fullPathToLog = fullPath;

            //add query parameters
            if (queryParams.Count > 0)
            {
                // The query string is appended before path placeholders are replaced, so a
                // placeholder inside the query is replaced too.
                fullPath = fullPath + "?" + string.Join("&", queryParams.ToArray());
            }

            if (queryParamsToLog.Count > 0)
            {
                fullPathToLog = fullPathToLog + "?" + string.Join("&", queryParamsToLog.ToArray());
            }

            // Each key is replaced everywhere it occurs, e.g. /doc/{id} with {id} set to 42
            // becomes /doc/42. The logged copy gets the same values, since only query values are
            // anonymised.
            foreach (KeyValuePair<string, string> pair in pathParameter)
            {
                fullPath = fullPath.Replace(pair.Key, pair.Value);
            }
            foreach (KeyValuePair<string, string> pair in pathParameter)
            {
                fullPathToLog = fullPathToLog.Replace(pair.Key, pair.Value);
            }

            string url = "";
            string urlToLog = "";
            // A baseUrl from SetBaseUrl wins over the client's URL.
            if (!string.IsNullOrEmpty(baseUrl))
            {
                url = baseUrl;
            }
            else
            {
                url = apiClient.URL;
            }

            // Joins with exactly one slash: base x/api/ and path /sign lose the duplicate and give
            // x/api/sign.
            urlToLog = url.TrimEnd('/') + '/' + fullPathToLog.TrimStart('/');
            url = url.TrimEnd('/') + '/' + fullPath.TrimStart('/');

            HttpWebRequest request = WebRequestCreatorSite.CreateHttp(url);
            request.Method = method;

            // Authentication is applied only when the attribute or AuthNeeded asks for it.
            if (authNeeded)
            {
                apiClient.AddAuthToRequest(request);
            }

            // The client can add its own entries to both header collections before they are copied
            // onto the request.
            apiClient.AddHeadersToRequest(header, logHeader);

            foreach (KeyValuePair<string, string> pair in header)
            {
                // Accept is a restricted header for HttpWebRequest and must go through the Accept
                // property, since adding it to Headers throws; the key match is case-sensitive.
                if (pair.Key.Equals("Accept"))
                {
                    request.Accept = pair.Value;
                }
                else
                {
                    request.Headers.Add(pair.Key, pair.Value);
                }
            }

            if (payload != null)
            {
                if (!string.IsNullOrEmpty(contentType))
                {
                    // Multipart needs the boundary in Content-Type so the server can split a body
                    // built with the same Boundary. Only this case sets Content-Length explicitly
                    // and logs it.
                    if (contentType == "multipart/form-data")
                    {
                        contentType = contentType + "; boundary=" + Boundary;
                        request.ContentLength = payload.Length;
                        logHeader.Add(new LogHeader("Content-Length", payload.Length.ToString()));
                    }

                    request.ContentType = contentType;
                    logHeader.Add(new LogHeader("Content-Type", contentType));
                }

                // Signing happens before the body is written, while headers can still change;
                // without a payload the client is asked to sign with null.
                if (signRequest)
                {
                    apiClient.SignRequest(request, payload);
                }

                // Writes in chunks of at most 4096 bytes: a 10000-byte payload goes as 4096, 4096
                // and 1808. An empty payload gives size 0, and the loop is skipped.
                int chunckSize = Math.Min(4096, payload.Length);
                using (Stream stream = await request.GetRequestStreamAsync())
                {
                    int offset = 0;
                    while (offset < payload.Length)
                    {
                        await stream.WriteAsync(payload, offset, chunckSize);
                        offset = offset + chunckSize;
                        chunckSize = Math.Min(chunckSize, payload.Length - offset);
                    };
                }
            }
            else
            {
                if (signRequest)
                {
                    apiClient.SignRequest(request, payload);
                }
            }

            // Last hook for the client to change the request before it is sent.
            apiClient.ManipulateRequest(request);

            string errorMessage = "";
            string response = null;

            // Timing covers the wait for the response and reading its body, not the body upload
            // above.
            DateTime startTime = DateTime.Now;
            double requestTime = 0.0;

            try
            {
                // A success status lands here; HttpWebRequest raises error statuses as
                // WebException, handled below.
                using (WebResponse oWebResponse = await request.GetResponseAsync())
                {
                    responseCode = (int)((HttpWebResponse)oWebResponse).StatusCode;

                    HttpWebResponse oResponse = (HttpWebResponse)oWebResponse;
                    if (!string.IsNullOrEmpty(oResponse.CharacterSet))
                    {
                        // Quotes around the charset are trimmed before lookup; a charset name the
                        // platform does not know makes GetEncoding throw out of this method.
                        responseEncoding = Encoding.GetEncoding(oResponse.CharacterSet.Trim('"'));
                    }

                    if (oResponse != null)
                    {
                        using (MemoryStream ms = new MemoryStream())
                        {
                            await oResponse.GetResponseStream().CopyToAsync(ms);
                            responseData = ms.ToArray();
                        }


                        DateTime endTime = DateTime.Now;
                        TimeSpan responseTime = endTime.Subtract(startTime);
                        requestTime = responseTime.TotalMilliseconds;

                    }
                    // These headers feed GetResponseHeader and the log entry.
                    foreach (string responseKey in oWebResponse.Headers.AllKeys)
                    {
                        if (!responseHeader.ContainsKey(responseKey))
                        {
                            responseHeader.Add(responseKey, oResponse.Headers[responseKey]);
                        }
                    }
                }
            }
            catch (WebException ex)
            {
                try
                {

                    // No response at all, e.g. a name-resolution failure or a timeout, gives
                    // status -1 and a message with the WebExceptionStatus, which makes the call
                    // throw later.
                    if (ex.Response == null)
                    {
                        responseCode = -1;
                        exception = ex;
                        errorMessage = ex.Message + "\r\n - WebExceptionStatus: " + ex.Status;
                    }
                    else
                    {
                        // The server answered with an error status such as 404: its body becomes
                        // errorMessage and, re-encoded, responseData. An empty error body leaves
                        // errorMessage empty, so the call then returns normally instead of
                        // throwing.
                        responseCode = (int)((HttpWebResponse)ex.Response).StatusCode;

                        HttpWebResponse oResponse = (HttpWebResponse)ex.Response;
                        if (oResponse != null)
                        {
                            if (!string.IsNullOrEmpty(oResponse.CharacterSet))
                            {
                                responseEncoding = Encoding.GetEncoding(oResponse.CharacterSet.Trim('"'));
                            }

                            using (Stream responseStream = oResponse.GetResponseStream())
                            {
                                if (responseStream != null)
                                {
                                    using (StreamReader reader = new StreamReader(responseStream, responseEncoding))
                                    {
                                        errorMessage = await reader.ReadToEndAsync();
                                    }
                                    responseData = responseEncoding.GetBytes(errorMessage);
                                }
                            }

                            DateTime endTime = DateTime.Now;
                            TimeSpan responseTime = endTime.Subtract(startTime);
                            requestTime = responseTime.TotalMilliseconds;

                            foreach (string responseKey in oResponse.Headers.AllKeys)
                            {
                                if (!responseHeader.ContainsKey(responseKey))
                                {
                                    responseHeader.Add(responseKey, oResponse.Headers[responseKey]);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex2)
                {
                    // Any failure while reading the error response marks the call as failed with
                    // status -1 and joins both messages.
                    responseCode = -1;
                    exception = ex2;
                    errorMessage = ex.Message + "\n" + ex2.Message;
                }
            }

            try
            {
                // Without an explicit log text, the request body is decoded with the response
                // encoding and cut to 100000 characters.
                if (string.IsNullOrEmpty(payloadToLog) && payload != null && payload.Length > 0)
                {
                    payloadToLog = responseEncoding.GetString(payload);
                    if (payloadToLog.Length > 100000)
                    {
                        payloadToLog = payloadToLog.Substring(0, 100000);
                    }
                }

                if (responseData != null && responseData.Length > 0)
                {
                    // Bodies are logged as text when a Content-Type header is present and differs
                    // from the given stream type string. Otherwise a marker plus base64 of the
                    // first 256 bytes is logged, with ... appended when the body has 256 bytes or
                    // more.
                    if (responseHeader.ContainsKey("Content-Type") && responseHeader["Content-Type"] != "application/octect-stream")
                    {
                        response = responseEncoding.GetString(responseData);
                    }
                    else
                    {
                        response = "hex:" + (responseData.Length < 256 ? Convert.ToBase64String(responseData) : (Convert.ToBase64String(responseData, 0, 256) + "..."));
                    }
                }
                else
                {
                    // With no body, the error text is logged; it is empty on success.
                    response = errorMessage;
                }

                if (response.Length > 100000)
                {
                    response = response.Substring(0, 100000);
                }
            }
            catch (Exception ex)
            {
                // A failure while preparing log text is kept only for logging; it does not by
                // itself make the call throw.
                exception = ex;
            }

            try
            {
                IAPIClientLogger logger = apiClient.LogProvider;

                // Full logging happens when the level is EveryRequest, when OnlyErrors meets an
                // error, when the DebugFlags setting contains LOG_ALL_API_REQUESTS, when
                // RELEASEMODE converts to true, or when a debugger is attached. Every other
                // request is only traced.
                if (logLevel == RequestLogLevel.EveryRequest || (logLevel == RequestLogLevel.OnlyErrors && (!string.IsNullOrEmpty(errorMessage) || exception != null)) || ((string)Settings.GetMimevelSetting("DebugFlags")).Contains("LOG_ALL_API_REQUESTS") || mimevel.common.mdCommonTypes.MakeBool(Environment.GetEnvironmentVariable("RELEASEMODE")) || Debugger.IsAttached)
                {
                    if (relation == null)
                    {
                        // The logger needs a relation, so a placeholder one from the logger is
                        // stored on the instance when none was set.
                        relation = logger.GetDummyRelationForLogging<IInterfaceRelation>(apiClient);
                    }

                    logger.LogRequest(traceLevel, relation, urlToLog, payloadToLog, responseCode, response, path, method, logHeader, spoolerId, requestTime, responseHeader);
                }
                else
                {
                    logger.TraceRequest(traceLevel, urlToLog, payloadToLog, responseCode, response, method, logHeader, requestTime, responseHeader);
                }
            }
            catch (NotImplementedException)
            {
                // do nothing. it's ok, if the logger can not log requests.
            }


            // A non-empty errorMessage, from either a missing or an error response, is the only
            // trigger for throwing here; the exception carries the status code and the raw body.
            if (mimevel.common.mdCommonTools.IsNotEmpty(errorMessage))
            {
                throw new APIClientException(errorMessage, exception, responseCode, responseData, errorMessage);
            }
            else
            if (returnStatusCode)
            {
                // Status-code mode returns the boxed int instead of the body.
                return responseCode;
            }
            return responseData;
        }

        /// <summary>
        /// Trims a json and returns it indented, if it can be parsed
        /// </summary>
        /// <param name="json"></param>
        /// <returns></returns>
        [DebuggerStepThrough]
        internal static string FixJsonResponse(string json)
        {
            // Null or empty input is returned as is.
            if (string.IsNullOrEmpty(json))
            {
                return json;
            }
            try
            {
                json = json.Trim();
                // Only text starting with [ or { is parsed; anything else comes back trimmed.
                if (json.StartsWith("["))
                {
                    return JArray.Parse(json).ToString(Newtonsoft.Json.Formatting.Indented);
                }
                else
                if (json.StartsWith("{"))
                {
                    return JObject.Parse(json).ToString(Newtonsoft.Json.Formatting.Indented);
                }
                else
                {
                    return json;
                }
            }
            catch (Exception ex)
            {
                // Unparseable JSON is logged and returned trimmed, so callers still get the raw
                // text.
                Logger.LogError("mimevel.APIClientRequest.fetchbinary " + ex.Message, ex.StackTrace);
                return json;
            }
        }

        [DebuggerStepThrough]
        internal static T DeserializeJsonObject<T>(string json)
        {
            // Null JSON values are skipped, dates use this format string, and every
            // deserialisation error is marked handled, so bad members are left at their defaults
            // instead of failing the whole result.
            JsonSerializerSettings settings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
                DateFormatString = "yyyy-MM-dd'T'HH:mm:ssZ",

                Error = delegate (object sender, Newtonsoft.Json.Serialization.ErrorEventArgs args)
                {
                    args.ErrorContext.Handled = true;
                }
            };

            T returnObject = JsonConvert.DeserializeObject<T>(json, settings);
            return returnObject;
        }
    }
}
