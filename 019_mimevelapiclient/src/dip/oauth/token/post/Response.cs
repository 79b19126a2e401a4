/*
 * Token reply fields; Authenticate adds expires_in, in seconds, to the local clock.
 */
namespace mimevel.apiclient.dip.oauth.token.post
{
    public class Response
    {
       
        	public string access_token;
	        public int    expires_in;
	        public int    refresh_expires_in;
	        public string token_type;
	        public string scope;
    }
}
