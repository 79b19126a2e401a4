/*
 * Login body; Authentication fills username and password before serializing it.
 */
namespace mimevel.apiclient.vellezo.auth.token.post
{
    public class Request
    {
        public string username { get; set; }
        public string password { get; set; }
    }
}
