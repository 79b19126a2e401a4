/*
 * OAuth token response; only access_token is mapped from the reply.
 */
using Microsoft.Extensions.Logging;

namespace mimevel.apiclient.cashlink.oauth
{
    public class Response
    {
        public string access_token { get; set; }
    }
}
