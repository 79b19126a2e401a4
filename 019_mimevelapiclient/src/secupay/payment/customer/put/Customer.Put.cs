/*
 * Update reuses the create body and customer reply unchanged, so only contact data is sent.
 */
using mimevel.apiclient.secupay.models;

namespace mimevel.apiclient.secupay.payment.customer.put
{
    public class Request : mimevel.apiclient.secupay.payment.customer.post.Request
    {
    }

    public class Response : mimevel.apiclient.secupay.payment.customer.@get.Response
    {
    }
}
