using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using mimevel.common;
using mimevel.interfaces;

namespace mimevel.apiclient.spider
{
    /// <summary>
    /// EuroSpider KYC_v8 customer API access, see https://eurospiderprodeast.eu.service-now.com/spider/kyc-v8
    /// </summary>
    /// <seealso cref="IAPIClient" />
    public class SpiderClient : APIClient, IAPIClient
    {
        private const String URL_PROD = "https://kyc.eurospider.com/kyc-v8-api/rest/";

        public const String INTERFACE_NAME = "Spider";

        public const String SETTING_MANDATOR = "mandator";
        public const String SETTING_USER = "user";
        public const String SETTING_PASSWORD = "password";

        public const String HEADER_SESSION_KEY = "Session-Key";
        private const String API_VERSION = "3.0.0";

        public const String MALE = "MALE";
        public const String FEMALE = "FEMALE";
        public const String UNKNOWN = "UNKNOWN";

        public const String PERSON = "PERSON";
        public const String ORGANISATION = "ORGANISATION";

        public const String ADDRESS_TYPE_BASIC = "BASIC";
        #region variables

        protected String mandator;
        protected String user;
        protected String password;
        protected String access_token;
        protected DateTime access_token_expires = DateTime.MinValue;

        #endregion

        public SpiderClient(Dictionary<String, Object> settings, String partnerName) : base(settings, partnerName)
        {
        }

        public override String InterfaceName
        {
            get
            {
                return INTERFACE_NAME;
            }
        }

        /// <summary>
        /// Always reports available; no connectivity check is made.
        /// </summary>
        public override bool IsAvailable()
        {
            return true;
        }

        /// <summary>
        /// Get a challenge (key and challenge) for the authentication
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/challenge", "application/json", false, RequestLogLevel.OnlyErrors)]
        public v3.challenge.get.Response Challenge()
        {
            return APIClientRequest.Get(this).FetchJsonObject<v3.challenge.get.Response>();
        }

        /// <summary>
        /// Authenticate with public/private key to get session key
        /// See https://eurospiderprodeast.eu.service-now.com/spider/kyc-v8/111597/apiBlock/customer/115830/briefly/43d6ff5b54fc5010c759ddb5ff82175f#operation--post-3-0-0-authenticate
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("POST", "/{version}/authenticate", "application/json", false, RequestLogLevel.OnlyErrors)]
        public bool Authenticate()
        {
            // A fresh challenge is fetched on every sign-in, so the key and challenge hashed below
            // always belong together.
            v3.challenge.get.Response challenge = Challenge();
            APIClientRequest req = APIClientRequest.Get(this);

            v3.authenticate.post.Request payload = new() { key = challenge.key, mandator = mandator, user = user };

            // generate response from challenge
            string baseasString = $"{challenge.key}{mandator}{user}{password}{challenge.challenge}";
            // The response is the SHA-1 of key, mandator, user, password and challenge joined in
            // that order with no separator, in UTF-8; changing the order or encoding yields a
            // different hash the service will reject.
            byte[] asBytes = SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(baseasString));
            // BitConverter gives "AB-01-..."; removing dashes and lowering gives the 40-character
            // lowercase hex form, e.g. bytes 0xAB 0x01 become "ab01".
            payload.response = BitConverter.ToString(asBytes).Replace("-", "").ToLower();

            // Only the status code is read; any status other than 200 leaves the old token and
            // expiry untouched and returns false.
            int status = req.FetchStatusCode(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));

            // save the key
            if (status == 200)
            {
                // The challenge key itself becomes the session key sent in the Session-Key header.
                access_token = challenge.key;
                // The session is treated as valid for only 9 seconds, so CheckAndRenewAuth signs
                // in again after that gap between requests.
                access_token_expires = DateTime.Now.AddSeconds(9);

                return true;
            }

            return false;
        }

        /// <summary>
        /// Get countries
        /// </summary>
        /// <param name="countryCode"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/countries", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.countries.get.Response Countries(String countryCode)
        {
            // An empty or null code falls back to "de", which matches the service's own default.
            if (mdCommonTools.IsEmpty(countryCode))
                countryCode = "de";

            var req = APIClientRequest.Get(this);
            req.AddQueryParam("language", countryCode); // ISO 3166-1 alpha-2 code for language / The default value is 'de'.

            return req.FetchJsonObject<v3.countries.get.Response>();
        }

        /// <summary>
        /// Create a person or an organization, initiate customer checks
        /// </summary>
        /// <param name="payload"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("POST", "/{version}/customers/simple", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.post.Response Customers(v3.customers.post.Request payload, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            return req.FetchJsonObject<v3.customers.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Returns all active references of monitored persons or organizations that match specified parameters.
        /// The result is a list of person or organization references. Those references can be used as parameters
        /// for subsequent calls.
        /// </summary>
        /// <param name="relation"></param>
        /// <param name="checkRootRiskCategoryKey"></param>
        /// <param name="checkVerificationRootRiskCategoryKey"></param>
        /// <param name="verificationState"></param>
        /// <param name="contractState"></param>
        /// <param name="modificationTime"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.get.Response GetCustomersReferences(Object relation, String checkRootRiskCategoryKey = "", String checkVerificationRootRiskCategoryKey = "", String verificationState = "", String contractState = "", String modificationTime = "")
        {
            APIClientRequest req = APIClientRequest.Get(this, relation);
            if (mdCommonTools.IsNotEmpty(checkRootRiskCategoryKey)) req.AddQueryParam("checkRootRiskCategoryKey", checkRootRiskCategoryKey);
            if (mdCommonTools.IsNotEmpty(checkVerificationRootRiskCategoryKey)) req.AddQueryParam("checkVerificationRootRiskCategoryKey", checkVerificationRootRiskCategoryKey);
            if (mdCommonTools.IsNotEmpty(verificationState)) req.AddQueryParam("verificationState", verificationState);
            if (mdCommonTools.IsNotEmpty(contractState)) req.AddQueryParam("contractState", contractState);
            if (mdCommonTools.IsNotEmpty(modificationTime)) req.AddQueryParam("modificationTime", modificationTime);

            return req.FetchJsonObject<v3.customers.get.Response>();
        }

        /// <summary>
        /// Returns a person or an organization.
        /// </summary>
        /// <param name="reference"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/{reference}", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.reference.get.Response GetCustomer(String reference, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("reference", reference);
            String jsonString = req.FetchJsonString();

            // The body is read as text first so the "type" field can pick the concrete class
            // before deserialising.
            var json = System.Text.Json.JsonDocument.Parse(jsonString);
            var root = json.RootElement;
            var type = "";
            // If "type" is missing, typeElement stays default and GetString throws, so the body
            // must carry a type.
            root.TryGetProperty("type", out var typeElement);
            type = typeElement.GetString();

            // Only the exact value "PERSON" yields a Person; any other type, including lowercase,
            // is read as an Organisation.
            if (type == PERSON)
            {
                return APIClientRequest.DeserializeJsonObject<v3.customers.reference.get.Person>(jsonString);
            }
            else
            {
                return APIClientRequest.DeserializeJsonObject<v3.customers.reference.get.Organisation>(jsonString);
            }
        }

        /// <summary>
        /// Returns customer's information.
        /// </summary>
        /// <param name="reference"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/{reference}/information", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.information.get.Response GetCustomersInformation(String reference, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("reference", reference);

            return req.FetchJsonObject<v3.customers.information.get.Response>();
        }

        /// <summary>
        /// Returns a list of references to documents attached to the specified customer.
        /// </summary>
        /// <param name="reference"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/{reference}/documents", "application/json", true, RequestLogLevel.OnlyErrors)]
        public String[] GetCustomersDocuments(String reference, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("reference", reference);

            return req.FetchJsonObject<String[]>();
        }


        /// <summary>
        /// Returns a list of customer document versions for the specified name.
        /// The result is sorted chronologically(most recent first).
        /// </summary>
        /// <param name="customerReference"></param>
        /// <param name="documentName"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/{reference}/documents/{name}/versions", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.documents.DocumentVersion[] GetCustomersDocumentsVersions(String customerReference, String documentName, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("reference", customerReference);
            req.AddPathParam("name", documentName);

            return req.FetchJsonObject<v3.customers.documents.DocumentVersion[]>();
        }

        /// <summary>
        /// Returns everything about a specific document version.
        /// </summary>
        /// <param name="customerReference"></param>
        /// <param name="documentName"></param>
        /// <param name="docVersion"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/{reference}/documents/{name}/versions/{docVersion}", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.documents.DocumentVersion GetCustomersDocumentsVersion(String customerReference, String documentName, String docVersion, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("reference", customerReference);
            req.AddPathParam("name", documentName);
            req.AddPathParam("docVersion", docVersion);

            return req.FetchJsonObject<v3.customers.documents.DocumentVersion>();
        }

        /// <summary>
        /// Returns a list of metadata of document parts belonging to a document version.
        /// </summary>
        /// <param name="customerReference"></param>
        /// <param name="documentName"></param>
        /// <param name="docVersion"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/{reference}/documents/{name}/versions/{docVersion}/parts", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.documents.DocumentVersionPart[] GetCustomersDocumentsVersionParts(String customerReference, String documentName, String docVersion, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("reference", customerReference);
            req.AddPathParam("name", documentName);
            req.AddPathParam("docVersion", docVersion);

            return req.FetchJsonObject<v3.customers.documents.DocumentVersionPart[]>();
        }

        /// <summary>
        /// Returns metadata of one document version part.
        /// </summary>
        /// <param name="customerReference"></param>
        /// <param name="documentName"></param>
        /// <param name="docVersion"></param>
        /// <param name="part"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/{reference}/documents/{name}/versions/{docVersion}/parts/{part}/metadata", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.documents.DocumentVersionPart GetCustomersDocumentsVersionPartMetaData(String customerReference, String documentName, String docVersion, String part, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("reference", customerReference);
            req.AddPathParam("name", documentName);
            req.AddPathParam("docVersion", docVersion);
            req.AddPathParam("part", part);

            return req.FetchJsonObject<v3.customers.documents.DocumentVersionPart>();
        }

        /// <summary>
        /// Dowload a document version part identified by the given locator.
        /// </summary>
        /// <param name="customerReference"></param>
        /// <param name="documentName"></param>
        /// <param name="docVersion"></param>
        /// <param name="part"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/{reference}/documents/{name}/versions/{docVersion}/parts/{part}", "application/json", true, RequestLogLevel.OnlyErrors)]
        public byte[] GetCustomersDocumentsPart(String customerReference, String documentName, String docVersion, String part, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("reference", customerReference);
            req.AddPathParam("name", documentName);
            req.AddPathParam("docVersion", docVersion);
            req.AddPathParam("part", part);

            return req.FetchBinary();
        }

        /// <summary>
        /// Returns risk metadata.
        /// </summary>
        /// <param name="countryCode"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/checks/metadata", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.metadata.get.Response GetCustomersMetadata(String countryCode)
        {
            // Same fallback to "de" as in Countries.
            if (mdCommonTools.IsEmpty(countryCode))
                countryCode = "de";

            var req = APIClientRequest.Get(this);
            req.AddQueryParam("language", countryCode); // ISO 3166-1 alpha-2 code for language / The default value is 'de'.

            return req.FetchJsonObject<v3.customers.metadata.get.Response>();
        }

        /// <summary>
        /// Initiates a customer check.
        /// </summary>
        /// <param name="payload"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("POST", "/{version}/customers/check", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.check.post.Response StartCustomersCheck(v3.customers.check.post.Request payload, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            return req.FetchJsonObject<v3.customers.check.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Returns result of a customer check.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="detailed"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/checks/{id}/result", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.result.get.Response GetCustomersCheckResult(String id, Boolean detailed, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("id", id);
            // bool.ToString gives "True" or "False" with a capital letter, which is what goes into
            // the query.
            req.AddQueryParam("detailed", detailed.ToString());

            return req.FetchJsonObject<v3.customers.result.get.Response>();
        }

        /// <summary>
        /// Returns result of a customer verification.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="relation"></param>
        /// <param name="detailed"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/checks/verifications/{id}/result", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.verifications.get.Response GetCustomersVerificationResult(String id, Object relation, Boolean detailed = true)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("id", id);
            req.AddQueryParam("detailed", detailed.ToString());

            return req.FetchJsonObject<v3.customers.verifications.get.Response>();
        }

        /// <summary>
        /// Returns ID of a scan started by a call to the startCustomersScans method.
        /// </summary>
        /// <param name="scanName"></param>
        /// <param name="activeOnly"></param>
        /// <param name="checkSetupName"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/scans/start", "application/json", true, RequestLogLevel.OnlyErrors)]
        public Int32 GetCustomersScans(String scanName, Boolean activeOnly, String checkSetupName = "")
        {
            var req = APIClientRequest.Get(this);

            req.AddQueryParam("scanName", scanName);
            req.AddQueryParam("activeOnly", activeOnly.ToString());
            // Only an exact empty string omits the parameter; null is passed on to AddQueryParam.
            if (checkSetupName != "")
                req.AddQueryParam("checkSetupName", checkSetupName);

            return req.FetchJsonObject<Int32>();
        }

        /// <summary>
        /// Retrieve the PDF check report for a check run identified by the provided check id.
        /// The content type of the returned document will be 'application/pdf'.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="detailed"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/checks/{id}/report", "application/json", true, RequestLogLevel.OnlyErrors)]
        public byte[] GetCustomersCheckReport(String id, Boolean detailed, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            req.AddPathParam("id", id);
            req.AddQueryParam("detailed", detailed.ToString());

            return req.FetchBinary();
        }

        /// <summary>
        /// Retrieve the information about scans.
        /// </summary>
        /// <param name="offset"></param>
        /// <param name="limit"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "/{version}/customers/scans", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.scans.get.Response GetCustomersScans(Int32 offset = 0, Int32 limit = 0)
        {
            var req = APIClientRequest.Get(this);

            // Zero means "leave to the service default", so an offset or limit of 0 cannot be sent
            // explicitly.
            if (offset != 0)
                req.AddQueryParam("offset", offset);

            if (limit != 0)
                req.AddQueryParam("limit", limit);

            return req.FetchJsonObject<v3.customers.scans.get.Response>();
        }

        /// <summary>
        /// Initiates video identification sessions.
        /// </summary>
        /// <param name="payload"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("POST", "/{version}/customers/initiate-video-identification-sessions", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.ident.post.Response StartCustomersIdentVideo(v3.customers.ident.post.Request payload, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            return req.FetchJsonObject<v3.customers.ident.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Initiates online self identification sessions.
        /// </summary>
        /// <param name="payload"></param>
        /// <param name="relation"></param>
        /// <returns></returns>
        [APIClientRequest("POST", "/{version}/customers/initiate-online-identification-sessions", "application/json", true, RequestLogLevel.OnlyErrors)]
        public v3.customers.ident.post.Response StartCustomersIdentOnline(v3.customers.ident.post.Request payload, Object relation)
        {
            var req = APIClientRequest.Get(this, relation);

            return req.FetchJsonObject<v3.customers.ident.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }


        #region helpers


        public override void AddAuthToRequest(WebRequest oRequest)
        {
            base.AddAuthToRequest(oRequest);
            // Sends the session key obtained by Authenticate; it is empty until the first
            // successful sign-in.
            AddHeaderAuthToRequest(oRequest, HEADER_SESSION_KEY, access_token);
        }


        public override void CheckAndRenewAuth()
        {
            base.CheckAndRenewAuth();

            // Signs in again when no key is held yet or the 9-second window has passed; a failed
            // sign-in is not reported here and the request still goes out with the old key.
            if (mdCommonTools.IsEmpty(access_token) || DateTime.Now > access_token_expires)
                Authenticate();
        }

        /// <summary>
        /// Every path template is expected to start with {version}; it is replaced by the fixed API
        /// version.
        /// </summary>
        public override String ReplacePathParameters(String basePath)
        {
            basePath = basePath.Replace("{version}", API_VERSION);
            return basePath;
        }

        protected override void Init(Dictionary<String, Object> settings, String subType)
        {
            base.Init(settings, subType);

            // The base URL is always the production endpoint, whatever the settings contain.
            baseUrl = URL_PROD;

            // Settings that are absent leave the field null, which then goes into the hash as an
            // empty part.
            Object oValue = null;
            if (settings.TryGetValue(SETTING_MANDATOR, out oValue))
                mandator = mdCommonTypes.MakeText(oValue);
            if (settings.TryGetValue(SETTING_PASSWORD, out oValue))
                password = mdCommonTypes.MakeText(oValue);
            if (settings.TryGetValue(SETTING_USER, out oValue))
                user = mdCommonTypes.MakeText(oValue);

            // UTF-8 is set after base.Init so it overrides whatever encoding the base chose.
            _encoding = Encoding.UTF8;
        }



        #endregion
    }
}
