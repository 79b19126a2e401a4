/*
 * Authorize cancel body, with the same fields as the charge cancel request.
 */
namespace mimevel.apiclient.unzer.payment.authorize.cancel.post
{
    public class Request : charge.cancel.post.Request
    {

        public Request() : base() { }
    }
}
