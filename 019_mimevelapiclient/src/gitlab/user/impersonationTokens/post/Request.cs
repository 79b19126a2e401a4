/*
 * Body for creating an impersonation token: its name, expiry and scopes.
 */
namespace mimevel.apiclient.gitlab.user.impersonationTokens.post;

public class Request
{
    public string name { get; set; }
    public string expires_at { get; set; }
    public string[] scopes { get; set; }

} // Request
