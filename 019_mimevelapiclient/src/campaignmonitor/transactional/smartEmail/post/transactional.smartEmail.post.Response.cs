/*
 * One per-recipient result from SendSmartEmail, which returns an array of these.
 */
namespace mimevel.apiclient.campaignmonitor.transactional.smartEmail.post
{
    public class Response
    {
        public string Status { get; set; }
        public string MessageID { get; set; }
        public string Recipient { get; set; }
    }
}
