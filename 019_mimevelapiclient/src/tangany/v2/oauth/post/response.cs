/*
 * Token reply read by Authenticate, which uses only access_token and token_type. The expiry fields
 * are deserialised but play no part in the cached expiry.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.v2.oauth.post
{
    public class Response
    {
        public string access_token { get; set; }
        public string token_type { get; set; }
        public long not_before { get; set; }
        public int expires_in { get; set; }
        public long expires_on { get; set; }
        public string resource { get; set; }
    }
        
}
