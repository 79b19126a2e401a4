/*
 * Result of starting an identification; its only field is the id.
 */
namespace mimevel.apiclient.ident.idnow.ident.create
{
	public class Response
	{
		public string id { get; set; }
	}
}
