/*
 * Authorize cancel result, same shape as the charge cancel response.
 */
namespace mimevel.apiclient.unzer.payment.authorize.cancel.post
{
    public class Response : charge.cancel.post.Response
    {

        public Response() : base() { }
    }
}
