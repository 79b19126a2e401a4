/*
 * Client for a register web API. It logs in with user and password to get a bearer token, then
 * adds that token and a manufacturer API key header to its requests. It offers entity search, view
 * requests and document orders. Init picks the test or production base URL and a default API key
 * from settings, then lets explicit settings override them. access_token and access_token_expires
 * are state shared between Authentication, CheckAndRenewAuth and AddAuthToRequest. A document is
 * fetched through view request, status, basket order, basket status and finally the binary
 * download.
 */
using System;
using System.Collections.Generic;
using mimevel.common;
using mimevel.interfaces;
using Response = mimevel.apiclient.transparenzregister.trindex.api.legalEntities.get.Response;

namespace mimevel.apiclient.transparenzregister;

public class TransparenzregisterClient : APIClient, IAPIClient
{
    protected const string URL_TEST = "https://test2.api.transparenzregister.de";
    protected const string URL_PROD = "https://prod.api.transparenzregister.de";
    /// <summary>
    /// Hides the base class member of the same name; InterfaceName returns this value.
    /// </summary>
    public new const string INTERFACE_NAME = "Transparenzregister";
    public const string HEADER_MANUFACTURER_API_KEY = "MANUFACTURER-API-KEY";

    private const string API_KEY_TEST_SYSTEM = "YOUR_TEST_SYSTEM_API_KEY";
    private const string API_KEY_PROD_SYSTEM = "YOUR_PROD_SYSTEM_API_KEY";

    public const string SETTING_USE_TEST_SYSTEM = "useTestSystem";
    public const string SETTING_USER = "user";
    public const string SETTING_PASSWORD = "password";
    public const string SETTING_API_KEY = "apiKey";

    protected string apiKey;
    protected string user;
    protected string password;
    /// <summary>
    /// Stays false when the setting is absent, which makes Init choose production.
    /// </summary>
    protected bool useTestSystem;

    /// <summary>
    /// Bearer token from the last login; it stays empty until Authentication runs, and while empty
    /// CheckAndRenewAuth logs in.
    /// </summary>
    protected string access_token;
    /// <summary>
    /// MinValue makes the first CheckAndRenewAuth treat the token as expired, even if one were
    /// already set.
    /// </summary>
    protected DateTime access_token_expires = DateTime.MinValue;

    public TransparenzregisterClient(Dictionary<string, object> settings, string partnerName)
        : base(settings, partnerName) { }

    #region Functions from APIClient

    public override string InterfaceName
    {
        get { return INTERFACE_NAME; }
    }

    /// <summary>
    /// Reports availability without any check.
    /// </summary>
    public override bool IsAvailable()
    {
        return true;
    }

    [APIClientRequest("POST", "/auth/treg-eis/auth/login", "application/json", false, RequestLogLevel.OnlyErrors)]
    public string Authentication()
    {
        var oRequest = APIClientRequest.Get(this);
        var requestObject = new auth.tregEis.auth.login.post.Request();
        requestObject.email = user;
        requestObject.password = password;

        // Copy with the password masked; only its JSON goes as FetchBinary's second argument, so
        // that text never carries the real password.
        var requestObject2 = new auth.tregEis.auth.login.post.Request();
        requestObject2.email = user;    // user is not treated as secret, since it's sent via login request
        requestObject2.password = "XXXXXXXXXXXX";

        var response = oRequest.FetchBinary(SerializeObjectToJson(requestObject), SerializeObjectToJsonString(requestObject2));
        oRequest.GetResponseHeader().TryGetValue("access_token", out access_token);
        access_token_expires = DateTime.Now.AddSeconds(1190);   // expires after 1200 seconds. Renew 10 seconds earlier
        return access_token;
    }

    /// <summary>
    /// Runs the base step first, then adds the stored token as bearer auth; it does not renew the
    /// token itself, which is CheckAndRenewAuth's job.
    /// </summary>
    public override void AddAuthToRequest(System.Net.WebRequest oRequest)
    {
        base.AddAuthToRequest(oRequest);
        AddBearerAuthToRequest(oRequest, access_token);

    }

    public override void CheckAndRenewAuth()
    {
        base.CheckAndRenewAuth();
        // Example: a login at t=0 sets the expiry to t+1190 s, so a call at t+1191 s logs in again
        // before the request goes out.
        if (mdCommonTools.IsEmpty(access_token) || DateTime.Now > access_token_expires)
            Authentication();
    }

    public override void AddHeadersToRequest(Dictionary<string, string> colHeaders, List<LogHeader> colLogHeaders)
    {
        base.AddHeadersToRequest(colHeaders, colLogHeaders);
        // Dictionary.Add throws if the base step already added a header with this name.
        colHeaders.Add(HEADER_MANUFACTURER_API_KEY, apiKey);
        // The log copy is marked with the Mask action rather than being logged as plain text.
        colLogHeaders.Add(new LogHeader(HEADER_MANUFACTURER_API_KEY, apiKey, InterfaceLogHeaderAction.Mask));
    }

    protected override void Init(Dictionary<string, object> settings, string subType = null)
    {
        base.Init(settings, subType);

        object val = null;


        // Read before the branch below, since this one flag decides both the base URL and the
        // default API key.
        if (settings.TryGetValue(SETTING_USE_TEST_SYSTEM, out val))
            useTestSystem = mdCommonTypes.MakeBool(val);

        if (useTestSystem)
        {
            baseUrl = URL_TEST;
            apiKey = API_KEY_TEST_SYSTEM;
        }
        else
        {
            baseUrl = URL_PROD;
            apiKey = API_KEY_PROD_SYSTEM;
        }

        // A missing user or password setting leaves the field null, and Authentication sends it as
        // it is.
        if (settings.TryGetValue(SETTING_PASSWORD, out val))
            password = mdCommonTypes.MakeText(val);

        if (settings.TryGetValue(SETTING_USER, out val))
            user = mdCommonTypes.MakeText(val);

        // Read after the branch so an explicit apiKey setting overrides the system default; moved
        // above it, the default would overwrite it.
        if (settings.TryGetValue(SETTING_API_KEY, out val))
            apiKey = mdCommonTypes.MakeText(val);
    }

    /*
         {
           "firmenname": "<string>", 
           "sitz": "<string>", 
           "registerart": "HRA",
           "registernummer": "<string>", 
           "ekrn": "<string>", 
           "registergerichtName": "<string>", 
           "registergerichtKey": "<string>",
         }
    */
    [APIClientRequest("GET", "/trindex/api/legal-entities", "application/json", true, RequestLogLevel.OnlyErrors)]
    public Response[] searchEntities(string firmenname, string sitz, string rechtsformId, string registerart, bool? istGeloescht, string registergerichtName, string registergerichtKey, string registernummer, string postleitzahl, string ort, string strasse, string[] bundeslandKuerzel)
    {
        var oRequest = APIClientRequest.Get(this);
        // firmenname is added unconditionally; each later filter is added only when non-null, so
        // an omitted argument sends no parameter at all.
        oRequest.AddQueryParam("firmenname", firmenname);

        if (sitz != null)
            oRequest.AddQueryParam("sitz", sitz);
        if (rechtsformId != null)
            oRequest.AddQueryParam("rechtsformId", rechtsformId);
        if (registerart != null)
            oRequest.AddQueryParam("registerart", registerart);
        // A null flag sends nothing; a set flag is turned into text by MakeText.
        if (istGeloescht.HasValue)
            oRequest.AddQueryParam("istGeloescht", mdCommonTypes.MakeText(istGeloescht.Value));
        if (registergerichtName != null)
            oRequest.AddQueryParam("registergerichtName", registergerichtName);
        if (registergerichtKey != null)
            oRequest.AddQueryParam("registergerichtKey", registergerichtKey);
        if (registernummer != null)
            oRequest.AddQueryParam("registernummer", registernummer);
        if (postleitzahl != null)
            oRequest.AddQueryParam("postleitzahl", postleitzahl);
        if (ort != null)
            oRequest.AddQueryParam("ort", ort);
        if (strasse != null)
            oRequest.AddQueryParam("strasse", strasse);
        // One parameter per element under the same name: {"BY","BE"} adds bundeslandKuerzel twice,
        // and an empty array adds none.
        if (bundeslandKuerzel != null)
            foreach (var s in bundeslandKuerzel)
                oRequest.AddQueryParam("bundeslandKuerzel", s);

        // Deserializes the JSON body into an array of entity records shaped as sketched in the
        // comment above.
        return oRequest.FetchJsonObject<Response[]>();
    }

    #endregion

    #region Views

    [APIClientRequest("POST", "/document-request/api/document-request", "application/json", true, RequestLogLevel.OnlyErrors)]
    public long CreateViewRequest(document_request.api.document_request.post.Request oViewRequest)
    {
        var oRequest = APIClientRequest.Get(this);
        // The body must be a bare number, since long.Parse throws FormatException otherwise; the
        // result is the number GetViewRequest puts into its path.
        return long.Parse(oRequest.FetchString(SerializeObjectToJson(oViewRequest), SerializeObjectToJsonString(oViewRequest)));
    }

    [APIClientRequest("GET", "/document-request/api/document-request/{number}/status", "application/json", true, RequestLogLevel.OnlyErrors)]
    public document_request.api.document_request.status.get.Response GetViewRequest(long nOrderNumber)
    {
        var oRequest = APIClientRequest.Get(this);
        oRequest.AddPathParam("number", nOrderNumber.ToString());
        return oRequest.FetchJsonObject<document_request.api.document_request.status.get.Response>();
    }

    #endregion

    #region DocumentOrder

    [APIClientRequest("POST", "/document-request/api/document-basket", "application/json", true, RequestLogLevel.OnlyErrors)]
    public long CreateDocumentOrder(document_request.api.document_basket.post.Request oDokumentRequest)
    {
        var oRequest = APIClientRequest.Get(this);
        // Parsed the same way as CreateViewRequest; the result names the basket for
        // GetDocumentBasket and GetDocument.
        return long.Parse(oRequest.FetchString(SerializeObjectToJson(oDokumentRequest), SerializeObjectToJsonString(oDokumentRequest)));
    }

    [APIClientRequest("GET", "/document-request/api/document-basket/{documentBasketNumber}/status", "application/json", true, RequestLogLevel.OnlyErrors)]
    public document_request.api.document_basket.status.get.Response GetDocumentBasket(long nDocumentOrderNumber)
    {
        var oRequest = APIClientRequest.Get(this);
        oRequest.AddPathParam("documentBasketNumber", nDocumentOrderNumber.ToString());
        return oRequest.FetchJsonObject<document_request.api.document_basket.status.get.Response>();
    }

    [APIClientRequest("GET", "/document-request/api/document-basket/{documentBasketNumber}/document/{documentId}/{file}", "application/json", true, RequestLogLevel.OnlyErrors)]
    public byte[] GetDocument(long documentOrderNumber, long documentId, string fileExtention)
    {
        var oRequest = APIClientRequest.Get(this);
        oRequest.AddPathParam("documentBasketNumber", documentOrderNumber.ToString());
        oRequest.AddPathParam("documentId", documentId.ToString());
        // Lowercased before use, so basket 7, document 3 and "PDF" give the path
        // .../document-basket/7/document/3/pdf; a null extension throws NullReferenceException
        // here.
        oRequest.AddPathParam("file", fileExtention.ToLower());
        // Returns the raw response bytes of the document.
        return oRequest.FetchBinary();
    }
    #endregion

}
