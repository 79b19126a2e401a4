/*
 * Charge read result, same shape as the authorize get response.
 */
namespace mimevel.apiclient.unzer.payment.charge.get
{
    public class Response : authorize.get.Response
    {

        public Response() : base() { }
    }
}
