/*
 * Factory stores a settings callback, from which the Cashlink client is built on first use.
 * LoadTokenSale, or CreateNewTokenSale through it, sets the contract that every chain read and
 * ContractId depend on, so it must come before them. SubmitSignedPayload sends an action and
 * returns "kind:id" strings. Joined with commas into the payload's JobID, these are parsed again
 * by IsTransactionConfirmed, which asks Cashlink for each status. Cached values, the client, the
 * contract id and the decimals, are kept across calls.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Numerics;
using Nethereum.Contracts;
using Nethereum.Web3;
using mimevel.apiclient.cashlink;
using mimevel.common.Exceptions;

namespace mimevel.crypto;

/// <summary>
/// Token sale run by Cashlink: Cashlink deploys the contract and sends its transactions, so nothing
/// is signed here. Actions go to Cashlink's token API, and each returns the id of the operation as
/// "kind:id" to check later; token data and transfers are read from the chain.
/// </summary>
public class cashlinkTokenSale : ITokenSale
{
    /// <summary>
    /// Set by Factory. While it is null, every setting is read as null.
    /// </summary>
    private Func<string, object> settingsProvider;
    /// <summary>
    /// Built lazily by Client, then reused.
    /// </summary>
    private CashlinkTokenClient client;
    private clSmartContract sc;
    /// <summary>
    /// Cached contract id. Cleared by LoadTokenSale so that the next access looks it up again.
    /// </summary>
    private string contractId;
    /// <summary>
    /// Decimals, read from the chain once and then reused for every amount conversion.
    /// </summary>
    private int? mDecimals;

    public ITokenSale Factory(Func<string, object> SettingsProvider)
    {
        settingsProvider = SettingsProvider;
        return this;
    }

    private CashlinkTokenClient Client
    {
        get
        {
            if (client == null)
            {
                var settings = new Dictionary<string, object>();
                // Only these three settings are passed on to the client.
                foreach (var key in new[] { CashlinkTokenClient.SETTING_USE_TESTSYSTEM, CashlinkTokenClient.SETTING_CLIENT_ID, CashlinkTokenClient.SETTING_CLIENT_SECRET })
                    settings[key] = settingsProvider?.Invoke(key);
                client = new CashlinkTokenClient(settings, CashlinkTokenClient.INTERFACE_NAME);
            }
            return client;
        }
    }

    /// <summary>Cashlink's id of the loaded contract, found by its address.</summary>
    private string ContractId
    {
        get
        {
            // Addresses are compared ignoring case, so "0xAb" and "0xab" match. An empty result is
            // not cached, so the next access asks Cashlink again.
            contractId ??= Client.GetContracts().FirstOrDefault(c => string.Equals(c.address, sc.Address, StringComparison.OrdinalIgnoreCase))?.id;
            // Throws when Cashlink lists no contract at the loaded address.
            return contractId ?? throw new MimevelException("Cashlink knows no contract at " + sc.Address);
        }
    }

    /// <summary>
    /// Null until a contract has been loaded.
    /// </summary>
    public string address() => sc?.Address;

    public string provider() => "cashlink";

    public void LoadTokenSale(clWallet access, string strAddress)
    {
        // Reads the contract through the "erc20" ABI.
        sc = new clSmartContract(access, "erc20", strAddress, settingsProvider);
        contractId = null;
    }

    /// <summary>
    /// Has Cashlink deploy the contract, with the issuer's own wallet, and waits until it is on the
    /// chain.
    /// </summary>
    public void CreateNewTokenSale(clWallet access, string chain, string mandator, string symbol, string name, string isin, string issuer, string registrar, string rescuewallet,
        byte[] contractsha256, long initialsupply, DateTime lockintime, int decimals)
    {
        var deployment = SubmitDeployment(clTokenSaleDeploymentAction.CreateDeployment(mandator, chain, symbol, name, isin, issuer, registrar, rescuewallet, contractsha256, initialsupply, lockintime, decimals));
        // Polls every 5 seconds for at most 10 minutes, about 120 polls.
        var deadline = DateTime.Now.AddMinutes(10);
        while (Status(deployment.status) == enConfirmationStatus.Pending && DateTime.Now < deadline)
        {
            System.Threading.Thread.Sleep(5000);
            deployment = Client.GetDeploymentContracts(deployment.id);
        }
        // A deployment that failed, or is still pending at the deadline, throws with its last
        // status.
        if (Status(deployment.status) != enConfirmationStatus.Confirmed) throw new MimevelException("Cashlink deployment " + deployment.id + ": " + deployment.status);
        LoadTokenSale(access, deployment.contract.address);
    }

    private mimevel.apiclient.cashlink.contract.deployment.post.Response SubmitDeployment(clTokenSaleDeploymentAction payload)
    {
        // The network name is sent in upper case, so "ethereum" becomes "ETHEREUM". The supply
        // uses the invariant culture and the paper contract hash is sent as base64. The
        // idempotency id goes along as the request's key.
        return Client.DeployContract(payload.IdempotencyId, new mimevel.apiclient.cashlink.contract.deployment.post.Request
        {
            network = payload.Chainname.ToUpperInvariant(),
            asset_name = payload.Name,
            asset_code = payload.Symbol,
            initial_supply = payload.InitialSupply.ToString(CultureInfo.InvariantCulture),
            paper_contract_hash = Convert.ToBase64String(payload.ContractSha256),
            company_name = payload.Mandator,
            isin = payload.Isin,
            issuer = new mimevel.apiclient.cashlink.contract.deployment.post.Issuer { managed = false, wallet = payload.Issuer },
            lock_in_time = payload.LockinTime
        });
    }

    public bool IsActionSupported(enTokenSaleActionType action)
    {
        // These are the actions SubmitSignedPayload accepts. It rejects any other action before
        // contacting Cashlink.
        switch (action)
        {
            case enTokenSaleActionType.Deploy:
            case enTokenSaleActionType.IssueTokens:
            case enTokenSaleActionType.BurnFromTokens:
            case enTokenSaleActionType.RedeemTokens:
            case enTokenSaleActionType.ForceTransferToken:
            case enTokenSaleActionType.PauseContract:
            case enTokenSaleActionType.UnPauseContract:
            case enTokenSaleActionType.UpdateTerms:
            case enTokenSaleActionType.SyncFromChain:
                return true;
            default:
                return false;
        }
    }

    /// <summary>Cashlink signs its own transactions: there is nothing to sign.</summary>
    public string SignPayload(clWallet wallet, clTokenSaleAction payload, out GasResult gas)
    {
        // No gas estimate is produced, because no transaction is built here.
        gas = null;
        return string.Empty;
    }

    public string[] SubmitSignedPayload(clWallet wallet, clTokenSaleAction payload)
    {
        if (!IsActionSupported(payload.Action)) throw new MimevelException("Cashlink does not support " + payload.Action);
        // The payload's idempotency id is passed as the key of each Cashlink request.
        string key = payload.IdempotencyId;
        switch (payload)
        {
            case clTokenSaleDeploymentAction deployment:
                return new[] { "deployment:" + SubmitDeployment(deployment).id };
            // Syncing needs no request. The fixed marker is skipped when statuses are checked.
            case clTokenSaleSyncAction:
                return new[] { "sync:done" };
            // StringValue holds the new terms hash as hex and is converted to bytes before
            // sending. The when clause must come before the general care case so UpdateTerms is
            // not taken as a pause.
            case clTokenSaleCareAction care when care.Action == enTokenSaleActionType.UpdateTerms:
                return new[] { "terms:" + Client.UpdatePaperContractHash(key, ContractId, Nethereum.Hex.HexConvertors.Extensions.HexByteConvertorExtensions.HexToByteArray(care.StringValue)).id };
            case clTokenSaleCareAction care:
                // Every care action other than UpdateTerms creates a pause entry: true for
                // PauseContract, false for UnPauseContract.
                return new[] { "pause:" + Client.CreatePause(key, ContractId, care.Action == enTokenSaleActionType.PauseContract).id };
            case clTokenSaleTransactionAction tx when tx.Action == enTokenSaleActionType.ForceTransferToken:
                // A forced transfer moves the amount from HolderAddress to DestinationAddress.
                return new[] { "forcetransfer:" + Client.CreateForceTransfer(key, ContractId, tx.HolderAddress, tx.DestinationAddress, Amount(tx.Value)).id };
            case clTokenSaleTransactionAction tx:
                // Each holder gets its own request, and Values is read at the same index. With key
                // "k" and two holders, the keys are "k_0" and "k_1", and two ids are returned.
                return tx.Addresses.Select((holder, i) => tx.Action == enTokenSaleActionType.IssueTokens
                    ? "issuance:" + Client.CreateIssuance(key + "_" + i, ContractId, Amount(tx.Values[i]), holder).id
                    : "burn:" + Client.CreateBurn(key + "_" + i, ContractId, Amount(tx.Values[i]), holder).id).ToArray();
        }
        throw new MimevelException("Unknown payload type");
    }

    /// <summary>
    /// Invariant culture writes 1.5m as "1.5" whatever the thread's culture.
    /// </summary>
    private static string Amount(decimal value) => value.ToString(CultureInfo.InvariantCulture);

    /// <summary>
    /// Confirmed when every operation of the job succeeded at Cashlink, Failed when one failed.
    /// </summary>
    public enConfirmationStatus IsTransactionConfirmed(clTokenSaleAction payload)
    {
        // Starts as Confirmed. A pending job lowers the result to Pending, and a failed job
        // returns Failed at once.
        var result = enConfirmationStatus.Confirmed;
        // JobID holds the returned ids joined by commas, such as "issuance:7, burn:8". Spaces
        // around each id are trimmed.
        foreach (var jobid in payload.JobID.Split(',').Select(j => j.Trim()))
        {
            if (jobid == "sync:done") continue;
            // Splitting at the first colon only keeps any later colons as part of the id.
            var parts = jobid.Split(new[] { ':' }, 2);
            string id = parts[1];
            string status = parts[0] switch
            {
                "deployment" => Client.GetDeploymentContracts(id).status,
                "issuance" => Client.GetIssuance(id).status,
                "burn" => Client.GetBurn(id).status,
                "forcetransfer" => Client.GetForceTransfer(id).status,
                "pause" => Client.GetPause(id).status,
                "terms" => Client.GetPaperContractHash(id).status,
                _ => throw new MimevelException("Unknown Cashlink job " + jobid)
            };
            if (parts[0] == "deployment" && Status(status) == enConfirmationStatus.Confirmed)
                sc = new clSmartContract(sc.Caller, "erc20", Client.GetDeploymentContracts(id).contract.address, settingsProvider);
            if (Status(status) == enConfirmationStatus.Failed) return enConfirmationStatus.Failed;
            if (Status(status) == enConfirmationStatus.Pending) result = enConfirmationStatus.Pending;
        }
        return result;
    }

    /// <summary>
    /// Only "succeeded" and "failed" are final, compared ignoring case. Any other text, including
    /// null, counts as Pending.
    /// </summary>
    private static enConfirmationStatus Status(string status)
    {
        if (string.Equals(status, "succeeded", StringComparison.OrdinalIgnoreCase)) return enConfirmationStatus.Confirmed;
        if (string.Equals(status, "failed", StringComparison.OrdinalIgnoreCase)) return enConfirmationStatus.Failed;
        return enConfirmationStatus.Pending;
    }

    /// <summary>A holder may receive tokens once Cashlink has the holder's wallet.</summary>
    public bool IsAllowlisted(string address) => GetAllowlist().Any(a => string.Equals(a, address, StringComparison.OrdinalIgnoreCase));

    /// <summary>
    /// Cashlink's registered wallets stand in for the allowlist, by their addresses.
    /// </summary>
    public List<string> GetAllowlist() => Client.GetWallets().Select(w => w.address).ToList();

    public string symbol() => sc.Read<string>("symbol");

    public string name() => sc.Read<string>("name");

    /// <summary>
    /// ??= reads decimals from the chain only while the cache is empty.
    /// </summary>
    public int decimals() => mDecimals ??= sc.Read<int>("decimals");

    /// <summary>
    /// The raw supply is scaled down by the token's decimals: 1000 raw units with 2 decimals give
    /// 10.
    /// </summary>
    public decimal totalSupply() => Web3.Convert.FromWei(sc.Read<BigInteger>("totalSupply"), decimals());

    /// <summary>
    /// The raw balance is scaled by decimals the same way as the total supply.
    /// </summary>
    public decimal balanceOf(string holder) => Web3.Convert.FromWei(sc.ReadByNameBigInteger("balanceOf", holder), decimals());

    // Cashlink's contracts and API do not report these.
    public string issuer() => null;
    public string registrar() => null;
    public string terms() => null;
    public DateTime lockDown() => DateTime.MinValue;

    /// <summary>
    /// The class name is returned as a literal string.
    /// </summary>
    public string contractClass() => "cashlinkTokenSale";

    /// <summary>
    /// The token's Transfer events, in log order; each transfer id is the transaction id and a
    /// counter within the transaction.
    /// </summary>
    public List<TransferHistory> GetTransferHistory()
    {
        // InvokedBy is the address of the log's emitter, the contract. TransactionID joins the
        // chain name and the transaction hash.
        var history = sc.GetLog<mimevelTokenSaleMinimalContract.TransferHistoryDTO>().Select(e => new TransferHistory
        {
            Sender = e.Event.FromHolder,
            Recipient = e.Event.ToHolder,
            InvokedBy = e.Log.Address,
            Value = Web3.Convert.FromWei(e.Event.Value, decimals()),
            TransactionID = $"{sc.Caller.Chain.Name}:{e.Log.TransactionHash}"
        }).ToList();
        // The counter restarts for each transaction. Two transfers in "c:0xab" get TransferIDs
        // "c:0xab_0" and "c:0xab_1", in log order.
        foreach (var transaction in history.GroupBy(h => h.TransactionID))
        {
            int i = 0;
            foreach (var entry in transaction) entry.TransferID = $"{entry.TransactionID}_{i++}";
        }
        return history;
    }
}
