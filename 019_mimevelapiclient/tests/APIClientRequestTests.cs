/*
 * Each test binds an HttpListener to a free loopback port and starts Answer on a background task,
 * which serves the next single request. The test then calls a client and compares its result with
 * the request text Answer reports: method, raw URL, basic credentials and body. Host stands in for
 * the program's services and records the response code that the client logs.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using mimevel.apiclient;
using mimevel.apiclient.easyArchive;
using mimevel.interfaces;
using Xunit;
using eBrief = elreMex.eBrief.Api;

namespace mimevel.apiclient.Tests
{
    /// <summary>
    /// Requests of the partner clients against a local listener on this machine.
    /// </summary>
    public class APIClientRequestTests : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string url;
        private readonly Host host = new Host();

        public APIClientRequestTests()
        {
            // Port 0 lets the system pick a free port, and the probe is stopped so that
            // HttpListener can bind the same one.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            url = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            listener.Prefixes.Add(url);
            listener.Start();
            // Host is handed to both initializers before any client is built.
            mimevel.common.Globals.Init(host);
            Services.InitSite(host);
        }

        public void Dispose() => listener.Close();

        /// <summary>Answers the next request and returns its method, URL, user:password and body.</summary>
        private Task<string> Answer(int status, string body) => Task.Run(() =>
        {
            // GetContext blocks until a request arrives, so tests start Answer before calling the
            // client and await its result afterwards.
            var context = listener.GetContext();
            // User is null unless the listener asks for credentials. With no identity, both halves
            // print empty, as in "POST /jobs : {...}".
            var identity = context.User?.Identity as HttpListenerBasicIdentity;
            string received = new System.IO.StreamReader(context.Request.InputStream).ReadToEnd();
            var bytes = Encoding.UTF8.GetBytes(body);
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
            // For the attachment call this gives "GET ... archive user:secret " with a trailing
            // space, because a GET has an empty body.
            return context.Request.HttpMethod + " " + context.Request.RawUrl + " " + identity?.Name + ":" + identity?.Password + " " + received;
        });

        private EasyArchiveClient Client()
        {
            // xUnit builds a fresh instance for each test, so only tests that call Client() ask
            // for Basic credentials; the eBrief test runs without them.
            listener.AuthenticationSchemes = AuthenticationSchemes.Basic;
            return new EasyArchiveClient(new Dictionary<string, object>
            {
                { EasyArchiveClient.SETTING_BASE_URL, url },
                { EasyArchiveClient.SETTING_CLIENT_ID, "archive user" },
                { EasyArchiveClient.SETTING_CLIENT_SECRET, "secret" },
            }, "test");
        }

        [Fact]
        public async Task RequestSendsPathQueryAndBasicAuth()
        {
            var arrived = Answer(200, "PDF");

            // The space in "doc 1" reaches the server as %20, and the query carries logout=True.
            byte[] data = Client().GetAttachment("doc 1", "7");

            Assert.Equal("PDF", Encoding.UTF8.GetString(data));
            Assert.Equal("GET /api/content/docs/doc%201/attachments/7?logout=True archive user:secret ", await arrived);
        }

        [Fact]
        public async Task ErrorAnswerRaisesAPIClientException()
        {
            var arrived = Answer(404, "{\"message\":\"no such document\"}");

            // A 404 answer surfaces as APIClientException with the status code and the body text.
            var ex = Assert.Throws<APIClientException>(() => Client().GetDoc("doc1"));

            Assert.Equal(404, ex.StatusCode);
            Assert.Contains("no such document", ex.Response);
            // Shows that the client logs the response code through IAPIClientLogger on a failed
            // call as well.
            Assert.Equal(404, host.LoggedResponseCode);
            // Awaited so the listener task finishes before Dispose closes the listener.
            await arrived;
        }

        [Fact]
        public async Task EBriefJobIsCreatedWithItsAttributes()
        {
            // ResultCode arrives as the name "Ok" and must map to CoreResultCodes.Ok.
            var arrived = Answer(200, "{\"Result\":{\"Jobs\":[{\"Id\":42,\"JobStatus\":\"CREATED\"}]},\"ResultCode\":\"Ok\"}");
            var api = new eBrief.eBriefRestApi(url, new HttpClient());

            var answer = await api.JobsPOSTAsync(new eBrief.RequestProcessInfo { Attributes = new Dictionary<string, object> { { "SilentConfirm", false } } });

            Assert.Equal(42, Assert.Single(answer.Result.Jobs).Id);
            Assert.Equal(eBrief.CoreResultCodes.Ok, answer.ResultCode);
            // The base URL's trailing slash is trimmed, so the path reads /jobs, and the
            // credentials part is empty.
            Assert.Equal("POST /jobs : {\"Attributes\":{\"SilentConfirm\":false}}", await arrived);
        }

        /// <summary>The host services that the program hands the libraries.</summary>
        private class Host : IServiceProvider, IWebRequestCreatorSite, IMimevelSettingsServices, IAPIClientLogger
        {
            public int? LoggedResponseCode;

            /// <summary>
            /// Returns the host for every interface it implements and null for any other.
            /// </summary>
            public object GetService(Type serviceType) => serviceType.IsInstanceOfType(this) ? this : null;

            public HttpWebRequest CreateHttp(string url) => WebRequest.CreateHttp(url);
            /// <summary>
            /// These members throw if reached, so a test fails should the client take one of these
            /// paths.
            /// </summary>
            public HttpClient CreateHttpClient(int timeoutsec = 60) => throw new NotImplementedException();
            public string FetchString(string url, string method = "GET") => throw new NotImplementedException();
            public byte[] FetchBinary(string url, string method = "GET") => throw new NotImplementedException();
            public string PostString(string url, string data, string method = "POST") => throw new NotImplementedException();
            public byte[] PostBinary(string url, byte[] data, string method = "POST") => throw new NotImplementedException();

            /// <summary>
            /// Every setting reads as an empty string.
            /// </summary>
            public object GetMimevelSetting(string strKey) => "";

            /// <summary>
            /// Keeps only the response code, for the error test to check.
            /// </summary>
            public void LogRequest(LogLevel oTraceLevel, object oRelation, string strRequestURL, string strPayload, int? nResponseCode, string strResponse, string strCaller, string strMethod, IEnumerable<LogHeader> oHeaders = null, string strSpoolerID = null, double nRequestTime = 0, Dictionary<string, string> dictResponseHeader = null)
                => LoggedResponseCode = nResponseCode;
            public void TraceRequest(LogLevel oTraceLevel, string strRequestURL, string strPayload, int? nResponseCode, string strResponse, string strMethod, IEnumerable<LogHeader> oHeaders = null, double nRequestTime = 0, Dictionary<string, string> dictResponseHeader = null) { }
            public IInterfaceRelation GetDummyRelationForLogging<T>(IAPIClient oAPIClient) where T : IInterfaceRelation => null;
        }
    }
}
