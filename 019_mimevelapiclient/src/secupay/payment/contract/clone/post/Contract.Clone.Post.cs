/*
 * Body of the contract clone call with project, bank data, pay-in flag and push URL; the reply is
 * a full contract record.
 */
using mimevel.apiclient.secupay.models;

namespace mimevel.apiclient.secupay.payment.contract.clone.post
{
    public class Request
    {
        public string project { get; set; }

        public BankAccount payment_data { get; set; }

        public bool payin_account { get; set; }

        public string url_push { get; set; }
    }

    public class Response : mimevel.apiclient.secupay.payment.contract.@get.Response
    {
    }
}
