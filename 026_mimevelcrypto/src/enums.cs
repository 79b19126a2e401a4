namespace mimevel.crypto;

/// <summary>
/// Pending covers both unmined transactions and chains that cannot be resolved. Failed is used only
/// for a mined transaction with a non-success status.
/// </summary>
public enum enConfirmationStatus
{
    Pending,
    Confirmed,
    Failed
}

/// <summary>
/// The numbers are grouped by hundreds per area. Values may be stored, so changing them would break
/// stored actions.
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
        
    SyncFromChain = 600
}
