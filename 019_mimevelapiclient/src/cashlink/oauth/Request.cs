/*
 * OAuth token request body. Both constructors set grant_type to client_credentials, and the second
 * also fills in the client id and secret.
 */
using Microsoft.Extensions.Logging;

namespace mimevel.apiclient.cashlink.oauth
{
    public class Request
    {
        public Request()
        {
            grant_type = GRANT_TYPE_CLIENT_CREDENTIALS;
        }

        public Request(string clientId, string clientSecret)
        {
            client_id = clientId;
            client_secret = clientSecret;
            grant_type = GRANT_TYPE_CLIENT_CREDENTIALS;
        }

        public string client_id { get; set; }
        public string client_secret { get; set; }
        public const string GRANT_TYPE_CLIENT_CREDENTIALS = "client_credentials";

        public string grant_type { get; set; }

        /// <summary>
        /// Neither constructor sets scope, so it stays null unless assigned.
        /// </summary>
        public string scope { get; set; }
    }
}
