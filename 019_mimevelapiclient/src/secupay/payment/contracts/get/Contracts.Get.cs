/*
 * Paged contract list: the shared list response plus the contract records in data.
 */
using mimevel.apiclient.secupay.list.@get;

namespace mimevel.apiclient.secupay.payment.contracts.@get
{
    public class Response : mimevel.apiclient.secupay.list.@get.Response
    {
        public payment.contract.@get.Response[]  data { get; set; }
    }
}
