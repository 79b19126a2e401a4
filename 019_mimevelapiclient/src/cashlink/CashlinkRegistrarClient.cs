using mimevel.apiclient.cashlink.oauth;
using System.Collections.Generic;
using mimevel.common;
using mimevel.apiclient.cashlink.registrar.investors.post;
using mimevel.apiclient.cashlink.registrar.investors.patch;
using mimevel.apiclient.cashlink.registrar.investors.benefitingpersons.post;
using mimevel.apiclient.cashlink.registrar.investors.get;
using mimevel.apiclient.cashlink.registrar.investors.identifications.get;
using mimevel.apiclient.cashlink.registrar.investors.wallets.get;
using mimevel.apiclient.cashlink.registrar.investors.wallets.post;
using System.Net;
using mimevel.apiclient.cashlink.registrar.documents.post;
using mimevel.apiclient.cashlink.registrar.investors.identifications.post;
using mimevel.apiclient.cashlink.registrar.investments.post;
using mimevel.apiclient.cashlink.registrar.investments.get;
using mimevel.apiclient.cashlink.registrar.investments.patch;
using mimevel.apiclient.cashlink.registrar.investments.cancellation.post;
using mimevel.apiclient.cashlink.registrar.investments.credits.post;
using mimevel.apiclient.cashlink.registrar.investments.credits.get;

namespace mimevel.apiclient.cashlink
{
    /// <summary>
    /// CashlinkRegistrarClient API Client for the Cashlink registrar service
    /// </summary>
    public class CashlinkRegistrarClient : APIClient
    {
        // Constants
        public const string INTERFACE_NAME = "CashlinkRegistrar"; // NEVER CHANGE THIS
        /// <summary>
        /// These setting names are the keys read from the settings dictionary in Init. Renaming one
        /// would leave that setting unread.
        /// </summary>
        public const string SETTING_CLIENT_ID = "client_id"; // NEVER CHANGE THIS

        public const string SETTING_CLIENT_SECRET = "client_secret"; // NEVER CHANGE THIS

        public const string SETTING_ENDPOINT = "baseUrl"; // NEVER CHANGE THIS
        public const string SETTING_CAMPAIGN_ID = "campaign_id"; // NEVER CHANGE THIS
        /// <summary>
        /// This is the header name the registrar reads the idempotency key from.
        /// </summary>
        public const string HEADER_IDEMPOTENCY_KEY = "X-Idempotency-Key";
        /// <summary>
        /// These are the scopes requested when the token is fetched. Calls that need other scopes
        /// would need this list widened.
        /// </summary>
        public const string OAUTH_SCOPE = "investors:write investors:read investments:write investments:read documents:write";

        protected const string API_VERSION = "v2";

        protected string clientId;
        protected string clientSecret;
        protected string token;
        protected string campaignId;

        /// <summary>
        /// Constructor for the CashlinkRegistrarClient.
        /// </summary>
        /// <param name="settings">Dictionary of settings for the client.</param>
        /// <param name="partnerName">Name of the partner using this client.</param>
        public CashlinkRegistrarClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
        {
            
        }
        
        /// <summary>
        /// Return the name of the interface.
        /// </summary>
        public override string InterfaceName => INTERFACE_NAME;


        #region REST Endpoints
        
        /// <summary>
        /// Gets an access token for the API that can be used for further requests.
        /// SCOPE: This request requires valid credentials for the API and
        /// will not be employed if the credentials are not provided.
        /// </summary>
        /// <returns>Response from HTTP request, containing the information of the
        /// authentication for the API</returns>
        [APIClientRequest("POST", "/oauth/token", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = false)]
        public oauth.Response Authenticate()
        {
            APIClientRequest request = APIClientRequest.Get(this);
            // The real secret goes only into the bytes that are sent. The masked copy below
            // carries a placeholder secret, so whatever the request logs never shows the
            // credential.
            byte[] payload = SerializeObjectToJson(new oauth.Request(clientId, clientSecret){scope = OAUTH_SCOPE});
            string maskedPayload = SerializeObjectToJsonString(new oauth.Request(clientId, "xxxxxxxx"){scope = OAUTH_SCOPE});
            
            // The masked payload is passed alongside the real one so that logging uses the masked
            // text. The request is marked AuthNeeded = false, so fetching the token does not call
            // AddAuthToRequest again, which would recurse.
            oauth.Response response = request.FetchJsonObject<oauth.Response>(payload, maskedPayload);
            // The token is cached on the instance and reused by every later authenticated request
            // until something clears it.
            this.token = response.access_token;
            // An empty access token is treated as a failed sign-in, so callers never go on with an
            // unusable bearer header.
            if (mdCommonTools.IsEmpty(this.token))
                throw new APIClientException($"Could not authenticate for the {this.InterfaceName} service");
            return response;
        }
            
        /// <summary>
        /// Create a new investor.
        /// </summary>
        /// <param name="idempotencykey">Idempotency key for the request.</param>
        /// <param name="payload">Payload for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("POST", "/{version}/investors/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.post.Response CreateInvestor(string idempotencykey, global::mimevel.apiclient.cashlink.registrar.investors.post.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            // The idempotency key lets the registrar recognise a repeated create and not make a
            // second investor. The key is obscured in the logs.
            request.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.ObscureValue);
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        /// <summary>
        /// Fetch information about an investor.
        /// </summary>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("GET", "/{version}/investors/{investorId}/", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.get.Response GetInvestor(string investorId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            // The investor id is put into the path template. An empty id yields a different URL,
            // not an error here.
            request.AddPathParam("investorId", investorId);

            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.get.Response>();
        }
        
        /// <summary>
        /// Update the information about an investor.
        /// </summary>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <param name="payload">Payload for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("PATCH", "/{version}/investors/{investorId}/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.patch.Response UpdateInvestor(string investorId, global::mimevel.apiclient.cashlink.registrar.investors.patch.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investorId", investorId);

            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.patch.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        /// <summary>
        /// Submit information about beneficiaries of an investor.
        /// </summary>
        /// <param name="idempotencykey">Idempotency key for the request.</param>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <param name="payload">Payload for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("POST", "/{version}/investors/{investorId}/benefiting-persons/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.benefitingpersons.post.Response CreateBenefitingPersons(string idempotencykey, string investorId, global::mimevel.apiclient.cashlink.registrar.investors.benefitingpersons.post.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            // The same key must be reused on a retry of the same submission, otherwise the
            // beneficiaries may be created twice.
            request.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.ObscureValue);
            request.AddPathParam("investorId", investorId);
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.benefitingpersons.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        /// <summary>
        /// Fetch information about the beneficiaries of an investor.
        /// </summary>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("GET", "/{version}/investors/{investorId}/benefiting-persons/", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.identifications.get.Response GetBenefitingPersons(string investorId)
        {
            // The response type here is the identifications list type, not a type of its own for
            // beneficiaries.
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investorId", investorId);

            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.identifications.get.Response>();
        }
        
        /// <summary>
        /// Initiate identity verification for an investor.
        /// </summary>
        /// <param name="idempotencykey">Idempotency key for the request.</param>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <param name="payload">Payload for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("POST", "/{version}/investors/{investorId}/identifications/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.identifications.post.Response CreateIdentification(string idempotencykey, string investorId, global::mimevel.apiclient.cashlink.registrar.investors.identifications.post.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            // Creating an identification is keyed for idempotency like the other creating posts.
            request.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.ObscureValue);
            request.AddPathParam("investorId", investorId);
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.identifications.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        /// <summary>
        /// Fetch information about multiple identifications.
        /// </summary>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("GET", "/{version}/investors/{investorId}/identifications/", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.identifications.get.Response GetIdentifications(string investorId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investorId", investorId);

            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.identifications.get.Response>();
        }
        
        /// <summary>
        /// Add an Ethereum wallet address to the investor's identity.
        /// </summary>
        /// <param name="idempotencykey">Idempotency key for the request.</param>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <param name="payload">Payload for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("POST", "/{version}/investors/{investorId}/wallets/eth-generic/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.wallets.post.Response CreateEthereumWallet(string idempotencykey, string investorId, global::mimevel.apiclient.cashlink.registrar.investors.wallets.post.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            // Adding a wallet is keyed, so a retried request does not register the same wallet
            // twice.
            request.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.ObscureValue);
            request.AddPathParam("investorId", investorId);
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.wallets.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        /// <summary>
        /// Retrieve associated investor wallets.
        /// </summary>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("GET", "/{version}/investors/{investorId}/wallets/", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.wallets.get.Response[] GetWallets(string investorId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investorId", investorId);

            // This endpoint returns a JSON array, so it is read as an array of responses.
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.wallets.get.Response[]>();
        }
        
        /// <summary>
        /// Retrieve an associated investor wallet.
        /// </summary>
        /// <param name="investorId">Investor ID for the request.</param>
        /// <param name="walletId">Wallet ID for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("GET", "/{version}/investors/{investorId}/wallets/{walletId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investors.wallets.get.Response GetWallet(string investorId, string walletId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investorId", investorId);
            // Both ids are needed to build the single-wallet path.
            request.AddPathParam("walletId", walletId);

            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investors.wallets.get.Response>();
        }
        
        /// <summary>
        /// Upload a document.
        /// </summary>
        /// <param name="idempotencykey">Idempotency key for the request.</param>
        /// <param name="fileData">Content of the file to upload.</param>
        /// <param name="fileName">Name of the file to upload.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("POST", "/{version}/documents/", "multipart/form-data", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.documents.post.Response CreateDocument(string idempotencykey, byte[] fileData, string fileName)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.ObscureValue);
            // Documents are sent as multipart form data built around the request's boundary. Only
            // the file name and byte length are logged, as "name(1024)", never the content. A null
            // fileData throws when its Length is read.
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.documents.post.Response>(FormatFileAsMultipartData(request.Boundary, fileData, fileName, null), $"{fileName}({fileData.Length})");
        }
        
        /// <summary>
        /// Create an investment.
        /// </summary>
        /// <param name="idempotencykey">Idempotency key for the request.</param>
        /// <param name="payload">Payload for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("POST", "/{version}/investments/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investments.post.Response CreateInvestment(string idempotencykey, global::mimevel.apiclient.cashlink.registrar.investments.post.Request payload)
        {
            // The campaign comes from the client settings and replaces whatever campaign_id the
            // caller put in the payload. This changes the caller's object. If no campaign setting
            // was given, the field is set to null.
            payload.campaign_id = campaignId;
            APIClientRequest request = APIClientRequest.Get(this);
            // Creating an investment is keyed, so a retried request does not create a second
            // investment.
            request.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.ObscureValue);
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investments.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        /// <summary>
        /// Fetch information about an investment.
        /// </summary>
        /// <param name="investmentId">Investment ID for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("GET", "/{version}/investments/{investmentId}/", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investments.get.Response ReadInvestment(string investmentId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investmentId", investmentId);

            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investments.get.Response>();
        }
        
        /// <summary>
        /// Update an investment.
        /// </summary>
        /// <param name="investmentId">Investment ID for the request.</param>
        /// <param name="payload">Payload for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("PATCH", "/{version}/investments/{investmentId}/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investments.patch.Response UpdateInvestment(string investmentId, global::mimevel.apiclient.cashlink.registrar.investments.patch.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investmentId", investmentId);

            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investments.patch.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        /// <summary>
        /// Cancel an investment.
        /// </summary>
        /// <param name="investmentId">Investment ID for the request.</param>
        /// <param name="payload">Payload for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("POST", "/{version}/investments/{investmentId}/cancellation/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investments.cancellation.post.Response CancelInvestment(string investmentId, global::mimevel.apiclient.cashlink.registrar.investments.cancellation.post.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investmentId", investmentId);
            // Cancellation is a POST without an idempotency header, so any repeat is sent as a new
            // request.
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investments.cancellation.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        /// <summary>
        /// Process a credit transfer for an investment.
        /// </summary>
        /// <param name="investmentId">Investment ID for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("POST", "/{version}/investments/{investmentId}/credits/", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investments.credits.post.Response StartCreditInvestment(string investmentId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investmentId", investmentId);
            // The credit request sends no body and no idempotency header.
            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investments.credits.post.Response>();
        }
        
        /// <summary>
        /// Fetch information about a credit transfer.
        /// </summary>
        /// <param name="investmentId">Investment ID for the request.</param>
        /// <param name="creditId">Credit ID for the request.</param>
        /// <returns>Response from HTTP request.</returns>
        [APIClientRequest("GET", "/{version}/investments/{investmentId}/credits/{creditId}/", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public global::mimevel.apiclient.cashlink.registrar.investments.credits.get.Response ReadCreditInvestment(string investmentId, string creditId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("investmentId", investmentId);
            request.AddPathParam("creditId", creditId);

            return request.FetchJsonObject<global::mimevel.apiclient.cashlink.registrar.investments.credits.get.Response>();
        }
        #endregion
        
        /// <summary>
        /// Returns true when the API is available for use; false otherwise.
        /// </summary>
        public override bool IsAvailable() 
            => mdCommonTools.IsNotEmpty(baseUrl) 
               && mdCommonTools.IsNotEmpty(clientId)
               && mdCommonTools.IsNotEmpty(clientSecret);
               
        /// <summary>
        /// Before every authenticated call, a token is fetched only when none is cached yet. Once a
        /// token is stored it is sent as it is, with no refresh in this method.
        /// </summary>
        public override void AddAuthToRequest(WebRequest request)
        {
            // The base behaviour runs first, and the bearer header is added after it.
            base.AddAuthToRequest(request);
            if (mdCommonTools.IsEmpty(this.token))
                Authenticate();
            // Authenticate either sets this.token or throws, so the header always carries a
            // non-empty token here.
            AddBearerAuthToRequest(request, this.token);
        }
              
        /// <summary>
        /// Replace the API version placeholder in the path of the endpoint.
        /// Ie. /{version}/path
        /// </summary>
        /// <param name="basePath">The base endpoint to request.</param>
        /// <returns>The full endpoint to request.</returns>
        public override string ReplacePathParameters(string basePath)
        {
            // Every endpoint path starts with the "{version}" placeholder, which is replaced here
            // with API_VERSION.
            basePath = basePath.Replace("{version}", API_VERSION);
            return basePath;
        }
        
        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            base.Init(settings, partnerName);
            object value;
            // A missing setting leaves the field at its earlier value and is not an error here.
            // IsAvailable reports false when the endpoint or credentials are empty.
            if (settings.TryGetValue(SETTING_ENDPOINT, out value))
            {
                baseUrl = mdCommonTypes.MakeText(value);
            }
            if (settings.TryGetValue(SETTING_CLIENT_ID, out value))
            {
                clientId = mdCommonTypes.MakeText(value);
            }
            if (settings.TryGetValue(SETTING_CLIENT_SECRET, out value))
            {
                clientSecret = mdCommonTypes.MakeText(value);
            }
            // The campaign id is optional at this point, but CreateInvestment copies it into every
            // investment it sends.
            if (settings.TryGetValue(SETTING_CAMPAIGN_ID, out value))
            {
                campaignId = mdCommonTypes.MakeText(value);
            }
            // Init reads baseUrl from the settings before splitting it. If no base URL was
            // supplied and base.Init left it null, this line throws, so a client cannot be
            // constructed without an endpoint.
            string[] parts = baseUrl.Split(new char[]{'/'}, System.StringSplitOptions.RemoveEmptyEntries);
                
            _partnerName = "cashlinkregistrar:" + parts[1].ToLower();
        }
    }
}
