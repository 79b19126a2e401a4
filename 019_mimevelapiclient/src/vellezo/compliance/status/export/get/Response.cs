/*
 * Export status reply with the same shape as the customer one, including customerKey.
 */
namespace mimevel.apiclient.vellezo.compliance.status.export.get
{
    public class Response : mimevel.apiclient.vellezo.compliance.status.BaseStatusResponse
    {
        public string customerKey { get; set; }
    }
}
