/*
 * Request and Response for deploying a contract. Request carries the asset description and an
 * Issuer. Response echoes the same fields and adds id, status, sub_status, a Contract and an
 * Error. Both types share the one Issuer class. Supply and factor are strings, so no parsing or
 * range check happens here.
 */
using System;
using mimevel.apiclient.cashlink.error;
using mimevel.apiclient.cashlink.token.models;

namespace mimevel.apiclient.cashlink.contract.deployment
{
    public class Request
    {
        public string webhook { get; set; }
        public string network { get; set; }
        public string asset_name { get; set; }
        public string asset_code { get; set; }
        public string initial_supply { get; set; }
        public string calculation_factor { get; set; }
        public string paper_contract_hash { get; set; }
        public string company_name { get; set; }
        public string isin { get; set; }
        public Issuer issuer { get; set; }
        /// <summary>
        /// This value is nullable, so null means no lock-in time was given, which is distinct from
        /// any real date.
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

        public Contract contract { get; set; }

        /// <summary>
        /// The error and result fields sit on one object, and nothing here ties error to status.
        /// </summary>
        public Error error { get; set; }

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
