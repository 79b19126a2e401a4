/*
 * Calls an Azure-hosted OpenAI chat completion deployment through the shared APIClient request
 * machinery. Init reads resource name, API key, user name, deployment name and API version from
 * the settings, then builds the host from the resource name. ReplacePathParameters fills the
 * deployment name into the request path. ChatCompletion adds the api-version query parameter and
 * posts the serialized Request. AddHeadersToRequest adds the key header and, when set, the user
 * header.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text.Json.Nodes;
using System.Web;
using mimevel.apiclient.openai.models;
using mimevel.apiclient.openai.openai.deployments.chat.completions;
using mimevel.common;

namespace mimevel.apiclient.openai;

public class OpenAIClient : APIClient, mimevel.interfaces.IAPIClient
{
    //constants
    public const string INTERFACE_NAME = "OpenAI";
    /// <summary>
    /// Settings keys that Init looks up.
    /// </summary>
    public const string SETTING_RESOURCE_NAME = "resource_name";
    public const string SETTING_API_KEY = "api_key";
    public const string SETTING_USERNAME = "username";
    public const string SETTING_DEPLOYMENT_NAME = "deployment_name";
    public const string SETTING_API_VERSION = "api_version";

    //properties
    public override string InterfaceName { get { return INTERFACE_NAME; } }

    /// <summary>
    /// Each field stays null unless Init finds its key in the settings.
    /// </summary>
    protected string resourceName = null;
    protected string apiKey = null;
    protected string username = null;
    protected string deploymentName = null;
    protected string apiVersion = null;


    /// <summary>	Constructor. </summary>
    ///
    /// <param name="settings">  	Options for controlling the operation. </param>
    /// <param name="partnerName">	Name of the partner. </param>
    public OpenAIClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
    {

    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/openai/deployments/{DEPLOYMENT-NAME}/chat/completions", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public Response ChatCompletion(Request payload)
    {
        // The payload is serialized twice, as JSON bytes and as a JSON string, and both are handed
        // to FetchJsonObject.
        return APIClientRequest.Get(this)
                                .AddQueryParam("api-version", this.apiVersion)
                                .FetchJsonObject<Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
    }

    public override bool IsAvailable()
    {
        // All five settings must be non-empty, username included, although AddHeadersToRequest
        // treats username as optional.
        return (resourceName.IsNotEmpty() && apiKey.IsNotEmpty() && username.IsNotEmpty() && deploymentName.IsNotEmpty() && apiVersion.IsNotEmpty());
    }

    /// <summary>	Adds any required headers to request. </summary>
    ///
    /// <param name="colHeaders">		The col headers. </param>
    /// <param name="colLogHeaders">	The col log headers. </param>
    public override void AddHeadersToRequest(Dictionary<string, string> colHeaders, List<LogHeader> colLogHeaders)
    {
        base.AddHeadersToRequest(colHeaders, colLogHeaders);

        // The real key goes on the request while the logged copy is masked. Dictionary.Add throws
        // if a header of that name is already present.
        colHeaders.Add("api-key", this.apiKey);
        colLogHeaders.Add(new LogHeader("api-key", "XXXXXXXXXX"));

        if (username.IsNotEmpty())
        {
            colHeaders.Add("user", this.username);
            colLogHeaders.Add(new LogHeader("user", this.username));
        }
    }

    public override string ReplacePathParameters(string basePath)
    {
        // For example, deployment chat1 turns
        // /openai/deployments/{DEPLOYMENT-NAME}/chat/completions into
        // /openai/deployments/chat1/chat/completions.
        basePath = basePath.Replace("{DEPLOYMENT-NAME}", deploymentName);

        return basePath;
    }

    protected override void Init(Dictionary<string, object> settings, string subType)
    {
        // Base Init runs first; baseUrl is set last, once resourceName has been read.
        base.Init(settings, subType);

        object tmp;

        if (settings.TryGetValue(SETTING_API_KEY, out tmp))
        {
            apiKey = tmp.MakeText();
        }

        if (settings.TryGetValue(SETTING_RESOURCE_NAME, out tmp))
        {
            resourceName = tmp.MakeText();
        }

        if (settings.TryGetValue(SETTING_USERNAME, out tmp))
        {
            username = tmp.MakeText();
        }

        if (settings.TryGetValue(SETTING_DEPLOYMENT_NAME, out tmp))
        {
            deploymentName = tmp.MakeText();
        }

        if (settings.TryGetValue(SETTING_API_VERSION, out tmp))
        {
            apiVersion = tmp.MakeText();
        }

        baseUrl = "https://" + this.resourceName + ".openai.azure.com";
    }

}
