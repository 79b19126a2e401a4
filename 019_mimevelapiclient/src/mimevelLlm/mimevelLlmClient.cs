/*
 * Typed client for the LLM service's HTTP endpoints, built on APIClient. Each call method carries
 * an APIClientRequest attribute giving verb, path, content type, log level and auth need, then
 * fetches through APIClientRequest.Get(this), passing a byte body plus the same body as a string.
 * JSON methods serialize their payload; the two form-encoded methods build a URL-encoded string
 * and send its ASCII bytes. Init pins the base URL after the base setup, and AddAuthToRequest adds
 * an owner header carrying the partner name on top of the base auth.
 */
using System.Net;
using System.Runtime.CompilerServices;
using System.Text;
using mimevel.apiclient;

namespace mimevel.apiclient.mimevelLlm;
#pragma warning disable SYSLIB0014

// ReSharper disable once InconsistentNaming
public class MimevelLlmClient : APIClient
{
    /// <summary>
    /// Name returned by the InterfaceName override.
    /// </summary>
    public const string INTERFACE_NAME = "MimevelLlm";
    /// <summary>
    /// Assigned to baseUrl in Init after base setup.
    /// </summary>
    private const string URL_PRODUCTION = "https://llm.mimevel.example";
    
    /// <summary>
    /// Header name AddAuthToRequest adds, with PartnerName as its value.
    /// </summary>
    public const string HEADER_OWNER = "MIMEVEL-LICENSE-OWNER";
    
    public override string InterfaceName => INTERFACE_NAME;
    
    /// <summary>
    /// Passes settings and partner name to APIClient unchanged; no setup of its own.
    /// </summary>
    public MimevelLlmClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
    {
    }
    
    /// <summary>
    /// NoInlining keeps each call method as its own frame instead of being merged into its caller;
    /// new endpoint methods follow the same two-attribute pattern.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/priv/embed", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public llm.priv.embed.Response? GetEmbeddings(llm.priv.embed.Request payload)
    {
        
        var res = APIClientRequest.Get(this).FetchJsonObject<llm.priv.embed.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        
        return res;
    }
    
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/pub/chat", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public llm.pub.chat.Response? GetChat(llm.pub.chat.Request payload)
    {
        
        var res = APIClientRequest.Get(this).FetchJsonObject<llm.pub.chat.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        
        return res;
    }
    
    /// <summary>
    /// The payload is a plain string run through the same JSON serialization as the object bodies,
    /// and the reply is read back as a string rather than deserialized.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/pub/simple", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public string? GetAnswer(string payload)
    {
        
        var res = APIClientRequest.Get(this).FetchString(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        
        return res;
    }
    
    /// <summary>
    /// Takes the chat request type as input but deserializes into the SQL agent response.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/tools/generatesql", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public llm.tools.sql.Response? GenerateSql(llm.pub.chat.Request payload)
    {
        
        var res = APIClientRequest.Get(this).FetchJsonObject<llm.tools.sql.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        
        return res;
    }
    
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/tools/orchestrator", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public llm.tools.orchestrator.Response? GetOrchestratorAnswer(llm.pub.chat.Request payload)
    {
        
        var res = APIClientRequest.Get(this).FetchJsonObject<llm.tools.orchestrator.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        
        return res;
    }
    
    /// <summary>
    /// A plain string payload, serialized as JSON like GetAnswer's, but with a structured reply.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/tools/fixcode", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public llm.tools.fixcode.Response? FixCode(string payload)
    {
        
        var res = APIClientRequest.Get(this).FetchJsonObject<llm.tools.fixcode.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        
        return res;
    }
    
    /// <summary>
    /// Form-encoded instead of JSON, so the body string is built by hand below.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/tools/codereview", "application/x-www-form-urlencoded", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public llm.tools.codereview.Response? ReviewCode(string language, string code)
    {
        var request = APIClientRequest.Get(this);
        // Each value is URL-encoded, so "&" or "=" inside the code cannot split fields; a space
        // becomes "+", and "c#" becomes "c%23".
        var formData = "language=" + WebUtility.UrlEncode( language ) + "&code=" + WebUtility.UrlEncode( code );
        // UrlEncode output holds only ASCII characters, since non-ASCII text is percent-encoded,
        // so ASCII encoding loses nothing.
        var params1 = Encoding.ASCII.GetBytes( formData );
        var res = request.FetchJsonObject<llm.tools.codereview.Response>(params1, formData);
        
        return res;
    }
    
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/tools/scalaranswer", "application/x-www-form-urlencoded", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public llm.tools.scalaranswer.Response? GetScalarAnswer(string prompt, string type)
    {
        var request = APIClientRequest.Get(this);
        // The prompt goes out under the form field name "question", not "prompt".
        var formData = "question=" + WebUtility.UrlEncode( prompt ) +"&datatype=" + WebUtility.UrlEncode( type );
        var params1 = Encoding.ASCII.GetBytes( formData );
        var res = request.FetchJsonObject<llm.tools.scalaranswer.Response>(params1, formData);
        
        return res;
    }
    
    [MethodImpl( MethodImplOptions.NoInlining )]
    [APIClientRequest("POST", "/llm/tools/findpersons", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public llm.tools.findpersons.Response? FindPersons(string payload)
    {
        
        var res = APIClientRequest.Get(this).FetchJsonObject<llm.tools.findpersons.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        
        return res;
    }
    
    /// <summary>
    /// This should return true if this client needs to be created in the newly created DI
    /// if not the base one is used
    /// </summary>
    /// <returns></returns>
    public override bool IsAvailable()
    {
        // Returns true unconditionally; no settings are checked.
        return true;
    }
    
    
    public override void AddAuthToRequest(System.Net.WebRequest oRequest)
    {
        
        // Base auth is applied first; the owner header is then added alongside it.
        base.AddAuthToRequest(oRequest);
        oRequest.Headers.Add(HEADER_OWNER, PartnerName);
        
    }
    
    
    protected override void Init(Dictionary<string, object> settings, string? subType)
    {
        
        // Base setup runs first, so the assignment below overrides any baseUrl it set.
        base.Init(settings, subType);
        
        baseUrl = URL_PRODUCTION;
        
    }
    
}
