/*
 * Transactions list reply of GetPayments and GetTransactionPayments, with payment records in data.
 */
using mimevel.apiclient.secupay.list.@get;

namespace mimevel.apiclient.secupay.payments.@get
{
    public class Response : mimevel.apiclient.secupay.list.@get.Response
    {
        public payment.@get.Response[] data { get; set; }
    }
}
