/*
 * Wraps the Campaign Monitor REST API for lists, subscribers and transactional smart emails on top
 * of the shared APIClient base. Each attributed method builds its request through
 * APIClientRequest.Get, adds path and query parameters, and fetches either a typed JSON object or
 * the raw response string. The attribute on each method carries the HTTP verb, path template,
 * optional content type, log level and auth flag. ReplacePathParameters fills the version and
 * format placeholders in those templates, and AddAuthToRequest adds basic auth from the password.
 * Typed overloads serialize their payload to JSON bytes and hand it to the byte[] overloads. Init
 * loads the credentials and list IDs from the settings dictionary, and IsAvailable checks that
 * both credentials are present.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text;

using mimevel.common;
using mimevel.interfaces;

namespace mimevel.apiclient.campaignmonitor
{
    /// <summary>
    /// Registered under the interface name campaignmonitor. It takes baseUrl, Encoding and the JSON
    /// serialization helpers from the APIClient base.
    /// </summary>
    public class CampaignMonitorClient : APIClient, IAPIClient
    {
        public const string INTERFACE_NAME = "campaignmonitor";
        public override string InterfaceName { get { return INTERFACE_NAME; } }

        /// <summary>
        /// Keys that Init looks up in the settings dictionary; any of them may be absent.
        /// </summary>
        public const string SETTING_USE_TESTSYSTEM = "useTestSystem";
        public const string SETTING_USERNAME = "username";
        public const string SETTING_PASSWORD = "password";
        public const string SETTING_DEFAULT_LIST = "defaultList";

        /// <summary>
        /// Init fills this with the text before the first '|' of each non-empty setting value.
        /// </summary>
        protected List<string> lists = new List<string>();

        protected const string API_VERSION = "v3.3";
        protected const string API_ENDING_JSON = "json";

        protected bool useTestSystem;
        /// <summary>
        /// Also used as the clientId path segment in GetClientLists.
        /// </summary>
        protected string username;
        /// <summary>
        /// The API key. AddAuthToRequest sends it through basic auth, and IsAvailable requires it
        /// to be non-empty.
        /// </summary>
        protected string password;
        protected string defaultList;

        public CampaignMonitorClient(Dictionary<string, object> settings, string partnerName)
            : base(settings, partnerName)
        {
        }
        /// <summary>
        /// NoInlining keeps each attributed method as its own call frame at run time, so it is
        /// never folded into its caller. Here the attribute asks for a GET, logging only on errors,
        /// and authentication.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/{version}/clients/{clientId}/lists.{data-version}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public campaignmonitor.clients.list.get.Response[] GetClientLists()
        {
            var api = APIClientRequest.Get(this);
            // The client ID in the path comes from the username setting, not from a parameter.
            api.AddPathParam("clientId", this.username);

            // The endpoint answers with a JSON array, so the target type is an array of list
            // entries.
            var response = api.FetchJsonObject<campaignmonitor.clients.list.get.Response[]>();
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/{version}/lists/{listId}/active.{data-version}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public lists.active.get.Response GetActiveSubscribers(string listId, int? pagenumber, int? pageSize)
        {
            var api = APIClientRequest.Get(this);
            api.AddPathParam("listId", listId);
            // Paging values are added only when given. A null leaves page or pagesize out of the
            // query completely.
            if (pagenumber.HasValue) api.AddQueryParam("page", pagenumber, false);
            if (pageSize.HasValue) api.AddQueryParam("pagesize", pageSize, false);
            var response = api.FetchJsonObject<lists.active.get.Response>();
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/{version}/lists/{listId}/unsubscribed.{data-version}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public lists.unsubscribed.get.Response GetDesubscribers(string listId, int? pagenumber, int? pageSize, DateTime? since)
        {
            var api = APIClientRequest.Get(this);
            api.AddPathParam("listId", listId);
            if (pagenumber.HasValue) api.AddQueryParam("page", pagenumber, false);
            if (pageSize.HasValue) api.AddQueryParam("pagesize", pageSize, false);
            // The since value is sent as year-month-day text and the time of day is dropped, so
            // any two times on the same day give the same parameter.
            if (since.HasValue) api.AddQueryParam("date", since.Value.ToString("yyyy-MM-dd"), false);
            var response = api.FetchJsonObject<lists.unsubscribed.get.Response>();
            return response;
        }

        /// <summary>
        /// Unlike the list reads, this lookup is logged on every request and declares a JSON
        /// content type.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/{version}/subscribers/{listId}.{data-version}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public subscribers.get.Response GetSubscriber(string listId, string emailAddress)
        {
            var api = APIClientRequest.Get(this);
            api.AddPathParam("listId", listId);
            // The subscriber is chosen by the email query parameter, while the list is chosen by
            // the path.
            api.AddQueryParam("email", emailAddress, false);
            var response = api.FetchJsonObject<subscribers.get.Response>();
            return response;
        }

        public string AddSubscriber(object relation, string listId, subscribers.post.Request payload)
        {
            // Serializes the typed body to JSON bytes and delegates to the byte[] overload, so
            // both entry points send the same request.
            return this.AddSubscriber(relation, listId, this.SerializeObjectToJson(payload));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/{version}/subscribers/{listId}.{data-version}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public string AddSubscriber(object relation, string listId, byte[] payload)
        {
            // Write calls pass relation into the request. The reads, ImportSubscribers and
            // SendSmartEmail do not.
            var api = APIClientRequest.Get(this, relation);
            api.AddPathParam("listId", listId);
            // The body is sent as bytes. The same bytes, decoded with the client's Encoding, are
            // passed as a second, text form. The raw response text is returned without parsing.
            var response = api.FetchString(payload, this.Encoding.GetString(payload));
            return response;
        }

        public string UpdateSubscriber(object relation, string listId, string email, subscribers.put.Request payload)
        {
            return this.UpdateSubscriber(relation, listId, email, this.SerializeObjectToJson(payload));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("PUT", "/{version}/subscribers/{listId}.{data-version}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public string UpdateSubscriber(object relation, string listId, string email, byte[] payload)
        {
            var api = APIClientRequest.Get(this, relation);
            api.AddPathParam("listId", listId);
            // The listId path segment and the email query parameter together select the subscriber
            // whose record the body replaces.
            api.AddQueryParam("email", email, false);
            var response = api.FetchString(payload, this.Encoding.GetString(payload));
            return response;
        }

        /// <summary>
        /// DELETE carries no body and its attribute names no content type, so FetchString is called
        /// without arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("DELETE", "/{version}/subscribers/{listId}.{data-version}", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public string DeleteSubscriber(object relation, string listId, string email)
        {
            var api = APIClientRequest.Get(this, relation);
            api.AddPathParam("listId", listId);
            api.AddQueryParam("email", email, false);
            var response = api.FetchString();
            return response;
        }

        /// <summary>
        /// Here the subscriber to remove is named inside the body. UpdateSubscriber and
        /// DeleteSubscriber use the email query parameter instead.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/{version}/subscribers/{listId}/unsubscribe.{data-version}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public string DesubscribeSubscriber(object relation, string listId, byte[] payload)
        {
            var api = APIClientRequest.Get(this, relation);
            api.AddPathParam("listId", listId);
            var response = api.FetchString(payload, this.Encoding.GetString(payload));
            return response;
        }

        public string DesubscribeSubscriber(object relation, string listId, subscribers.unsubscribe.post.Request payload)
        {
            return this.DesubscribeSubscriber(relation, listId, this.SerializeObjectToJson(payload));
        }

        /// <summary>
        /// Import has only a byte[] entry point, so callers must serialize the import request
        /// themselves. No relation is passed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/{version}/subscribers/{listId}/import.{data-version}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public string ImportSubscribers(string listId, byte[] payload)
        {
            var api = APIClientRequest.Get(this);
            api.AddPathParam("listId", listId);
            var response = api.FetchString(payload, this.Encoding.GetString(payload));
            return response;
        }

        /// <summary>
        /// This template has no .{data-version} suffix, so ReplacePathParameters fills only the
        /// version segment.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/{version}/transactional/smartEmail/{smartEmailID}/send", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public transactional.smartEmail.post.Response[] SendSmartEmail(string smartEmailID, transactional.smartEmail.post.Request payload)
        {
            var api = APIClientRequest.Get(this);
            api.AddPathParam("smartEmailID", smartEmailID);
            // The payload is serialized twice: once to bytes for the body and once to a string for
            // the text form. The JSON array of per-recipient results is then deserialized.
            var response = api.FetchJsonObject<transactional.smartEmail.post.Response[]>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
            return response;
        }

        /// <summary>
        /// Needs the username (the client ID in the paths) and the password (the API key).
        /// </summary>
        public override bool IsAvailable()
        {
            return mdCommonTools.IsNotEmpty(username) && mdCommonTools.IsNotEmpty(password);
        }

        public override void AddAuthToRequest(WebRequest request)
        {
            // Only the password and null are passed to the base helper; username plays no part in
            // authentication here.
            this.AddBasicAuthToRequest(request, password, null);
        }

        public override string ReplacePathParameters(string basePath)
        {
            // Example: /{version}/lists/{listId}/active.{data-version} becomes
            // /v3.3/lists/{listId}/active.json. Other placeholders such as {listId} are left
            // untouched.
            basePath = basePath.Replace("{version}", CampaignMonitorClient.API_VERSION);
            basePath = basePath.Replace("{data-version}", CampaignMonitorClient.API_ENDING_JSON);
            return basePath;
        }

        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            // Base initialization runs first, so the fixed baseUrl and the settings read below
            // override anything it set on these fields.
            base.Init(settings, partnerName);

            object setting;

            // Fixed address; none of the settings changes it.
            this.baseUrl = "https://api.createsend.com/api/";

            // Each key is optional. A missing key leaves its field at its default, which is false
            // for the flag and null for the strings.
            if (settings.TryGetValue(CampaignMonitorClient.SETTING_USE_TESTSYSTEM, out setting))
                this.useTestSystem = mdCommonTypes.MakeBool(setting);

            if (settings.TryGetValue(CampaignMonitorClient.SETTING_USERNAME, out setting))
                this.username = mdCommonTypes.MakeText(setting);

            if (settings.TryGetValue(CampaignMonitorClient.SETTING_PASSWORD, out setting))
                this.password = mdCommonTypes.MakeText(setting);

            if (settings.TryGetValue(CampaignMonitorClient.SETTING_DEFAULT_LIST, out setting))
                this.defaultList = mdCommonTypes.MakeText(setting);

            // Every entry is visited, credential keys included, not only list settings. Each value
            // that converts to non-empty text adds its part before the first '|'. For example,
            // abc123|Newsletter adds abc123, and a value without '|' is added whole. The list is
            // not cleared first, so entries already in it stay.
            foreach (KeyValuePair<string, object> entry in settings)
            {
                if (mdCommonTools.IsNotEmpty(mdCommonTypes.MakeText(entry.Value)))
                {
                    this.lists.Add(mdCommonTypes.MakeText(entry.Value).Split('|')[0]);
                }
            }
        }
    }
}
