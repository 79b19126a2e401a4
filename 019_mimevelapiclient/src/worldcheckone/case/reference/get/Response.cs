/*
 * Carries just one value, the case system id, and nothing else.
 */
namespace mimevel.apiclient.worldcheckone.@case.reference.@get
{
    public class Response
    {
        public string caseSystemId { get; set; }
    }
}
