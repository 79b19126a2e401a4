/*
 * Update result, same shape as a webhook read.
 */
namespace mimevel.apiclient.unzer.webhook.put
{
    public class Response : get.Response
    {

        public Response() : base() { }
    }
}
