/*
 * Contract record with its parent, demo and approval flags and pay-in bank account, also embedded
 * in containers and cancel bodies.
 */
using mimevel.apiclient.secupay.models;

namespace mimevel.apiclient.secupay.payment.contract.@get
{
    public class Response : ResponseObject
    {
        public ResponseObject parent { get; set; }

        public bool demo { get; set; }

        public bool approved { get; set; }

        public BankAccount pay_in_account { get; set; }
    }
}
