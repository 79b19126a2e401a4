/*
 * Internal request type that pairs a user name with a password string.
 */
namespace mimevel.apiclient.elo.login.post
{
    internal class Request
    {
        public string userName { get; set; }
        public string userPwd { get; set; }
    }
}
