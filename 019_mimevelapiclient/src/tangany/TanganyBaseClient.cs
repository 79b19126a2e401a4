/*
 * Talks to the custody and customer REST services on top of an APIClient base. The abstract base
 * reads the connection settings, fetches and caches an OAuth bearer token, and adds that token and
 * a version header to every authenticated request. The two subclasses each fix an OAuth scope and
 * expose one method per endpoint. Each endpoint method builds an APIClientRequest, adds path,
 * query or header values, and fetches either a JSON-mapped response or a bare status code. The
 * token check sits in AddAuthToRequest, which calls Authenticate when no token is held or the
 * cached one has passed its local expiry. Token, expiry and scope are instance state shared by
 * every request made through one client object.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Runtime.CompilerServices;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.v2.oauth.post;

using Response = mimevel.apiclient.tangany.v2.oauth.post.Response;
using mimevel.common;
using System.Collections.Concurrent;

namespace mimevel.apiclient.tangany
{
	/// <summary>
	/// Holds the shared settings, the token cache and the request hooks. Subclasses must set scope,
	/// because Authenticate sends whatever scope holds, and an unset scope goes out as an empty
	/// value.
	/// </summary>
	public abstract class TanganyBaseClient : APIClient, mimevel.interfaces.IAPIClient
	{
		public const string INTERFACE_NAME = "Tangany";

        /// <summary>
        /// Keys that Init looks up in the settings dictionary. A key that is absent leaves the
        /// matching field at its default: false, null, or version 2 for apiVersion.
        /// </summary>
        public const string SETTING_USE_TESTSYSTEM = "useTestSystem";
        public const string SETTING_CLIENT_ID = "clientId";
        public const string SETTING_CLIENT_SECRET = "clientSecret";
        public const string SETTING_VAULT_URL = "vaultUrl";
        public const string SETTING_SUBSCRIPTION = "subscription";
        public const string SETTING_API_VERSION = "apiVersion";

        /// <summary>
        /// The version header goes on every request through AddHeadersToRequest. The network header
        /// is set only by GetEthWallet.
        /// </summary>
        protected const string HEADER_APIVERSION = "tangany-version";
        protected const string HEADER_NETWORK = "tangany-network";

        /// <summary>
        /// Compared case-sensitively against token_type in Authenticate, so a reply of "bearer" in
        /// lower case would not be stored.
        /// </summary>
        protected const string TOKEN_TYPE_BEARER = "Bearer";

        /// <summary>
        /// Default for apiVersion when the settings carry no apiVersion entry.
        /// </summary>
        protected const int API_VERSION_V2 = 2;

        /// <summary>
        /// Authenticate points its request at this host instead of baseUrl. The four parameter
        /// names below are the keys of its form-encoded body.
        /// </summary>
        protected const string AUTH_BASE_URL = "https://auth.tangany.com";
        protected const string AUTH_PARAM_SCOPE = "scope";
        protected const string AUTH_PARAM_GRANT_TYPE = "grant_type";
        protected const string AUTH_PARAM_CLIENT_ID = "client_id";
        protected const string AUTH_PARAM_CLIENT_SECRET = "client_secret";

        /// <summary>
        /// Filled from settings in Init. clientId, clientSecret, vaultUrl and subscription must all
        /// be non-empty for IsAvailable to report true.
        /// </summary>
        protected bool useTestSystem;
        protected string clientId;
        protected string clientSecret;
        protected string vaultUrl;
        protected string subscription;
        protected int apiVersion;

        /// <summary>
        /// Does nothing itself beyond handing settings and partner name to the APIClient
        /// constructor; field setup lives in the Init override.
        /// </summary>
        public TanganyBaseClient(Dictionary<string, object> settings, string partnerName)
        : base(settings, partnerName)
        {
        }

        /// <summary>
        /// Runs the base setup first, then replaces baseUrl and copies each recognised setting
        /// through the mdCommonTypes converters.
        /// </summary>
        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            base.Init(settings, partnerName);

            object oRealSetting = null;

            // Assigned after base.Init, so any base URL set there is overwritten. Authenticate
            // changes the host only on its own request object, not here.
            baseUrl= "https://api.tangany.com";
            if (settings.TryGetValue(SETTING_USE_TESTSYSTEM, out oRealSetting))
            {
                useTestSystem = mdCommonTypes.MakeBool(oRealSetting);
            }
            if (settings.TryGetValue(SETTING_CLIENT_ID, out oRealSetting))
            {
                clientId = mdCommonTypes.MakeText(oRealSetting);
            }
            if (settings.TryGetValue(SETTING_CLIENT_SECRET, out oRealSetting))
            {
                clientSecret = mdCommonTypes.MakeText(oRealSetting);
            }
            if(settings.TryGetValue(SETTING_VAULT_URL, out oRealSetting))
            {
                vaultUrl = mdCommonTypes.MakeText(oRealSetting);
            }
            if(settings.TryGetValue(SETTING_SUBSCRIPTION, out oRealSetting))
            {
                subscription = mdCommonTypes.MakeText(oRealSetting);
            }

            // The default is set before the lookup, so a missing setting still yields version 2; a
            // present one replaces it with whatever MakeInt returns.
            apiVersion = API_VERSION_V2;
            if(settings.TryGetValue(SETTING_API_VERSION, out oRealSetting))
            {
                apiVersion = mdCommonTypes.MakeInt(oRealSetting);
            }
        }

        public override string InterfaceName
        {
            get { return INTERFACE_NAME; }
        }

        #region Authentication
        /// <summary>
        /// scope has no default here and is set by each subclass constructor. grant_type stays
        /// client_credentials for both clients shown.
        /// </summary>
        protected string scope;
        protected string grant_type = "client_credentials";

        /// <summary>
        /// authToken is the cached bearer token. authExperied is its local expiry and stays
        /// DateTime.MinValue until the first Authenticate.
        /// </summary>
        protected string authToken;
        protected DateTime authExperied;
        /// <summary>
        /// NoInlining keeps this method a distinct stack frame at run time. The attribute supplies
        /// the verb, path, content type and log level, and this is the only request here marked
        /// AuthNeeded = false.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/2.0", "application/x-www-form-urlencoded", RequestLogLevel.OnlyErrors, AuthNeeded = false)]
        public Response Authenticate()
        {
            // Built without a relation and pointed at the auth host, so the token call does not go
            // to baseUrl.
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this);
            oApiClientRequest.SetBaseUrl(AUTH_BASE_URL);

            // Form body with each name and value URL-encoded; for example, a scope of x/y is sent
            // as scope=x%2Fy.
            string payload = WebUtility.UrlEncode(AUTH_PARAM_CLIENT_ID) + "=" + WebUtility.UrlEncode(clientId) + "&" +
                WebUtility.UrlEncode(AUTH_PARAM_CLIENT_SECRET) + "=" + WebUtility.UrlEncode(clientSecret) + "&" +
                WebUtility.UrlEncode(AUTH_PARAM_GRANT_TYPE) + "=" + WebUtility.UrlEncode(grant_type) + "&" +
                WebUtility.UrlEncode(AUTH_PARAM_SCOPE) + "=" + WebUtility.UrlEncode(scope);

            // Same body with the client secret swapped for ANONYMISE_TOKEN; this string is passed
            // as the text for logging, so the logged form carries the placeholder.
            string payloadForLog = WebUtility.UrlEncode(AUTH_PARAM_CLIENT_ID) + "=" + WebUtility.UrlEncode(clientId) + "&" +
                WebUtility.UrlEncode(AUTH_PARAM_CLIENT_SECRET) + "=" + WebUtility.UrlEncode(ANONYMISE_TOKEN) + "&" +
                WebUtility.UrlEncode(AUTH_PARAM_GRANT_TYPE) + "=" + WebUtility.UrlEncode(grant_type) + "&" +
                WebUtility.UrlEncode(AUTH_PARAM_SCOPE) + "=" + WebUtility.UrlEncode(scope);

            // ASCII is enough because URL encoding has already turned every other character into
            // percent escapes.
            byte[] payloadByte = Encoding.ASCII.GetBytes(payload);

            Response resObj = oApiClientRequest.FetchJsonObject<Response>(payloadByte, payloadForLog);

            // Only a Bearer token is kept. For any other token_type, authToken keeps its previous
            // value, while the expiry below is still moved forward.
            if (TOKEN_TYPE_BEARER.Equals(resObj.token_type))
            {
                this.authToken = (string)resObj.access_token;
            }
            // Fixed at 59 minutes from local time, not taken from expires_in or expires_on; a
            // token fetched at 10:00 counts as stale from 10:59 on.
            authExperied = DateTime.Now.AddMinutes(59);
            return resObj;
        }
        #endregion

        #region Base
        /// <summary>
        /// True only when all four connection settings are non-empty. apiVersion and useTestSystem
        /// have defaults and are not checked.
        /// </summary>
        public override bool IsAvailable()
        {
            return mdCommonTools.IsNotEmpty(clientId) && mdCommonTools.IsNotEmpty(clientSecret) && mdCommonTools.IsNotEmpty(vaultUrl) && mdCommonTools.IsNotEmpty(subscription);
        }

        /// <summary>
        /// Runs the base hook, refreshes the token when needed, then attaches it as a bearer
        /// credential.
        /// </summary>
        public override void AddAuthToRequest(WebRequest oRequest)
        {
            base.AddAuthToRequest(oRequest);

            // Re-authenticates when no token is cached, or when an expiry has been recorded and
            // local time has passed it. MinValue means no expiry yet, and that first-call case is
            // covered by the empty-token test.
            if (mdCommonTools.IsEmpty(authToken) || (authExperied!=DateTime.MinValue && DateTime.Now > authExperied))
            {
                // Runs synchronously inside the hook, so the first authenticated request of a
                // client object also waits for the token round trip.
                Authenticate();
            }
            AddBearerAuthToRequest(oRequest, authToken);
        }
        
        /// <summary>
        /// Adds the version header both to the headers that are sent and to the logged copy.
        /// Dictionary.Add throws if colHeaders already holds that name, and the base hook is not
        /// called here.
        /// </summary>
        public override void AddHeadersToRequest(Dictionary<string, string> colHeaders, List<LogHeader> colLogHeaders)
        {
            colHeaders.Add(HEADER_APIVERSION, mdCommonTypes.MakeText(apiVersion));
            colLogHeaders.Add(new LogHeader(HEADER_APIVERSION, mdCommonTypes.MakeText(apiVersion)));
        }

        #endregion

        /// <summary>
        /// Returns the path untouched; each endpoint fills its placeholders through AddPathParam
        /// instead.
        /// </summary>
        public override string ReplacePathParameters(string basePath)
        {
            return basePath;
        }
    }

    /// <summary>
    /// Client for requests, wallets, the protocol wallet lookup and migration, with tokens fetched
    /// for the custody scope.
    /// </summary>
    public class TanganyClientCustody : TanganyBaseClient
    {
        public TanganyClientCustody(Dictionary<string, object> settings, string partnerName)
        : base(settings, partnerName)
        {
            // Set in the constructor body, after the base constructor has run; Authenticate reads
            // it later, when the first authenticated request is sent.
            scope = "https://auth.tangany.com/custody/.default";
        }

        #region Custody Requests
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/custody/requests/{request}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.custody.requests.get.Response GetRequest(Object relation, string requestId)
        {
            // The relation object goes along with the request, and the id fills the {request}
            // placeholder of the attribute path.
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            oApiClientRequest.AddPathParam("request", requestId);

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.custody.requests.get.Response>();
        }
        #endregion

        #region Custody Wallets
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/custody/wallets/{wallet}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.custody.wallets.get.Response GetWallet(Object relation, string wallet)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            // The name passed here must match the {wallet} placeholder in the attribute path.
            oApiClientRequest.AddPathParam("wallet", wallet);

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.custody.wallets.get.Response>();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/custody/wallets", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.tangany.models.AsynchronResponse CreateWallet(Object relation, mimevel.apiclient.tangany.v2.custody.wallets.post.Request payload)
        {
            // The AsynchronResponse carries only a request id, the same kind of value that
            // GetRequest takes.
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);

            // The payload is serialised twice: once as bytes to send and once as a string for the
            // log, which at EveryRequest level covers successes too.
            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.models.AsynchronResponse>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/custody/wallets", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.custody.wallets.list.Response GetWallets(string pageToken, string sort, string attr, bool? includePurged, int? limit, int? offsett, bool? onlyPurged, string xattr)
        {
            // Takes no relation. Each filter below is added only when given, so null flags and
            // numbers and empty strings leave the URL.
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this);
            if(mdCommonTools.IsNotEmpty(pageToken))
            {
                oApiClientRequest.AddQueryParam("pageToken", pageToken, false);
            }
            if(mdCommonTools.IsNotEmpty(attr))
            {
                oApiClientRequest.AddQueryParam("attr", attr, false);
            }
            if(includePurged!=null)
            {
                // Booleans are turned into text with MakeText, while limit and offsett are passed
                // as ints.
                oApiClientRequest.AddQueryParam("includePurged", mdCommonTypes.MakeText(includePurged.Value), false);
            }
            if(limit !=null)
            {
                oApiClientRequest.AddQueryParam("limit", limit.Value, false);
            }
            if(offsett!=null)
            {
                oApiClientRequest.AddQueryParam("offsett", offsett.Value, false);
            }
            if(onlyPurged!=null)
            {
                oApiClientRequest.AddQueryParam("onlyPurged", mdCommonTypes.MakeText(onlyPurged.Value), false);
            }
            if(mdCommonTools.IsNotEmpty(sort))
            {
                oApiClientRequest.AddQueryParam("sort", sort, false);
            }
            if(mdCommonTools.IsNotEmpty(xattr))
            {
                oApiClientRequest.AddQueryParam("xattr", xattr, false);
            }
            
            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.custody.wallets.list.Response>();
        }
        #endregion

        #region Blockchain Interaction / Protocols
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/protocols/eth/wallets/{wallet}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.custody.protocols.eth.get.Response GetEthWallet(Object relation, string wallet)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            oApiClientRequest.AddPathParam("wallet", wallet);

            // The only place in these clients where useTestSystem changes a request: it picks one
            // of two values for the network header.
            if (useTestSystem)
            {
                oApiClientRequest.AddHeader(HEADER_NETWORK, "ropsten", InterfaceLogHeaderAction.Replace);
            }
            else
            {
                oApiClientRequest.AddHeader(HEADER_NETWORK, "mainnet", InterfaceLogHeaderAction.Replace);
            }

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.custody.protocols.eth.get.Response>();
        }
        #endregion

        #region Migration
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/custody/migration", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public int Migrate()
        {
            // No payload is passed, and only the HTTP status code comes back, with no parsed body.
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this);

            return oApiClientRequest.FetchStatusCode();
        }
        #endregion
    }

    /// <summary>
    /// Client for customers and natural persons. It uses the same token flow as the custody client
    /// with the customers scope, so each client object fetches and caches its own token.
    /// </summary>
    public class TanganyClientCustomer : TanganyBaseClient
    {
        public TanganyClientCustomer(Dictionary<string, object> settings, string partnerName)
        : base(settings, partnerName)
        {
            scope = "https://auth.tangany.com/customers/.default";
        }

        #region Customers
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/customers/customers", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.customers.customers.list.Response GetCustomers(int? pageToken, int? limit, string sort)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this);

            // pageToken is an int here, unlike the string token of GetWallets. Each value is added
            // only when given.
            if (pageToken!=null)
            {
                oApiClientRequest.AddQueryParam("pageToken", pageToken.Value, false);
            }
            if (limit!=null)
            {
                oApiClientRequest.AddQueryParam("limit", limit.Value, false);
            }
            if (!String.IsNullOrEmpty(sort))
            {
                oApiClientRequest.AddQueryParam("sort", sort, false);
            }

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.customers.customers.list.Response>();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/customers/customers/{customerId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.customers.customers.get.Response GetCustomer(Object relation, string customerId)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            oApiClientRequest.AddPathParam("customerId", customerId);

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.customers.customers.get.Response>();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/customers/customers", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.customers.customers.post.Response CreateCustomer(Object relation, mimevel.apiclient.tangany.v2.customers.customers.post.Request payload)
        {
            // The reply is a CustomerResponse: the customer fields plus status and reason.
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.customers.customers.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("PUT", "/customers/customers/{customerId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.customers.customers.put.Response UpdateCustomer(Object relation, string customerId, mimevel.apiclient.tangany.v2.customers.customers.put.Request payload)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            // customerId fills the path, while the payload is sent as the JSON body and logged as
            // a string.
            oApiClientRequest.AddPathParam("customerId", customerId);

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.customers.customers.put.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("DELETE", "/customers/customers/{customerId}", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public int DeleteCustomer(Object relation, string customerId)
        {
            // Returns only the status code; no body is parsed.
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            oApiClientRequest.AddPathParam("customerId", customerId);

            return oApiClientRequest.FetchStatusCode();
        }
        #endregion

        #region Natural persons
        /// <summary>
        /// Unlike the other GETs here, this list logs every request rather than only errors.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/customers/entities/natural-persons", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.customers.natural_persons.list.Response GetNaturalPersons(int? pageToken, int? limit, string sort)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this);

            if (pageToken!=null)
            {
                oApiClientRequest.AddQueryParam("pageToken", pageToken.Value, false);
            }
            if (limit!=null)
            {
                oApiClientRequest.AddQueryParam("limit", limit.Value, false);
            }
            if (!String.IsNullOrEmpty(sort))
            {
                oApiClientRequest.AddQueryParam("sort", sort, false);
            }

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.customers.natural_persons.list.Response>();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/customers/entities/natural-persons/{entityId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.customers.natural_persons.get.Response GetNaturalPerson(Object relation, string entityId)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            oApiClientRequest.AddPathParam("entityId", entityId);

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.customers.natural_persons.get.Response>();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/customers/entities/natural-persons", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.customers.natural_persons.post.Response CreateNaturalPerson(Object relation, mimevel.apiclient.tangany.v2.customers.natural_persons.post.Request payload)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.customers.natural_persons.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }
        
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("PUT", "/customers/entities/natural-persons/{entityId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.tangany.v2.customers.natural_persons.put.Response UpdateNaturalPerson(Object relation, string entityId, mimevel.apiclient.tangany.v2.customers.natural_persons.put.Request payload)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            oApiClientRequest.AddPathParam("entityId", entityId);

            return oApiClientRequest.FetchJsonObject<mimevel.apiclient.tangany.v2.customers.natural_persons.put.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("DELETE", "/customers/entities/natural-persons/{naturalperson}", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public int DeleteNaturalPerson(Object relation, string naturalperson)
        {
            APIClientRequest oApiClientRequest = APIClientRequest.Get(this, relation);
            // The placeholder is named naturalperson here but entityId in the get and update
            // paths; the name given to AddPathParam must match the one in its own attribute path.
            oApiClientRequest.AddPathParam("naturalperson", naturalperson);

            return oApiClientRequest.FetchStatusCode();
        }
        #endregion
    }
}
