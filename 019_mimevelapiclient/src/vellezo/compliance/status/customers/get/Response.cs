/*
 * Customer status reply that adds customerKey to the shared status fields.
 */
namespace mimevel.apiclient.vellezo.compliance.status.customers.get
{
    public class Response : mimevel.apiclient.vellezo.compliance.status.BaseStatusResponse
    {
        public string customerKey { get; set; }
    }
}
