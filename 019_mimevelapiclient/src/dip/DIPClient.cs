/*
 * Talks to a DIP service over HTTP. Init picks the test or production host and reads the signed
 * JWT and the procedure name from settings. Authenticate trades the JWT for a bearer token held in
 * authToken, and CheckAndRenewAuth repeats that when the token is missing or past its local
 * expiry. Each call that takes a token stores it in the shared accessToken field before building
 * its request, so ReplacePathParameters can put it into {datentransfernummer}. The two list calls
 * parse XML replies into strings.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Net.Http;
using System.Xml.Linq;
using mimevel.interfaces;
using mimevel.common;
namespace mimevel.apiclient.dip
{
    public class DIPClient : APIClient, IAPIClient
    {
        public const string INTERFACE_NAME = "DIP";
        public const string API_VERSION = "v2_1";
        private const string URL_PRODUCTION = "https://mds.bzst.bund.de/";
        private const string URL_TEST = "https://mds-ktst.bzst.bund.de/";

        public const string SETTING_USE_TEST_SYSTEM = "useTestSystem";
        public const string SETTING_JWT = "signedJWT";
        public const string SETTING_PROCEDURE = "procedure";
        
        /// <summary>
        /// False by default, so without the setting the production host is used.
        /// </summary>
        protected bool useTestSystem;
        protected string signedJWT;
        /// <summary>
        /// Bearer token from the last Authenticate call; CheckAndRenewAuth treats an empty value as
        /// not yet authenticated.
        /// </summary>
        protected string authToken;

        /// <summary>
        /// Fills {fachverfahren}. String.Replace with a null replacement removes the placeholder,
        /// so if this is unset that path segment comes out empty.
        /// </summary>
        protected string procedure = null;

        /// <summary>
        /// Despite its name, this holds the value placed into {datentransfernummer}, not the bearer
        /// token. Each token-taking method sets it just before building its request, and the next
        /// such call overwrites it.
        /// </summary>
        protected string accessToken;

        public override string InterfaceName => INTERFACE_NAME;

        public override bool IsAvailable()
        {
            // Only the JWT is checked, because Authenticate needs it to build the client
            // assertion.
            return mdCommonTools.IsNotEmpty(this.signedJWT);
        }


        /// <summary>
        /// MinValue makes the first expiry check fail, which forces Authenticate before the first
        /// authenticated request.
        /// </summary>
        protected DateTime access_token_expires = DateTime.MinValue;

        public DIPClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
        {
            
        }

        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            base.Init(settings, partnerName);

            object dummy;
            // Each setting is optional; a missing key leaves the field at its default.
            if (settings.TryGetValue(SETTING_USE_TEST_SYSTEM, out dummy))
            {
                useTestSystem = mdCommonTypes.MakeBool(dummy);
            }

            if (useTestSystem == true)
            {
                this.baseUrl = URL_TEST;
            }
            else
            {
                this.baseUrl = URL_PRODUCTION;
            }

            

            if (settings.TryGetValue(SETTING_JWT, out dummy))
            {
                this.signedJWT = mdCommonTypes.MakeText(dummy);
            }


            if (settings.TryGetValue(SETTING_PROCEDURE, out dummy))
            {
                this.procedure = mdCommonTypes.MakeText(dummy);
            }
        }


        /// <summary>
        /// Sent without bearer auth, since this is the call that obtains the token.
        /// </summary>
        [APIClientRequest("POST", "/auth/realms/mds/protocol/openid-connect/token", "application/x-www-form-urlencoded", RequestLogLevel.OnlyErrors, AuthNeeded = false)]//Access Token
        public oauth.token.post.Response Authenticate()
        {
            
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            // Form body for the OAuth client-credentials grant with a JWT bearer client assertion;
            // every name and value is URL-encoded and joined with = and &.
            string payloadformatted = $"{WebUtility.UrlEncode("grant_type")}={WebUtility.UrlEncode("client_credentials")}&{WebUtility.UrlEncode("client_assertion_type")}={WebUtility.UrlEncode("urn:ietf:params:oauth:client-assertion-type:jwt-bearer")}&{WebUtility.UrlEncode("client_assertion")}={WebUtility.UrlEncode(signedJWT)}";
            // The same body with the assertion masked, passed as the log text in place of the real
            // body.
            string payloadForLog = $"{WebUtility.UrlEncode("grant_type")}={WebUtility.UrlEncode("client_credentials")}&{WebUtility.UrlEncode("client_assertion_type")}={WebUtility.UrlEncode("urn:ietf:params:oauth:client-assertion-type:jwt-bearer")}&{WebUtility.UrlEncode("client_assertion")}=XXXXXXXXXXXX";
            // URL-encoded text is pure ASCII, so ASCII encoding loses nothing.
            byte[] fileData = Encoding.ASCII.GetBytes(payloadformatted);
            var returnObject = apiClientRequest.FetchJsonObject<oauth.token.post.Response>(fileData, payloadForLog);
            authToken = returnObject.access_token;

            // Expiry is measured on the local clock after the reply arrives; for example,
            // expires_in of 300 puts it five minutes after this line runs.
            access_token_expires = System.DateTime.Now.AddSeconds(returnObject.expires_in);
       

            // A reply without access_token leaves authToken empty. The throw stops the caller
            // here, although access_token_expires has already moved forward; the empty token still
            // triggers renewal on the next check.
            if(mdCommonTools.IsEmpty(authToken))
            {
                throw new APIClientException(string.Format("Could not authenticate for the {0} service", this.InterfaceName));
            }
            return returnObject;
        }

         public override void AddAuthToRequest(WebRequest oRequest)
        {
            base.AddAuthToRequest(oRequest);
            // Attaches whatever authToken holds, so it depends on CheckAndRenewAuth having kept
            // that value current.
            AddBearerAuthToRequest(oRequest,authToken);
        }


        public override void CheckAndRenewAuth()
        {
            base.CheckAndRenewAuth();
            // There is no safety margin, so a token is reused right up to the exact local expiry
            // moment.
            if (mdCommonTools.IsEmpty(authToken) || System.DateTime.Now > this.access_token_expires)
            {
                Authenticate();
            }
        }


        public override string ReplacePathParameters(string basePath)
        {
            // The three placeholders are distinct, so their order doesn't matter; for example,
            // "dip/md/{version}/{datentransfernummer}/xml" with token T becomes
            // "dip/md/v2_1/T/xml".
            basePath = basePath.Replace("{fachverfahren}", procedure);
            basePath = basePath.Replace("{version}", API_VERSION);
            basePath = basePath.Replace("{datentransfernummer}", accessToken);
            return basePath;
        }


        /// <summary>
        /// Posts to the start path for the configured procedure and returns the reply body as raw
        /// text.
        /// </summary>
        [APIClientRequest("POST", "dip/md/{version}/start/{fachverfahren}", "multipart/form-data", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public string UploadStart()
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            return apiClientRequest.FetchString();
        }

        [APIClientRequest("PUT", "dip/md/{version}/{datentransfernummer}/xml", "application/octet-stream", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public int Upload(byte[] fileData,  string fileName, string token)
        {
            // Stored before Get so that this request's path uses this token.
            accessToken = token;
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            // Only the byte count goes to the log, so a 2048-byte file appears as (2048). The
            // method returns the HTTP status code, not a body.
            return apiClientRequest.FetchStatusCode(fileData, $"({fileData.Length.ToString()})");
        }

        [APIClientRequest("PATCH", "dip/md/{version}/{datentransfernummer}/finish", "application/octet-stream", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public int UploadFinish(string token)
        {
            accessToken = token;
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            // No body is sent, and only the status code comes back.
            return apiClientRequest.FetchStatusCode();
        }

        [APIClientRequest("GET", "dip/md/{version}/{datentransfernummer}/protocol", "application/octet-stream", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public string GetProtocol(string token)
        {
            accessToken = token;
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            // The protocol is returned as raw text, unparsed.
            return apiClientRequest.FetchString();
        }

        [APIClientRequest("PATCH", "dip/md/{version}/{datentransfernummer}/protocol", "application/octet-stream", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public int ConfirmReceivedProtocol(string token)
        {
            accessToken = token;
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            // An acknowledging PATCH on the same protocol path; only the status code is returned.
            return apiClientRequest.FetchStatusCode();
        }

        [APIClientRequest("GET", "dip/md/{version}/protocolnumbers", "application/octet-stream", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public List<string> GetProtocolList()
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            // Collects the text of every element named Datentransfernummer at any depth, in
            // document order. The name carries no XML namespace, so namespaced elements don't
            // match. A reply with no such element gives an empty list, and non-XML text makes
            // XDocument.Parse throw.
            return XDocument.Parse(apiClientRequest.FetchString()).Descendants("Datentransfernummer").Select(d => d.Value).ToList();
        }

        [APIClientRequest("GET", "dip/md/{version}/opennumbers", "application/octet-stream", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public List<string> GetPendingProtocolList()
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            // Same parsing as GetProtocolList, applied to the opennumbers reply.
            return XDocument.Parse(apiClientRequest.FetchString()).Descendants("Datentransfernummer").Select(d => d.Value).ToList(); 
        }
    }


}
