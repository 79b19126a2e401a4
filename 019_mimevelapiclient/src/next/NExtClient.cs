using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using mimevel.common;
using mimevel.interfaces;

namespace mimevel.apiclient.next
{
    /// <summary>
    /// Client for the reporting portal. A bearer token is fetched with client credentials and
    /// renewed once it runs out, before any request that needs auth.
    /// </summary>
    public class NExtClient : APIClient, IAPIClient
    {
        // Name of the API client as defined as setting for the partner
        public const string INTERFACE_NAME = "NExt";

        // API Basispfad
        private const string URL_PRODUCTION = "https://next.bundesbank.de/api";
        /// <summary>
        /// Test system host; Init picks it over the production host when useTestSystem is set.
        /// </summary>
        private const string URL_AT = "https://at.next.bundesbank.de/api";
        /// <summary>
        /// Token endpoints live on a separate identity host, so Authenticate sets its own base URL
        /// per request.
        /// </summary>
        private const string URL_OAUTH = "https://id.next.bundesbank.de/dbb/auth/oauth2.0";
        private const string URL_OAUTH_AT = "https://a-id.next.bundesbank.de/dbb/auth/oauth2.0";

        // aktuell verwendete API Version
        private const string API_VERSION = "v1.0.0";

        // Settingname für Test/Preoduction setzen
        public const string SETTING_USE_TEST_SYSTEM = "useTestSystem";

        // defines the partner setting containing the client ID
        public const string SETTING_CLIENT_ID = "client_id";

        // defines the partner setting containing the client secret
        public const string SETTING_CLIENT_SECRET = "client_secret";

        // Gibt an ob das Produktiv oder Testsystem von Next verwendet wird
        protected bool useTestSystem;

        // the NExt client ID
        protected string clientId;

        // the NExt client secret
        protected string clientSecret;

        // The aquired oAuth access token
        protected string authToken;

        /// <summary>
        /// Kept from Init; the base class receives the same value.
        /// </summary>
        protected string subType;

        /// <summary>
        /// MinValue makes the first CheckAndRenewAuth call always authenticate.
        /// </summary>
        protected DateTime access_token_expires = DateTime.MinValue;

        /// <summary>
        /// Both credentials must be set; the test-system flag is optional and defaults to
        /// production.
        /// </summary>
        public override bool IsAvailable()
        {
            return (mdCommonTools.IsNotEmpty(clientId) && mdCommonTools.IsNotEmpty(clientSecret));
        }

        public override string InterfaceName
        {
            get { return INTERFACE_NAME; }
        }

        public NExtClient(Dictionary<string, object> settings, string partnerName)
            : base(settings, partnerName)
        {
        }

        /// <summary>
        /// Initializes the APIclient with settings and creates a HTTP client to the given server
        /// </summary>
        /// <param name="settings"></param>
        protected override void Init(Dictionary<string, object> settings, string subType)
        {
            // Base settings must be read first, because baseUrl set below would otherwise be
            // overwritten by the base class defaults.
            base.Init(settings, subType);

            object objValue = null;
            // A missing setting leaves useTestSystem false, so production is the default.
            if (settings.TryGetValue(SETTING_USE_TEST_SYSTEM, out objValue))
                useTestSystem = mdCommonTypes.MakeBool(objValue);


            // initializing basline Url after test or production
            if (useTestSystem)
                baseUrl = URL_AT;
            else
                baseUrl = URL_PRODUCTION;

            if (settings.TryGetValue(SETTING_CLIENT_ID, out objValue))
                clientId = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_CLIENT_SECRET, out objValue))
                clientSecret = mdCommonTypes.MakeText(objValue);

            // The parameter is stored under the name subType, though the constructor passes a
            // partner name to the base.
            this.subType = subType;
        }

        /// <summary>
        /// Replaces path parameters in given path
        /// </summary>
        /// <param name="basePath"></param>
        /// <returns></returns>
        public override string ReplacePathParameters(string basePath)
        {
            // Turns "/{version}/upload" into "/v1.0.0/upload". Paths without the placeholder are
            // returned unchanged.
            basePath = basePath.Replace("{version}", API_VERSION);
            return (basePath);
        }

        /// <summary>
        /// Executes authentication on NExt Service
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("POST", "/v1/access_token", "application/x-www-form-urlencoded", RequestLogLevel.OnlyErrors, AuthNeeded = false)]
        public oauth.token.post.Response Authenticate()
        {
            APIClientRequest request = APIClientRequest.Get(this);

            // Test and production use different identity hosts, chosen by the same flag as the API
            // host.
            if (useTestSystem)
                request.SetBaseUrl(URL_OAUTH_AT);
            else
                request.SetBaseUrl(URL_OAUTH);

            // Form body for the client-credentials grant; every key and value is URL-encoded, so
            // special characters in the secret survive.
            string payload = WebUtility.UrlEncode("grant_type") + "=" + WebUtility.UrlEncode("client_credentials") + "&" + WebUtility.UrlEncode(SETTING_CLIENT_ID) + "=" + WebUtility.UrlEncode(clientId) + "&" + WebUtility.UrlEncode(SETTING_CLIENT_SECRET) + "=" + WebUtility.UrlEncode(clientSecret);
            // Same body with the secret masked, only for logging.
            string payload_log = WebUtility.UrlEncode("grant_type") + "=" + WebUtility.UrlEncode("client_credentials") + "&" + WebUtility.UrlEncode(SETTING_CLIENT_ID) + "=" + WebUtility.UrlEncode(clientId) + "&" + WebUtility.UrlEncode(SETTING_CLIENT_SECRET) + "=" + WebUtility.UrlEncode("XXXXXXXXXX");

            // ASCII is enough because URL encoding leaves only ASCII characters.
            byte[] bytes = Encoding.ASCII.GetBytes(payload);
            oauth.token.post.Response objResponse = request.FetchJsonObject<oauth.token.post.Response>(bytes, payload_log);
            authToken = objResponse.access_token;
            // Expiry is local time plus expires_in; for example 3600 gives one hour from now.
            access_token_expires = DateTime.Now.AddSeconds(objResponse.expires_in);

            // The expiry is already set before this check, so a failed login still leaves the
            // token empty and the next check retries.
            if (mdCommonTools.IsEmpty(authToken))
                throw new APIClientException(string.Format("Could not authenticate for the {0} service", InterfaceName));

            return (objResponse);
        }

        /// <summary>
        /// Adds Bearer Authentication header to a given request
        /// </summary>
        /// <param name="oRequest">Web request the authentication header should be added to</param>
        public override void AddAuthToRequest(System.Net.WebRequest oRequest)
        {
            base.AddAuthToRequest(oRequest);
            AddBearerAuthToRequest(oRequest, authToken);
        }

        /// <summary>
        /// Authenticates again when no token is held or the expiry time has passed.
        /// </summary>
        public override void CheckAndRenewAuth()
        {
            base.CheckAndRenewAuth();
            if (mdCommonTools.IsEmpty(authToken) || DateTime.Now > access_token_expires)
                Authenticate();
        }


        /// <summary>
        /// Validates the file passed upload with the given file name
        /// </summary>
        /// <param name="fileData">byte[] array containing the file to validate</param>
        /// <param name="fileName">Name of the file to validate</param>
        /// <returns></returns>
        [APIClientRequest("POST", "/{version}/upload", "multipart/form-data", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public upload.post.Response Validate(byte[] fileData, string fileName)
        {
            APIClientRequest request = APIClientRequest.Get(this);

            // This header turns the upload into a validation run only; Upload sends the same body
            // without it.
            request.AddHeader("NEXT-pre-flight", "INPUT-VALIDATION", mimevel.interfaces.enums.InterfaceLogHeaderAction.Replace);
            // The log text is the file name plus its byte count, e.g. "a.xml(2048)", not the file
            // contents.
            return (request.FetchJsonObject<upload.post.Response>(FormatFileAsMultipartData(request.Boundary, fileData, fileName, "file"), fileName + "(" + fileData.Length.ToString() + ")"));
        }


        /// <summary>
        /// Uploads the file given as file data with the given file name 
        /// </summary>
        /// <param name="fileData">byte[] array containing the file to upload</param>
        /// <param name="fileName">Name of the file to upload</param>
        /// <returns></returns>
        [APIClientRequest("POST", "/{version}/upload", "multipart/form-data", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public string Upload(byte[] fileData, string fileName)
        {
            APIClientRequest request = APIClientRequest.Get(this);

            // The response body is parsed but not used; only the header below matters.
            upload.post.Response response = request.FetchJsonObject<upload.post.Response>(FormatFileAsMultipartData(request.Boundary, fileData, fileName, "file"), fileName + "(" + fileData.Length.ToString() + ")"); ;

            // get the correlationID from the http header
            string strCorrelationID = "";
            IDictionary<string, string> headers = request.GetResponseHeader();
            // Header names are compared without regard to case. The first non-blank Location value
            // is returned, or an empty string when there is none.
            foreach (KeyValuePair<string, string> pair in headers)
            {
                if (pair.Key.ToLower().Equals("location") && !string.IsNullOrWhiteSpace(pair.Value))
                {
                    strCorrelationID = pair.Value;
                    break;
                }
            }

            return (strCorrelationID);
        }

        /// <summary>
        /// Retrieves the current status entries
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/status", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public status.get.Response[] GetStatus()
        {
            APIClientRequest request = APIClientRequest.Get(this);

            return (request.FetchJsonObject<status.get.Response[]>());
        }


        /// <summary>
        /// Retrieves the current status for the passed correaltion ID
        /// </summary>
        /// <param name="correlationId"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/status", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public status.get.Response[] GetStatusByCorrelationId(string correlationId)
        {
            APIClientRequest request = APIClientRequest.Get(this);

            // Same endpoint as GetStatus, narrowed to one correlation ID.
            request.AddQueryParam("correlationId", correlationId, false);
            return (request.FetchJsonObject<status.get.Response[]>());
        }


        /// <summary>
        /// Retrieves the submissions
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/einreichung", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public einreichung.get.Response[] GetEinreichungen()
        {
            APIClientRequest request = APIClientRequest.Get(this);

            return (request.FetchJsonObject<einreichung.get.Response[]>());
        }


        /// <summary>
        /// Retrieves the submission for the passed correlation Id
        /// </summary>
        /// <param name="correlationId"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/einreichung", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public einreichung.get.Response[] GetEinreichungByCorrelationId(string correlationId)
        {
            APIClientRequest request = APIClientRequest.Get(this);

            request.AddQueryParam("correlationId", correlationId, false);
            return (request.FetchJsonObject<einreichung.get.Response[]>());
        }

        /// <summary>
        /// Retrieves the submission for the passed business key
        /// </summary>
        /// <param name="businessKey"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/einreichung/{businessKey}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public einreichung.get.Response[] GetEinreichungByBusinessKey(string businessKey)
        {
            APIClientRequest request = APIClientRequest.Get(this);

            request.AddPathParam("businessKey", businessKey);
            // The key is put into the path, not the query.
            return (request.FetchJsonObject<einreichung.get.Response[]>());
        }
    }
}
