/*
 * Shared request and response shapes for issuance, burn and contract-update calls. The Burn and
 * Issuance types derive from the two base classes here and each add one party field.
 */
using mimevel.apiclient.cashlink.token.models;

namespace mimevel.apiclient.cashlink.contract
{
    public class IssuanceBurnBaseRequest
    {
        public string amount { get; set; }
        public string webhook;
    }

    public class IssuanceBurnBaseResponse
    {
        public string id { get; set; }
        public string amount { get; set; }
        public string status { get; set; }
        public string sub_status { get; set; }
        public string webhook { get; set; }
        public string transaction_hash { get; set; }
        /// <summary>
        /// The response carries the affected token contract and an error object alongside its
        /// status and transaction fields.
        /// </summary>
        public token.models.Contract contract { get; set; }
        public error.Error error { get; set; }
    }
}

namespace mimevel.apiclient.cashlink.contract.update.put
{
    /// <summary>
    /// Body for the contract update call; paper_contract_hash is the only field it sends.
    /// </summary>
    public class Request
    {
        public string paper_contract_hash { get; set; }
    }

    /// <summary>
    /// Response of the update call: it echoes paper_contract_hash and adds issuer_claim next to the
    /// status, transaction and error fields.
    /// </summary>
    public class Response
    {
        public string id { get; set; }
        public string transaction_hash { get; set; }
        public string status { get; set; }
        public string sub_status { get; set; }
        public token.models.Contract contract { get; set; }
        public error.Error error { get; set; }
        public string paper_contract_hash { get; set; }
        public string issuer_claim { get; set; }
    }
}
