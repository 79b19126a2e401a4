using System;
using System.Collections.Generic;
using System.Net;
using System.Text.Json.Serialization;
using System.Text;
using System.Xml.Serialization;
using mimevel.apiclient.rapidmail.recipients.get;
using mimevel.apiclient.rapidmail.recipients.import.post;
using mimevel.apiclient.rapidmail.recipients.list.get;
using mimevel.apiclient.rapidmail.recipients.patch;
using mimevel.apiclient.rapidmail.recipients.post;
using mimevel.common;

namespace mimevel.apiclient.rapidmail;

/// <summary>	Client for RapidMail API. </summary>
public class RapidMailClient : APIClient, mimevel.interfaces.IAPIClient
{
    //properties
    public override string InterfaceName { get { return INTERFACE_NAME; } }

    /// <summary>
    /// Filled in Init with the first '|'-separated part of every non-empty setting value.
    /// </summary>
    protected List<string> lists = new List<string>();

    //constants
    public const string INTERFACE_NAME = "rapidmail";
    /// <summary>
    /// Keys looked up in the settings dictionary passed to the constructor.
    /// </summary>
    public const string SETTING_USE_TESTSYSTEM = "useTestSystem";
    public const string SETTING_USERNAME = "username";
    public const string SETTING_PASSWORD = "password";
    public const string SETTING_DEFAULT_LIST = "defaultList";

    /// <summary>
    /// Put in place of {version} in every request path by ReplacePathParameters.
    /// </summary>
    protected const string API_VERSION = "v1";

    //members
    protected bool useTestSystem = false;
    protected string username = null;
    protected string password = null;
    protected string defaultList = null;

    /// <summary>	Constructor. </summary>
    ///
    /// <param name="settings">  	Options for controlling the operation. </param>
    /// <param name="partnerName">	Name of the partner. </param>
    public RapidMailClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
    {

    }

    //resources
    /// <summary>	Gets a recipient by identifier. </summary>
    ///
    /// <param name="id">	The identifier. </param>
    ///
    /// <returns>	The recipient. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/{version}/recipients/{id}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.get.Response GetRecipientById(object relation, string id)
    {
        // The relation object is handed to the request, which is logged only on errors.
        return APIClientRequest.Get(this, relation)
                               .AddPathParam("id", id)
                               .FetchJsonObject<mimevel.apiclient.rapidmail.recipients.get.Response>();
    }


    /// <summary>	Gets recipient by email. </summary>
    ///
    /// <param name="email">	The email. </param>
    ///
    /// <returns>	The recipient by email. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/{version}/recipients", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.list.get.Response GetRecipientByEMail(string email)
    {
        // The lookup is limited to the default list, so a recipient on another list is not found.
        return APIClientRequest.Get(this)
                               .AddQueryParam("email", email)
                               .AddQueryParam("recipientlist_id", defaultList)
                               .FetchJsonObject<mimevel.apiclient.rapidmail.recipients.list.get.Response>();
    }


    /// <summary>	Gets recipients. </summary>
    ///
    /// <returns>	The recipients. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/{version}/recipients", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.list.get.Response GetRecipients(int count = 100, int page = 1)
    {
        // The count parameter is never sent; only page and the default list go into the query.
        return APIClientRequest.Get(this)
                               .AddQueryParam("page", page)
                               .AddQueryParam("recipientlist_id", defaultList)
                               .FetchJsonObject<mimevel.apiclient.rapidmail.recipients.list.get.Response>();
    }


    /// <summary>	Gets descubscribers. </summary>
    ///
    /// <param name="listId">	Identifier for the list. </param>
    ///
    /// <returns>	The descubscribers. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/{version}/recipients", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.list.get.Response GetDescubscribers(string listId)
    {
        // Lists recipients of the given list with status deleted, which here stands for
        // unsubscribers.
        return APIClientRequest.Get(this)
                               .AddQueryParam("recipientlist_id", listId)
                               .AddQueryParam("status", "deleted")
                               .FetchJsonObject<mimevel.apiclient.rapidmail.recipients.list.get.Response>();
    }


    /// <summary>	Create Recipient. </summary>
    ///
    /// <param name="json">	The json. </param>
    ///
    /// <returns>	A Response. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/{version}/recipients", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.post.Response CreateRecipient(object relation, byte[] json)
    {
        // The raw bytes are sent as body and also decoded as UTF-8 for the log, so they must be
        // UTF-8 text.
        return APIClientRequest.Get(this, relation)
                               .FetchJsonObject<mimevel.apiclient.rapidmail.recipients.post.Response>(json, Encoding.UTF8.GetString(json));
    }


    /// <summary>	Create Recipient. </summary>
    ///
    /// <param name="payload">	The payload. </param>
    ///
    /// <returns>	A Response. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/{version}/recipients", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.post.Response CreateRecipient(object relation, mimevel.apiclient.rapidmail.recipients.post.Request payload)
    {
        // The payload is serialized twice: once as body bytes and once as a log string.
        return APIClientRequest.Get(this, relation)
                               .FetchJsonObject<mimevel.apiclient.rapidmail.recipients.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
    }


    /// <summary>	Patch Recipient. </summary>
    ///
    /// <param name="id">  	The identifier. </param>
    /// <param name="json">	The json. </param>
    ///
    /// <returns>	A Response. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("PATCH", "/{version}/recipients/{id}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.patch.Response UpdateRecipient(object relation, string id, byte[] json)
    {
        // Body bytes are decoded as UTF-8 for logging; non-UTF-8 input would show garbled in the
        // log.
        return APIClientRequest.Get(this, relation)
                               .AddPathParam("id", id)
                               .FetchJsonObject<mimevel.apiclient.rapidmail.recipients.patch.Response>(json, Encoding.UTF8.GetString(json));
    }


    /// <summary>	Patch Recipient. </summary>
    ///
    /// <param name="id">     	The identifier. </param>
    /// <param name="payload">	The payload. </param>
    ///
    /// <returns>	A Response. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("PATCH", "/{version}/recipients{0}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.patch.Response UpdateRecipient(object relation, string id, mimevel.apiclient.rapidmail.recipients.post.Request payload)
    {
        // Serializes and calls the byte overload, so the request path and logging of that overload
        // apply.
        return UpdateRecipient(relation, id, SerializeObjectToJson(payload));
    }


    /// <summary>	Deletes the recipient described by id. </summary>
    ///
    /// <param name="id">	The identifier. </param>
    ///
    /// <returns>	A Response. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("DELETE", "/{version}/recipients/{id}", RequestLogLevel.EveryRequest, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.get.Response DeleteRecipient(object relation, string id)
    {
        // The reply is read as a single recipient, like the get by id.
        return APIClientRequest.Get(this, relation)
                               .AddPathParam("id", id)
                               .FetchJsonObject<mimevel.apiclient.rapidmail.recipients.get.Response>();
    }


    /// <summary>	Import Recipients. </summary>
    ///
    /// <param name="csv">      	The csv content. </param>
    /// <param name="queryArgs">	The query arguments. </param>
    ///
    /// <returns>	A Response. </returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/{version}/recipients/import", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
    public mimevel.apiclient.rapidmail.recipients.import.post.Response ImportRecipients(byte[] csv, Dictionary<string, string> queryArgs)
    {
        // A null queryArgs sends the import with no query parameters.
        APIClientRequest req = APIClientRequest.Get(this);
        if (queryArgs != null)
        {
            foreach (KeyValuePair<string, string> keypair in queryArgs)
            {
                // Each pair is appended in dictionary order; duplicate keys cannot occur in a
                // dictionary.
                req = req.AddQueryParam(keypair.Key, keypair.Value);
            }
        }
        // The CSV bytes are the body as is, and are decoded as UTF-8 for the log.
        return req.FetchJsonObject<mimevel.apiclient.rapidmail.recipients.import.post.Response>(csv, Encoding.UTF8.GetString(csv));
    }


    //methods
    public override bool IsAvailable()
    {
        // Needs all three of username, password and default list; the test system flag is not
        // checked.
        return (username.IsNotEmpty() && password.IsNotEmpty() && defaultList.IsNotEmpty());
    }

    /// <summary>	Adds any required headers to request. </summary>
    ///
    /// <param name="colHeaders">		The col headers. </param>
    /// <param name="colLogHeaders">	The col log headers. </param>
    public override void AddHeadersToRequest(Dictionary<string, string> colHeaders, List<LogHeader> colLogHeaders)
    {
        // Only Accept is added here; authentication is added in AddAuthToRequest.
        colHeaders.Add("Accept", MEDIATYPE_APPLICATION_JSON);
        colLogHeaders.Add(new LogHeader("Accept", MEDIATYPE_APPLICATION_JSON));
    }

    /// <summary>	Adds an authentification to request. </summary>
    ///
    /// <param name="request">	The request. </param>
    public override void AddAuthToRequest(WebRequest request)
    {
        // Basic authentication built from the configured username and password.
        AddBasicAuthToRequest(request, username, password);
    }


    public override string ReplacePathParameters(string basePath)
    {
        // Only {version} is replaced; {id} is filled by AddPathParam on each request.
        basePath = basePath.Replace("{version}", API_VERSION);
        return basePath;
    }


    protected override void Init(Dictionary<string, object> settings, string partnerName)
    {
        // The base Init runs first, so the values set below override anything it set.
        base.Init(settings, partnerName);
        object tmp = null;

        // The base URL is fixed, whatever the useTestSystem setting holds.
        baseUrl = "https://apiv3.emailsys.net";

        // Each setting is read only when present; a missing key leaves the field's start value.
        if (settings.TryGetValue(SETTING_USE_TESTSYSTEM, out tmp))
        {
            useTestSystem = tmp.MakeBool();
        }

        if (settings.TryGetValue(SETTING_USERNAME, out tmp))
        {
            username = tmp.MakeText();
        }

        if (settings.TryGetValue(SETTING_PASSWORD, out tmp))
        {
            password = tmp.MakeText();
        }

        if (settings.TryGetValue(SETTING_DEFAULT_LIST, out tmp))
        {
            defaultList = tmp.MakeText();
        }
        //Get Lists (and NLs)
        foreach (KeyValuePair<string, object> entry in settings)
        {
            // Every setting value is scanned, not only list entries, so credentials and flags end
            // up here too. Example: "123|News" adds "123".
            if (entry.Value.MakeText().IsNotEmpty())
            {
                lists.Add(entry.Value.MakeText().Split('|')[0]);
            }
        }
    }
}
