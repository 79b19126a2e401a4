/*
 * Client for the Vellezo REST API, built on the shared APIClient request flow. Init reads settings
 * to choose the test or production host and to load the username, password and KYC provider.
 * Authentication posts the credentials and stores the returned bearer token and its Unix-second
 * expiry. CheckAndRenewAuth renews that token shortly before it expires, and AddAuthToRequest
 * attaches it to each request. The compliance methods post customer or contract imports and read
 * back status or scores; ReplacePathParameters fills {version}, and per-call keys are bound
 * through AddPathParam.
 */
using System.Collections.Generic;
using System.ComponentModel;
using mimevel.common;
using mimevel.interfaces;
using mimevel.apiclient.vellezo.auth.token.post;
using mimevel.apiclient.vellezo.compliance.contacts.post;
using mimevel.apiclient.vellezo.compliance.status.contracts.get;
using mimevel.apiclient.vellezo.compliance.status.customers.get;
using mimevel.apiclient.vellezo.compliance.status.export.get;
using mimevel.apiclient.vellezo.status.ident.get;
using mimevel.apiclient.vellezo.status.person.get;


namespace mimevel.apiclient.vellezo
{
    public class VellezoClient : APIClient, IAPIClient
    {
        /// <summary>
        /// These numbers are what the status properties of the ident and person replies hold; a
        /// reply value of 101, for example, reads as Pending, and the Description text is only a
        /// human-readable label.
        /// </summary>
        public enum ImportStatusCode
        {
            [Description("Failure of the ident")]
            Failure = 0,
            [Description("Verified")]
            Verified = 100,
            [Description("Pending")]
            Pending = 101,
            [Description("Aborted")]
            Aborted = 102,
            [Description("Update pending")]
            UpdatePending = 110
        }


        public const string INTERFACE_NAME = "Vellezo";

        /// <summary>
        /// Substituted for {version} in every path template of this client.
        /// </summary>
        protected const string API_VERSION = "v2";

        /// <summary>
        /// Keys looked up in the settings dictionary; Init reads the test flag, username, password
        /// and KYC-Provider keys.
        /// </summary>
        public const string SETTING_USE_TEST_SYSTEM = "useTestSystem";
        public const string SETTING_USERNAME = "username";
        public const string SETTING_PASSWORD = "password";
        public const string SETTING_OPENDATA_SETTING = "OpenDataSettingName";
        public const string SETTING_KYC_PROVIDER = "KYC-Provider";
        public const string SETTING_APPLY_USER_DATA_PERSON = "applyResultDataPerson";
        public const string SETTING_APPLY_USER_DATA_IDENTIFICATION = "applyResultDataIdentification";

        /// <summary>
        /// False by default, so a missing setting selects the production host.
        /// </summary>
        protected bool useTestSystem;
        protected string username;
        protected string password;
        /// <summary>
        /// Bearer token from the last Authentication; an empty value means no login yet, which
        /// CheckAndRenewAuth treats as needing one.
        /// </summary>
        protected string accessToken;
        protected string vellezoKYCProvider;
        protected bool applyResultDataPerson;
        protected bool applyResultDataIdentification;

        /// <summary>
        /// Expiry in Unix seconds, copied from the auth reply; zero forces a renewal on the first
        /// check.
        /// </summary>
        protected long exp = 0;

        public override string InterfaceName => INTERFACE_NAME;

        public const string CUSTOM_FIELD_KEY_KYC = "KYC";

        public VellezoClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName) { }

        public string GetKYCProvider()
        {
            // Returns null when the KYC-Provider setting was absent.
            return this.vellezoKYCProvider;
        }

        // Authentication

        [APIClientRequest("POST", "/{version}/auth/token", "application/json", RequestLogLevel.OnlyErrors)]
        public mimevel.apiclient.vellezo.auth.token.post.Response Authentication()
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            mimevel.apiclient.vellezo.auth.token.post.Request request = new mimevel.apiclient.vellezo.auth.token.post.Request();
            request.username = username;
            request.password = password;

            // A second request object with the password masked, serialized only as the log
            // argument so the real password stays out of the log text.
            mimevel.apiclient.vellezo.auth.token.post.Request requestToPrint = new mimevel.apiclient.vellezo.auth.token.post.Request();
            requestToPrint.username = username;
            requestToPrint.password = "XXXXXXXXXXXX";

            // The real credentials go in the body, and the masked copy goes in as the log text.
            mimevel.apiclient.vellezo.auth.token.post.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.auth.token.post.Response>(SerializeObjectToJson(request), SerializeObjectToJsonString(requestToPrint));

            accessToken = returnObject.accessToken;

            // Kept exactly as returned; CheckAndRenewAuth compares it with the current UTC time in
            // Unix seconds, so the reply must use seconds.
            exp = returnObject.exp;

            return returnObject;
        }




        #region "Compliance"


        /// <summary>
        /// Overloads are chosen by argument type: byte[] is sent with the zip content type and
        /// string with JSON. Both log every request and pass relation on to APIClientRequest.Get.
        /// </summary>
        [APIClientRequest("POST", "/{version}/compliance/contacts", "application/zip", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.compliance.contacts.post.Response ImportCustomer(byte[] payload, object relation, string paylodToLog = "")
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this, relation);
            // paylodToLog defaults to empty, so no body text is logged unless the caller supplies
            // some.
            mimevel.apiclient.vellezo.compliance.contacts.post.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.compliance.contacts.post.Response>(SerializeObjectToJson(payload), paylodToLog);
            return returnObject;
        }

        [APIClientRequest("POST", "/{version}/compliance/contacts", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.compliance.contacts.post.Response ImportCustomer(string payload, object relation, string paylodToLog = "")
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this, relation);
            mimevel.apiclient.vellezo.compliance.contacts.post.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.compliance.contacts.post.Response>(SerializeObjectToJson(payload), paylodToLog);
            return returnObject;
        }


        /// <summary>
        /// Contract imports reuse the contacts reply type, so they also return identLinks.
        /// </summary>
        [APIClientRequest("POST", "/{version}/compliance/contracts", "application/zip", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.compliance.contacts.post.Response ImportContract(byte[] payload, object relation, string paylodToLog = "")
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this, relation);
            // The bytes are passed to the request as given, with the caller's log text.
            mimevel.apiclient.vellezo.compliance.contacts.post.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.compliance.contacts.post.Response>(payload, paylodToLog);
            return returnObject;
        }

        [APIClientRequest("POST", "/{version}/compliance/contracts", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.compliance.contacts.post.Response ImportContract(string payload, object relation, string paylodToLog = "")
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this, relation);
            mimevel.apiclient.vellezo.compliance.contacts.post.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.compliance.contacts.post.Response>(SerializeObjectToJson(payload), paylodToLog);
            return returnObject;
        }

        /// <summary>
        /// The key goes into {key} through AddPathParam; status in this reply stays a plain int.
        /// </summary>
        [APIClientRequest("GET", "/{version}/compliance/export/{key}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.compliance.status.export.get.Response GetComplianceByVellezoKey(string key)
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            apiClientRequest.AddPathParam("key", key);
            mimevel.apiclient.vellezo.compliance.status.export.get.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.compliance.status.export.get.Response>();
            return returnObject;
        }

        /// <summary>
        /// Same lookup pattern as the export call, but the reply carries customerKey.
        /// </summary>
        [APIClientRequest("GET", "/{version}/compliance/status/customers/{key}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.compliance.status.customers.get.Response GetComplianceByCustomerKey(string key)
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            apiClientRequest.AddPathParam("key", key);
            mimevel.apiclient.vellezo.compliance.status.customers.get.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.compliance.status.customers.get.Response>();
            return returnObject;
        }

        /// <summary>
        /// Same lookup pattern, but the reply carries contractKey.
        /// </summary>
        [APIClientRequest("GET", "/{version}/compliance/status/contracts/{key}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.compliance.status.contracts.get.Response GetComplianceByContractKey(string key)
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            apiClientRequest.AddPathParam("key", key);
            mimevel.apiclient.vellezo.compliance.status.contracts.get.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.compliance.status.contracts.get.Response>();
            return returnObject;
        }

        /// <summary>
        /// The full payload, not a masked copy, is also passed as the log text, and EveryRequest
        /// logging applies.
        /// </summary>
        [APIClientRequest("POST", "/{version}/compliance/scoring/investorexperience", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.compliance.scoring.investorexperience.post.Response GetInvestorExperienceScore(mimevel.apiclient.vellezo.compliance.scoring.investorexperience.post.Request payload)
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            mimevel.apiclient.vellezo.compliance.scoring.investorexperience.post.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.compliance.scoring.investorexperience.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
            return returnObject;
        }


        /// <summary>
        /// The reply's status binds to ImportStatusCode, so 101 reads as Pending and 110 as
        /// UpdatePending.
        /// </summary>
        [APIClientRequest("GET", "/{version}/status/ident/{identId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.status.ident.get.Response GetImportStatusByIdentId(string identId)
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            apiClientRequest.AddPathParam("identId", identId);
            mimevel.apiclient.vellezo.status.ident.get.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.status.ident.get.Response>();
            return returnObject;
        }


        /// <summary>
        /// Same status mapping as the ident lookup, but looked up by person key.
        /// </summary>
        [APIClientRequest("GET", "/{version}/status/person/{personKey}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.vellezo.status.person.get.Response GetImportStatusByPersonKey(string personKey)
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            apiClientRequest.AddPathParam("personKey", personKey);
            mimevel.apiclient.vellezo.status.person.get.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.vellezo.status.person.get.Response>();
            return returnObject;
        }


        #endregion


        public override bool IsAvailable()
        {
            // Both credentials must be non-empty; the token itself is fetched later, on demand.
            return mdCommonTools.IsNotEmpty(this.username) && mdCommonTools.IsNotEmpty(this.password);
        }

        public override void AddAuthToRequest(System.Net.WebRequest request)
        {
            base.AddAuthToRequest(request);
            // Uses whatever accessToken holds, so it relies on CheckAndRenewAuth to keep that
            // value current.
            AddBearerAuthToRequest(request, accessToken);
        }

        public override void CheckAndRenewAuth()
        {
            base.CheckAndRenewAuth();
            // Renews when fewer than 5 seconds remain. With exp 1000, a current time of 996 gives
            // 1001 > 1000 and renews, while 995 gives 1000, which is not greater, and keeps the
            // token. A token about to lapse is therefore replaced before use.
            if (mdCommonTools.IsEmpty(accessToken) || System.DateTimeOffset.UtcNow.ToUnixTimeSeconds() + 5 > exp)
            {
                Authentication();
            }
        }

        public override string ReplacePathParameters(string basePath)
        {
            // For example, "/{version}/auth/token" becomes "/v2/auth/token"; other placeholders
            // are left untouched here.
            basePath = basePath.Replace("{version}", API_VERSION);
            return basePath;
        }


        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            base.Init(settings, partnerName);

            object dummy;
            // Every key is optional and absent ones keep their defaults, so missing credentials
            // show up as IsAvailable returning false.
            if (settings.TryGetValue(SETTING_USE_TEST_SYSTEM, out dummy))
            {
                this.useTestSystem = mdCommonTypes.MakeBool(dummy);
            }
            // The host is chosen only after the flag is read, so a missing flag selects
            // production.
            if (useTestSystem == true)
            {
                this.baseUrl = "https://demo2.api.vellezo.com";
            }
            else
            {
                this.baseUrl = "https://prod2.api.vellezo.com";
            }
            if (settings.TryGetValue(SETTING_PASSWORD, out dummy))
            {
                this.password = mdCommonTypes.MakeText(dummy);
            }
            if (settings.TryGetValue(SETTING_USERNAME, out dummy))
            {
                this.username = mdCommonTypes.MakeText(dummy);
            }


            // Only stored here, and exposed through GetKYCProvider.
            if (settings.TryGetValue(SETTING_KYC_PROVIDER, out dummy))
            {
                this.vellezoKYCProvider = mdCommonTypes.MakeText(dummy);
            }
        }
    }
}
