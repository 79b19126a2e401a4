/*
 * Reply after an impersonation token is created, carrying the token value, its scopes, revoked and
 * active flags, creation time and expiry.
 */
using System;

namespace mimevel.apiclient.gitlab.user.impersonationTokens.post;

public class Response
{
    public int id { get; set; }
    public bool revoked { get; set; }
    public int user_id { get; set; }
    public string[] scopes { get; set; }
    public string token { get; set; }
    public bool active { get; set; }
    public bool impersonation { get; set; }
    public string name { get; set; }
    public DateTime created_at { get; set; }
    public string expires_at { get; set; }

} // Response
