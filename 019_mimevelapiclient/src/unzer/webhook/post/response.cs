/*
 * Create result, same shape as a webhook read.
 */
namespace mimevel.apiclient.unzer.webhook.post
{
    public class Response : get.Response
    {

        public Response() : base() { }
    }
}
