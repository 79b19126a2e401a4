/*
 * Paged customer list: the shared list response plus the customer records in data.
 */
using mimevel.apiclient.secupay.list.@get;

namespace mimevel.apiclient.secupay.payment.customers.@get
{
    public class Response : mimevel.apiclient.secupay.list.@get.Response
    {
        public payment.customer.@get.Response[]  data { get; set; }
    }
}
