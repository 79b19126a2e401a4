/*
 * Charge create result, same shape as the authorize get response, isError included.
 */
namespace mimevel.apiclient.unzer.payment.charge.post
{
    public class Response : authorize.get.Response
    {

        public Response() : base() { }
    }
}
