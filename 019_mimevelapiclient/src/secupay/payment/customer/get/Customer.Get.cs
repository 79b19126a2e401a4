/*
 * Customer record with merchant and contact data, also embedded in containers and payments.
 */
using mimevel.apiclient.secupay.models;

namespace mimevel.apiclient.secupay.payment.customer.@get
{
    public class Response : ResponseObject
    {
        public Merchant merchant { get; set; }

        public Contact contact { get; set; }
    }
}
