/*
 * A forced transfer Request moves amount from holder to recipient with an issuer_claim. The
 * Response echoes those four fields and adds id, transaction hash, status, sub_status, a Contract
 * and an Error.
 */
using mimevel.apiclient.cashlink.error;
using mimevel.apiclient.cashlink.token.models;

namespace mimevel.apiclient.cashlink.token.contract.forceTransfer
{
    public class Request
    {
        /// <summary>
        /// The amount is a string, so its format and precision are left to whoever builds and reads
        /// it; no check for a positive value happens here.
        /// </summary>
        public string amount { get; set; }
        public string holder { get; set; }
        public string recipient { get; set; }
        public string issuer_claim { get; set; }
    }

    public class Response
    {
        public string id { get; set; }

        public string transaction_hash { get; set; }

        public string status { get; set; }

        public string sub_status { get; set; }

        public Contract contract { get; set; }

        public Error error { get; set; }

        public string holder { get; set; }

        public string recipient { get; set; }

        public string amount { get; set; }

        public string issuer_claim { get; set; }
    }
}
