/*
 * Customer read result, identical in shape to the post response it inherits.
 */
namespace mimevel.apiclient.unzer.customers.get
{
    public class Response : post.Response
    {

        public Response() : base() { }
    }
}
