/*
 * Cancel lookup result, same shape as the cancel post response.
 */
namespace mimevel.apiclient.unzer.payment.charge.cancel.get
{
    public class Response : post.Response
    {

        public Response() : base() { }
    }
}
