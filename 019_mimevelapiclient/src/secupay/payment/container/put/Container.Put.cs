/*
 * Update reuses the create body and the container reply without adding any fields.
 */
namespace mimevel.apiclient.secupay.payment.container.put
{
    public class Request : mimevel.apiclient.secupay.payment.container.post.Request
    {
    }

    public class Response : mimevel.apiclient.secupay.payment.container.@get.Response
    {
    }
}
