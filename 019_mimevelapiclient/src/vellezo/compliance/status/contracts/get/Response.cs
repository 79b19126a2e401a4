/*
 * Contract status reply that adds contractKey to the shared status fields.
 */
namespace mimevel.apiclient.vellezo.compliance.status.contracts.get
{
    public class Response : mimevel.apiclient.vellezo.compliance.status.BaseStatusResponse
    {
        public string contractKey { get; set; }
    }
}
