/*
 * Import reply holding the IdentLink entries returned by customer and contract imports.
 */
namespace mimevel.apiclient.vellezo.compliance.contacts.post
{
    public class Response
    {
        public mimevel.apiclient.vellezo.model.IdentLink[] identLinks { get; set; }
    }
}
