/*
 * Shape of a single container record. It is reused by the create and update replies, returned as
 * an array by DeleteContainer and nested inside payments. It links a contract and a customer and
 * holds public and private bank data plus a mandate.
 */
using mimevel.apiclient.secupay.models;
using P = mimevel.apiclient.secupay.payment;

namespace mimevel.apiclient.secupay.payment.container.@get
{
    public class Response : ResponseObject
    {
        public P.contract.@get.Response contract { get; set; }

        public P.customer.@get.Response customer { get; set; }

        public ResponseObject assign { get; set; }

        public string type { get; set; }

        public BankAccountWithPurpose @public { get; set; }

        public BankAccountWithPurpose @private { get; set; }

        public Mandate mandate { get; set; }
    }
}
