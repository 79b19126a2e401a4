/*
 * The update Request sends only a new paper_contract_hash. The Response returns a transaction
 * hash, status, sub_status, a Contract, an Error, the hash and an issuer_claim.
 */
using mimevel.apiclient.cashlink.error;
using mimevel.apiclient.cashlink.token.models;

namespace mimevel.apiclient.cashlink.contract.update
{
    public class Request
    {
        public string paper_contract_hash { get; set; }
    }

    public class Response
    {
        public string id { get; set; }

        public string transaction_hash { get; set; }

        public string status { get; set; }

        public string sub_status { get; set; }

        public Contract contract { get; set; }

        public Error error { get; set; }

        public string paper_contract_hash { get; set; }

        public string issuer_claim { get; set; }
    }
}
