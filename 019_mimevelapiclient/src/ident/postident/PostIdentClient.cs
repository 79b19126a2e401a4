using System;
using System.Collections.Generic;
using mimevel.common;
using mimevel.interfaces;

namespace mimevel.apiclient.ident.postident
{
    /// <summary>
    /// API Client for Postident ident service
    /// </summary>
    /// <remarks>
    /// Implements the IAPIClient interface to provide easier inteface identification when the 
    /// application loads all APIClients
    /// </remarks>
    public class PostIdentClient : APIClient, IAPIClient
    {
        /// <summary>
        /// interface name to be used to identify the PostIdent partner interface
        /// </summary>
        public const string INTERFACE_NAME = "PostIdent";

        /// <summary>
        /// partner setting to indentify use of test or production system
        /// </summary>
        public const string SETTING_USE_TESTSYSTEM = "useTestSystem";

        /// <summary>
        /// partner setting containing PostIdent user ID
        /// </summary>
        public const string SETTING_USER_ID = "userId";

        /// <summary>
        /// partner setting containing PostIdent user password
        /// </summary>
        public const string SETTING_USER_PWD = "userPwd";

        /// <summary>
        /// partner setting containing applikation data password
        /// </summary>
        public const string SETTING_DATA_PWD = "dataPwd";

        /// <summary>
        /// partner setting containing PostIdent client ID
        /// </summary>
        public const string SETTING_CLIENT_ID = "clientId";

        /// <summary>
        /// partner setting containing the success URL
        /// </summary>
        public const string SETTING_SUCCESS_URL = "successURL";

        /// <summary>
        /// partner setting containing the error URL
        /// </summary>
        public const string SETTING_ERROR_URL = "errorURL";

        /// <summary>
        /// partner setting containing the webHook URL
        /// </summary>
        public const string SETTING_WEBHOOK_URL = "webHookUrl";

        /// <summary>
        /// partner setting containing the SHAFT user name
        /// </summary>
        public const string SETTING_SHAFT_USER_NAME = "SHAFT userName";

        /// <summary>
        /// partner setting containing the SHAFT user password
        /// </summary>
        public const string SETTING_SHAFT_USER_PWD = "SHAFT userPwd";

        /// <summary>
        /// partner setting containing the SHAFT client certificates private key file PATH
        /// </summary>
        public const string SETTING_SHAFT_PRIVATEKEY_PATH = "SHAFT pathPrivateKey";

        /// <summary>
        /// partner setting containing the SHAFT client certificates private key password
        /// </summary>
        public const string SETTING_SHAFT_PRIVATEKEY_PWD = "SHAFT privateKeyPwd";

        /// <summary>
        /// partner setting containing the SHAFT GKNr
        /// </summary>
        public const string SETTING_SHAFT_GKNr = "SHAFT GKNr";

        /// <summary>
        /// partner setting flag returned ident case (person and identification) is valid and should be stored
        /// </summary>
        public const string SETTING_APPLY_USER_DATA = "applyResultData";

        /// <summary>
        /// Partner setting flag returned ident case is valid and person section should be stored
        /// </summary>
        public const string SETTING_APPLY_USER_DATA_PERSON = "applyResultDataPerson";

        /// <summary>
        /// Partner setting flag returned ident case is valid and identification section should be stored
        /// </summary>
        public const string SETTING_APPLY_USER_DATA_IDENTIFICATION = "applyResultDataIdentification";

        /// <summary>
        /// Partner setting flag suppress ident case user data during postident302 request
        /// </summary>
        public const string SETTING_SUPPRESS_USER_DATA = "suppressUserData";

        /// <summary>
        /// identcase <status> new
        /// </summary>
        public const string CASE_STATUS_NEW = "new";

        /// <summary>
        /// identcase <status> in progress
        /// </summary>
        public const string CASE_STATUS_PROGRESS = "in progres";

        /// <summary>
        /// identcase <status> closed
        /// </summary>
        /// <remarks>postident identcase closed means identification is ended and user data is no longer available</remarks>
        public const string CASE_STATUS_CLOSED = "closed";

        /// <summary>
        /// identcase <identificationStatus> started
        /// </summary>
        public const string IDENTIFICATION_STATUS_STARTED = "started";

        /// <summary>
        /// identcase <identificationStatus> coupon requested
        /// </summary>
        public const string IDENTIFICATION_STATUS_COUPON_REQUESTED = "coupon requested";

        /// <summary>
        /// identcase <identificationStatus> incomplete
        /// </summary>
        public const string IDENTIFICATION_STATUS_INCOMPLETE = "incomplete";

        /// <summary>
        /// identcase <identificationStatus> review pending
        /// </summary>
        public const string IDENTIFICATION_STATUS_REVIEW_PENDING = "review pending";

        /// <summary>
        /// identcase <identificationStatus> success
        /// </summary>
        public const string IDENTIFICATION_STATUS_SUCCESS = "success";

        /// <summary>
        /// identcase identification <status> declined
        /// </summary>
        public const string IDENTIFICATION_STATUS_DECLINED = "declined";

        /// <summary>
        /// API Basispfad
        /// </summary>
        public const string BASE_URL_PRODUCTION = "https://postident.deutschepost.de";
        /// <summary>
        /// Test host, chosen in Init when useTestSystem is set.
        /// </summary>
        public const string BASE_URL_TEST = "https://postident-itu.deutschepost.de";

        /// <summary>
        /// API version
        /// </summary>
        protected const string API_VERSION = "v1";

        /// <summary>
        /// Use production or test system
        /// </summary>
        protected bool useTestSystem;

        /// <summary>
        /// PostIdent user id for the PostIdent services
        /// </summary>
        protected string userId;

        /// <summary>
        /// PostIdent user password for the PostIdent ident services
        /// </summary>
        protected string userPwd;

        /// <summary>
        /// PostIdent password to encrypt/decrypt ident data
        /// </summary>
        protected string dataPwd;

        /// <summary>
        /// Client id for the PostIdent ident process
        /// </summary>
        protected string clientId;

        /// <summary>
        /// success URL for the PostIdent ident process on PostIdent website
        /// </summary>
        protected string successURL;

        /// <summary>
        /// error URL for the PostIdent ident process on PostIdent website
        /// </summary>
        protected string errorURL;

        /// <summary>
        /// SHAFT user name for the SHAFT basic/certificate authentication
        /// </summary>
        protected string SHAFTUserName;

        /// <summary>
        /// SHAFT password for the SHAFT basic/certificate authentication
        /// </summary>
        protected string SHAFTDataPwd;

        /// <summary>
        /// SHAFT certificates private key file PATH
        /// </summary>
        protected string SHAFTPathPrivateKey;

        /// <summary>
        /// SHAFT certificates private key file password (encrypted password written to settings by application)
        /// </summary>
        protected string SHAFTPrivateKeyPwd;

        /// <summary>
        /// SHAFT GKNr
        /// </summary>
        protected string SHAFTGKNr;

        /// <summary>
        /// The returned ident case (person and identification) contains more user data and information
        /// </summary>
        protected bool applyResultData;

        /// <summary>
        /// The returned ident case contains more user data and information
        /// </summary>
        protected bool applyResultDataPerson;

        /// <summary>
        /// The returned ident case contains more user data and information
        /// </summary>
        protected bool applyResultDataIdentification;

        /// <summary>
        /// Suppress (postident302 ) request to exclude user data as personalData and contactData
        /// </summary>
        protected bool suppressUserData;


        /// <summary>
        /// Returns the interface name to identify the PostIdent APIClient
        /// </summary>
        public override string InterfaceName
        {
            // Identifies this client among the loaded API clients.
            get { return INTERFACE_NAME; }
        }

        /// <summary>
        /// Settings are read in Init, called through the base constructor.
        /// </summary>
        public PostIdentClient(Dictionary<string, object> settings, string partnerName)
            : base(settings, partnerName)
        {
        }

        /// <summary>
        /// Tests  if the service is alive
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("GET", "/api/scr/v1/{clientId}/alive", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.ident.postident.alive.get.Response Alive()
        {
            APIClientRequest request = APIClientRequest.Get(this);

            return (request.FetchJsonObject<mimevel.apiclient.ident.postident.alive.get.Response>());
        }

        /// <summary>
        /// create a new ident case for postident userident
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("POST", "/api/scr/{version}/{clientId}/cases", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.ident.postident.identcase.create.Response CreateIdentCase(mimevel.apiclient.ident.postident.identcase.create.Request payload, object relation)
        {
            // The relation is handed to the request, so the logged call can be linked to it.
            APIClientRequest request = APIClientRequest.Get(this, relation);

            // With suppressUserData set, contact, document and licence data are set to null before
            // serializing; the caller's payload object is changed too.
            if (suppressUserData)
            {
                payload.contactDataProvided = null;
                payload.identificationDocumentProvided = null;
                payload.drivingLicenceProvided = null;
            }

            // The request is logged on every call, so the JSON string is passed for the log next
            // to the body bytes.
            return (request.FetchJsonObject<mimevel.apiclient.ident.postident.identcase.create.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload)));
        }


        /// <summary>
        /// Tests  if the service is alive
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("GET", "/api/scr-signing/v2/{clientId}/alive", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.ident.postident.signing.alive.get.Response SigningAlive()
        {
            APIClientRequest request = APIClientRequest.Get(this);

            return (request.FetchJsonObject<mimevel.apiclient.ident.postident.signing.alive.get.Response>());
        }


        /// <summary>
        /// create a new signing case with an ident case for postident user ident and read signing result data
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("POST", "/api/scr-signing/v2/{clientId}/signingcases", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public mimevel.apiclient.ident.postident.signingcase.post.Response CreateSigningCase(mimevel.apiclient.ident.postident.signingcase.post.Request payload, object relation)
        {
            // Unlike CreateIdentCase, nothing is stripped from this payload.
            APIClientRequest request = APIClientRequest.Get(this, relation);

            return (request.FetchJsonObject<mimevel.apiclient.ident.postident.signingcase.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload)));
        }



        /// <summary>
        /// get exisiting Postident user ident Case
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("GET", "/api/scr/{version}/{clientId}/cases/{caseId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.ident.postident.identcase.get.Response GetIdentCase(string caseId, object oRelation, bool includeResultPDF, bool includeBinaryData)
        {
            APIClientRequest request = APIClientRequest.Get(this, oRelation);

            // caseId goes into the path; the placeholders {version} and {clientId} are filled by
            // ReplacePathParameters.
            request.AddPathParam("caseId", caseId);

            if (includeResultPDF)
                request.AddQueryParam("includeResultPdf", "true", false);

            if (includeBinaryData)
                request.AddQueryParam("includeBinaryData", "true", false);

            // A helper is built from dataPwd for each call. Its public key and keyhash are sent,
            // so the reply comes encrypted for this helper and can only be read with it.
            DpagScrCryptoHelper scrHelper = new DpagScrCryptoHelper(dataPwd);
            // Key values are hidden in the log.
            request.AddHeader("x-scr-key", scrHelper.PublicKeyBase64, mimevel.interfaces.enums.InterfaceLogHeaderAction.SuppressValue);
            request.AddHeader("x-scr-keyhash", scrHelper.CalcHMacBase64(), mimevel.interfaces.enums.InterfaceLogHeaderAction.SuppressValue);
            // Algorithm names are sent as fixed values and must match what the helper can decrypt.
            request.AddHeader("x-scr-alg", "RSA-OAEP-256", mimevel.interfaces.enums.InterfaceLogHeaderAction.Replace);
            request.AddHeader("x-scr-enc", "A256CBC-HS512", mimevel.interfaces.enums.InterfaceLogHeaderAction.Replace);

            try
            {
                // The raw body is fetched as text, since it is encrypted and cannot be parsed as
                // JSON directly.
                string encryptedData = request.FetchString();

                // Order matters: decrypt, then FixJsonResponse, then deserialize.
                return (APIClientRequest.DeserializeJsonObject<mimevel.apiclient.ident.postident.identcase.get.Response>(APIClientRequest.FixJsonResponse(scrHelper.DecryptData(encryptedData))));
            }
            catch (APIClientException)
            {
                throw;
            }
        }

        /// <summary>
        /// Get exisiting Postident user signing Case
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("GET", "/api/scr-signing/v2/{clientId}/signingcases/{caseId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.ident.postident.signingcase.get.Response GetSigningCase(string caseId, object oRelation, bool includeResultPDF, bool includeBinaryData)
        {
            APIClientRequest request = APIClientRequest.Get(this, oRelation);

            request.AddPathParam("caseId", caseId);

            if (includeResultPDF)
            {
                request.AddQueryParam("includeResultPdf", "true", false);
            }

            if (includeBinaryData)
            {
                request.AddQueryParam("includeBinaryData", "true", false);
            }

            // Same encrypted exchange as GetIdentCase, only against the signing path.
            DpagScrCryptoHelper scrHelper = new DpagScrCryptoHelper(dataPwd);
            request.AddHeader("x-scr-key", scrHelper.PublicKeyBase64, mimevel.interfaces.enums.InterfaceLogHeaderAction.SuppressValue);
            request.AddHeader("x-scr-keyhash", scrHelper.CalcHMacBase64(), mimevel.interfaces.enums.InterfaceLogHeaderAction.SuppressValue);
            request.AddHeader("x-scr-alg", "RSA-OAEP-256", mimevel.interfaces.enums.InterfaceLogHeaderAction.Replace);
            request.AddHeader("x-scr-enc", "A256CBC-HS512", mimevel.interfaces.enums.InterfaceLogHeaderAction.Replace);

            try
            {
                string encryptedData = request.FetchString();

                // Same decrypt, fix and deserialize order as for ident cases.
                return (APIClientRequest.DeserializeJsonObject<mimevel.apiclient.ident.postident.signingcase.get.Response>(APIClientRequest.FixJsonResponse(scrHelper.DecryptData(encryptedData))));
            }
            catch (APIClientException)
            {
                throw;
            }
        }

        /// <summary>
        /// Test if all require settings to authenticate are available
        /// </summary>
        /// <returns>true all settings available to authenticate</returns>
        /// <remarks>PostIdent client authentication require PostIdent userId/-password and PostIdent client-Id values</remarks>
        public override bool IsAvailable()
        {
            // check if postien settings are available
            // PostIdent client authentication require PostIdent userId/-password and PostIdent client-Id values
            return (mdCommonTools.IsNotEmpty(userId) && mdCommonTools.IsNotEmpty(userPwd) && mdCommonTools.IsNotEmpty(dataPwd) && mdCommonTools.IsNotEmpty(clientId));
        }


        /// <summary>
        /// Adds BaseAuth to Request
        /// </summary>
        /// <param name="request">Web request the authentication header should be added to</param>
        public override void AddAuthToRequest(System.Net.WebRequest request)
        {
            // Adds a Basic Authentication to the provided request
            AddBasicAuthToRequest(request, userId, userPwd);
        }

        /// <summary>
        /// Replaces path parameters in given path
        /// </summary>
        /// <param name="basePath"></param>
        /// <returns></returns>
        public override string ReplacePathParameters(string basePath)
        {
            // With clientId "123", "/api/scr/{version}/{clientId}/cases" becomes
            // "/api/scr/v1/123/cases". An empty clientId leaves a double slash.
            basePath = basePath.Replace("{version}", API_VERSION);
            basePath = basePath.Replace("{clientId}", clientId);
            return (basePath);
        }


        /// <summary>
        /// Initializes the PostIdent APIclient with settings and creates a HTTP client to the given server
        /// </summary>
        /// <param name="settings"></param>
        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            // Base settings are read first; baseUrl is then set here from the test flag.
            base.Init(settings, partnerName);

            object objValue = null;
            if (settings.TryGetValue(SETTING_USE_TESTSYSTEM, out objValue))
                useTestSystem = mdCommonTypes.MakeBool(objValue);

            // initializing basline Url after test or production
            if (useTestSystem)
                baseUrl = BASE_URL_TEST;
            else
                baseUrl = BASE_URL_PRODUCTION;

            if (settings.TryGetValue(SETTING_USER_ID, out objValue))
                userId = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_USER_PWD, out objValue))
                userPwd = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_DATA_PWD, out objValue))
                dataPwd = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_CLIENT_ID, out objValue))
                clientId = mdCommonTypes.MakeText(objValue);

            // When no clientId setting is given, the value falls back to the "abrechnungsnummer"
            // setting.
            if (mdCommonTools.IsEmpty(clientId) && (settings.TryGetValue("abrechnungsnummer", out objValue)))
                clientId = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_SUCCESS_URL, out objValue))
                successURL = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_ERROR_URL, out objValue))
                errorURL = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_SHAFT_USER_NAME, out objValue))
                SHAFTUserName = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_SHAFT_USER_PWD, out objValue))
                SHAFTDataPwd = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_SHAFT_PRIVATEKEY_PATH, out objValue))
                SHAFTPathPrivateKey = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_SHAFT_PRIVATEKEY_PWD, out objValue))
                SHAFTPrivateKeyPwd = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_SHAFT_GKNr, out objValue))
                SHAFTGKNr = mdCommonTypes.MakeText(objValue);

            if (settings.TryGetValue(SETTING_APPLY_USER_DATA, out objValue))
                applyResultData = mdCommonTypes.MakeBool(objValue);

            // Read here, then used in CreateIdentCase.
            if (settings.TryGetValue(SETTING_SUPPRESS_USER_DATA, out objValue))
                suppressUserData = mdCommonTypes.MakeBool(objValue);

            if (settings.TryGetValue(SETTING_APPLY_USER_DATA_PERSON, out objValue))
                applyResultDataPerson = mdCommonTypes.MakeBool(objValue);

            if (settings.TryGetValue(SETTING_APPLY_USER_DATA_IDENTIFICATION, out objValue))
                applyResultDataIdentification = mdCommonTypes.MakeBool(objValue);
        }

        [Obsolete("use setting for person or identification")]
        public bool IsApplayResultData()
        { 
            return (applyResultData); 
        }

        /// <summary>
        /// The older combined flag still turns on person data.
        /// </summary>
        public bool IsApplayResultDataPerson()
        {
            return (applyResultDataPerson || applyResultData);
        }

        /// <summary>
        /// The combined flag also turns on identification data.
        /// </summary>
        public bool IsApplyResultDataIdentification()
        {
            return (applyResultDataIdentification || applyResultData);
        }
    }
}
