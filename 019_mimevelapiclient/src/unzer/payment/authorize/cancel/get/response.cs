/*
 * Cancel lookup under authorize reuses the charge cancel response shape.
 */
namespace mimevel.apiclient.unzer.payment.authorize.cancel.get
{
    public class Response : charge.cancel.get.Response
    {

        public Response() : base() { }
    }
}
