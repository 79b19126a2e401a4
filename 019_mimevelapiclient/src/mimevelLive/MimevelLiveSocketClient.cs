/*
 * Opens a websocket to the server and passes incoming text to a callback. The constructor reads
 * ServerAddress into host. ConnectToWebSocketAsync joins host, SUFFIX and the given route, and
 * rewrites the http scheme to ws or wss. It then calls AddAuthToClient to set the bearer header
 * before connecting and receives until the server sends a close frame or the socket leaves the
 * Open state.
 */
using System.Net.WebSockets;
using System.Text;
using mimevel.common;

namespace mimevel.apiclient.mimevelLive;

/// <summary>
/// Websocket client that keeps its own token state, separate from MimevelLiveClient, built with
/// the same 60-second renewal rule.
/// </summary>
public class MimevelLiveSocketClient
{
    private const string SUFFIX = "/backoffice/api/v1";
    public const string SETTING_SERVER_ADDRESS = "ServerAddress";
    protected const string HEADER_AUTHORIZATION = "Authorization";
    public const int JWT_TOKEN_VALIDITY_SECONDS = 3600;

    public MimevelLiveSocketClient(Dictionary<string, object> settings, Func<DateTime, string> generateToken)
    {
        GenerateToken = generateToken;
        if (settings.TryGetValue(SETTING_SERVER_ADDRESS, out object? serverAddress))
            host = mdCommonTypes.MakeText(serverAddress);
    }

    protected string? host;

    /// <summary>
    /// If host is null, the concatenation yields just SUFFIX.
    /// </summary>
    protected string? BaseURL => host + SUFFIX;

    protected Func<DateTime, string> GenerateToken { get; set; }
    protected string? JwtToken { get; set; }
    protected DateTime Expiration { get; set; }

    public async Task ConnectToWebSocketAsync(string url, Action<string> onMessage)
    {
        var uri = BaseURL + url;
        uri = System.Text.RegularExpressions.Regex.Replace(uri, "https://", "wss://", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        uri = System.Text.RegularExpressions.Regex.Replace(uri, "http://", "ws://", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        using var client = new ClientWebSocket();
        AddAuthToClient(client);
        await client.ConnectAsync(new Uri(uri), CancellationToken.None);
        // Each ReceiveAsync fills at most these 1024 bytes. EndOfMessage is not checked, so a
        // longer message reaches onMessage in several pieces.
        var buffer = new byte[1024];
        while (client.State == WebSocketState.Open)
        {
            var result = await client.ReceiveAsync(new ArraySegment<byte>(buffer), CancellationToken.None);
            if (result.MessageType == WebSocketMessageType.Close)
            {
                break;
            }

            var message = Encoding.UTF8.GetString(buffer, 0, result.Count);
            onMessage.Invoke(message);
        }
    }

    /// <summary>
    /// Must run before ConnectAsync, because request headers are only sent during the handshake.
    /// </summary>
    public void AddAuthToClient(ClientWebSocket client)
    {
        // Ensure the token is valid and generate a new one if needed
        if (mdCommonTools.IsEmpty(JwtToken) || DateTime.Now.AddSeconds(60) > Expiration)
        {
            Expiration = DateTime.Now.AddSeconds(JWT_TOKEN_VALIDITY_SECONDS);
            JwtToken = GenerateToken(Expiration);
        }

        // Add the Bearer token to the headers
        client.Options.SetRequestHeader(HEADER_AUTHORIZATION, "Bearer " + JwtToken);
    }
}
