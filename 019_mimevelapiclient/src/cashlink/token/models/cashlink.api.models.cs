/*
 * Token-side data shapes: shared models for contracts, pools, investors and wallets, plus
 * request/response pairs for wallet creation, pool updates, pausing, metadata, freezing and forced
 * transfers. Responses to contract actions repeat one layout: id, transaction_hash, status,
 * sub_status, the affected Contract and an Error, followed by an echo of the request's own fields.
 * The wallet response derives from the Wallet model, so it carries the same four fields.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.cashlink.token.models
{
    /// <summary>
    /// Record of an asynchronous operation. created_at and updated_at are non-nullable, so they
    /// stay DateTime.MinValue unless assigned.
    /// </summary>
    public class AsyncApiOperation
    {
        public string id { get; set; }
        public string user { get; set; }
        public string operation_type { get; set; }
        public string operation_parameters { get; set; }
        public string status { get; set; }
        public string status_comment { get; set; }
        public DateTime created_at { get; set; }
        public DateTime updated_at { get; set; }
    }

    /// <summary>
    /// A contract holds a default_pool and a list of pools as separate members; nothing here ties
    /// the default to the list.
    /// </summary>
    public class Contract
    {
        public string id { get; set; }
        public string network { get; set; }
        public string asset_name { get; set; }
        public string asset_code { get; set; }
        public string address { get; set; }
        public Pool default_pool { get; set; }
        public List<Pool> pools { get; set; }
    }

    /// <summary>
    /// Links to pools only through pool_ids strings, while wallets are embedded as full Wallet
    /// objects.
    /// </summary>
    public class Investor
    {
        public string id { get; set; }
        public string name { get; set; }
        public List<string> pool_ids { get; set; }
        public List<Wallet> wallets { get; set; }
    }

    public class Pool
    {
        public string id { get; set; }
        public string name { get; set; }
        /// <summary>
        /// size is an int, unlike the string amounts used elsewhere.
        /// </summary>
        public int size { get; set; }
    }

    public class Wallet
    {
        public string id { get; set; }
        public string type { get; set; }
        public string address { get; set; }
        /// <summary>
        /// investor_id points back to the owning Investor by id.
        /// </summary>
        public string investor_id { get; set; }
    }
}

namespace mimevel.apiclient.cashlink.token.investor.wallet.post
{
    public class Request
    {
        public string type { get; set; }
        public string address { get; set; }
    }

    public class Response : models.Wallet
    {
    }
}

namespace mimevel.apiclient.cashlink.token.contract.pool.put
{
    /// <summary>
    /// Empty request and response: no fields are mapped, so they serialize as an empty JSON object.
    /// </summary>
    public class Request
    {
    }

    public class Response
    {
    }
}

namespace mimevel.apiclient.cashlink.token.contract.pause.post
{
    public class Request
    {
        /// <summary>
        /// The paused state to set; the response echoes it in its own paused field.
        /// </summary>
        public bool paused { get; set; }
    }

    public class Response
    {
        public string id { get; set; }
        public string transaction_hash { get; set; }
        public string status { get; set; }
        public string sub_status { get; set; }
        public models.Contract contract { get; set; }
        public error.Error error { get; set; }
        public bool paused { get; set; }
    }
}

namespace mimevel.apiclient.cashlink.token.contract.metadata.post
{
    public class Request
    {
        /// <summary>
        /// The metadata is passed as a JSON string inside the request, not as a nested object.
        /// </summary>
        public string metadata_json { get; set; }
    }

    public class Response
    {
        public string id { get; set; }
        public string transaction_hash { get; set; }
        public string status { get; set; }
        public string sub_status { get; set; }
        public models.Contract contract { get; set; }
        public error.Error error { get; set; }
        public string metadata_json { get; set; }
    }
}

namespace mimevel.apiclient.cashlink.token.contract.freeze.post
{
    public class Request
    {
        public string holder { get; set; }
        /// <summary>
        /// frozen is the state to set for holder, and the response echoes both values back.
        /// </summary>
        public bool frozen { get; set; }
    }

    public class Response
    {
        public string id { get; set; }
        public string transaction_hash { get; set; }
        public string status { get; set; }
        public string sub_status { get; set; }
        public models.Contract contract { get; set; }
        public error.Error error { get; set; }
        public string holder { get; set; }
        public bool frozen { get; set; }
    }
}

namespace mimevel.apiclient.cashlink.token.contract.forceTransfer.post
{
    /// <summary>
    /// amount is a string, like the other token amounts here; holder and recipient name the two
    /// sides, and issuer_claim is sent along with them.
    /// </summary>
    public class Request
    {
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
        public models.Contract contract { get; set; }
        public error.Error error { get; set; }
        public string holder { get; set; }
        public string recipient { get; set; }
        public string amount { get; set; }
        public string issuer_claim { get; set; }
    }
}
