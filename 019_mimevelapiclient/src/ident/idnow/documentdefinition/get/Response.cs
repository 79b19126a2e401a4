/*
 * Document definition as returned; optional starts true when the reply omits it, and sortOrder
 * starts at 0.
 */
namespace mimevel.apiclient.ident.idnow.documentdefinition.get
{
	public class Response
	{
		public string name { get; set; }
		public string identifier { get; set; }
		public string mimeType { get; set; }
		public bool optional { get; set; } = true;
		public int sortOrder { get; set; }
		public string viewPolicy { get; set; }
	}
}
