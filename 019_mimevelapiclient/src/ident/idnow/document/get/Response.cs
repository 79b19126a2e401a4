/*
 * Document entry returned by GetDocument or GetDocuments, with its name, hashes, status and the
 * definition it belongs to.
 */
using mimevel.apiclient.ident.idnow.documentdefinition.get;

namespace mimevel.apiclient.ident.idnow.document.get
{
	public class Response
	{
		public string name { get; set; }
		public string hash { get; set; }
		public string displayHash { get; set; }
		public string status { get; set; }
		public mimevel.apiclient.ident.idnow.documentdefinition.get.Response documentDefinition { get; set; }
	}
}
