/*
 * Login reply holding the bearer token and its expiry in Unix seconds.
 */
namespace mimevel.apiclient.vellezo.auth.token.post
{
    public class Response
    {
        public string accessToken { get; set; }
        public long exp { get; set; }
    }
}
