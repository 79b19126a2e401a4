/*
 * Body and reply of the payment cancel calls. CancelPayment sends no body at all when the caller
 * passes null instead of a Request.
 */
using mimevel.apiclient.secupay.payment.contract.@get;

namespace mimevel.apiclient.secupay.payment.cancel.post
{
    public class Request
    {
        public mimevel.apiclient.secupay.payment.contract.@get.Response contract { get; set; }

        public int amount { get; set; }

        public bool reduce_stakeholder_payment { get; set; }
    }

    public class Response
    {
        public string new_trans_id { get; set; }

        public bool demo { get; set; }

        public mimevel.apiclient.secupay.models.CancelResult result { get; set; }
    }
}
