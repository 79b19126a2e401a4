/*
 * Create-container body holding a customer id, a type and a private bank account; the reply is a
 * full container record.
 */
using mimevel.apiclient.secupay.models;

namespace mimevel.apiclient.secupay.payment.container.post
{
    public class Request
    {
        public string customer_id { get; set; }

        public string type { get; set; }

        public BankAccount @private { get; set; }
    }

    public class Response : mimevel.apiclient.secupay.payment.container.@get.Response
    {
    }
}
