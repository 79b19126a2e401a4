/*
 * Create-customer body holding only contact data; the reply is a customer record.
 */
using mimevel.apiclient.secupay.models;

namespace mimevel.apiclient.secupay.payment.customer.post
{
    public class Request
    {
        public Contact contact { get; set; }
    }

    public class Response : mimevel.apiclient.secupay.payment.customer.@get.Response
    {
    }
}
