using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using mimevel.common.csharp;

namespace mimevel.TinyS3Client
{
    public class HttpRequest
    {
        private static S3Logger logger = new S3Logger(typeof(HttpRequest).Name);

        /* A static pool of HttpClients, we create one client per target host, they each have internal connection pool */
        private static readonly Dictionary<string, HttpClient> httpClientPerHost = new Dictionary<string, HttpClient>(StringComparer.InvariantCultureIgnoreCase);

        public int TimeoutMs { get; internal set; }



        /// <summary>
        /// If false, we turn off sending the Content-Length http request header, because mimevel-intern don't have really working maximum content length
        /// There is a problem, that HttpResponse returns CL and we need to remove this header for putting in cache for cachedfileresponse
        /// </summary>
        public bool SendContentLength { get; internal set; }


        internal static HttpRequest CreateMimevelConnection(HttpMethod method, Uri url)
        {
            return new HttpRequest
            {
                method = method,
                url = url,
            };
        }

        HttpMethod method;
        Uri url;
        IHttpResponse response;

        public HttpHeaders Headers = new HttpHeaders();

        /// <summary>
        /// Get response from http request, it only reads (or uses cache)
        /// </summary>
        /// <returns></returns>
        public IHttpResponse GetResponse()
        {
            if (response == null)
            {
                response = SubmitRequest();
            }
            return response;
        }

        /// <summary>
        /// Adds httpheader
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        internal void AddHeader(string key, string value)
        {
            Headers.Add(key, value);
        }

        /// <summary>
        /// Return reference to url of this request
        /// </summary>
        internal Uri Url => url;

        /// <summary>
        /// Returns HttpClient for a target host, if there is no one, create one
        /// We use static pool of HttpClients, because every TCP connection uses CPU time after close socket for few minutes.
        /// Problem is, that '/status' checking is done every minute, so every '/status' use new socket and this burns the ephemeral port numbers.
        /// Disposing the client also does not solve this, because calling '/status' cause this, too.
        /// With this pool, we no longer burn every minute the CPU resource for TCP stack and have also no problem with timeouts when generate large amount of TCP connections.
        /// This make the library thread safe.
        /// </summary>
        /// <param name="targetHost"></param>
        /// <returns></returns>
        static HttpClient GetHttpClient(string targetHost)
        {
            HttpClient client;
            lock (httpClientPerHost)
            {
                if (!httpClientPerHost.TryGetValue(targetHost, out client))
                {
                    client = CreateHttpClient(-1);
                    httpClientPerHost.Add(targetHost, client);
                }
            }
            return client;
        }

        /// <summary>
        /// Creates an HTTP client.
        /// </summary>
        /// <param name="connectTimeoutMS">in MS. -1 for no timeout</param>
        /// <returns></returns>
        static HttpClient CreateHttpClient(int connectTimeoutMS)
        {
            // net48 has no SocketsHttpHandler, so connectTimeoutMS has no handler setting to go to.
            return new HttpClient(new HttpClientHandler()
                    {
                        ServerCertificateCustomValidationCallback = (sender, certificate, chain, sslPolicyErrors) => ServerCertificateCustomValidation(sender, certificate, chain, sslPolicyErrors),
                        

                    }) { Timeout = TimeSpan.FromHours(1) };
        }


        internal static void SetDefaultConnectTimeoutForTargetHost(string targetHost, int connectTimeoutMS)
        {
            lock (httpClientPerHost)
            {
                // we return if there is already a client with this targethost
                if (httpClientPerHost.ContainsKey(targetHost))
                {
                    return;
                }

                var httpClient = CreateHttpClient(connectTimeoutMS);
                httpClientPerHost.Add(targetHost, httpClient);
            }
        }

        internal IHttpResponse SubmitRequest()
        {
            return SubmitRequest((byte[])null);
        }
        internal IHttpResponse SubmitRequest(byte[] data)
        {
            var httpRequest = new HttpRequestMessage(method, url);

            foreach (var headerName in Headers.Keys)
            {
                httpRequest.Headers.TryAddWithoutValidation(headerName, Headers[headerName]);
            }
            if (data != null)
            {
                httpRequest.Content = new ByteArrayContent(data);
            }

            return SendHttpRequest(httpRequest);
        }

        internal IHttpResponse SubmitRequest(HttpContent content)
        {
            var httpRequest = new HttpRequestMessage(method, url);

            foreach (var headerName in Headers.Keys)
            {
                httpRequest.Headers.TryAddWithoutValidation(headerName, Headers[headerName]);
            }
            httpRequest.Content = content;

            return SendHttpRequest(httpRequest);
        }

        /// <summary>
        /// Sends a http request.
        ///
        /// This function uses GetHttpClient() and therefore can be used relative safely in a Parallel.ForEach loop
        ///
        /// </summary>
        /// <param name="request">request message</param>
        /// <returns>the request response</returns>
        private IHttpResponse SendHttpRequest(HttpRequestMessage request)
        {
            try
            {
                var cancellationTokenSource = new CancellationTokenSource(TimeSpan.FromMilliseconds(TimeoutMs));
                var httpResult = GetHttpClient(request.RequestUri.Host).SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationTokenSource.Token).Result;
                response = new HttpResponse(httpResult);
                return response;

            }
            catch (Exception e)
            {
                response = new ErrorHttpResponse(e);
                return response;
            }
        }

        private static bool ServerCertificateCustomValidation(object sender, X509Certificate2 certificate, X509Chain chain, System.Net.Security.SslPolicyErrors sslErrors)
        {
            // It is ok, if there is no ssl error       
            if (sslErrors == System.Net.Security.SslPolicyErrors.None) { return true; }

            // It is also ok, if the certificate issuer equals our own ca
            if (certificate.Issuer == "E=info@company.example, CN=Example Root Certificate Authority, OU=Development, O=Example AG, L=Sampletown, S=Bayern, C=DE") { return true; }
            logger.Info($"Unknown certificate {certificate.Thumbprint} for {certificate.Subject} serial={certificate.SerialNumber}, issued by {certificate.Issuer}");
            return false;
        }
    }

    public class HttpHeaders
    {
        private Dictionary<string, string> dict = new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase);
         public IEnumerable<string> Keys => dict.Keys;

        internal void Add(string key, string value)
        {
            if (dict.ContainsKey(key))
            {
                dict[key] = value;
            }
            else
            {
                dict.Add(key, value);
            }
        }

        internal Dictionary<string, string> AsDictionary()
        {
            return dict;
        }

        internal void Remove(string key)
        {
            dict.Remove(key);
        }

        public string this[string key] => dict[key];
    }


    /// <summary>
    /// Helper Class fir Parsing a url query
    /// Every Parameter can have a value or not
    /// 
    /// According to the S3 Specification all parameters will be passed ToLower()
    /// Se https://docs.aws.amazon.com/AmazonS3/latest/API/sigv4-query-string-auth.html
    /// </summary>
    class UrlQueryParameters : Dictionary<string, string>
    {
        bool keyLowercase;

        public UrlQueryParameters(string query, bool keyLowercase)
        {
            this.keyLowercase = keyLowercase;
            if (query.StartsWith("?")) { query = query.Substring(1); }
            foreach (var param in query.Split('&'))
            {
                var nameval = param.Split(new char[] { '=' }, 2);
                nameval[0] = TinyS3StorageClient.Util.UrlDecode(nameval[0]);
                if (keyLowercase) { nameval[0] = nameval[0].ToLower(); }
                if (nameval.Length == 1)
                {
                    Add(nameval[0], "");
                }
                else
                {
                    Add(nameval[0], TinyS3StorageClient.Util.UrlDecode(nameval[1]));
                }
            }
        }

        internal void Set(string key, string value)
        {
            if (!this.ContainsKey(key))
                Add(key, value);
            else
                this[key] = value;
        }

        public override string ToString()
        {
            var ln = new StringBuilder();
            foreach (var key in Keys)
            {

                if (ln.Length > 0) { ln.Append("&"); }
                ln.Append(TinyS3StorageClient.Util.UrlEncode(key)).Append("=").Append(TinyS3StorageClient.Util.UrlEncode(this[key]));
            }
            return ln.ToString();
        }
    }

    public static class MimevelHttpResponseExtensions
    {
        /// <summary>
        /// Gets the first value of an HTTP header
        ///
        /// Based on:
        /// https://stackoverflow.com/questions/57657277/cannot-get-response-header-value-in-net-core-using-httpclient
        /// </summary>
        /// <param name="This">Header collection</param>
        /// <param name="key">name of the header</param>
        /// <returns>The first header value or null if not exist </returns>
        public static string GetValue(this HttpResponseHeaders This, string key)
        {
            if (This.TryGetValues(key, out var list))
            {
                return list.FirstOrDefault();
            }
            return null;
        }
        /// <summary>
        /// Gets the content length of an response
        /// </summary>
        /// <param name="This"></param>
        /// <returns></returns>
        public static int? GetContentLength(this HttpResponseHeaders This)
        {
            if (This.TryGetValues("Content-Length", out var list) && int.TryParse(list.FirstOrDefault(), out var contentLength))
            {
                return contentLength;
            }
            return null;
        }
    }

    public abstract class S3BaseObjectInfo
    {
        static readonly XNamespace s3ns = "http://s3.amazonaws.com/doc/2006-03-01/";

        XElement elem;
        public S3BaseObjectInfo(XElement elem)
        {
            this.elem = elem;
        }

        public abstract string Key { get; }

        protected string GetNodeText(string name)
        {
            var x = elem.Element(s3ns + name);
            return x == null ? "" : x.Value;
        }

        public override string ToString()
        {
            return GetType().Name + "  " + Key;
        }

        public string toXml()
        {
            return elem.ToString();
        }
    }

    public class S3ObjectInfo : S3BaseObjectInfo
    {
        public S3ObjectInfo(XElement elem) : base(elem)
        {
        }

        public override string Key
        {
            get
            {
                var key = GetNodeText("Key");
                return string.IsNullOrEmpty(key) ? GetNodeText("Name") : key;
            }
        }

        public string LastModified => GetNodeText("LastModified");

        public string ETag => GetNodeText("ETag");

        public override string ToString()
        {
            return base.ToString() +  "  LastModified=" + LastModified + "  ETAG=" + ETag; 
        }
    }

    public class S3NamedObjectInfo : S3ObjectInfo
    {
        public S3NamedObjectInfo(XElement elem) : base(elem)
        {
        }
        public override string Key => GetNodeText("Key");
    }

    public class S3BucketInfo : S3NamedObjectInfo
    {
        public S3BucketInfo(XElement elem) : base(elem)
        {
        }
        public override string Key => GetNodeText("Name");
    }

    public class S3FileInfo : S3NamedObjectInfo
    {
        public S3FileInfo(XElement elem) : base(elem)
        {
        }

        public long Size => long.Parse(GetNodeText("Size"));
    }

    public class S3FolderInfo : S3NamedObjectInfo
    {
        public S3FolderInfo(XElement elem) : base(elem)
        {
        }
    }

    public class S3Attribute : S3BaseObjectInfo
    {
        string name;
        string value;
        public S3Attribute(XElement elem) : base(elem)
        {
            name = elem.Name.LocalName;
            value = elem.Value;
        }

        public string Name => name;

        public string Value => value;

        public override string Key => name + ":" + value;

        public override string ToString()
        {
            return "S3Attribute " + name + ":" + value;
        }
    }

    class S3Logger
    {
        private string loggerName;
        public int LogLevel = 2;

        public S3Logger(string name)
        {
            loggerName = name;
        }

        internal bool IsDebugEnabled => LogLevel >= 5;
        internal bool IsInfoEnabled => LogLevel >= 4;
        internal bool IsWarnEnabled => LogLevel >= 3;
        internal bool IsErrorEnabled => LogLevel >= 2;
        internal bool IsFatalEnabled => LogLevel >= 1;

        internal void Debug(string message)
        {
            if (IsDebugEnabled) { Log("DEBG", message, null); }
        }

        internal void Info(string message)
        {
            if (IsInfoEnabled) { Log("INFO ", message, null); }
        }


        internal void Warn(string message, Exception e)
        {
            if (IsWarnEnabled) { Log("WARN ", message, e); }
        }

        internal void Error(string message)
        {
            if (IsErrorEnabled) { Log("ERROR", message, null); }
        }
         
        internal void Error(string message, Exception e)
        {
            if (IsErrorEnabled) { Log("ERROR", message, e); }
        }

        void Log(string levelPrefix, string message, Exception e)
        {
            System.Diagnostics.Trace.WriteLine(levelPrefix + ":" 
                + loggerName + " " 
                + message
                + (e != null ? "Exception:\r\n" + e.ToString() : ""));
        }
    }

}
