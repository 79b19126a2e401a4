/*
 * Login response type that exposes a single authtoken string property.
 */
namespace mimevel.apiclient.elo.login.post
{
    public class Response
    {
        public string authtoken { get; set; }
    }
}
