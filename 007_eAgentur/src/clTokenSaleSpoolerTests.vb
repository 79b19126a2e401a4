''' <summary>
''' Trace-script hooks for the token-sale spool. RunAsync runs only the status test: it aborts a new
''' entry, restarts it, and checks that a completed job can neither restart nor abort. It then
''' expects Verify to move an approval-pending job that needs verification but no signature to "130
''' - Waiting for Broadcast". CreateContractAndTypicalActions queues a deployment, mint, allowlist
''' setup, allowlist add, issue and redeem for one fund, in that order. StartBackgroundWorker runs a
''' spooler worker, checking each second until the script is canceled. ApproveItem verifies one
''' spool row by key. Each method except ApproveItem returns -1 if the script is already canceled.
''' </summary>
Friend Class clTokenSaleSpoolerTests
	Inherits BaseTraceScript
	Public Function RunAsync()
		Return TestVerifyRestartAbort()
	End Function
	Public Function ApproveItem(strKey As String)
		Dim spool As New clSpool(DataBlock, DataBlock.QueryRow(New clRowIdentifier(strKey, xtbl.SP.Table), False))
		spool.Verify()
		Return Nothing
	End Function
	Public Function StartBackgroundWorker()
		If Canceled Then Return -1

		Dim instance = clTokenSaleSpooler.Instance
		Dim worker As New clTokenSaleSpoolerWorker(DataBlock, 3000)

		worker.Start()
		While Not Canceled
			System.Threading.Thread.Sleep(1000)
		End While
		worker.Stop()

		Return Nothing
	End Function
	Public Function CreateContractAndTypicalActions()
		If Canceled Then Return -1

		Dim strFonds = "ttok1"
		Dim oFonds As New clFonds(DataBlock, strFonds)
		Dim strChain = "polygon-amoy"
		Dim oSpooler = clTokenSaleSpooler.Instance
		Dim oWrapper As New clTokenSaleAsyncWrapper(DataBlock, Function(key) Nothing)

		' create contract
		oWrapper.SpoolCreateNewTokenSale(oFonds.Identifier, strChain)

		' mint tokens on issuer address
		oWrapper.SpoolMintIssuerTokens(oFonds.Identifier, 10000)

		' setup allowlist
		oWrapper.SpoolAllowlistSetup(oFonds.Identifier)

		' find source address for transactions
		Dim ziIdentifier As New clRowIdentifier("A00000001", oFonds.Owner, xtbl.AB.Table)
		Dim oShareTransaction = New clShareTransaction(DataBlock, DataBlock.QueryRow(ziIdentifier, False))
		oShareTransaction.BeteiligungsNr = "K00001"
		oShareTransaction.BankAccountID = "A00000003"
		oShareTransaction.ShareCount = 100
		Dim addID = New clRowIdentifier(oShareTransaction.BeteiligungsNr, xtbl.KU.Table)
		Dim addAddress = (New clBankAccountLight(DataBlock, oShareTransaction.BankAccountID)).KontoNr
		oWrapper.SpoolAddToAllowlist(oFonds.Identifier, { addID }, { addAddress })

		' issue some tokens on shareholder address
		oWrapper.SpoolIssueTokens(oFonds.Identifier, { oShareTransaction.Identifier }, { oShareTransaction.Identifier.WebFullID }, { addAddress }, { oShareTransaction.ShareCount.Value })

		' burn some tokens from shareholder address
		oWrapper.SpoolRedeemTokens(oFonds.Identifier, { oShareTransaction.Identifier }, { oShareTransaction.Identifier.WebFullID }, { addAddress }, { oShareTransaction.ShareCount.Value })

		Return Nothing
	End Function
	Public Function TestVerifyRestartAbort()
		If Canceled Then Return -1

		Dim spoolEntry = New clTokenSaleSpoolEntry(DataBlock)
		spoolEntry.Owner = DataBlock.GetOwner(xtbl.SP.Table)

		spoolEntry.JobStatus = "100 - Precheck"
		If Not spoolEntry.CanAbort() Then Throw New Exception("CanAbort should be True for 100 - Precheck")

		spoolEntry.Abort()
		If spoolEntry.JobStatus <> "990 - Aborted" Then Throw New Exception("Abort failed: expected status 990 - Aborted, got: " & spoolEntry.JobStatus)
		If spoolEntry.CanAbort() Then Throw New Exception("CanAbort should be False for 990 - Aborted")
		If Not spoolEntry.CanRestart() Then Throw New Exception("CanRestart should be True for 990 - Aborted")

		spoolEntry.Restart()
		If spoolEntry.JobStatus <> "100 - Precheck" Then Throw New Exception("Restart failed: expected status 100 - Precheck, got: " & spoolEntry.JobStatus)
		If spoolEntry.Message IsNot Nothing Then Throw New Exception("Restart failed: expected Message to be Nothing, got: " & spoolEntry.Message)

		spoolEntry.JobStatus = "900 - Completed"
		If spoolEntry.CanRestart() Then Throw New Exception("CanRestart should be False for 900 - Completed")
		If spoolEntry.CanAbort() Then Throw New Exception("CanAbort should be False for 900 - Completed")

		spoolEntry.JobStatus = "110 - Waiting for Approval"
		spoolEntry.RequiresVerification = True
		spoolEntry.RequiresSignature = False
		spoolEntry.Verify()
		If spoolEntry.JobStatus <> "130 - Waiting for Broadcast" Then Throw New Exception("Verify failed: expected status 130 - Waiting for Broadcast, got: " & spoolEntry.JobStatus)

		Return "All tests passed!"
	End Function
End Class
