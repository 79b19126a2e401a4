/*
 * Holds the user id, token and redirect URL returned by SSO.
 */
namespace mimevel.apiclient.geomap.service.auth.sso.post
{
    public class Response
    {
        public string userId { get; set; }
        public string token { get; set; }
        public string redirectURL { get; set; }
    }
}
