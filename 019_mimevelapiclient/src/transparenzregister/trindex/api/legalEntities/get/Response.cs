/*
 * One match that searchEntities deserializes from the JSON array; its ekrn is the kind of value a
 * view request's constructor takes.
 */
namespace mimevel.apiclient.transparenzregister.trindex.api.legalEntities.get
{
	public class Response
	{
		public string firmenname { get; set; }
		public string sitz { get; set; }
		public string registerart { get; set; }
		public string registernummer { get; set; }
		public string ekrn { get; set; }
		public string registergerichtName { get; set; }
		public string registergerichtKey { get; set; }
	}
}
