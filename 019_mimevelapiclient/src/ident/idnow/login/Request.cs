/*
 * Login body holding only the API key, set directly or through the constructor.
 */
namespace mimevel.apiclient.ident.idnow.login
{
	public class Request
	{
		public Request()
		{
		}
		public Request(string apiKey)
		{
			this.apiKey = apiKey;
		}
		public string apiKey { get; set; }
	}
}
