/*
 * Defines the status of a submitted token sale action and the action types a contract can be asked
 * about. Each enum also has alias names that share the value of an existing member, so either name
 * compares equal.
 */
namespace mimevel.crypto;

public enum enConfirmationStatus
{
    Pending,
    Confirmed,
    Failed,
    // The name the host program uses.
    Denied = Failed
}

/// <summary>
/// Values are grouped by hundreds: 300s for issuer mint and burn, 400s for allowlist changes, 500s
/// for holder-level operations.
/// </summary>
public enum enTokenSaleActionType
{
    Deploy = 100,
    AllowlistSetup = 200,
        
    MintIssuerTokens = 300,
    BurnIssuerTokens = 301,
        
    AddToAllowlist = 400,
    RemoveFromAllowlist = 401,
        
    IssueTokens = 500,
    BurnFromTokens = 501,
    RedeemTokens = 502,
        
    ForceTransferToken = 503,
    PauseContract = 504,
    UnPauseContract = 505,
    ClearTerms = 506,
    UpdateTerms = 507,
        
    SyncFromChain = 600,

    // The names the host program uses for the same actions.
    DeploySmartContract = Deploy,
    IssueTransferToken = IssueTokens,
    RedeemTransferToken = RedeemTokens,
    ForceTransfer = ForceTransferToken,
    ClearTermsHash = ClearTerms,
    UpdateTermsHash = UpdateTerms,
    SyncState = SyncFromChain,
    SyncSharetransferFromBC = SyncFromChain
}
