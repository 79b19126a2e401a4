/*
 * Client for a case-screening web API, built on the shared APIClient base. Settings passed to the
 * constructor choose the base URL and supply the key and secret. Each public method is tagged with
 * an attribute giving verb, path template, content type, log level and signing, builds its request
 * with APIClientRequest.Get, fills path or query parameters, then either parses JSON into the
 * reply types or returns the HTTP status code. The overrides ReplacePathParameters,
 * AddHeadersToRequest and SignRequest supply the version segment, fixed headers and an HMAC-SHA256
 * Authorization header.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;
using mimevel.apiclient.worldcheckone.@case;
using mimevel.apiclient.worldcheckone.@case.get;
using mimevel.apiclient.worldcheckone.@case.reference.@get;
using mimevel.apiclient.worldcheckone.error;
using mimevel.apiclient.worldcheckone.group.@get;
using mimevel.common;

namespace mimevel.apiclient.worldcheckone
{
    public class WorldCheckOneClient : APIClient, mimevel.interfaces.IAPIClient
    {
        public const string INTERFACE_NAME = "WorldCheckOne";
        /// <summary>
        /// Init looks these keys up in the settings dictionary; they must match exactly, spaces
        /// included.
        /// </summary>
        public const string SETTING_USE_TESTSYSTEM = "useTestSystem";
        public const string SETTING_API_KEY = "api-key";
        public const string SETTING_API_SECRET = "api-secret";
        public const string SETTING_SCREENING_LIST_ID = "Screening List ID";
        public const string SETTING_MATCH_STRENGTH = "Match Strength";
        public const string SETTING_REQUEST_TIMEOUT = "RequestTimeout";

        /// <summary>
        /// Put in place of {version} in every path template by ReplacePathParameters.
        /// </summary>
        protected const string API_VERSION = "v1";

        /// <summary>
        /// Filled by Init from the settings; apiKey and apiSecret feed IsAvailable and SignRequest.
        /// </summary>
        protected bool useTestSystem;
        protected string apiKey;
        protected string apiSecret;
        protected string screeningListId;
        protected string matchStrength;
        /// <summary>
        /// Init raises this to 333 when it is below 10.
        /// </summary>
        protected int requestTimeout;

        public override string InterfaceName { get { return INTERFACE_NAME; } }

        /// <summary>
        /// The constructor only forwards settings and partnerName to the base constructor; the
        /// fields are filled in the Init override.
        /// </summary>
        public WorldCheckOneClient(Dictionary<string, Object> settings, string partnerName) : base(settings, partnerName) { }

        #region Client Methods

        /// <summary>
        /// Returns all available groups, this method will be executed before any other operations to retrieve the groupId
        /// </summary>
        [APIClientRequest("GET", "/{version}/groups", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public group.@get.Response[] GetGroups()
        {
            // The whole reply is parsed as a JSON array of groups, and nested children come back
            // inside each group.
            APIClientRequest request = APIClientRequest.Get(this);
            return request.FetchJsonObject<group.@get.Response[]>();
        }

        /// <summary>
        /// Returns a specific group by its groupId
        /// </summary>
        [APIClientRequest("GET", "/{version}/groups/{groupId}", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public group.@get.Response GetGroup(string groupId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("groupId", groupId);
            return request.FetchJsonObject<group.@get.Response>();
        }

        [APIClientRequest("GET", "/{version}/groups/{groupId}/caseTemplate", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public @case.template.get.Response GetCaseTemplate(string groupId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("groupId", groupId);
            return request.FetchJsonObject<@case.template.get.Response>();
        }

        [APIClientRequest("HEAD", "/{version}/caseIdentifiers", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public Boolean IsCaseIdAvailable(string strCaseId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddQueryParam("caseId", strCaseId, false);
            int statusCode = request.FetchStatusCode();
            // A HEAD reply carries no body, so only the status counts: 404 means no case uses this
            // id and true is returned; any other code, including 200, gives false.
            return statusCode == (int)HttpStatusCode.NotFound;
        }

        /// <summary>
        /// Returns the system case ID for an existing case with the supplied case ID (your ID)
        /// </summary>
        /// <param name="caseId">The case ID (your ID) for the case that you wish to find</param>
        [APIClientRequest("GET", "/{version}/caseReferences", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public @case.reference.get.Response GetCaseSystemId(string caseId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddQueryParam("caseId", caseId, false);
            return request.FetchJsonObject<@case.reference.get.Response>();
        }

        /// <summary>
        /// Retrieves a case for a specific systemId
        /// </summary>
        /// <param name="systemCaseId">The system ID (Thomson Reuters ID) for the case that you wish to find </param>
        [APIClientRequest("GET", "/{version}/cases/{systemCaseId}", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public mimevel.apiclient.worldcheckone.@case.get.Response GetCase(string systemCaseId, Object relation)
        {
            // relation goes to the request builder along with the client and is passed through
            // unchanged here.
            APIClientRequest request = APIClientRequest.Get(this, relation);
            request.AddPathParam("systemCaseId", systemCaseId);
            return request.FetchJsonObject<mimevel.apiclient.worldcheckone.@case.get.Response>();
        }

        /// <summary>
        /// Creates a new case with a screeningRequest
        /// </summary>
        [APIClientRequest("POST", "/{version}/cases/screeningRequest", "application/json", RequestLogLevel.EveryRequest, SignRequest = true)]
        public mimevel.apiclient.worldcheckone.@case.post.Response CreateCase(Object interfaceRelation, mimevel.apiclient.worldcheckone.@case.put.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this, interfaceRelation);
            // The payload is serialized by both SerializeObjectToJson and
            // SerializeObjectToJsonString and both results are passed on; the application/json
            // content type from the attribute is what SignRequest signs.
            return request.FetchJsonObject<mimevel.apiclient.worldcheckone.@case.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Updates an existing case
        /// </summary>
        [APIClientRequest("PUT", "/{version}/cases/{systemCaseId}", "application/json", RequestLogLevel.EveryRequest, SignRequest = true)]
        public mimevel.apiclient.worldcheckone.@case.put.Response UpdateCase(string systemCaseId, Object interfaceRelation, mimevel.apiclient.worldcheckone.@case.put.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this, interfaceRelation);
            request.AddPathParam("systemCaseId", systemCaseId);
            return request.FetchJsonObject<mimevel.apiclient.worldcheckone.@case.put.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Deletes an existing case
        /// </summary>
        [APIClientRequest("DELETE", "/{version}/cases/{systemCaseId}", RequestLogLevel.EveryRequest, SignRequest = true)]
        public void DeleteCase(string systemCaseId, Object relation)
        {
            APIClientRequest request = APIClientRequest.Get(this, relation);
            request.AddPathParam("systemCaseId", systemCaseId);
            // The status code is fetched only to send the request; its value is dropped.
            request.FetchStatusCode();
        }

        [APIClientRequest("PUT", "/{version}/cases/{systemCaseId}/archive", "application/json", RequestLogLevel.EveryRequest, SignRequest = true)]
        public void ArchiveCase(string systemCaseId, Object relation)
        {
            APIClientRequest request = APIClientRequest.Get(this, relation);
            request.AddPathParam("systemCaseId", systemCaseId);
            // No body is passed; with an empty payload SignRequest signs only target, host and
            // date, so the attribute's content type is not part of the signature.
            request.FetchStatusCode();
        }

        [APIClientRequest("DELETE", "/{version}/cases/{systemCaseId}/archive", "application/json", RequestLogLevel.EveryRequest, SignRequest = true)]
        public void UnArchiveCase(string systemCaseId, Object relation)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("systemCaseId", systemCaseId);
            request.FetchStatusCode();
        }

        /// <summary>
        /// Retrieves the last 10 screening results of an existing case
        /// </summary>
        [APIClientRequest("GET", "/{version}/cases/{systemCaseId}/results", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public @case.Result[] GetCaseResults(string systemCaseId, Object interfaceRelation)
        {
            APIClientRequest request = APIClientRequest.Get(this, interfaceRelation);
            request.AddPathParam("systemCaseId", systemCaseId);
            return request.FetchJsonObject<mimevel.apiclient.worldcheckone.@case.Result[]>();
        }

        /// <summary>
        /// Gets the last 20 audit event displaying. Filtered by date in a post body query
        /// </summary>
        [APIClientRequest("POST", "/{version}/cases/{systemCaseId}/auditEvents", "application/json", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public @case.auditEvent.post.Response QueryAuditEvents(string systemCaseId, Object interfaceRelation, DateTime since)
        {
            // Example of the requested format: yyyy-MM-dd'T'HH:mm:ssZ
            @case.auditEvent.post.Request payload = new @case.auditEvent.post.Request();
            // The query is a text filter. since is written with no time-zone conversion and with T
            // and Z as literal text, so it reads as UTC only if since already is.
            payload.query = "eventDate>'" + since.ToString("yyyy-MM-dd'T'HH:mm:ssZ") + "'";

            APIClientRequest request = APIClientRequest.Get(this, interfaceRelation);
            request.AddPathParam("systemCaseId", systemCaseId);
            return request.FetchJsonObject<@case.auditEvent.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Provides a list of cases that have been updated as a result of Ongoing Screening.
        /// </summary>
        [APIClientRequest("POST", "/{version}/cases/ongoingScreeningUpdates", "application/json", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public mimevel.apiclient.worldcheckone.@case.ongoingScreening.post.Response GetOngoingScreeningUpdates(mimevel.apiclient.worldcheckone.@case.ongoingScreening.post.Request payload)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            return request.FetchJsonObject<mimevel.apiclient.worldcheckone.@case.ongoingScreening.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Adds a case onto an ongoing screening
        /// </summary>
        [APIClientRequest("PUT", "/{version}/cases/{systemCaseId}/ongoingScreening", RequestLogLevel.EveryRequest, SignRequest = true)]
        public int AddCaseToOngoingScreening(string systemCaseId, Object relation)
        {
            // Only this method checks its id before sending: an empty systemCaseId throws
            // APIClientException and no request is made.
            if (mdCommonTools.IsEmpty(systemCaseId))
                throw new APIClientException("empty systemCaseId");

            APIClientRequest request = APIClientRequest.Get(this, relation);
            request.AddPathParam("systemCaseId", systemCaseId);
            // The raw HTTP status code is returned for the caller to judge success.
            return request.FetchStatusCode();
        }

        /// <summary>
        /// Removes an case from an ongoing screening
        /// </summary>
        [APIClientRequest("DELETE", "/{version}/cases/{systemCaseId}/ongoingScreening", RequestLogLevel.EveryRequest, SignRequest = true)]
        public int RemoveCaseFromOngoingScreening(string systemCaseId, Object relation)
        {
            APIClientRequest request = APIClientRequest.Get(this, relation);
            request.AddPathParam("systemCaseId", systemCaseId);
            return request.FetchStatusCode();
        }

        /// <summary>
        /// Queries a case
        /// </summary>
        [APIClientRequest("POST", "/{version}/cases/{systemCaseId}/screeningRequest", RequestLogLevel.EveryRequest, SignRequest = true)]
        public int CreateScreeningRequest(string systemCaseId, Object relation)
        {
            APIClientRequest request = APIClientRequest.Get(this, relation);
            request.AddPathParam("systemCaseId", systemCaseId);
            // A POST with no content type in its attribute; SignRequest checks the content type
            // only for a non-empty payload, so a bodyless call does not throw.
            return request.FetchStatusCode();
        }

        /// <summary>
        /// Retrieves a profile for the given reference
        /// </summary>
        [APIClientRequest("GET", "/{version}/reference/profile/{referenceId}", RequestLogLevel.OnlyErrors, SignRequest = true)]
        public reference.profile.get.Response GetProfile(string referenceId)
        {
            APIClientRequest request = APIClientRequest.Get(this);
            request.AddPathParam("referenceId", referenceId);
            return request.FetchJsonObject<reference.profile.get.Response>();
        }

        /// <summary>
        /// deserializes a api error
        /// </summary>
        public Error[] GetErrors(APIClientException ex)
        {
            try
            {
                // ex.ResponseData is decoded with the client's Encoding and parsed as a JSON array
                // of Error; any exception along the way, such as missing data or text of another
                // shape, yields an empty array instead.
                return APIClientRequest.DeserializeJsonObject<Error[]>(this.Encoding.GetString(ex.ResponseData));
            }
            catch (Exception) { return new Error[] { }; }
        }

        #endregion Client Methods

        #region APIClient Methods

        public override bool IsAvailable()
        {
            // Only the key and the secret are checked, and both must be non-empty, since
            // SignRequest uses them for every signed call.
            return mdCommonTools.IsNotEmpty(this.apiKey) && mdCommonTools.IsNotEmpty(this.apiSecret);
        }

        public override void AddHeadersToRequest(Dictionary<string, string> colHeaders, List<LogHeader> colLogHeaders)
        {
            // The base headers go in first; Dictionary.Add throws if the base call already added
            // Accept or cache-control.
            base.AddHeadersToRequest(colHeaders, colLogHeaders);

            // Each header goes into both the sent headers and the log headers, so the logs match
            // what is sent.
            colHeaders.Add("Accept", "*/*");
            colLogHeaders.Add(new LogHeader("Accept", "*/*"));

            colHeaders.Add("cache-control", "no-cache");
            colLogHeaders.Add(new LogHeader("cache-control", "no-cache"));
        }

        public override string ReplacePathParameters(string basePath)
        {
            // Only {version} is replaced here, e.g. /{version}/groups becomes /v1/groups; other
            // placeholders are filled through AddPathParam.
            return basePath
                .Replace("{version}", API_VERSION);
        }

        #endregion APIClient Methods

        public override void SignRequest(WebRequest request, byte[] payload)
        {
            base.SignRequest(request, payload);

            // One UTC timestamp serves both the signed date line and the request's Date header, so
            // the two always match.
            DateTime now = DateTime.UtcNow;
            request.Timeout = 1000 * 60; // 60 Seconds timeout
            // Format r gives the RFC 1123 form used in HTTP Date headers.
            string strDateHeader = now.ToString("r");

            // Upper case is used for the POST/PUT checks and lower case in the request-target
            // line.
            string strMethod = request.Method.ToUpper();
            string strUri = request.RequestUri.AbsolutePath;
            // For a GET to /v1/groups the lines are (request-target): get /v1/groups, then host:
            // followed by the host, then date: followed by the RFC 1123 time, joined by newlines
            // with no trailing newline.
            string strSigningString = "(request-target): " + strMethod.ToLower() + " " + strUri + "\n";
            strSigningString = strSigningString + "host: " + this.baseUrl.Replace("https://", "") + "\n";
            strSigningString = strSigningString + "date: " + strDateHeader;

            // For POST or PUT with a non-empty body, a newline ends the date line and three parts
            // follow: content-type, content-length as the byte count, and the body decoded as
            // UTF-8; e.g. a 42-byte JSON body adds content-length: 42.
            if (strMethod.Equals("POST") || strMethod.Equals("PUT"))
            {
                if (payload != null && payload.Length > 0)
                {
                    strSigningString = strSigningString + "\n";

                    // A signed body needs a content type from the method's attribute; without one
                    // this throws instead of signing.
                    if (mdCommonTools.IsEmpty(request.ContentType))
                        throw new APIClientException("No Contenttype in Attribute for POST/PUT Request set");
                    strSigningString = strSigningString + "content-type: " + request.ContentType + "\n";
                    strSigningString = strSigningString + "content-length: " + payload.Length + "\n";
                    strSigningString = strSigningString + System.Text.UTF8Encoding.UTF8.GetString(payload);
                }
            }

            // The signature is an HMAC-SHA256 of the signing string, keyed with apiSecret.
            string strSignature = mdCrypto.CreateHashHMACSHA256(apiSecret, strSigningString);
            string strAuthHeader = "Signature keyId=\"" + this.apiKey + "\",algorithm=\"hmac-sha256\",headers=\"(request-target) host date";
            // This condition mirrors the one above, so the headers list names exactly the lines
            // that were signed.
            if (strMethod.Equals("POST") || strMethod.Equals("PUT"))
            {
                if (payload != null && payload.Length > 0)
                {
                    strAuthHeader = strAuthHeader + " content-type content-length";
                }
            }
            // Final shape: Signature keyId="key",algorithm="hmac-sha256",headers="(request-target)
            // host date",signature="sig", with content-type content-length added to headers when a
            // body was signed.
            strAuthHeader = strAuthHeader + "\",signature=\"" + strSignature + "\"";

            ((HttpWebRequest)request).Date = now;

            request.Headers.Add("Authorization", strAuthHeader);
        }

        protected override void Init(Dictionary<string, Object> settings, string subType)
        {
            // Base settings are read first; baseUrl is then overwritten below in every branch.
            base.Init(settings, subType);

            Object value = null;
            // useTestSystem stays false when the key is missing.
            if (settings.TryGetValue(SETTING_USE_TESTSYSTEM, out value))
                this.useTestSystem = mdCommonTypes.MakeBool(value);

            // The base URL depends on useTestSystem and the useOldBaseUrl setting: only the
            // old-URL option picks separate test and live hosts, and otherwise both modes use the
            // same current host.
            if (this.useTestSystem)
            {
                if (settings.ContainsKey("useOldBaseUrl") && mdCommonTypes.MakeBool(settings["useOldBaseUrl"]))
                    this.baseUrl = "https://rms-world-check-one-api-pilot.thomsonreuters.com";
                else
                    this.baseUrl = "https://api-worldcheck.refinitiv.com";
            }
            else
            {
                if (settings.ContainsKey("useOldBaseUrl") && mdCommonTypes.MakeBool(settings["useOldBaseUrl"]))
                    this.baseUrl = "https://rms-world-check-one-api.thomsonreuters.com";
                else
                    this.baseUrl = "https://api-worldcheck.refinitiv.com";
            }

            // Each setting is read only if present; a missing key leaves its field at the default,
            // which is null for strings.
            if (settings.TryGetValue(SETTING_API_KEY, out value))
                this.apiKey = mdCommonTypes.MakeText(value);
            if (settings.TryGetValue(SETTING_API_SECRET, out value))
                this.apiSecret = mdCommonTypes.MakeText(value);
            if (settings.TryGetValue(SETTING_SCREENING_LIST_ID, out value))
                this.screeningListId = mdCommonTypes.MakeText(value);
            if (settings.TryGetValue(SETTING_MATCH_STRENGTH, out value))
                this.matchStrength = mdCommonTypes.MakeText(value);
            if (settings.TryGetValue(SETTING_REQUEST_TIMEOUT, out value))
                this.requestTimeout = mdCommonTypes.MakeInt(value);
            // Values below 10, including 0 when the setting is absent, become 333; e.g. 5 becomes
            // 333 while 30 is kept.
            if (requestTimeout < 10)
                requestTimeout = 333;
        }
    }
}
