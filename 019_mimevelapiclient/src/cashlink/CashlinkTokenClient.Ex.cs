using System;
using System.Collections.Generic;
using System.Net;
using System.Runtime.CompilerServices;
using mimevel.apiclient;
using mimevel.apiclient.cashlink.contract.burn;
using mimevel.apiclient.cashlink.contract.burn.post;
using mimevel.apiclient.cashlink.contract.deployment.post;
using mimevel.apiclient.cashlink.contract.issuance;
using mimevel.apiclient.cashlink.contract.snapshot.get;
using mimevel.apiclient.cashlink.contract.snapshot.post;
using mimevel.apiclient.cashlink.contract.update.put;
using mimevel.apiclient.cashlink.oauth;
using mimevel.apiclient.cashlink.token.contract.forceTransfer.post;
using mimevel.apiclient.cashlink.token.contract.freeze.post;
using mimevel.apiclient.cashlink.token.contract.metadata.post;
using mimevel.apiclient.cashlink.token.contract.pause.post;
using mimevel.apiclient.cashlink.token.contract.pool.put;
using mimevel.apiclient.cashlink.token.investor.wallet.post;
using mimevel.apiclient.cashlink.token.models;
using mimevel.apiclient.cashlink.token.pool.investor.delete;
using mimevel.apiclient.cashlink.token.pool.investor.get;
using mimevel.apiclient.cashlink.token.pool.investor.post;
using mimevel.apiclient.cashlink.token.pool.post;
using mimevel.common;
using Contract = mimevel.apiclient.cashlink.token.models.Contract;

// https://api-docs.cashlink-api.de/
namespace mimevel.apiclient.cashlink;

public partial class CashlinkTokenClient : APIClient
{
  public const string INTERFACE_NAME = "Cashlink";
  public const string SETTING_USE_TESTSYSTEM = "useTestSystem";
  public const string SETTING_CLIENT_ID = "client_id";
  public const string SETTING_CLIENT_SECRET = "client_secret";
  public const string HEADER_IDEMPOTENCY_KEY = "X-Idempotency-Key";

  protected const string BASE_URL_PRODUCTION = "https://main.cashlink-api.de/";
  protected const string BASE_URL_TEST = "https://sandbox.cashlink-api.de/";
  protected const string API_VERSION = "v1";

  protected bool useTestSystem = false;
  protected string clientId = null;
  protected string clientSecret = null;
  protected string token = null;

  //Constructor
  public CashlinkTokenClient(Dictionary<string, object> settings, string partnerName)
    : base(settings, partnerName)
  {
  }

  //Override interface name with a constant
  public override string InterfaceName => INTERFACE_NAME;

  #region Requests

  // OAuth + Deployment
  /// <summary>
  /// Authenticates with the Cashlink API and retrieves an access token.
  /// Caches the access token locally for reuse.
  /// </summary>
  /// <returns>
  /// The response object containing the access token, or null if
  /// authentication fails.
  /// </returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("POST", "/{version}/oauth/token", "application/json",
    RequestLogLevel.OnlyErrors, AuthNeeded = false)]
  public mimevel.apiclient.cashlink.oauth.Response Authenticate()
  {
    // The request body sent carries the real secret; the second argument is only the logged copy,
    // with the secret masked so it never reaches the request log.
    var response = APIClientRequest.Get(this)
      .FetchJsonObject<mimevel.apiclient.cashlink.oauth.Response>(
        SerializeObjectToJson(new mimevel.apiclient.cashlink.oauth.Request(clientId, clientSecret)),
        SerializeObjectToJsonString(new mimevel.apiclient.cashlink.oauth.Request(clientId, "xxxxxxxx"))
      );
    // The token is cached on the instance and reused by AddAuthToRequest for every later call
    // until it is cleared; nothing here refreshes it on expiry.
    this.token = response.access_token;
    // An empty or missing access_token is treated as a failed sign-in, so callers never get back a
    // response without a usable token.
    if (this.token.IsEmpty())
      throw new APIClientException($"Could not authenticate for the {InterfaceName} service");
    return response;
  }

  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("POST", "/{version}/contract-deployments", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.deployment.post.Response DeployContract(string idempotencykey, mimevel.apiclient.cashlink.contract.deployment.post.Request payload)
  {
    var req = APIClientRequest.Get(this);
    // The idempotency key lets the service recognise a repeated POST, so a retry with the same key
    // must not deploy a second contract. Only the key's identifier and value go to the log.
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.contract.deployment.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/contract-deployments",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.deployment.post.Response[] GetDeploymentContracts()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<mimevel.apiclient.cashlink.contract.deployment.post.Response[]>();
  }



  /// <summary>
  /// Same endpoint as the list call with a task id added; this returns a single deployment, not an
  /// array.
  /// </summary>
  [MethodImpl(MethodImplOptions.NoInlining)] 
  [APIClientRequest("GET", "/{version}/contract-deployments/{taskId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.deployment.post.Response GetDeploymentContracts(string taskId)
  {
    var req = APIClientRequest.Get(this);
    // The placeholder name must match the {taskId} segment in the route attribute exactly.
    req.AddPathParam("taskId", taskId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.contract.deployment.post.Response>();
  }
  // Conract
  /// <summary>
  /// Retrieves a list of all contracts.
  /// </summary>
  /// <returns>An array of Contract objects representing all contracts.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/contracts",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Contract[] GetContracts()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<Contract[]>();
  }

  /// <summary>
  /// Retrieves a contract.
  /// </summary>
  /// <param name="contractId"></param>
  /// <returns>A Contract object</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/contracts/{contractId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Contract GetContract(string contractId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("contractId", contractId);
    return req.FetchJsonObject<Contract>();
  }

  /// <summary>
  /// Updates the SHA-256 hash of a paper contract in the Cashlink API.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="contractsha256">The SHA-256 hash of the jpd file as bytes</param>
  /// <returns></returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("POST", "/{version}/contracts/{contractId}/set-paper-contract-hash", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.update.put.Response UpdatePaperContractHash(string idempotencykey, string contractId, byte[] contractsha256)
  {
    // The API takes the hash as Base64 text; a 32-byte SHA-256 digest becomes a 44-character
    // string.
    var payload = new mimevel.apiclient.cashlink.contract.update.put.Request()
    {
      paper_contract_hash = Convert.ToBase64String(contractsha256),
    };
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.contract.update.put.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  // Conract Issuance
  /// <summary>
  /// Create an issuance.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="amount"></param>
  /// <param name="address"></param>
  /// <param name="webhook"></param>
  /// <returns>An Issuance object</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("POST", "/{version}/contracts/{contractId}/issuances", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public Issuance CreateIssuance(string idempotencykey, string contractId, string amount, string address, string webhook = null)
  {
    // The amount is passed as a string so large token amounts are sent without floating-point
    // rounding.
    var payload = new mimevel.apiclient.cashlink.contract.issuance.post.Request();
    payload.amount = amount;
    payload.recipient = address;
    payload.webhook = webhook;
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    return req.FetchJsonObject<Issuance>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  /// <summary>
  /// Retrieves a list of all issuances.
  /// </summary>
  /// <returns>An array of Issuance objects representing all issuances.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/issuances",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Issuance[] GetIssuances()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<Issuance[]>();
  }

  /// <summary>
  /// Retrieves an issuance.
  /// </summary>
  /// <param name="isssuanceId"></param>
  /// <returns>An Issuance object</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/issuances/{isssuanceId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Issuance GetIssuance(string isssuanceId)
  {
    var req = APIClientRequest.Get(this);
    // The placeholder name is spelled with three s's to match the route attribute; both must
    // change together.
    req.AddPathParam("isssuanceId", isssuanceId);
    return req.FetchJsonObject<Issuance>();
  }

  // Conract Burn
  /// <summary>
  /// Create a brun.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="amount"></param>
  /// <param name="address"></param>
  /// <param name="webhook"></param>
  /// <returns>A Burn object</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("POST", "/{version}/contracts/{contractId}/burns", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public Burn CreateBurn(string idempotencykey, string contractId, string amount, string address, string webhook = null)
  {
    var payload = new mimevel.apiclient.cashlink.contract.burn.post.Request();
    payload.amount = amount;
    // A burn names the holder whose tokens are removed, whereas an issuance names a recipient.
    payload.holder = address;
    payload.webhook = webhook;
    var req = APIClientRequest.Get(this);
    req.AddPathParam("contractId", contractId);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    return req.FetchJsonObject<Burn>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  /// <summary>
  /// Retrieves a list of burns.
  /// </summary>
  /// <returns>An array of Burn objects.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/burns",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Burn[] GetBurns()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<Burn[]>();
  }

  /// <summary>
  /// Retrieves a burn.
  /// </summary>
  /// <param name="burnId"></param>
  /// <returns>A Burn object</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/burns/{burnId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Burn GetBurn(string burnId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("burnId", burnId);
    return req.FetchJsonObject<Burn>();
  }

  // Conract Force Transfer
  /// <summary>
  /// Create a force transfer.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="addressSender"></param>
  /// <param name="addressRecipient"></param>
  /// <param name="amount"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("POST", "/{version}/contracts/{contractId}/force-transfers", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.forceTransfer.post.Response CreateForceTransfer(string idempotencykey, string contractId, string addressSender, string addressRecipient, string amount)
  {
    var payload = new mimevel.apiclient.cashlink.token.contract.forceTransfer.post.Request();
    payload.amount = amount;
    // The sender address goes into holder and the receiving address into recipient.
    payload.recipient = addressRecipient;
    payload.holder = addressSender;
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.forceTransfer.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  /// <summary>
  /// Retrieves a force transfer.
  /// </summary>
  /// <param name="transferId"></param>
  /// <returns>Response object</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/force-transfers/{transferId}", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.forceTransfer.post.Response GetForceTransfer(string transferId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("transferId", transferId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.forceTransfer.post.Response>();
  }

  // Conract Snapshot
  /// <summary>
  /// Create a snapshot.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <returns>A Response object</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("POST", "/{version}/contracts/{contractId}/snapshots", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.snapshot.post.Response CreateSnapShot(string idempotencykey, string contractId)
  {
    // The snapshot request is sent with an empty payload object; the contract is selected only by
    // the path.
    var payload = new mimevel.apiclient.cashlink.contract.snapshot.post.Request();
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.contract.snapshot.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  /// <summary>
  /// Retrieves a list of contract snapshots.
  /// </summary>
  /// <returns>An array of Response objects.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/contract-snapshots",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.snapshot.@get.Response[] GetContractSnapShots()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<mimevel.apiclient.cashlink.contract.snapshot.@get.Response[]>();
  }

  /// <summary>
  /// Retrieves a contract snapshot.
  /// </summary>
  /// <param name="snapshotId"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/contract-snapshots/{snapshotId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.snapshot.@get.Response GetContractSnapShot(string snapshotId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("snapshotId", snapshotId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.contract.snapshot.@get.Response>();
  }

  // Conract Pool
  /// <summary>
  /// Add a pool to a contract.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="poolId"></param>
  /// <returns>A Response object</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("PUT", "/{version}/contracts/{contractId}/pools/{poolId}", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.pool.put.Response AddPoolToContract(string idempotencykey, string contractId, string poolId)
  {
    // The pool is attached by path parameters alone, with an empty JSON body.
    var payload = new mimevel.apiclient.cashlink.token.contract.pool.put.Request();
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    req.AddPathParam("poolId", poolId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.pool.put.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  // Conract Pause
  /// <summary>
  /// Create a pause.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="paused"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("POST", "/{version}/contracts/{contractId}/pauses", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.pause.post.Response CreatePause(string idempotencykey, string contractId, bool paused)
  {
    var payload = new mimevel.apiclient.cashlink.token.contract.pause.post.Request();
    // The same endpoint both pauses and resumes: true pauses the contract, false lifts the pause.
    payload.paused = paused;
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.pause.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  /// <summary>
  /// Retrieves a list of pauses.
  /// </summary>
  /// <returns>An array of Response objects.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/pauses",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.pause.post.Response[] GetPauses()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<mimevel.apiclient.cashlink.token.contract.pause.post.Response[]>();
  }

  /// <summary>
  /// Retrieves a pause.
  /// </summary>
  /// <param name="pauseId"></param>
  /// <returns></returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/pauses/{pauseId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.pause.post.Response GetPause(string pauseId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("pauseId", pauseId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.pause.post.Response>();
  }

  // Pool
  /// <summary>
  /// Retrieves a list of pool investors.
  /// </summary>
  /// <param name="poolId"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/pools/{poolId}/investors", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.pool.investor.@get.Response GetInvestors(string poolId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("poolId", poolId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.pool.investor.@get.Response>();
  }

  // Pools
  /// <summary>
  /// Creates a pool.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="name"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("POST", "/{version}/pools", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.pool.post.Response CreatePool(string idempotencykey, string name)
  {
    var payload = new mimevel.apiclient.cashlink.token.pool.post.Request();
    payload.name = name;
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.pool.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  // Pool Investor
  /// <summary>
  /// Creates a pool investor.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="poolId"></param>
  /// <param name="name"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("POST", "/{version}/pools/{poolId}/investors", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.pool.investor.post.Response CreateInvestor(string idempotencykey, string poolId, string name = null)
  {
    var payload = new mimevel.apiclient.cashlink.token.pool.investor.post.Request();
    // Name is optional and may be sent as null.
    payload.name = name;
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("poolId", poolId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.pool.investor.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  /// <summary>
  /// Deletes a pool investor.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="poolId"></param>
  /// <param name="investorId"></param>
  /// <returns>True if deletion was successful otherwise false.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("DELETE", "/{version}/pools/{poolId}/investors/{investorId}", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public bool DeleteInvestor(string idempotencykey, string poolId, string investorId)
  {
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("poolId", poolId);
    req.AddPathParam("investorId", investorId);
    // Success is reported as a non-null parsed body; an empty response body therefore reads as
    // false.
    var result = req.FetchJsonObject<mimevel.apiclient.cashlink.token.pool.investor.delete.Response>();
    return (result != null);
  }

  // Investor Wallet
  /// <summary>
  /// Create an investor wallet.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="investorId"></param>
  /// <param name="address"></param>
  /// <param name="type"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("POST", "/{version}/investors/{investorId}/wallets", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.investor.wallet.post.Response CreateInvestorWallet(string idempotencykey, string investorId, string address, string type = "ETHEREUM")
  {
    var payload = new mimevel.apiclient.cashlink.token.investor.wallet.post.Request();
    payload.address = address;
    // The wallet type defaults to ETHEREUM when the caller gives none.
    payload.type = type;
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("investorId", investorId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.investor.wallet.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  // Investor
  /// <summary>
  /// Retrieves a list of investors.
  /// </summary>
  /// <returns>An array of Investor objects.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/investors",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Investor[] GetInvestors()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<Investor[]>();
  }

  /// <summary>
  /// Retrieves an investor.
  /// </summary>
  /// <param name="id"></param>
  /// <returns></returns>
  [MethodImpl(MethodImplOptions.NoInlining)] //prevents inlining to have a proper stack trace
  [APIClientRequest("GET", "/{version}/investors/{id}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Investor GetInvestor(string id)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("id", id);
    return req.FetchJsonObject<Investor>();
  }

  /// <summary>
  /// Deletes an investor.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="id"></param>
  /// <returns></returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("DELETE", "/{version}/investors/{id}", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public bool DeleteInvestor(string idempotencykey, string id)
  {
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("id", id);
    // The body is parsed as a plain object only to test for a non-null result.
    var result = req.FetchJsonObject<object>();
    return (result != null);
  }

  /// <summary>
  /// Retrieves a list of investor wallets.
  /// </summary>
  /// <param name="investorId"></param>
  /// <returns></returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/investors/{investorId}/wallets",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Wallet[] GetInvestorWallets(string investorId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("investorId", investorId);
    return req.FetchJsonObject<Wallet[]>();
  }

  // Contract
  /// <summary>
  /// Deletes a contract.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="newAuthority"></param>
  /// <returns>True if deletion was successful otherwise false.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("DELETE", "/{version}/contracts/{contractId}", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public bool DeleteContract(string idempotencykey, string contractId, string newAuthority)
  {
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    // The new authority is sent as a query parameter rather than in a body, since this is a
    // DELETE.
    req.AddQueryParam("new_authority", newAuthority, false);
    var result = req.FetchJsonObject<object>();
    return (result != null);
  }

  // Contract Pool
  /// <summary>
  /// Removes a pool from a contract.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="poolId"></param>
  /// <returns>True if deletion was successful otherwise false.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("DELETE", "/{version}/contracts/{contractId}/pools/{poolId}", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public bool RemovePoolFromContract(string idempotencykey, string contractId, string poolId)
  {
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    req.AddPathParam("poolId", poolId);
    // Returns true only when the service answers with a non-null body.
    return (req.FetchJsonObject<object>() != null);
  }

  // Pool
  /// <summary>
  /// Retrieves a pool.
  /// </summary>
  /// <param name="poolId"></param>
  /// <returns>A Pool object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/pools/{poolId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Pool GetPool(string poolId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("poolId", poolId);
    return req.FetchJsonObject<Pool>();
  }

  /// <summary>
  /// Deletes a pool.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="poolId"></param>
  /// <param name="newAuthority"></param>
  /// <returns>An AsyncApiOperation object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("DELETE", "/{version}/pools/{poolId}", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public AsyncApiOperation DeletePool(string idempotencykey, string poolId, string newAuthority)
  {
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("poolId", poolId);
    // Unlike the other deletions, this returns the operation record so the caller can follow it
    // with GetAsyncApiOperation.
    req.AddQueryParam("new_authority", newAuthority, false);
    return req.FetchJsonObject<AsyncApiOperation>();
  }

  // Contract Freeze
  /// <summary>
  /// Create a freeze.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="holder"></param>
  /// <param name="frozen"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("POST", "/{version}/contracts/{contractId}/freezes", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.freeze.post.Response CreateFreeze(string idempotencykey, string contractId, string holder, bool frozen)
  {
    // frozen = true freezes the holder's tokens on this contract, false releases them.
    var payload = new mimevel.apiclient.cashlink.token.contract.freeze.post.Request() { holder = holder, frozen = frozen};
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.freeze.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  /// <summary>
  /// Retrieves a list of freezes.
  /// </summary>
  /// <returns>An array of Response objects.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/freezes",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.freeze.post.Response[] GetFreezes()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<mimevel.apiclient.cashlink.token.contract.freeze.post.Response[]>();
  }

  /// <summary>
  /// Retrieves a freeze.
  /// </summary>
  /// <param name="freezeId"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/freezes/{freezeId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.freeze.post.Response GetFreeze(string freezeId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("freezeId", freezeId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.freeze.post.Response>();
  }

  // Conract Metadata
  /// <summary>
  /// Create a metadata JSON.
  /// </summary>
  /// <param name="idempotencykey"></param>
  /// <param name="contractId"></param>
  /// <param name="metadataJson"></param>
  /// <returns></returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("POST", "/{version}/contracts/{contractId}/set-meta-data-json", "application/json",
    RequestLogLevel.EveryRequest, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.metadata.post.Response CreateMetadataJSON(string idempotencykey, string contractId, string metadataJson)
  {
    // The metadata is sent as a JSON string inside the payload, not as a nested object.
    var payload = new mimevel.apiclient.cashlink.token.contract.metadata.post.Request() { metadata_json = metadataJson };
    var req = APIClientRequest.Get(this);
    req.AddHeader(HEADER_IDEMPOTENCY_KEY, idempotencykey, InterfaceLogHeaderAction.OnlyIDIncludeValue);
    req.AddPathParam("contractId", contractId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.metadata.post.Response>(
      SerializeObjectToJson(payload),
      SerializeObjectToJsonString(payload)
    );
  }

  /// <summary>
  /// Retrieves a list of metadata JSONs.
  /// </summary>
  /// <returns></returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/set-meta-data-json",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.metadata.post.Response[] GetMetadataJSONs()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<mimevel.apiclient.cashlink.token.contract.metadata.post.Response[]>();
  }

  /// <summary>
  /// Retrieves a metedata JSON.
  /// </summary>
  /// <param name="metadataId"></param>
  /// <returns></returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/set-meta-data-json/{metadataId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.token.contract.metadata.post.Response GetMetadataJSON(string metadataId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("metadataId", metadataId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.token.contract.metadata.post.Response>();
  }

  /// <summary>
  /// Retrieves a list of paper contract hashes.
  /// </summary>
  /// <returns>An array of Response objects.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/set-paper-contract-hash",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.update.put.Response[] GetPaperContractHashes()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<mimevel.apiclient.cashlink.contract.update.put.Response[]>();
  }

  /// <summary>
  /// Retrieves a paper contract hash.
  /// </summary>
  /// <param name="hashId"></param>
  /// <returns>A Response object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/set-paper-contract-hash/{hashId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public mimevel.apiclient.cashlink.contract.update.put.Response GetPaperContractHash(string hashId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("hashId", hashId);
    return req.FetchJsonObject<mimevel.apiclient.cashlink.contract.update.put.Response>();
  }

  /// <summary>
  /// Retrieves a list of wallets.
  /// </summary>
  /// <returns>An array of Wallet objects.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/wallets",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Wallet[] GetWallets()
  {
    return APIClientRequest.Get(this)
      .FetchJsonObject<Wallet[]>();
  }

  /// <summary>
  /// Retrieves a wallet.
  /// </summary>
  /// <param name="walletId"></param>
  /// <returns>A Wallet object.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/wallets/{walletId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public Wallet GetWallet(string walletId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("walletId", walletId);
    return req.FetchJsonObject<Wallet>();
  }

  /// <summary>
  /// Retrieves an asynchronous API operation.
  /// </summary>
  /// <param name="operationId"></param>
  /// <returns>An AsyncApiOperation objects.</returns>
  [MethodImpl(MethodImplOptions.NoInlining)]
  [APIClientRequest("GET", "/{version}/api-operations/{operationId}",
    RequestLogLevel.OnlyErrors, AuthNeeded = true)]
  public AsyncApiOperation GetAsyncApiOperation(string operationId)
  {
    var req = APIClientRequest.Get(this);
    req.AddPathParam("operationId", operationId);
    return req.FetchJsonObject<AsyncApiOperation>();
  }
  #endregion


  #region Request Behavior
  /// <summary>
  /// Determines whether the Cashlink token client can be used for making
  /// API requests.
  /// </summary>
  /// <returns>true, if all required settings are not empty</returns>
  public override bool IsAvailable()
  {
    // All three values must be non-empty; baseUrl is always set by Init, so in practice this
    // checks the credentials.
    return (baseUrl.IsNotEmpty() && clientId.IsNotEmpty() && clientSecret.IsNotEmpty());
  }

  /// <summary>
  /// Adds bearer authentication to the provided HTTP request dynamically.
  /// This method retrieves and uses a cached access token, authenticating
  /// first if the token is unavailable.
  /// </summary>
  /// <param name="request">The HTTP request to be authenticated.</param>
  public override void AddAuthToRequest(WebRequest request)
  {
    // The base behaviour runs first so any shared headers are set before the bearer token is
    // added.
    base.AddAuthToRequest(request);

    //Do a request to get the api token
    if (this.token.IsEmpty())
    {
      Authenticate();
    }

    // Add api token to the headers
    AddBearerAuthToRequest(request, this.token);
  }

  /// <summary>
  /// Replaces placeholders in the given base path with actual values for
  /// API requests.
  /// </summary>
  /// <param name="basePath">The base URL or path containing placeholders.</param>
  /// <returns>
  /// The modified base path with placeholders replaced by their corresponding
  /// values.
  /// </returns>
  public override string ReplacePathParameters(string basePath)
  {
    // Only the version placeholder is replaced here; named path parameters such as contractId are
    // filled in by AddPathParam on each request.
    basePath = basePath.Replace("{version}", API_VERSION);
    return basePath;
  }
  #endregion
  #region Initialization

  /// <summary>
  /// Initializes the client from the settings dictionary, using default
  /// values where certain keys are missing.
  /// </summary>
  /// <param name="settings">
  /// The dictionary containing the settings to be initialized. Keys can be
  /// missing, in which case default values will be used.
  /// </param>
  protected override void Init(Dictionary<string, object> settings, string partnerName)
  {
    base.Init(settings, partnerName);

    object value = null;
    // A missing useTestSystem key leaves the field at false, so the client defaults to the
    // production system.
    if (settings.TryGetValue(SETTING_USE_TESTSYSTEM, out value))
    {
      useTestSystem = value.MakeBool();
    }
    // The base URL is chosen after base.Init, so this choice overrides any base URL the base class
    // may have set from the settings.
    if (useTestSystem)
    {
      baseUrl = BASE_URL_TEST;
    }
    else
    {
      baseUrl = BASE_URL_PRODUCTION;
    }

    // Missing client_id or client_secret keys leave the fields null, which makes IsAvailable
    // return false.
    if (settings.TryGetValue(SETTING_CLIENT_ID, out value))
    {
      clientId = value.MakeText();
    }

    if (settings.TryGetValue(SETTING_CLIENT_SECRET, out value))
    {
      clientSecret = value.MakeText();
    }
  }
  #endregion
}
