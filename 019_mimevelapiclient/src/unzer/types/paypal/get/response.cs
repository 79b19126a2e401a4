/*
 * Read result, same shape as the create response it inherits.
 */
namespace mimevel.apiclient.unzer.types.paypal.get
{
    public class Response : post.Response
    {

        public Response() : base() { }

    }
}
