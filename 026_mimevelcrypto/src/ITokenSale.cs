using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using mimevel;

namespace mimevel.crypto;

/// <summary>
/// Abstract interface for Token Sale contract providers.
/// </summary>
public interface ITokenSale
{
    #region Loading TokenSale
        
    /// <summary>
    /// Load the already existing Token Sale
    /// </summary>
    /// <param name="access">Wallet withMimevel specific information</param>
    /// <param name="strAddress">Address of the already deployed token sale</param>
    void LoadTokenSale(clWallet access, string strAddress);
    #endregion

    #region Deploying of Token Sales
        
    /// <summary>
    /// Creates and deploys a new token sale.
    /// </summary>
    /// <param name="chain">Specifies the blockchain to be deployed to</param>
    /// <param name="mandator">Mandator to be assigned for all activities</param>
    /// <param name="symbol">tokensymbol to be assigned and stored within the token sale</param>
    /// <param name="name">Token name to be assigned and stored within the token sale</param>
    /// <param name="isin">ISIN for token to be stored within the token sale</param>
    /// <param name="issuer">Issuer address to be assigned</param>
    /// <param name="registrar">Registrar address to be assigned and changable</param>
    /// <param name="rescuewallet">Rescue wallet to be assigned and changable</param>
    /// <param name="contractsha256">Hash of the legal contract assigned and changable</param>
    /// <param name="initialsupply">Inital supply of the token</param>
    /// <param name="lockintime">Locking time after which the contract can't be changed anymore</param>
    /// <param name="decimals">divisibility of the token similar to ERC-20 coins.</param>
    void CreateNewTokenSale(
        clWallet access,
        string chain,
        string mandator,
        string symbol,
        string name,
        string isin,
        string issuer,
        string registrar,
        string rescuewallet,
        byte[] contractsha256,
        long initialsupply,
        DateTime lockintime,
        int decimals
        );

    #endregion

    #region verify contract version

    /// <summary>
    /// Contract version to check if contract is up to date, majorver*10k+minorver
    /// </summary>
    /// <returns>version to be read from smart contractl</returns>
    long contractVersion();
        

    /// <summary>
    /// Name of the implementing class, used to tell contract flavours apart.
    /// </summary>
    string contractClass();

    /// <summary>
    /// Mandator well readable string)
    /// </summary>
    /// <returns></returns>
    string mimevelMandator();
            
    #endregion verify contract version

    /// <summary>
    /// Returns Address of corresponding Smart Contract
    /// </summary>
    /// <returns></returns>
    string address();
        
    /// <summary>
    /// Currency symbol
    /// </summary>
    /// <returns></returns>
    string provider();

    /// <summary>
    /// Token symbol to be displayed
    /// </summary>
    /// <returns></returns>
    string symbol();
        
    /// <summary>
    /// Token name to be displayed
    /// </summary>
    /// <returns></returns>
    string name();

    /// <summary>
    /// Decimals of the token to be paid attention to. -1 if not yet initialized
    /// </summary>
    /// <returns></returns>
    int decimals();
        
    /// <summary>
    /// ISIN of Token to be displayed
    /// </summary>
    /// <returns></returns>
    string isin();
        
    /// <summary>
    /// Issuer address who is the only address to be able to issue tokens readable as hex addresss)
    /// </summary>
    /// <returns>Token Isuer address</returns>
    string issuer();

    /// <summary>
    /// Registrar address who is able to manage the allow list readable as hex addresss)
    /// </summary>
    /// <returns>Token Registrar address</returns>
    string registrar();

    /// <summary>
    /// Rescue address who is able to manage the allow list readable as hex addresss)
    /// </summary>
    /// <returns>Token Rescue address</returns>
    string rescue();

    /// <summary>
    /// Total tokens issued readable
    /// </summary>
    /// <returns>Total memory tokens issued by the contract</returns>
    decimal totalSupply();

    /// <summary>
    /// Terms (kind of contract signed) to be stored in the token sale contract (readable as hex)
    /// </summary>
    /// <returns>Hash of the token contract</returns>
    string terms();

    /// <summary>
    /// Lockdown timestamp to create a locking upon token sale creation
    /// </summary>
    /// <returns>Lockdown date until which the contract metadata can be changed</returns>
    DateTime lockDown();

    /// <summary>
    /// Allowlist Contract address
    /// </summary>
    /// <returns>Address of contract or null if the smart contract does not support allowlist switching</returns>
    string allowlistContract();

    /// <summary>
    /// Set the decimals for settling internal amounts to the outside world amounts - needs to be set
    /// before call on amounts.
    /// </summary>
    /// <param name="decimals"></param>
    void SetDecimals(int decimals);

    /// <summary>
    /// Calculates ETH to token being an internal value respecting the decimal settings
    /// </summary>
    /// <param name="amountETH"></param>
    /// <returns></returns>
    decimal ETHtoToken(decimal amountETH);

    /// <summary>
    /// Calculates ETH to token being an internal value respecting the decimal settings
    /// </summary>
    /// <param name="amountETH"></param>
    /// <returns></returns>
    decimal TokenToETH(decimal amountToken);

    /// <summary>
    /// Whether the smart contract has its own integrated allowlist or uses an external one.
    /// </summary>
    /// <returns></returns>
    bool UsesAllowlistContract();

    /// <summary>
    /// Read the balance of a specific stakeholder's address
    /// </summary>
    /// <param name="strAddress">address of the stakeholder to be requested</param>
    /// <returns>Balance in real tokens - internal value read</returns>
    decimal balanceOf(string strAddress);

    /// <summary>
    /// Read the allow-list status of a specific address
    /// </summary>
    /// <param name="strAddress">address of the stakeholder to be requested</param>
    /// <returns>allowlist status true or false</returns>
    bool IsAllowlisted(string strAddress);

    /// <summary>
    /// Returns a list of all (not nulled) holder addresses
    /// </summary>
    /// <returns></returns>
    string[] holders();

    /// <summary>
    /// Gets the dictionary of addresses as keys and the corresponding token balances as values.
    /// </summary>
    /// <returns></returns>
    public Dictionary<string, decimal> getBalances();

    /// <summary>
    /// Gets the current whitelisting status for all addresses as list.
    /// </summary>
    /// <returns></returns>
    List<string> GetAllowlist();

    /// <summary>
    /// Checks if Contract is in paused state
    /// </summary>
    /// <returns></returns>
    bool paused();

    /// <summary>
    /// Kills all remaining assets of the token sale to the rescue wallet. 
    /// </summary>
    /// <returns></returns>
    string kill();

    /// <summary>
    /// Changes the ISIN code of the token.
    /// </summary>
    /// <param name="isinString"></param>
    /// <returns></returns>
    string changeIsin(string isinString);

    /// <summary>
    /// Change the lockdown timestamp
    /// </summary>
    /// <param name="lockinTime"></param>
    /// <returns></returns>
    string changeLockDown(DateTime lockinTime);

    /// <summary>
    /// change whitelisting contract address
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    string changeWhitelistContract(string whitelist);

    /// <summary>
    /// transfer the register role to another registrar address
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    string transferRegistrar(string strAddress);

    /// <summary>
    /// transfer the issuer role to another issuer address
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    string transferIssuer(string strAddress);

    /// <summary>
    /// transfer the rescue role to another rescue address
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    string transferRescue(string strAddress);

    /// <summary>
    /// Nonce of account used for meta transactions.
    /// </summary>
    /// <param name="strAddress"></param>
    /// <returns></returns>
    BigInteger nonces(string strAddress);

    /// <summary>
    /// Check if a certain token sale contract action is supported at all.
    /// </summary>
    /// <param name="action"></param>
    /// <returns></returns>
    bool IsActionSupported(enTokenSaleActionType action);

    /// <summary>
    /// Returns and creates the string payload for signing an action. 
    /// Each smart contract variation needs to have their own blueprint for creation of
    /// - the signature
    /// - the formatted string of the payload
    /// </summary>
    /// <param name="wallet">access data to blockchain</param>
    /// <param name="payLoadAction">payload including action to sign</param>
    /// <param name="gas">gas fee estimation result (if calculated by the signing function, otherwise null)</param>
    /// <returns>the signature to be submitted together with the </returns>
    string SignPayload(clWallet wallet, clTokenSaleAction payLoadAction,out GasResult? gas);

    /// <summary>
    /// Returns the confirmation status for a tokensale action.
    /// NOTEL !the confirmation status only refers to the ethereum transaction stuff and does not relate to the blueprints job inside the action.
    /// </summary>
    /// <param name="?"></param>
    /// <returns></returns>
    enConfirmationStatus IsTransactionConfirmed(clTokenSaleAction payload);

    /// <summary>
    /// Submitting the signed payload. In order to create nonce and prevent double spending the Offline Blob is signed and uploaded to the smart contract with some fixed gas limit assumptions.
    /// </summary>
    /// <param name="wallet"></param>
    /// <param name="payload"></param>
    string[] SubmitSignedPayload(clWallet wallet, clTokenSaleAction payload);

    /// <summary>
    /// Gets a list of all historic transfer events.
    /// </summary>
    /// <returns></returns>
    List<TransferHistory> GetTransferHistory();
        
    /// <summary>
    /// Whether the user has select a valid Mimevel TokenSale license for the corresponding mainnet.
    /// </summary>
    bool LicenseMainNet { get; set; }
}
