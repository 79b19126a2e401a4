' Builds token-sale jobs for a fund and stores each one as a saved spool entry instead of running
' it. SpoolCreateNewTokenSale builds a deployment payload from the fund's tariff, share type,
' wallets and terms-file hash. Every other Spool method hands one action payload to
' CreateSpoolEntry, which fills in the provider, registrar wallet, chain and contract from the
' fund record. Each path saves the entry before returning it, so the caller gets a stored job
' whose status comes from the entry's Init.
Imports mimevel.crypto

Public Class clTokenSaleAsyncWrapper
	''' <summary>
	''' Passed to every fund and spool entry that this wrapper creates, so all of them read from and
	''' save to the same data block.
	''' </summary>
	Private ReadOnly _dataBlock As clDataBlock
	Private ReadOnly _settingsProvider As Func(Of String, Object)
	Private ReadOnly _signingProvider As clSigningProvider
	Sub New(dataBlock As clDataBlock, settingsProvider As Func(Of String, Object), Optional signingProvider As clSigningProvider = Nothing)
		_dataBlock = dataBlock
		_settingsProvider = settingsProvider
		_signingProvider = signingProvider
	End Sub
	''' <summary>
	''' The fund is looked up by the identifier's Owner, not by its row key, so any identifier that
	''' carries the fund's owner resolves to that fund.
	''' </summary>
	Private Function GetFonds(fondsIdentifier As clRowIdentifier) As clFonds
		Return New clFonds(_dataBlock, fondsIdentifier.Owner)
	End Function
	Public Function SpoolCreateNewTokenSale(fondsIdentifier As clRowIdentifier, targetChain As String) As clTokenSaleSpoolEntry
		Dim fonds = GetFonds(fondsIdentifier)
		Dim tariff = fonds.GetTariff("-")
		Dim shareType = tariff.GetShareType()
		Dim valuation = tariff.SharePrice
		' Supply is volume divided by share price, rounded by Convert.ToInt32. For example,
		' 1,000,000 / 50 gives 20,000, and 1,000 / 300 gives 3. A zero or negative price yields 0
		' instead of dividing. A quotient above Int32.MaxValue throws an OverflowException.
		Dim totalSupply As Integer = If(valuation > 0, Convert.ToInt32((tariff.TotalVolume / valuation).Value), 0)
		' A share type without a precision deploys with 0 decimals, so each token is indivisible.
		Dim decimals As Integer = If(shareType.Precision.HasValue, shareType.Precision.Value, 0)
		' When the fund has no trade lock, the lock defaults to 30 minutes after the current local
		' time.
		Dim tradeLockUntil = If(fonds.TradeLockUntil, DateTime.Now.AddMinutes(30))
		Dim toc() As Byte = Nothing
		Dim tocFile = fonds.GetCmsEntries("TermsAndConditions")
		If tocFile IsNot Nothing AndAlso Not String.IsNullOrEmpty(tocFile.File) Then
			' The stored file's SHA-256 hex digest is converted into raw bytes. Without a terms
			' file, toc stays Nothing and the deployment is created without a terms hash.
			toc = Nethereum.Hex.HexConvertors.Extensions.HexByteConvertorExtensions.HexToByteArray(clArchiveStorage.GetFileSha256(tocFile.File))
		End If

		Dim emptySpoolEntry = New clTokenSaleSpoolEntry(_dataBlock)
		' Issuer and registrar addresses become Nothing when the fund has no such wallet. The
		' rescue address always comes from the global settings.
		Dim newTokenSaleJob = clTokenSaleDeploymentAction.CreateDeployment(fonds.Owner, targetChain, shareType.ID, shareType.Description, fonds.ISIN, fonds.GetIssuerWallet()?.KontoNr, fonds.GetRegistrarWallet()?.KontoNr, mdGlobals.Settings.DBProps.RescueWalletAddress.Value, toc, totalSupply, tradeLockUntil, decimals)
		emptySpoolEntry.Payloads.Add(newTokenSaleJob)
		emptySpoolEntry.Action = newTokenSaleJob.Action
		emptySpoolEntry.FondsIdentifier = fondsIdentifier
		' Unlike CreateSpoolEntry, the source here is the fund alone, stored as its single
		' WebFullID.
		emptySpoolEntry.QuellobjektID = fondsIdentifier.WebFullID
		emptySpoolEntry.Provider = fonds.RegistrarProvider
		' The wallet is taken from the payload's Registrar, so the entry and the deployment show
		' the same registrar address.
		emptySpoolEntry.WalletAddress = newTokenSaleJob.Registrar
		emptySpoolEntry.ChainName = targetChain
		emptySpoolEntry.RequiresVerification = mdGlobals.Settings.DBProps.SecondSetOfEyesTokenSaleJobs.Value
		emptySpoolEntry.RequiresSignature = clTokenSale.RequiresSignature(fonds.RegistrarProvider, newTokenSaleJob.Action)

		' The entry's Save writes JobDetails into PayloadXML and appends a history record. Given
		' Nothing, it falls back to the entry's own data block.
		emptySpoolEntry.Save(CType(Nothing, clDataBlock))
		Return emptySpoolEntry
	End Function
	Public Function SpoolMintIssuerTokens(fondsIdentifier As clRowIdentifier, value As Decimal) As clTokenSaleSpoolEntry
		' Mint, burn, pause and terms actions list the fund itself as their only source object.
		Return CreateSpoolEntry(fondsIdentifier, {fondsIdentifier}, clTokenSaleCareAction.CreateMintIssuerTokens(value))
	End Function
	Public Function SpoolBurnIssuerTokens(fondsIdentifier As clRowIdentifier, value As Decimal) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, {fondsIdentifier}, clTokenSaleCareAction.CreateBurnIssuerTokens(value))
	End Function
	Public Function SpoolIssueTokens(fondsIdentifier As clRowIdentifier, targetAB As IEnumerable(Of clRowIdentifier), ids As String(), addresses As String(), values As Decimal()) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, targetAB, clTokenSaleTransactionAction.CreateIssue(ids, addresses, values))
	End Function
	Public Function SpoolBurnFromTokens(fondsIdentifier As clRowIdentifier, sourceAB As IEnumerable(Of clRowIdentifier), ids As String(), addresses As String(), values As Decimal()) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, sourceAB, clTokenSaleTransactionAction.CreateBurnFrom(ids, addresses, values))
	End Function
	Public Function SpoolRedeemTokens(fondsIdentifier As clRowIdentifier, sourceAB As IEnumerable(Of clRowIdentifier), ids As String(), addresses As String(), values As Decimal()) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, sourceAB, clTokenSaleTransactionAction.CreateRedeem(ids, addresses, values))
	End Function
	Public Function SpoolForceTransferToken(fondsIdentifier As clRowIdentifier, sourceAndTargetAB As IEnumerable(Of clRowIdentifier), holderAddress As String, destinationAddress As String, value As Decimal) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, sourceAndTargetAB, clTokenSaleTransactionAction.CreateForceTransfer(holderAddress, destinationAddress, value))
	End Function
	Public Function SpoolAllowlistSetup(fondsIdentifier As clRowIdentifier) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, {fondsIdentifier}, clTokenSaleAllowlistSetupAction.Create())
	End Function
	Public Function SpoolAddToAllowlist(fondsIdentifier As clRowIdentifier, sourceZK As IEnumerable(Of clRowIdentifier), ParamArray addresses As String()) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, sourceZK, clTokenSaleAllowlistAction.CreateAdd(addresses))
	End Function
	Public Function SpoolRemoveFromAllowlist(fondsIdentifier As clRowIdentifier, sourceZK As IEnumerable(Of clRowIdentifier), ParamArray addresses As String()) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, sourceZK, clTokenSaleAllowlistAction.CreateRemove(addresses))
	End Function
	''' <summary>
	''' Shared path for every single-action job. It resolves the fund, copies the payload's action
	''' type onto the entry, fills routing data from the fund, appends the payload and saves. A
	''' payload's target chain and contract come from the fund's current contract address, not from
	''' the caller.
	''' </summary>
	Private Function CreateSpoolEntry(fondsIdentifier As clRowIdentifier, sourceIdentifier As IEnumerable(Of clRowIdentifier), payload As clTokenSaleAction) As clTokenSaleSpoolEntry
		Dim fonds = GetFonds(fondsIdentifier)
		Dim spoolEntry = New clTokenSaleSpoolEntry(_dataBlock)
		spoolEntry.Action = payload.Action
		spoolEntry.FondsIdentifier = fondsIdentifier
		' Source identifiers are joined with CRLF, so two rows give "id1" CRLF "id2". A Nothing
		' source leaves QuellobjektID unset.
		If sourceIdentifier IsNot Nothing Then spoolEntry.QuellobjektID = String.Join(vbCrLf, (From w In sourceIdentifier Select w.WebFullID).ToArray)
		spoolEntry.Provider = fonds.RegistrarProvider
		spoolEntry.WalletAddress = fonds.GetRegistrarWallet()?.KontoNr
		If IsNotEmpty(fonds.SmartContractAddress) Then
			Dim nameChain As clChain = Nothing
			Dim nameContract As String = Nothing
			' Chain and contract are only set when the address parses. Otherwise both stay Nothing
			' and the entry has no target contract.
			If clWallet.ParseAddress(fonds.SmartContractAddress, nameChain, nameContract) Then
				spoolEntry.ChainName = nameChain?.Name
				spoolEntry.ContractAddress = fonds.SmartContractAddress
			End If
		End If
		spoolEntry.RequiresVerification = mdGlobals.Settings.DBProps.SecondSetOfEyesTokenSaleJobs.Value
		' The signature requirement depends on both the registrar provider and the action, so two
		' actions on the same fund can differ.
		spoolEntry.RequiresSignature = clTokenSale.RequiresSignature(fonds.RegistrarProvider, payload.Action)
		spoolEntry.Payloads.Add(payload)
		spoolEntry.Save(CType(Nothing, clDataBlock))
		Return spoolEntry
	End Function
	Public Function SpoolPauseContract(fondsIdentifier As clRowIdentifier) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, {fondsIdentifier}, clTokenSaleCareAction.CreatePauseContract())
	End Function
	Public Function SpoolUnpauseContract(fondsIdentifier As clRowIdentifier) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, {fondsIdentifier}, clTokenSaleCareAction.CreateUnPauseContract())
	End Function
	Public Function SpoolClearTerms(fondsIdentifier As clRowIdentifier) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, {fondsIdentifier}, clTokenSaleCareAction.CreateClearTerms())
	End Function
	Public Function SpoolUpdateTerms(fondsIdentifier As clRowIdentifier, termsHash As String) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, {fondsIdentifier}, clTokenSaleCareAction.CreateUpdateTerms(termsHash))
	End Function
	Public Function SpoolSyncFromChain(fondsIdentifier As clRowIdentifier) As clTokenSaleSpoolEntry
		Return CreateSpoolEntry(fondsIdentifier, {fondsIdentifier}, clTokenSaleSyncAction.CreateSyncFromChain())
	End Function
End Class
