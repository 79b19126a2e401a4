/*
 * Request and reply shapes of the token call: Authenticate sends a Request with grant_type
 * client_credentials and reads access_token from the Response.
 */
namespace mimevel.apiclient.secupay.oauth.token.post
{
    public class Request
    {
        public Request() { }

        /// <summary>
        /// Authenticate uses this constructor twice, once with the real secret and once with a
        /// masked one.
        /// </summary>
        public Request(string grantType, string clientId, string clientSecret)
        {
            this.grant_type = grantType;
            this.client_id = clientId;
            this.client_secret = clientSecret;
        }

        public string grant_type { get; set; }

        public string client_id { get; set; }

        public string client_secret { get; set; }
    }

    public class Response
    {
        public string? access_token { get; set; }

        public int expires_in { get; set; }

        public string? token_type { get; set; }

        public string? scope { get; set; }
    }
}
