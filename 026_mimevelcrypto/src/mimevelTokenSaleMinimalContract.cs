/*
 * Implements the token sale interface for one Ethereum contract built from a Solidity template: it
 * reads the contract's state and prepares offline-signed transactions for it. An instance is bound
 * to a contract either by LoadTokenSale on an existing address or by CreateNewTokenSale, which
 * fills the template, compiles it and deploys it. Every other member then works through the
 * resulting sc object. Amounts move between caller units and on-chain integers via
 * ETHtoToken/TokenToETH plus Nethereum wei conversion, using decimals cached in mDecimals. Actions
 * go through SignPayload, which stores unsigned data and returns ';'-joined signatures, then
 * SubmitSignedPayload, which broadcasts the raw transactions in SignatureBlob, then
 * IsTransactionConfirmed, which checks receipts for the ids held in JobID.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Reflection.Emit;
using System.Security.Cryptography;
using System.Text;
using Nethereum.ABI.FunctionEncoding;
using Nethereum.ABI.FunctionEncoding.Attributes;
using Nethereum.Contracts;
using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.Hex.HexTypes;
using Nethereum.RPC.Eth.DTOs;
using Nethereum.Web3;
using mimevel.common;
using mimevel.common.Exceptions;

namespace mimevel.crypto;

/// <summary>
/// Minimal mimevel TokenSale Contract (Opaque Data) providing the layer between the mimevel backender and the blockchain.
/// </summary>
public class mimevelTokenSaleMinimalContract : ITokenSale
{

    /// <summary>
    /// Smart Contract interface to manipulate and read blockchain data
    /// </summary>
    private clSmartContract sc;

    /// <summary>
    /// Settings lookup handed to clSmartContract when an existing contract is loaded; it stays null
    /// until Factory is called.
    /// </summary>
    private Func<string, object> settingsProvider;

    public mimevelTokenSaleMinimalContract()
    {
            
    }

    /// <summary>
    /// Returns the same instance, so setup can be chained; call it before LoadTokenSale so the
    /// contract wrapper receives the provider.
    /// </summary>
    public ITokenSale Factory(Func<string, object> SettingsProvider)
    {
        settingsProvider = SettingsProvider;

        return this;
    }

    /// <summary>
    /// Load the already existing Token Sale
    /// </summary>
    /// <param name="access">Wallet withMimevel specific information</param>
    /// <param name="strAddress">Address of the already deployed token sale</param>
    public void LoadTokenSale(clWallet access, string strAddress)
    {
        // Replaces any previously bound contract; until this or CreateNewTokenSale runs, sc is
        // null and every reading or writing member fails.
        this.sc = new clSmartContract(access, "erc20", strAddress, settingsProvider);                
    }

    /// <summary>
    /// Creates and deploys a new token sale.
    /// </summary>
    /// <param name="access">Wallet with Mimevel specific information</param>
    public void CreateNewTokenSale(clWallet access, string chain, string mandator, string symbol, string name, string isin, string issuer, string registrar, string rescuewallet,
        byte[] contractsha256, long initialsupply, DateTime lockintime, int decimals)
    {
        // The lookup accepts either a chain name or a currency symbol.
        clChain? Pchain = clChain.GetChainByNameOrCurrencySymbol(chain);
        // Only chains whose project uses Ethereum technology are accepted; an unknown chain is
        // rejected with the same message.
        if (Pchain == null || Pchain.Project.Tech != clChainProject.BlockchainTech.ethereum)
            throw new MimevelException($"Chain {chain} is not compatible with mimevelTokenSale");
        // The license flag is only checked for mainnets, so test networks deploy without it.
        if (Pchain.IsMainNet && !LicenseMainNet) throw new MimevelException("License mimevel TokenSale not available");
        // Compares against the wallet chain's Name, so a currency symbol that resolved fine at the
        // lookup still fails here unless it equals that name.
        if (access.Chain.Name != chain)
            throw new MimevelException("chain from wallet and smartcontract differ");
        if (String.IsNullOrEmpty(mandator)) throw new MimevelException("mandator missing");
        if (String.IsNullOrEmpty(symbol)) throw new MimevelException("symbol missing");
        if (String.IsNullOrEmpty(name)) throw new MimevelException("name missing");
        if (String.IsNullOrEmpty(issuer)) throw new MimevelException("issuer missing");
        if (String.IsNullOrEmpty(registrar)) throw new MimevelException("registrar missing");
        if (String.IsNullOrEmpty(rescuewallet)) throw new MimevelException("rescuewallet missing");
        // The terms hash must be exactly 32 bytes; a null array counts as length 0 and is
        // rejected.
        if ((contractsha256?.Length ?? 0) != 32) throw new MimevelException("contractsha256 missing");
        // Only calendar dates are compared, so a lock-in time later today is accepted.
        if (lockintime.Date < DateTime.Now.Date) throw new MimevelException("lockingtime needs to be ahead of today");
        // Converts whole tokens into the smallest unit before it is written into the source, e.g.
        // supply 1000 with decimals 2 becomes 100000; with decimals 0 or less it stays unchanged.
        if (decimals > 0) initialsupply *= (long)Math.Pow(10, decimals);
        
        // The validations above run before any source is generated, so failing input never reaches
        // compilation.
        var code = GetCode(mandator, symbol, name, isin, issuer, registrar, rescuewallet, contractsha256, initialsupply, lockintime, decimals);
        // Binds this instance to the newly deployed contract, like LoadTokenSale does for an
        // existing one.
        this.sc = clSmartContract.CompileAndDeploy(access, "erc20", code);
    }

    /// <summary>
    /// Version of the implementation of the Smart Contract.
    /// </summary>
    /// <returns></returns>
    public long contractVersion()
    {
        return this.sc.contractVersion();
    }
    /// <summary>
    /// Fixed name of this implementation; it does not read the chain.
    /// </summary>
    public string contractClass() => "mimevelTokenSaleMinimalContract";

    public string mimevelMandator()
    {
        return this.sc.mimevelMandator();
    }

    /// <summary>
    /// Address of the bound contract, read from the wrapper without a chain call.
    /// </summary>
    public string address()
    {
        return sc.Address;
    }

    /// <summary>
    /// Fixed provider label, independent of the bound contract.
    /// </summary>
    public string provider() => "mimevel";

    public string symbol()
    {
        return sc.Read<string>("symbol");
    }

    public string name()
    {
        return sc.Read<string>("name");
    }

    /// <summary>
    /// Reads the value stored on chain each call; ETHtoToken and TokenToETH cache it in mDecimals
    /// instead.
    /// </summary>
    public int decimals()
    {
        return sc.Read<int>("decimals");
    }

    /// <summary>
    /// The role and metadata readers from here on swallow any read failure and return a neutral
    /// value (null, 0 or DateTime.MinValue) rather than throwing.
    /// </summary>
    public string isin()
    {
        try
        {
            return sc.Read<string>("isin");
        }
        catch (Exception e)
        {
            return null;
        }
    }

    public string issuer()
    {
        try
        {
            return sc.Read<string>("issuer");
        }
        catch (Exception e)
        {
            return null;
        }
    }

    public string registrar()
    {
        try
        {
            return sc.Read<string>("registrar");
        }
        catch (Exception e)
        {
            return null;
        }
    }

    public string rescue()
    {
        try
        {
            return sc.Read<string>("rescue");
        }
        catch (Exception e)
        {
            return null;
        }
    }

    public decimal totalSupply()
    {
        try
        {
            // Two scalings apply: FromWei divides the raw integer by 10^18, then TokenToETH
            // divides by 10^decimals. For example, with decimals 2, a raw 5×10^20 gives 500, then
            // 5.
            return TokenToETH(Web3.Convert.FromWei(sc.Read<BigInteger>("totalSupply")));
        }
        catch (Exception e)
        {
            return 0;
        }
    }

    public string terms()
    {
        try
        {
            // The stored terms bytes are returned as a hex string; a null read yields null.
            var value = sc.Read<byte[]>("terms");
            return value?.ToHex();
        }
        catch (Exception e)
        {
            return null;
        }
    }

    public DateTime lockDown()
    {
        try
        {
            // The contract stores the lockdown as a 32-bit timestamp, converted here back to a
            // DateTime.
            return clSmartContract.FromTimestamp(sc.Read<UInt32>("lockDown"));
        }
        catch (Exception e)
        {
            return DateTime.MinValue;
        }
    }

    public string allowlistContract()
    {
        try
        {
            return sc.Read<string>("allowlistContract");
        }
        catch (Exception e)
        {
            return null;
        }
    }

    /// <summary>
    /// Decimals used for unit scaling; null means they are not known yet and are read from the
    /// contract on first conversion.
    /// </summary>
    private int? mDecimals = null;

    /// <summary>
    /// Sets the cache directly, so later conversions skip the chain read and use this value even if
    /// it differs from the contract's.
    /// </summary>
    public void SetDecimals(int decimals)
    {
        mDecimals = decimals;
    }


    /// <summary>
    /// Multiplies by 10^decimals, e.g. 1.5 with decimals 6 gives 1500000; with decimals 0 or below
    /// the amount is returned unchanged.
    /// </summary>
    public decimal ETHtoToken(decimal amountETH)
    {
        // Lazily fills the cache with one contract read; this needs sc to be bound.
        if (!mDecimals.HasValue) mDecimals = decimals();
        if (mDecimals.Value > 0)
        {
            return amountETH * (decimal)Math.Pow(10, mDecimals.Value);
        }
        return amountETH;
    }

    /// <summary>
    /// Inverse of ETHtoToken: with decimals 6, 1500000 becomes 1.5.
    /// </summary>
    public decimal TokenToETH(decimal amountToken)
    {       
        if (!mDecimals.HasValue) mDecimals = decimals();
        if (mDecimals.Value > 0)
        {
            return amountToken / (decimal)Math.Pow(10, mDecimals.Value);
        }
        return amountToken;
    }

    /// <summary>
    /// Query over Transfer event logs, built on the first GetTransferHistory call and kept for
    /// later calls.
    /// </summary>
    private IEnumerable<TransferHistory> mTransferHistory = null;

    /// <summary>
    /// Checked by CreateNewTokenSale only when the target chain is a mainnet.
    /// </summary>
    public bool LicenseMainNet { get; set; }

    /// <summary>
    /// Returns balance of a specific holder (ERC20 Token)
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    public virtual decimal balanceOf(string strAddress)
    {      
        // The raw balance is scaled like totalSupply: divided by 10^18 by FromWei, then by
        // 10^decimals.
        var v = sc.ReadByNameBigInteger("balanceOf", strAddress);
        return TokenToETH(Web3.Convert.FromWei(v));
    }

    /// <summary>
    /// Reads the contract's own isAllowlisted function with the given address.
    /// </summary>
    public virtual bool IsAllowlisted(string strAddress)
    {
        return sc.ReadByName<bool>("isAllowlisted", strAddress);
    }

    /// <summary>
    /// Every named action, including the alias names that share these values, returns true; any
    /// value outside the enum throws instead of returning false.
    /// </summary>
    public bool IsActionSupported(enTokenSaleActionType action)
    {
        switch (action)
        {
            case enTokenSaleActionType.Deploy: return true;
            case enTokenSaleActionType.AllowlistSetup: return true;
                
            case enTokenSaleActionType.MintIssuerTokens: return true;
            case enTokenSaleActionType.BurnIssuerTokens: return true;
                
            case enTokenSaleActionType.AddToAllowlist: return true;
            case enTokenSaleActionType.RemoveFromAllowlist: return true;
                
            case enTokenSaleActionType.IssueTokens: return true;
            case enTokenSaleActionType.BurnFromTokens: return true;
            case enTokenSaleActionType.RedeemTokens: return true;
                
            case enTokenSaleActionType.ForceTransferToken: return true;
            case enTokenSaleActionType.PauseContract: return true;
            case enTokenSaleActionType.UnPauseContract: return true;
            case enTokenSaleActionType.ClearTerms: return true;
            case enTokenSaleActionType.UpdateTerms: return true;
            case enTokenSaleActionType.SyncFromChain: return true;
                
            default:
                throw new ArgumentOutOfRangeException(nameof(action), action, "Unsupported action type");
        }
    }

    /// <summary>
    /// Dispatches on the runtime type of the action; the first matching type check decides which
    /// signer runs. gas stays null unless that signer sets it.
    /// </summary>
    public string SignPayload(clWallet wallet, clTokenSaleAction payloadAction, out GasResult gas)
    {
        gas = null;

        if (payloadAction is clTokenSaleTransactionAction txAction)
            return SignTransactionPayload(wallet, txAction, out gas);
            
        if (payloadAction is clTokenSaleDeploymentAction depAction)
            return SignDeploymentPayloadInternal(wallet, depAction, out gas);
            
        // Allowlist setup produces this fixed marker instead of a signature, because this contract
        // keeps its allowlist itself.
        if (payloadAction is clTokenSaleAllowlistSetupAction)
            return "mimevel:obsolete:contracthasownallowlist";

        // Allowlist actions are signed one transaction per address; see SignAllowlistPayload.
        if (payloadAction is clTokenSaleAllowlistAction whAction)
            return SignAllowlistPayload(wallet, whAction, out gas);
            
        if (payloadAction is clTokenSaleCareAction careAction)
            return SignCarePayload(wallet, careAction, out gas);

        // Any action type not handled above is rejected rather than signed empty.
        throw new MimevelException("Unknown payload type");
    }

    /// <summary>
    /// Produces one signed transaction per address, joined with ';' in both the signature string
    /// and UnsignedBlob; SubmitSignedPayload splits on the same separator.
    /// </summary>
    private string SignAllowlistPayload(clWallet wallet, clTokenSaleAllowlistAction payload, out GasResult gas)
    {
        gas = null;
        // With no addresses, nothing is signed, UnsignedBlob is left untouched and the result is
        // an empty string.
        if (payload.Addresses == null || payload.Addresses.Length == 0) return string.Empty;

        // Any action other than AddToAllowlist selects removal.
        var method = payload.Action == enTokenSaleActionType.AddToAllowlist
            ? "addToAllowlist"
            : "removeFromAllowlist";
            
        List<string> signatures = new List<string>();
        List<string> unsignedBlobs = new List<string>();
        // Uses the nonce given in the payload, otherwise asks the wallet for its next one.
        ulong baseNonce = payload.Nonce ?? wallet.GetNextNonce();

        for (int i = 0; i < payload.Addresses.Length; i++)
        {
            // Nonces are consecutive per address so all transactions can be pending at once, e.g.
            // base nonce 7 with three addresses gives 7, 8 and 9.
            var sig = sc.CreateOfflineSignatureEx(
                wallet,
                method,
                baseNonce + (ulong)i,
                out GasResult currentGas,
                out string blob,
                payload.Addresses[i]
            );
            signatures.Add(sig);
            unsignedBlobs.Add(blob);
            // gas ends up holding the estimate of the last address that returned one.
            if (currentGas != null) gas = currentGas;
        }
        
        payload.UnsignedBlob = string.Join(";", unsignedBlobs);
        return string.Join(";", signatures);
    }

    /// <summary>
    /// Signs single-call issuer maintenance actions; an action not listed here leaves the signature
    /// empty and UnsignedBlob unchanged.
    /// </summary>
    private string SignCarePayload(clWallet wallet, clTokenSaleCareAction payload, out GasResult gas)
    {
        var action = payload.Action;
        string rawUnsigned = null;
        var signature = string.Empty;
        gas = null;

        if (action == enTokenSaleActionType.MintIssuerTokens)
        {
            // Value is scaled twice: by 10^decimals and then by 10^18 through ToWei. With decimals
            // 2, a value of 2.5 becomes 250×10^18.
            var wei = Web3.Convert.ToWei(ETHtoToken(payload.Value));
            signature = sc.CreateOfflineSignatureEx(wallet, "mint", payload.Nonce, out gas, out rawUnsigned, wei);
        }
        else if (action == enTokenSaleActionType.BurnIssuerTokens)
        {
            var wei = Web3.Convert.ToWei(ETHtoToken(payload.Value));
            signature = sc.CreateOfflineSignatureEx(wallet, "burn", payload.Nonce, out gas, out rawUnsigned, wei);
        }
        else if (action == enTokenSaleActionType.PauseContract)
        {
            signature = sc.CreateOfflineSignatureEx(wallet, "pause", payload.Nonce, out gas, out rawUnsigned);
        }
        else if (action == enTokenSaleActionType.UnPauseContract)
        {
            signature = sc.CreateOfflineSignatureEx(wallet, "unpause", payload.Nonce, out gas, out rawUnsigned);
        }
        else if (action == enTokenSaleActionType.ClearTerms)
        {
            // Clearing sends changeTerms a 32-byte array of zeros instead of a hash.
            var nullHash = new byte[32];
            signature = sc.CreateOfflineSignatureEx(wallet, "changeTerms", payload.Nonce, out gas, out rawUnsigned, nullHash);
        }
        else if (action == enTokenSaleActionType.UpdateTerms)
        {
            // StringValue is expected as hex and decoded into the bytes passed to changeTerms.
            var hash = payload.StringValue.HexToByteArray();
            signature = sc.CreateOfflineSignatureEx(wallet, "changeTerms", payload.Nonce, out gas, out rawUnsigned, hash);
        }

        // The unsigned data is stored only when a signature was produced.
        if (!string.IsNullOrEmpty(signature)) payload.UnsignedBlob = rawUnsigned;
        return signature;
    }

    /// <summary>
    /// Signs holder-level token operations. Addresses and Values are used as parallel arrays in the
    /// bulk calls.
    /// </summary>
    private string SignTransactionPayload(clWallet wallet, clTokenSaleTransactionAction payload, out GasResult gas)
    {
        var action = payload.Action;
        string rawUnsigned = null;
        var signature = string.Empty;
        gas = null;

        if (action == enTokenSaleActionType.IssueTokens)
        {
            // Each value is scaled by 10^decimals and then to wei before it is sent in the bulk
            // issuer transfer.
            var weiValues = payload.Values.Select(a => Web3.Convert.ToWei(ETHtoToken(a))).ToArray();
            signature = sc.CreateOfflineSignatureEx(
                wallet,
                "transferIssuerTokenBulk",
                payload.Nonce,
                out gas, out rawUnsigned,
                payload.Addresses,
                weiValues
            );
        }
        else if (action == enTokenSaleActionType.BurnFromTokens)
        {
            var weiValues = payload.Values.Select(a => Web3.Convert.ToWei(ETHtoToken(a))).ToArray();
            signature = sc.CreateOfflineSignatureEx(
                wallet,
                "burnFromBulk",
                payload.Nonce,
                out gas, out rawUnsigned,
                payload.Addresses,
                weiValues
            );
        }
        else if (action == enTokenSaleActionType.RedeemTokens)
        {
            // Checks whether the bound contract exposes forceTransferBulk; redemption moves the
            // tokens back to the issuer when it does, otherwise it burns them.
            if (HasFunction("forceTransferBulk"))
            {
                // Builds a destination array of the same length as Addresses, every entry the
                // issuer; issuer() is read from the chain once per address and is null if that
                // read fails.
                var issuerStr = payload.Addresses.Select(x => issuer()).ToArray();
                var weiValues = payload.Values.Select(a => Web3.Convert.ToWei(ETHtoToken(a))).ToArray();
                signature = sc.CreateOfflineSignatureEx(
                    wallet,
                    "forceTransferBulk",
                    payload.Nonce,
                    out gas, out rawUnsigned,
                    payload.Addresses,
                    issuerStr,
                    weiValues
                );
            }
            else
            {
                // Without forceTransferBulk, redemption signs the same burnFromBulk call as
                // BurnFromTokens.
                var weiValues = payload.Values.Select(a => Web3.Convert.ToWei(ETHtoToken(a))).ToArray();
                signature = sc.CreateOfflineSignatureEx(
                    wallet,
                    "burnFromBulk",
                    payload.Nonce,
                    out gas, out rawUnsigned,
                    payload.Addresses,
                    weiValues
                );
            }
        }
        else if (action == enTokenSaleActionType.ForceTransferToken)
        {
            // Force transfer is a single move of Value from HolderAddress to DestinationAddress,
            // not a bulk call.
            var wei = Web3.Convert.ToWei(ETHtoToken(payload.Value));
            signature = sc.CreateOfflineSignatureEx(
                wallet,
                "forceTransfer",
                payload.Nonce,
                out gas, out rawUnsigned,
                payload.HolderAddress,
                payload.DestinationAddress,
                wei
            );
        }

        // As in SignCarePayload, an unmatched action returns an empty signature and leaves
        // UnsignedBlob as it was.
        if (!string.IsNullOrEmpty(signature)) payload.UnsignedBlob = rawUnsigned;
        return signature;
    }

    /// <summary>
    /// Returns Confirmed only if every job id has a successful receipt; the first pending or failed
    /// id decides the result.
    /// </summary>
    public enConfirmationStatus IsTransactionConfirmed(clTokenSaleAction payload)
    {
        // JobID may hold several comma-separated ids; surrounding spaces are trimmed.
        var jobids = payload.JobID.Split(',').Select(jobid => jobid.Trim());
        foreach (var jobid in jobids)
        {
            // Entries marked sync:done are treated as confirmed without a chain call.
            if (jobid == "sync:done") continue;
            // Splits into at most three parts on ':' or '_'. For example, "C:H_2" gives chain C,
            // transaction hash H and a trailing index that is not used here.
            var parts = jobid.Split(new char[] { ':', '_' }, 3);
            var chainAddress = parts[0];

            var access = new clWalletReadonly(chainAddress);
            // An unknown chain reports Pending rather than Failed.
            if (access.Chain == null) return enConfirmationStatus.Pending;

            var txid = parts[1];
                
            // Blocks the calling thread until the receipt request completes.
            var taskReceipt = access.GetWeb3().Eth.Transactions.GetTransactionReceipt.SendRequestAsync(txid);
            taskReceipt.Wait();
            // A missing receipt means the transaction is not mined yet.
            if (taskReceipt.Result == null) return enConfirmationStatus.Pending;
                
            // A receipt status of 1 means success on Ethereum; a receipt without a status is not
            // treated as failed.
            if (taskReceipt.Result.Status != null && taskReceipt.Result.Status.Value != 1) 
                return enConfirmationStatus.Failed;
        }
        // Also reached when every entry was sync:done.
        return enConfirmationStatus.Confirmed;
    }

    /// <summary>
    /// Broadcasts the signed raw transactions and returns ids that callers can later put into
    /// JobID.
    /// </summary>
    public string[] SubmitSignedPayload(clWallet wallet, clTokenSaleAction payload)
    {
        // This contract only accepts pre-signed transactions; an empty blob is rejected before
        // anything is sent.
        if (string.IsNullOrEmpty(payload.SignatureBlob)) 
            throw new MimevelException("mimevelTokenSaleMinimalContract requires a valid cryptographic Offline Signature Blob to broadcast.");

        // Same ';' separator used by the signers; empty pieces are dropped, so a trailing
        // separator sends nothing extra.
        var raws = payload.SignatureBlob.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
        var txIds = new List<string>();

        // Transactions are sent in blob order, which keeps consecutive nonces in sequence.
        foreach (var raw in raws)
        {
            var id = wallet.SendTransactionRaw(raw);
            txIds.Add(id);
        }

        // Bulk transaction actions return one job id per address rather than one per transaction.
        // ForceTransferToken moves a single holder and keeps the plain transaction id.
        if (payload is clTokenSaleTransactionAction txAction && 
            txAction.Action != enTokenSaleActionType.ForceTransferToken)
        {
            var jobIds = new List<string>();
            // Bulk actions are sent as one transaction, so every address shares the first id; with
            // none sent the ids start with an empty string.
            var mainTxId = txIds.Count > 0 ? txIds[0] : string.Empty;
            // For example, three addresses and transaction id T give T_0, T_1 and T_2.
            for (var i = 0; i < txAction.Addresses.Length; i++)
            {
                jobIds.Add($"{mainTxId}_{i}");
            }
            return jobIds.ToArray();
        }

        return txIds.ToArray();
    }

    /// <summary>
    /// Deployment counterpart of CreateNewTokenSale for offline signing: it runs the same field
    /// checks but not the chain or license checks, compiles the contract and returns the deployment
    /// signature.
    /// </summary>
    private string SignDeploymentPayloadInternal(clWallet wallet, clTokenSaleDeploymentAction payload, out GasResult gas)
    {
        if (String.IsNullOrEmpty(payload.Mandator)) throw new MimevelException("mandator missing");
        if (String.IsNullOrEmpty(payload.Symbol)) throw new MimevelException("symbol missing");
        if (String.IsNullOrEmpty(payload.Name)) throw new MimevelException("name missing");
        if (String.IsNullOrEmpty(payload.Issuer)) throw new MimevelException("issuer missing");
        if (String.IsNullOrEmpty(payload.Registrar)) throw new MimevelException("registrar missing");
        if (String.IsNullOrEmpty(payload.RescueWallet)) throw new MimevelException("rescuewallet missing");
        if ((payload.ContractSha256?.Length ?? 0) != 32) throw new MimevelException("contractsha256 missing");
        // As in CreateNewTokenSale, only the date part counts, so today is allowed.
        if (payload.LockinTime.Date < DateTime.Now.Date) throw new MimevelException("lockingtime needs to be ahead of today");

        // Scales a copy, so the payload keeps the unscaled supply; e.g. 1000 with decimals 3
        // becomes 1000000.
        long scaledSupply = payload.InitialSupply;
        if (payload.Decimals > 0) scaledSupply *= (long)Math.Pow(10, payload.Decimals);
        
        var code = GetCode(payload.Mandator, payload.Symbol, payload.Name, payload.Isin, payload.Issuer, payload.Registrar, payload.RescueWallet, payload.ContractSha256, scaledSupply, payload.LockinTime, payload.Decimals);

        // Compilation must come before estimation, and estimation before signing, because each
        // step works on the previous step's result.
        var factory = new clSmartContractFactory(wallet, code);
        factory.CompileContract();
        factory.EstimateContract();
        gas = factory.Gas;

        // The deployment address is computed before broadcast and returned with the unsigned
        // deploy data.
        var signature = factory.CreateOfflineDeploymentSignature(
            payload.Nonce,
            out string preAddress,
            out string deployData
        );

        // Both values are stored on the payload so the caller can broadcast later and find the
        // contract at the precomputed address.
        payload.PrecomputedAddress = preAddress;
        payload.UnsignedBlob = deployData;

        // Registers the contract under its precomputed address already at signing time, before any
        // transaction is sent.
        factory.RegisterDeployedContract(payload.PrecomputedAddress);
        return signature;
    }

    /// <summary>
    /// Gets the current whitelisting status for all addresses as list.
    /// </summary>
    /// <returns></returns>
    public List<string> GetAllowlist()
    {
        // Collects every address from AddedToAllowlist events and keeps those the contract still
        // reports as allowlisted. This makes one chain read per event, and an address added more
        // than once appears once per event.
        return this.sc.GetLog<AllowlistHistoryDTO>().Cast<EventLog<AllowlistHistoryDTO>>().Select(e=> e.Event.Address).Where(e=>IsAllowlisted(e)).ToList();
    }

    private bool HasFunction(string functionname)
    {
        return sc.HasFunction(functionname);
    }

    /// <summary>
    /// Creates a list of addresses now and adds the ones from the history
    /// </summary>
    /// <returns></returns>
    public virtual string[] holders()
        {
        // Holders are the distinct recipients of all transfer events, so addresses whose balance
        // has since dropped to zero are still listed.
        return GetTransferHistory().Select(h => h.Recipient).Distinct().ToArray();
    }

    /// <summary>
    /// Makes one balanceOf chain read per holder; all balances use the same cached decimals.
    /// </summary>
    public Dictionary<string, decimal> getBalances()
    {
        var clearDic = new Dictionary<string, decimal>();
        foreach (var holder in holders())
        {
            clearDic[holder] = balanceOf(holder);
        }
        
        return clearDic;
    }

    /// <summary>
    /// Checks if Contract is in paused state
    /// </summary>
    /// <returns></returns>
    public bool paused()
    {
        // Reads the contract's paused flag directly; unlike the metadata readers, failures
        // propagate.
        return this.sc.Read<bool>("paused");
    }

    /// <summary>
    /// Kills the contract with remeaning ETH balance being forwarded to the mimevel rescue address
    /// </summary>
    /// <returns></returns>
    public string kill()

    {
        // Sends a write call and returns its result string; no offline signing is involved.
        return this.sc.WriteByName("kill");
    }

    /// <summary>
    /// Change the ISIN in tokensale smartcontract.
    /// </summary>
    /// <param name="isinString"></param>
    /// <returns></returns>
    public string changeIsin(string isinString)
    {
        // The length check counts UTF-8 bytes, so 12 ASCII characters pass but a non-ASCII
        // character makes the string longer than 12 bytes.
        var isinBytes = Encoding.UTF8.GetBytes(isinString);
        if (isinBytes.Length != 12)
        {
            throw new MimevelException("ISIN must be exactly 12 bytes/characters.");
        }
        return this.sc.WriteByName("changeIsin", isinBytes);
    }

    public string changeLockDown(DateTime lockinTime)
    {
        // The date is sent as a timestamp, the same form lockDown reads back.
        return this.sc.WriteByName("changeLockDown", clSmartContract.ToTimestamp(lockinTime));
    }
    



    /// <summary>
    /// Check what flavor of blockchain token this is
    /// </summary>
    /// <returns></returns>
    public virtual bool UsesAllowlistContract()
    {
        // Read by name from the contract; the call fails if the contract has no such function.
        return this.sc.ReadByName<bool>("usesAllowlistContract");
    }

    /// <summary>
    /// transfer the register role to another registrar address
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    public string transferRegistrar(string registrarAddress)
    {
        return this.sc.WriteByName("transferRegistrar", registrarAddress);
    }

    /// <summary>
    /// transfer the issuer role to another issuer address
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    public string transferIssuer(string issuerAddress)
    {
        return this.sc.WriteByName("transferIssuer", issuerAddress);
    }

    /// <summary>
    /// transfer the rescue role to another rescue address
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    public string transferRescue(string rescueAddress)
    {
        return this.sc.WriteByName("transferRescue",rescueAddress);
    }


    /// <summary>
    /// change whitelisting contract address
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    public string changeWhitelistContract(string whitelist)
    {
        return this.sc.WriteByName("changeWhitelistContract",whitelist);
    }

    /// <summary>
    /// Nonce of account used for meta transactions.
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    public virtual BigInteger nonces(string strAddress)
    {
        // Per-address counter kept by the contract itself, separate from the wallet's transaction
        // nonce.
        return this.sc.ReadByName<BigInteger>("nonces", strAddress);
    }

    /// <summary>
    /// Get generated Source Code for Smart Contract
    /// </summary>

    private static string GetCode(string mandator, string tokensymbol, string tokenname, string isin, string issuer,
        string registrar, string rescuewallet, byte[] terms, long initialSupply, DateTime lockinTime, int decimals)
    {
        // These options remove the //V2// and //V3// markers from the template; the external
        // allowlist address is passed as 0x0.
        var options = new List<string>();
        options.Add("V2");
        options.Add("V3");

        return GetCode(mandator, tokensymbol, tokenname, isin,
            issuer,
            registrar,
            rescuewallet,
            terms, initialSupply, lockinTime, decimals,
            "0x0",
            options
        );
    }

    /// <summary>
    /// Fills a fixed template by plain text replacement of {{...}} placeholders; the template is
    /// read fresh on each call.
    /// </summary>
    private static string GetCode(string mandator, string tokensymbol, string tokenname, string isin, string issuer,
        string registrar, string rescuewallet, byte[] terms, long initialSupply, DateTime lockinTime, int decimals,
        string allowlistcontract, List<string> options)
    {
        var source = clSmartContract.GetCode("ethereum/tokensale/mimevelTokenSaleV2.sol");
        
        // Values are inserted without escaping, so any text in mandator, symbol, name or isin
        // becomes part of the Solidity source.
        source = source.Replace("{{mandator}}", mandator);
        source = source.Replace("{{tokensymbol}}", tokensymbol);
        source = source.Replace("{{tokenname}}", tokenname);
        // isin is not checked before this point; a null value makes Replace delete the
        // placeholder.
        source = source.Replace("{{isin}}", isin);
        // Address placeholders get the checksummed form of each given address.
        source = source.Replace("{{issuer}}", new Nethereum.Util.AddressUtil().ConvertToChecksumAddress(issuer));
        source = source.Replace("{{registrar}}", new Nethereum.Util.AddressUtil().ConvertToChecksumAddress(registrar));
        source = source.Replace("{{rescue}}", new Nethereum.Util.AddressUtil().ConvertToChecksumAddress(rescuewallet));
        // Writes the hash as a 0x-prefixed literal padded on the left to 64 hex digits, i.e. 32
        // bytes.
        source = source.Replace("{{termshash}}", "0x" + terms.ToHex(false).PadLeft(64, '0'));
        // The supply arrives already multiplied by 10^decimals.
        source = source.Replace("{{totalsupply}}", $"{initialSupply}");
        // The lock-in date is written as the timestamp number produced by
        // clSmartContract.ToTimestamp.
        source = source.Replace("{{lockdowndate}}", clSmartContract.ToTimestamp(lockinTime).ToString());
        source = source.Replace("{{decimals}}", $"{decimals}");
        source = source.Replace("{{allowlistcontract}}", allowlistcontract);

        // Removes every //option// marker for each listed option from the text.
        foreach (var option in options)
        {
            source = source.Replace($"//{option}//","");
        }

        return source;
    }

    /// <summary>
    /// Returns transfers sorted by Timestamp, each with a TransferID that numbers transfers sharing
    /// the same transaction.
    /// </summary>
    public List<TransferHistory> GetTransferHistory()
    {
        if (mTransferHistory == null)
        {
            // Builds the event query only once; the values are scaled like balanceOf and rounded
            // to 6 decimals.
            mTransferHistory = sc.GetLog<TransferHistoryDTO>().Cast<EventLog<TransferHistoryDTO>>().Select(e =>
                new TransferHistory
                {
                    Sender = e.Event.FromHolder,
                    Recipient = e.Event.ToHolder,
                    InvokedBy = e.Log.Address,
                    Value = Math.Round(TokenToETH(Web3.Convert.FromWei(e.Event.Value)), 6),
                    Timestamp = new DateTime((long)e.Log.LogIndex.Value),
                    TransactionID = $"{sc.Caller.Chain.Name}:{e.Log.TransactionHash}"
                });
        }

        // Ordering by Timestamp also sets the order in which TransferID suffixes are given out.
        var sorted = mTransferHistory.OrderBy(le => le.Timestamp).ToList();

        // Counts how many transfers of each transaction have been seen so far.
        var idmatcher = new Dictionary<string, int>();
        foreach (var entry in sorted)
        {
            if (idmatcher.ContainsKey(entry.TransactionID))
            {
                idmatcher[entry.TransactionID] += 1;
            }
            else
            {
                idmatcher[entry.TransactionID]=0;
            }

            // For example, three transfers in the same transaction receive the suffixes _0, _1 and
            // _2.
            entry.TransferID = $"{entry.TransactionID}_{idmatcher[entry.TransactionID]}";
        }
        
        return sorted;
    }

    /// <summary>
    /// Maps the Transfer event: sender and recipient are indexed topics, and the value comes from
    /// the event data.
    /// </summary>
    [Event("Transfer")]
    public class TransferHistoryDTO : IEventDTO 
    {
        /// <summary>
        /// Asset, TransactionHash and LogIndex carry no Parameter attribute, so event decoding does
        /// not fill them.
        /// </summary>
        public string Asset { get; set; }

        [Parameter("address", "_from", 1, true)]
        public string FromHolder { get; set; }

        [Parameter("address", "_to", 2, true)]
        public string ToHolder { get; set; }

        [Parameter("uint256", "_value", 3, false)]
        public BigInteger Value { get; set; }

        public string TransactionHash { get; internal set; }
        public int LogIndex { get; internal set; }
    }

    /// <summary>
    /// Maps the AddedToAllowlist event; its single indexed address is what GetAllowlist collects.
    /// </summary>
    [Event("AddedToAllowlist")]
    class AllowlistHistoryDTO : IEventDTO
    {
        [Parameter("address", "_from", 1, true)]
        public string Address { get; set; }
    }

}
