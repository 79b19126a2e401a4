/*
 * Wraps the server's backoffice REST API with one method per endpoint and authenticates with a
 * bearer token that a caller-supplied delegate produces. Each endpoint method carries its verb,
 * path template, content type, auth need and log level in an APIClientRequest attribute. It gets a
 * request object for this client, fills in path placeholders and query parameters, then fetches a
 * status code, text, bytes or a JSON object. Token state lives in JwtToken and Expiration:
 * Authenticate sets both, CheckAndRenewAuth calls it when the token is empty or close to expiry,
 * and AddAuthToRequest attaches whatever token is current. Init reads the server address from
 * settings into baseUrl.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Runtime.CompilerServices;
using mimevel.common;

namespace mimevel.apiclient.mimevelLive;

/// <summary>
/// Builds on APIClient, which supplies baseUrl, the JSON serialization helpers and
/// AddBearerAuthToRequest that the methods below call.
/// </summary>
public class MimevelLiveClient : APIClient, IAPIClient
{
    public const string SETTING_SERVER_ADDRESS = "ServerAddress";
    public const string INTERFACE_NAME = "MimevelLive";
    /// <summary>
    /// Seconds that Authenticate adds to the current local time to get Expiration, so a token gets
    /// a one-hour window.
    /// </summary>
    public const int JWT_TOKEN_VALIDITY_SECONDS = 3600;

    /// <summary>
    /// The base constructor runs before the body here, so GenerateToken is still null for any code
    /// reached from the base constructor.
    /// </summary>
    public MimevelLiveClient(Dictionary<string, object> settings, string partnerName, Func<DateTime, string> generateToken) :
        base(settings, partnerName)
    {
        GenerateToken = generateToken;
    }

    /// <summary>
    /// Receives the expiration instant and returns the token text; only Authenticate calls it.
    /// </summary>
    protected Func<DateTime, string> GenerateToken { get; set; }
    /// <summary>
    /// Null until Authenticate first runs.
    /// </summary>
    protected string? JwtToken { get; set; }

    /// <summary>
    ///     DateTime at which the token has expired and a new authentication is needed.
    /// </summary>
    protected DateTime Expiration { get; set; }

    /// <summary>
    /// Fixed value; it does not depend on settings or partner name.
    /// </summary>
    public override string InterfaceName
    {
        get { return INTERFACE_NAME; }
    }


    #region REST methods

    /// <summary>
    /// The verb, path, content type, auth flag and log level of each call are given only in its
    /// attribute, because APIClientRequest.Get receives just the client. NoInlining keeps each
    /// endpoint method as its own frame at run time, and every method in this region follows this
    /// same pattern.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/system/cache/refresh", "application/json", true, RequestLogLevel.OnlyErrors)]
    public int RefreshCache(backoffice.api.v1.system.cache.RefreshCacheType cache)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        // An enum's ToString gives the member name, so the query value is the name text, not its
        // number.
        request.AddQueryParam("cacheType", cache.ToString());
        return request.FetchStatusCode();
    }

    /// <summary>
    /// The path order here is entity, owner, id, while NextCounterValue takes owner before entity,
    /// so the argument order differs between the two.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/system/changenotify/{entity}/{owner}/{id}", "application/json", true,
        RequestLogLevel.OnlyErrors)]
    public int ChangeNotify(string entity, string owner, string id)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("entity", entity);
        request.AddPathParam("owner", owner);
        request.AddPathParam("id", id);
        return request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/system/cache/user/{userId}/rights/reload", "application/json", true, RequestLogLevel.OnlyErrors)]
    public int ReloadRights(string user)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        // The parameter user fills the {userId} placeholder, and the name passed to AddPathParam
        // must match the braces in the attribute's path.
        request.AddPathParam("userId", user);
        return request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/search", "application/json", true, RequestLogLevel.OnlyErrors)]
    public @get.Response Search(string query)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddQueryParam("query", query);
        // The ! only silences the compiler's nullable warning and adds no check, so a null result
        // reaches the caller as null.
        return request.FetchJsonObject<@get.Response>()!;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/system/cache/clear", "application/json", true, RequestLogLevel.OnlyErrors)]
    public void ClearCache(string table)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddQueryParam("table", table);
        // The status code is fetched and discarded, so the caller cannot see whether the clear
        // succeeded.
        request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/system/counter/nextvalue/{owner}/{entity}", "application/json", true,
        RequestLogLevel.OnlyErrors)]
    public string? NextCounterValue(string owner, string entity)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("owner", owner);
        request.AddPathParam("entity", entity);
        // Returns the response body as text; the return type allows null.
        return request.FetchString();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/system/script/validate", "text/plain", true, RequestLogLevel.OnlyErrors)]
    public backoffice.api.v1.system.script.validate.post.Response ValidateScript(string code)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        // The raw script is the body, which is why the attribute names text/plain. The bytes from
        // Encoding.GetBytes form the body, and the original string is passed alongside them, the
        // same two-form pattern the JSON payload methods use.
        return request.FetchJsonObject<backoffice.api.v1.system.script.validate.post.Response>(Encoding.GetBytes(code), code)!;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/system/frontdesk/support/otp-login", "application/json", true,
        RequestLogLevel.OnlyErrors)]
    public backoffice.api.v1.system.frontdesk.support.otp_login.post.Response GetFrontdeskOtpLoginToken(
        backoffice.api.v1.system.frontdesk.support.otp_login.post.Request payload)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        // The payload is serialized twice for one request: once to bytes and once to a string.
        return request.FetchJsonObject<backoffice.api.v1.system.frontdesk.support.otp_login.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload))!;
    }

    /// <summary>
    /// This is the only endpoint here marked AuthNeeded = false, and it names no content type.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/info/env", RequestLogLevel.OnlyErrors, AuthNeeded = false)]
    public backoffice.api.v1.info.env.get.Response GetEnvironmentInfo()
    {
        APIClientRequest request = APIClientRequest.Get(this);
        return request.FetchJsonObject<backoffice.api.v1.info.env.get.Response>()!;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/queries", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.queries.get.Response GetQueries()
    {
        APIClientRequest request = APIClientRequest.Get(this);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.queries.get.Response>()!;
    }

    /// <summary>
    /// The placeholder is spelled query-Id here, while PostAllowedTemplates and
    /// DeleteAllowedTemplates use queryId. Each AddPathParam name must match its own attribute.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/queries/{query-Id}/allowed-templates",
        RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.queries.allowed_templates.get.Response GetAllowedTemplates(string queryId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("query-Id", queryId);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.queries.allowed_templates.get.Response>()!;
    }

    /// <summary>
    /// The route segment is snapshots, although the types come from the data_containers namespace.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/snapshots", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.data_containers.get.Response GetDataContainers()
    {
        APIClientRequest request = APIClientRequest.Get(this);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.data_containers.get.Response>()!;
    }

    /// <summary>
    /// The created result is read into the same get.Response type that GetDataContainers returns.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/outputpro/snapshots", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.data_containers.get.Response CreateDataContainers(
        backoffice.api.v1.outputpro.data_containers.post.Request payload)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.data_containers.get.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload))!;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/outputpro/print/tasks", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.print.tasks.post.Response CreateTask(
        backoffice.api.v1.outputpro.print.tasks.post.Request payload)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.print.tasks.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload))!;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/print/tasks", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.print.tasks.get.Response GetTasks(string templateId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddQueryParam("templateId", templateId);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.print.tasks.get.Response>()!;
    }

    /// <summary>
    /// A single task is read into the post.Response type that CreateTask returns.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/print/tasks/{taskId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.print.tasks.post.Response GetTask(string taskId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.print.tasks.post.Response>()!;
    }

    /// <summary>
    /// A GET on the /edit path returns the document as text; UpdateDocument PUTs to this same path.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/containers/{containerId}/documents/{fileId}/edit", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public string? GetDocument(string taskId, string containerId, string fileId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        request.AddPathParam("containerId", containerId);
        request.AddPathParam("fileId", fileId);
        return request.FetchString();
    }

    /// <summary>
    /// Only the status code comes back; the request body is the serialized payload.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("PUT", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/containers/{containerId}/documents/{fileId}/edit", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int UpdateDocument(string taskId, string containerId, string fileId, backoffice.api.v1.outputpro.print.tasks.containers.documents.edit.put.Request payload)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        request.AddPathParam("containerId", containerId);
        request.AddPathParam("fileId", fileId);
        return request.FetchStatusCode(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
    }
    
    /// <summary>
    /// Returns the raw bytes from FetchBinary for the container as a whole, with no file id.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/containers/{containerId}/result-document", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public byte[] GetResultDocument(string taskId, string containerId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        request.AddPathParam("containerId", containerId);
        return request.FetchBinary();
    }

    /// <summary>
    /// Uses the DeleteDocument path without the /edit suffix that GetDocument uses, and returns
    /// bytes.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/containers/{containerId}/documents/{fileId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public byte[] GetGeneratedDocument(string taskId, string containerId, string fileId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        request.AddPathParam("containerId", containerId);
        request.AddPathParam("fileId", fileId);
        return request.FetchBinary();
    }
    
    /// <summary>
    /// A POST with no content type; no body argument is passed, so only the task id in the path is
    /// sent.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/generate-documents", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int GenerateDocuments(string taskId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        return request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/snapshots/{containerId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.data_containers.get.DataContainerInfoResponse GetDataContainerDetails(string containerId, int offset, int limit)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("containerId", containerId);
        // Uses the int overload of AddQueryParam, while the other calls pass strings.
        request.AddQueryParam("offset", offset);
        request.AddQueryParam("limit", limit);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.data_containers.get.DataContainerInfoResponse>()!;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/archive", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.print.tasks.archive.post.Response ArchivePrintTask(string taskId, backoffice.api.v1.outputpro.print.tasks.archive.post.Request payload)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.print.tasks.archive.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload))!;
    }

    /// <summary>
    /// Same shape as GenerateDocuments: a POST that carries only the task id.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/print", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int PrintingPrintTask(string taskId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        return request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("DELETE", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/containers/{containerId}/documents/{fileId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int DeleteDocument(string taskId, string containerId, string fileId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        request.AddPathParam("containerId", containerId);
        request.AddPathParam("fileId", fileId);
        return request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/templates/{templateId}/file", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public byte[] GetTemplateFile(string templateId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("templateId", templateId);
        return request.FetchBinary();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("DELETE", "/backoffice/api/v1/outputpro/snapshots/{containerId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int DeleteDataContainer(string containerId, bool fullDelete)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("containerId", containerId);
        // bool.ToString yields True or False with a capital first letter, so the query reads
        // fullDelete=True or fullDelete=False.
        request.AddQueryParam("fullDelete", fullDelete.ToString());
        return request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("DELETE", "/backoffice/api/v1/outputpro/print/tasks/{taskId}/containers/{containerId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int DeletePrintContainer(string taskId, string containerId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        request.AddPathParam("containerId", containerId);
        return request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("DELETE", "/backoffice/api/v1/outputpro/print/tasks/{taskId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int DeletePrintTask(string taskId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("taskId", taskId);
        return request.FetchStatusCode();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("GET", "/backoffice/api/v1/outputpro/templates/{templateId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public backoffice.api.v1.outputpro.templates.@get.Response GetTemplateDetails(string templateId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("templateId", templateId);
        return request.FetchJsonObject<backoffice.api.v1.outputpro.templates.@get.Response>()!;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/backoffice/api/v1/outputpro/queries/{queryId}/allowed-templates", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int PostAllowedTemplates(string queryId, backoffice.api.v1.outputpro.queries.allowed_templates.post.Request payload)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("queryId", queryId);
        // Sends the payload as JSON and returns only the status code.
        return request.FetchStatusCode(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("DELETE", "/backoffice/api/v1/outputpro/queries/{queryId}/allowed-templates/{templateId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public int DeleteAllowedTemplates(string queryId, string templateId)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("queryId", queryId);
        request.AddPathParam("templateId", templateId);
        return request.FetchStatusCode();
    }


    #endregion

    #region Auth

    /// <summary>
    /// Runs the base auth first, then adds the bearer header from JwtToken as it stands. It does
    /// not renew the token, so CheckAndRenewAuth must have run for the value to be current.
    /// </summary>
    public override void AddAuthToRequest(WebRequest request)
    {
        base.AddAuthToRequest(request);
        AddBearerAuthToRequest(request, JwtToken);
    }

    /// <summary>
    /// Renews when the token is empty or expires within the next 60 seconds. If Authenticate ran at
    /// time T, Expiration is T+3600. A check at T+3541 computes T+3601, which is later than T+3600,
    /// so it renews. A check at T+3540 computes exactly T+3600, which is not greater, so it keeps
    /// the token.
    /// </summary>
    public override void CheckAndRenewAuth()
    {
        base.CheckAndRenewAuth();
        if (mdCommonTools.IsEmpty(JwtToken) ||
            DateTime.Now.AddSeconds(60) > Expiration)
        {
            Authenticate();
        }
    }

    /// <summary>
    /// Expiration is set first and then passed to the delegate, so the local renewal check and the
    /// token are built from the same instant. Both use DateTime.Now, the local clock.
    /// </summary>
    public void Authenticate()
    {
        Expiration = DateTime.Now.AddSeconds(JWT_TOKEN_VALIDITY_SECONDS);
        JwtToken = GenerateToken(Expiration);
    }

    #endregion


    /// <summary>
    /// After base.Init runs, a ServerAddress setting replaces baseUrl with its text form; without
    /// that setting, baseUrl keeps whatever base.Init left.
    /// </summary>
    protected override void Init(Dictionary<string, object> settings, string? subType)
    {
        base.Init(settings, subType);
        if (settings.TryGetValue(SETTING_SERVER_ADDRESS, out object? serverAddress))
        {
            baseUrl = mdCommonTypes.MakeText(serverAddress);
        }
    }

    /// <summary>
    /// Reports availability without any check of the server or settings.
    /// </summary>
    public override bool IsAvailable()
    {
        return true;
    }
}
