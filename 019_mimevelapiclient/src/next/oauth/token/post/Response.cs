/*
 * Types for the NExt token exchange. Authenticate builds its own form-encoded body and reads only
 * Response.
 */
using System;

namespace mimevel.apiclient.next.oauth.token.post
{
    /// <summary>
    /// Redundant with the pattern (does not fit in POST format)
    /// </summary>
    public class Request
    {

        public Request()
        { }

        public Request(string grant_type, string clientId, string clientSecret)
        {
            this.grantType = grant_type;
            this.client_id = clientId;
            this.client_secret = clientSecret;
        }
        public string grantType { get; set; }
        public string client_id { get; set; }
        public string client_secret { get; set; }
    }

    public class Response
    {
        /// <summary>
        /// An empty value makes Authenticate throw an APIClientException.
        /// </summary>
        public string access_token { get; set; }
        /// <summary>
        /// Lifetime in seconds. Authenticate sets the expiry to now plus this value. With 300,
        /// CheckAndRenewAuth fetches a new token on the first call made after five minutes.
        /// </summary>
        public Int32 expires_in { get; set; }
        public string token_type { get; set; }
        public string scope { get; set; }
    }
}
