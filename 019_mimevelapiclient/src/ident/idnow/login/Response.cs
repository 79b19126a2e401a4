/*
 * Login reply; Authenticate keeps authToken and throws when it is empty.
 */
namespace mimevel.apiclient.ident.idnow.login
{
	public class Response
	{
		public string authToken { get; set; }
	}
}
