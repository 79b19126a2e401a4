/*
 * Request and response shapes for deploying a token contract. The response repeats every request
 * field and adds id, status, sub_status, the resulting contract and an error object.
 */
using System;

namespace mimevel.apiclient.cashlink.contract.deployment.post
{
    public class Request
    {
        public string webhook { get; set; }
        public string network { get; set; }
        public string asset_name { get; set; }
        public string asset_code { get; set; }
        /// <summary>
        /// initial_supply and calculation_factor are strings rather than numbers, so they are sent
        /// as JSON strings.
        /// </summary>
        public string initial_supply { get; set; }
        public string calculation_factor { get; set; }
        public string paper_contract_hash { get; set; }
        public string company_name { get; set; }
        public string isin { get; set; }
        /// <summary>
        /// Nested issuer settings; the response carries back the same Issuer type.
        /// </summary>
        public Issuer issuer { get; set; }
        /// <summary>
        /// Nullable, so a request can leave the lock-in time unset; a set value is a full DateTime,
        /// not a date only.
        /// </summary>
        public DateTime? lock_in_time { get; set; }
    }

    public class Issuer
    {
        public bool managed { get; set; }
        public string wallet { get; set; }
    }

    public class Response
    {
        public string id { get; set; }
        public string status { get; set; }
        public string sub_status { get; set; }
        public string webhook { get; set; }
        public token.models.Contract contract { get; set; }
        public error.Error error { get; set; }
        public string network { get; set; }
        public string asset_name { get; set; }
        public string asset_code { get; set; }
        public string initial_supply { get; set; }
        public string calculation_factor { get; set; }
        public string paper_contract_hash { get; set; }
        public string company_name { get; set; }
        public string isin { get; set; }
        public Issuer issuer { get; set; }
        public DateTime? lock_in_time { get; set; }
    }
}
