' Drives token sale spool entries through a status-string state machine: each stage method checks
' the entry's JobStatus, does its work, sets the next status and saves. ProcessNextStep runs one
' step per call, chosen by status. The steps are precheck, four-eyes approval, wallet unlock,
' signing, funding, broadcast and confirmation, ending at 900 Completed or 500 Failed. A step that
' cannot proceed yet (no wallet resolved, signing or funding not granted, missing coins, pending
' confirmations) returns with the status unchanged, so the same step is retried on the next call.
' Entries sharing a ZusatzID form a group that HasBlockingPredecessors serializes, and on-chain
' work goes through an ITokenSale built by clTokenSale.Factory from the entry's Provider.
Imports mimevel.crypto
Imports mimevel.apiclient
Imports OutputPro.Core
Imports System.Xml.Serialization
Imports System.Reflection
Imports mdtools
Imports mdglobals

Public Class clTokenSaleSpooler
    Inherits clBaseSpooler
    ''' <summary>
    ''' ThreadStatic makes this Shared field per thread: each thread sees its own value, starting as
    ''' Nothing, instead of one value for the whole class.
    ''' </summary>
    <ThreadStatic>
    Private Shared _currentEntry As clTokenSaleSpoolEntry
    ''' <summary>
    ''' Public and replaceable. UnlockWallet throws and SubmitToNetwork skips wallet resolution when
    ''' it is Nothing, while SignEntry, FundWallet and the funding check in SubmitToNetwork call it
    ''' directly.
    ''' </summary>
    Public SigningProvider As New clSigningProvider()

    ''' <summary>
    ''' Statuses are compared and queried as exact strings (column C5804 in GetSpoolerEntries and
    ''' HasBlockingPredecessors), so editing a text detaches already stored entries from their
    ''' stage. Normal flow is 100, 110, then 115, 120 or 130, then 125, 130, 200 and 900.
    ''' UnlockWallet, SignEntry, FundWallet, SubmitToNetwork and PerformPrecheck set 500 on a caught
    ''' exception.
    ''' </summary>
    Public Const c_strStatus100_Precheck As String = "100 - Precheck"
    Public Const c_strStatus110_Approval As String = "110 - Waiting for Approval"
    Public Const c_strStatus115_WalletUnlock As String = "115 - Waiting for Wallet Unlock"
    Public Const c_strStatus120_Signature As String = "120 - Waiting for Signature"
    Public Const c_strStatus125_Funding As String = "125 - Waiting for Funding"
    Public Const c_strStatus130_Broadcast As String = "130 - Waiting for Broadcast"
    Public Const c_strStatus200_Confirmation As String = "200 - Waiting for Confirmation"
    Public Const c_strStatus500_Failed As String = "500 - Failed"
    Public Const c_strStatus900_Completed As String = "900 - Completed"
    ''' <summary>
    ''' No method here sets 990; HasBlockingPredecessors treats it, like 500 and 900, as finished.
    ''' </summary>
    Public Const c_strStatus990_Aborted As String = "990 - Aborted"


    Public Shared ReadOnly Property Instance As clTokenSaleSpooler
        Get
            Return clSingleton(Of clTokenSaleSpooler).Instance
        End Get
    End Property

    ''' <summary>
    ''' Loads the stored token sale entries whose status column C5804 equals the given status and
    ''' runs FillJobDetails on each before returning them. A caller can, for example, fetch all
    ''' entries at 130 and pass each to ProcessNextStep.
    ''' </summary>
    Shared Function GetSpoolerEntries(dataBlock As clDataBlock, status As String) _
        As List(Of clTokenSaleSpoolEntry)
        Dim ret = GetSpoolerEntriesEx(Of clTokenSaleSpoolEntry)(dataBlock, {"C5000", "C5810"}, {"TokenSale"},
                                                       Sub(osql)


                                                           osql.AddSimpleWhereClause("C5804", status, "",
                                                                                     clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                                                                                     mdPublicEnums.enClause_Operator.Clause_Equals,
                                                                                     mdPublicEnums.WHERE_CLAUSE_LOGIC.
                                                                                         LOGIC_AND, False)
                                                       End Sub, False)

        ret.ForEach(Sub(i) i.FillJobDetails())

        Return ret
    End Function
    ''' <summary>
    ''' Moves an entry out of 110. An empty approvedByGuid is accepted only when verification is not
    ''' required or the entry is already verified; the value is only tested for emptiness, not
    ''' stored. The next stage follows the signing needs: no signature goes straight to 130, a
    ''' stored wallet address goes to 115 for unlocking, and anything else goes to 120.
    ''' </summary>
    Sub PerformFourEyesApproval(entry As clTokenSaleSpoolEntry, approvedByGuid As String)

        If entry.JobStatus <> c_strStatus110_Approval Then
            Throw New InvalidOperationException($"Cannot approve. Current status is {entry.JobStatus}")
        End If

        If entry.RequiresVerification AndAlso Not entry.IsVerfied() AndAlso String.IsNullOrEmpty(approvedByGuid) Then
            Throw New InvalidOperationException("This job requires manual approval.")
        End If


        Dim strChain As String = Nothing
        Dim strWalletAddress As String = Nothing

        If Not entry.RequiresSignature Then
            entry.JobStatus = c_strStatus130_Broadcast
        ElseIf TryGetRequiredWallet(entry, strChain, strWalletAddress) Then
            entry.JobStatus = c_strStatus115_WalletUnlock
        Else
            entry.JobStatus = c_strStatus120_Signature
        End If

        entry.Save()
    End Sub

    ''' <summary>
    ''' Returns True with the entry's chain and wallet when WalletAddress is non-empty. Otherwise
    ''' both outputs are reset to Nothing, so the caller keeps no earlier values. ChainName is
    ''' passed through even when it is empty.
    ''' </summary>
    Function TryGetRequiredWallet(entry As clTokenSaleSpoolEntry, ByRef outChainName As String, ByRef outWalletAddress As String) _
        As Boolean
        If Not String.IsNullOrEmpty(entry.WalletAddress) Then
            outChainName = entry.ChainName
            outWalletAddress = entry.WalletAddress
            Return True
        End If

        outChainName = Nothing
        outWalletAddress = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Stage 115: resolves the entry's wallet through SigningProvider and moves to 120 once a
    ''' wallet comes back. A Nothing wallet leaves the entry at 115 without a save, so the unlock is
    ''' retried on the next ProcessNextStep.
    ''' </summary>
    Sub UnlockWallet(entry As clTokenSaleSpoolEntry)
        If entry.JobStatus <> c_strStatus115_WalletUnlock Then
            Throw New InvalidOperationException($"Cannot run UnlockWallet. Current status is {entry.JobStatus}")
        End If

        Try
            ' Re-checks the routing made at approval, since the entry may have changed: without
            ' signing it goes to 130, without a wallet address to 120.
            If Not entry.RequiresSignature OrElse String.IsNullOrEmpty(entry.WalletAddress) Then
                entry.JobStatus = If(entry.RequiresSignature, c_strStatus120_Signature, c_strStatus130_Broadcast)
                entry.Save()
                Return
            End If

            If SigningProvider Is Nothing Then
                Throw New Exception("SigningProvider is not configured on clTokenSaleSpooler. Cannot resolve wallet.")
            End If

            Dim wallet = SigningProvider.ResolveWallet(dataBlock, entry.ChainName, entry.WalletAddress)

            If wallet IsNot Nothing Then
                entry.JobStatus = c_strStatus120_Signature
                entry.Save()
            End If

        Catch ex As Exception
            ' Any exception, including a missing SigningProvider, marks the entry Failed with the
            ' reason and is rethrown, so the caller sees it too.
            entry.Message = "Unlock Error: " & ex.Message
            entry.JobStatus = c_strStatus500_Failed
            entry.Save()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Stage 120: builds the provider's ITokenSale, binds it to the fund's existing contract when
    ''' there is one and asks SigningProvider to sign the payloads. Only a deployment may run
    ''' without a contract. A False from RequestSigning keeps the entry at 120 for another attempt;
    ''' True moves it to 125.
    ''' </summary>
    Sub SignEntry(entry As clTokenSaleSpoolEntry)
        If entry.JobStatus <> c_strStatus120_Signature Then
            Throw New InvalidOperationException($"Cannot run SignEntry. Current status is {entry.JobStatus}")
        End If

        Try
            If Not entry.RequiresSignature Then
                entry.JobStatus = c_strStatus130_Broadcast
                entry.Save()
                Return
            End If

            Dim settingsResolver As Func(Of String, Object) = ResolveSettings(entry)
            Dim tokenSaleImplementation As ITokenSale = clTokenSale.Factory(entry.Provider, settingsResolver)

            GetContractAddress(entry)
            ' The contract address comes from the fund record via GetContractAddress, not from
            ' entry.ContractAddress. An empty address with any action other than a deployment
            ' throws, which fails the entry.
            If IsNotEmpty(GetContractAddress(entry)) Then
                tokenSaleImplementation.LoadTokenSale(New clWalletReadonly(entry.WalletAddress, entry.ChainName), GetContractAddress(entry))
            ElseIf entry.Action <> enTokenSaleActionType.DeploySmartContract Then
                Throw New InvalidOperationException($"Cannot run SignEntry as long as there is no Smartcontract. Current status is {entry.JobStatus}")
            End If

            If SigningProvider.RequestSigning(dataBlock, tokenSaleImplementation, entry.ChainName,
                                              entry.WalletAddress, entry.Payloads) Then
                entry.JobStatus = c_strStatus125_Funding
                entry.Save()
            End If

        Catch ex As Exception
            entry.Message = "Signing Error: " & ex.Message
            entry.JobStatus = c_strStatus500_Failed
            entry.Save()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Stage 125: asks SigningProvider to fund the wallet for the payloads. True moves the entry to
    ''' 130; False leaves it at 125 for the next call. Entries that no longer need a signature skip
    ''' straight to 130.
    ''' </summary>
    Sub FundWallet(entry As clTokenSaleSpoolEntry)
        If entry.JobStatus <> c_strStatus125_Funding Then
            Throw New InvalidOperationException($"Cannot run SignEntry. Current status is {entry.JobStatus}")
        End If

        Try
            If Not entry.RequiresSignature Then
                entry.JobStatus = c_strStatus130_Broadcast
                entry.Save()
                Return
            End If

            Dim settingsResolver As Func(Of String, Object) = ResolveSettings(entry)
            Dim tokenSaleImplementation As ITokenSale = clTokenSale.Factory(entry.Provider, settingsResolver)

            If SigningProvider.RequestFunding(dataBlock, entry.ChainName, entry.WalletAddress,
                                              entry.Payloads) Then
                entry.JobStatus = c_strStatus130_Broadcast
                entry.Save()
            End If

        Catch ex As Exception
            entry.Message = "Signing Error: " & ex.Message
            entry.JobStatus = c_strStatus500_Failed
            entry.Save()
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Stage 130: submits every payload through the provider's ITokenSale, records the returned
    ''' broadcast IDs and moves to 200. The checks before the Try are not caught here, so an
    ''' exception from the funding calculation leaves the status untouched.
    ''' </summary>
    Sub SubmitToNetwork(entry As clTokenSaleSpoolEntry)
        If entry.JobStatus <> c_strStatus130_Broadcast Then
            Throw New InvalidOperationException($"Cannot broadcast. Current status is {entry.JobStatus}")
        End If

        If entry.RequiresSignature Then
            Dim missingFunding As Decimal
            missingFunding = SigningProvider.CalculateMissingFunding(dataBlock, entry.ChainName, entry.WalletAddress, entry.Payloads)
            ' A positive shortfall keeps the entry at 130 with the amount in Message; for example,
            ' 0.5 gives "needs 0.5 additional coins to send". The broadcast is retried on the next
            ' call.
            If (missingFunding > 0) Then
                entry.Message = $"needs {missingFunding} additional coins to send"
                entry.Save()
                Return
            End If
        ElseIf entry.Provider = "mimevel" Then
            ' Unsigned jobs of provider "mimevel" complete here without any broadcast.
            entry.JobStatus = c_strStatus900_Completed
            entry.Save()
            Return
        End If


        Try

            ' 1. Resolve Settings and Initialize Token Implementation
            Dim settingsResolver As Func(Of String, Object) = ResolveSettings(entry)
            Dim tokenSaleImplementation As ITokenSale = clTokenSale.Factory(entry.Provider, settingsResolver)
            Dim resolvedWallet As clWallet = Nothing

            ' Deployments have no contract to bind yet. Other actions bind to
            ' entry.ContractAddress, which PerformPrecheck fills from the fund's contract when
            ' missing. An empty Payloads list makes First throw, which fails the entry below.
            If Not TypeOf entry.Payloads.First() Is clTokenSaleDeploymentAction Then
                tokenSaleImplementation.LoadTokenSale(New clWalletReadonly(entry.WalletAddress, entry.ChainName), entry.ContractAddress)
            End If

            Dim allSubmittedJobIds As New List(Of String)

            ' 3. Iterate Payloads and Submit via Provider
            For Each pItem In entry.Payloads
                ' Submission returns an array of strings for the broadcast IDs
                If entry.RequiresSignature AndAlso String.IsNullOrEmpty(pItem.SignatureBlob) Then
                    Throw New Exception("SignatureBlob is missing from payload.")
                End If

                ' The wallet is resolved once, on the first signed payload, and reused for the
                ' rest; unsigned entries submit with a Nothing wallet.
                If entry.RequiresSignature AndAlso resolvedWallet Is Nothing Then
                    resolvedWallet = If(SigningProvider IsNot Nothing, SigningProvider.ResolveWallet(dataBlock, entry.ChainName, entry.WalletAddress), Nothing)
                End If

                Dim broadcastIds As String() = tokenSaleImplementation.SubmitSignedPayload(resolvedWallet, pItem)

                ' Example: payload A returns {"a1","a2"} and B returns {"b1"}, so A.JobID is
                ' "a1,a2", B.JobID is "b1" and entry.JobID below becomes "a1,a2,b1". A Nothing
                ' result leaves that payload's JobID as it was and adds nothing.
                If broadcastIds IsNot Nothing Then
                    pItem.JobID = String.Join(",", broadcastIds)
                    allSubmittedJobIds.AddRange(broadcastIds)
                End If
            Next

            ' 4. Update Entry with Submission Results from ALL payloads
            entry.JobID = String.Join(",", allSubmittedJobIds)
            entry.JobStatus = c_strStatus200_Confirmation
            entry.Save()

        Catch ex As APIClientException
            ' Catch clauses are tried in order, so APIClientException must come before the general
            ' Exception clause to get its own prefix. The general clause also appends PayloadXML
            ' to the message.
            entry.Message = "API Error: " & ex.Message
            entry.JobStatus = c_strStatus500_Failed
            entry.Save()
            Throw
        Catch ex As Exception
            entry.Message = "Error: " & ex.Message & vbCrLf & "Original Envelope: " & entry.PayloadXML
            entry.JobStatus = c_strStatus500_Failed
            entry.Save()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Stage 200: polls each payload's confirmation. On full confirmation it applies the side
    ''' effects (a fund record for a deployment, a transfer import for a sync, transfer IDs for
    ''' linked share transactions) and completes the entry. Unlike the other stages, a caught
    ''' exception only records the message and keeps 200, so polling continues.
    ''' </summary>
    Sub ValidateConfirmation(entry As clTokenSaleSpoolEntry)
        If entry.JobStatus <> c_strStatus200_Confirmation Then
            Throw New InvalidOperationException($"Cannot run ValidateConfirmation. Current status is {entry.JobStatus}")
        End If


        ' Skip entries without JobID unless they are sync jobs.
        If String.IsNullOrEmpty(entry.JobID) AndAlso entry.Action <> enTokenSaleActionType.SyncSharetransferFromBC Then
            ' Nothing is saved here, so the entry simply stays at 200.
            Return
        End If

        ' 1. Resolve Settings and Initialize Token Implementation
        Try
            Dim settingsResolver As Func(Of String, Object) = ResolveSettings(entry)
            Dim tokenSaleImplementation As ITokenSale = clTokenSale.Factory(entry.Provider, settingsResolver)
            Dim contractAddress = GetContractAddress(entry)

            'Initial Deployment-Confirmation
            If String.IsNullOrEmpty(contractAddress) AndAlso
                         entry.Action = enTokenSaleActionType.DeploySmartContract Then
                ' Before the fund record exists, a deployment is checked against the address
                ' precomputed in its first payload. The cast throws if that payload is not a
                ' clTokenSaleDeploymentAction, which ends up as a validation error.
                contractAddress = CType(entry.Payloads.First, clTokenSaleDeploymentAction).PrecomputedAddress
            End If

            tokenSaleImplementation.LoadTokenSale(New clWalletReadonly(entry.WalletAddress, entry.ChainName), contractAddress)

            ' 2. Check confirmation status by looping through ALL stored comma-separated IDs
            Dim finalStatus As enConfirmationStatus = enConfirmationStatus.Confirmed

            Dim allSubmittedJobIds As New List(Of String)

            For Each pItem In entry.Payloads

                If String.IsNullOrEmpty(pItem.JobID) Then
                    Continue For
                End If

                Dim status As enConfirmationStatus = tokenSaleImplementation.IsTransactionConfirmed(pItem)

                If status = enConfirmationStatus.Denied Then
                    finalStatus = enConfirmationStatus.Denied
                    Exit For
                ElseIf status = enConfirmationStatus.Pending Then
                    finalStatus = enConfirmationStatus.Pending
                Else
                    ' Any status other than Denied or Pending counts as confirmed. A payload's
                    ' JobID may itself be a comma list from SubmitToNetwork and is kept as one
                    ' element.
                    allSubmittedJobIds.Add(pItem.JobID)
                End If
            Next

            ' 3. Evaluate overall status
            If finalStatus = enConfirmationStatus.Confirmed Then
                If entry.Payloads.Count > 0 AndAlso TypeOf entry.Payloads.First Is clTokenSaleDeploymentAction Then
                    'Create FondsEntry
                    Dim objFonds = New clFonds(dataBlock, entry.FondsIdentifier.Owner) With {
                       .SmartContractAddress = tokenSaleImplementation.address
                    }
                    objFonds.Save(dataBlock)
                End If

                If entry.Action = enTokenSaleActionType.SyncSharetransferFromBC Then
                    ' Imports on-chain transfers into the fund and maps each TransferID to the
                    ' comma-joined WebFullIDs of the actions created for it. Example: actions w1
                    ' and w2 for t1 and w3 for t2 give {t1: "w1,w2", t2: "w3"} and add t1 and t2
                    ' once each to the confirmed IDs.
                    Dim tasks As clShareTransactionTaskList
                    Dim objFonds As New clFonds(dataBlock, entry.FondsIdentifier.Owner)
                    tasks = objFonds.SyncAndImportTransfers(tokenSaleImplementation)

                    Dim final_added_actionsID As New Dictionary(Of String, String)

                    ' Adding added actions IDs to the action payload
                    For Each task As clShareTransactionTaskList.clShareTransactionTask In tasks
                        If task.Added IsNot Nothing Then
                            For Each act In task.Added
                                If act IsNot Nothing Then
                                    If final_added_actionsID.ContainsKey(act.TransferID) Then
                                        final_added_actionsID(act.TransferID) &= $",{act.Identifier.WebFullID}"
                                    Else
                                        final_added_actionsID(act.TransferID) = act.Identifier.WebFullID
                                    End If

                                    If Not allSubmittedJobIds.Contains(act.TransferID) Then
                                        allSubmittedJobIds.Add(act.TransferID)
                                    End If
                                End If
                            Next
                        End If
                    Next

                    ' Store in payload
                    CType(entry.Payloads.First, clTokenSaleSyncAction).Synced = final_added_actionsID

                    ' The first count also includes any confirmed payload JobIDs already in the
                    ' list, not only imported TransferIDs.
                    entry.Message = $"Synced {allSubmittedJobIds.Count} transfers from chain to {final_added_actionsID.Count} transactions."

                    ' For sync entries, QuellobjektID holds the TransferIDs one per line, cut back
                    ' with Left(250) once it exceeds 250 characters; JobID is limited the same way
                    ' below.
                    entry.QuellobjektID = String.Join(vbCrLf, final_added_actionsID.Keys.ToArray)
                    If (entry.QuellobjektID.Length > 250) Then
                        entry.QuellobjektID = entry.QuellobjektID.Left(250)
                    End If
                ElseIf IsNotEmpty(entry.QuellobjektID) Then
                    ' Other entries carry CRLF-separated WebFullIDs of rows to update. Only rows
                    ' with TableID "8A" are loaded as share transactions, and only they advance
                    ' total_i.
                    Dim raw_ids = entry.QuellobjektID.Split(vbCrLf, StringSplitOptions.RemoveEmptyEntries)
                    Dim transfer_action_refs = raw_ids.Select(Function(s) clRowIdentifier.DeSerializeWebFullID(s))
                    Dim total_i As Integer = 0

                    ' Loop for creating the Actions
                    For Each transfer_action_ref In transfer_action_refs
                        If (transfer_action_ref.TableID = "8A") Then
                            With New clShareTransaction(dataBlock, dataBlock.QueryRow(transfer_action_ref, False))
                                ' Confirmed IDs are handed out by position, and rows beyond the
                                ' list reuse the first ID. Example: IDs {"x_1"} and two 8A rows
                                ' give both rows TransferID "x_1" and TransactionID "x", the part
                                ' before the first underscore. With no IDs, a row keeps its loaded
                                ' TransferID.
                                If total_i < allSubmittedJobIds.Count Then
                                    .TransferID = allSubmittedJobIds(total_i)
                                ElseIf (allSubmittedJobIds.Count > 0) Then
                                    .TransferID = allSubmittedJobIds(0)
                                End If
                                If Not String.IsNullOrEmpty(.TransferID) Then
                                    .TransactionID = .TransferID.Split("_"c)(0)
                                End If
                                .Save()
                            End With
                            total_i += 1
                        End If
                    Next
                End If


                ' Overwrite with confirmed IDs, replacing the old entry
                entry.JobID = String.Join(",", allSubmittedJobIds)
                If (entry.JobID.Length > 250) Then
                    entry.JobID = entry.JobID.Left(250)
                End If

                entry.JobStatus = c_strStatus900_Completed
                entry.Save()
            ElseIf finalStatus = enConfirmationStatus.Denied Then
                entry.Message = "One or more transactions were rejected or reverted on-chain."
                entry.JobStatus = c_strStatus500_Failed
                entry.Save()
            End If

        Catch ex As Exception
            ' Do not change status, keep polling on error
            entry.Message = "Validation Error: " & ex.Message
            entry.Save()
        End Try
    End Sub

    ''' <summary>
    ''' Serializes the entries of one ZusatzID group. The first query finds any other entry in an
    ''' active stage (115 to 200, or any unlisted status), whatever its age. The second finds any
    ''' older, unfinished entry (lower C5000 value), including ones at 100 or 110. Example: with
    ''' entry 5 at 110 and entry 7 at 100, entry 7 is blocked by the second query but entry 5 is
    ''' not. Entries without a ZusatzID are never blocked.
    ''' </summary>
    Function HasBlockingPredecessors(entry As clTokenSaleSpoolEntry) As Boolean
        If String.IsNullOrEmpty(entry.ZusatzID) Then
            Return False
        End If

        Dim osql = New clSQLQueryNew(xtbl.SP.Table, enSqlFlags.None)
        osql.Where.AddSimplePart("C5810", entry.ZusatzID)
        osql.Where.AddSimplePart("C5804", {c_strStatus100_Precheck, c_strStatus110_Approval,
            c_strStatus500_Failed, c_strStatus900_Completed, c_strStatus990_Aborted},
                             (enClause_Operator.Clause_IN Or enClause_Operator.Modifier_NOT))
        osql.Where.AddSimplePart("C5000", entry.ID, mdPublicEnums.enClause_Operator.Clause_NotEqual)

        If osql.GetRows(dataBlock).Count > 0 Then Return True

        osql = New clSQLQueryNew(xtbl.SP.Table, enSqlFlags.None)
        osql.Where.AddSimplePart("C5810", entry.ZusatzID)
        osql.Where.AddSimplePart("C5804", {c_strStatus500_Failed, c_strStatus900_Completed, c_strStatus990_Aborted},
                                 (enClause_Operator.Clause_IN Or enClause_Operator.Modifier_NOT))
        osql.Where.AddSimplePart("C5000", entry.ID, mdPublicEnums.enClause_Operator.Clause_LessThan)
        Return (osql.GetRows(dataBlock).Count > 0)
    End Function

    ''' <summary>
    ''' Reads the contract address from the fund named by FondsIdentifier, building a new clFonds on
    ''' every call. A missing identifier and a Nothing address both yield an empty string, never
    ''' Nothing.
    ''' </summary>
    Private Function GetContractAddress(entry As clTokenSaleSpoolEntry) As String
        If (entry.FondsIdentifier Is Nothing) Then Return ""
        Dim clFunds = New clFonds(dataBlock, entry.FondsIdentifier.Owner)
        Return If(clFunds.SmartContractAddress, "")
    End Function

    ''' <summary>
    ''' Same lookup as GetContractAddress, but for the fund's RegistrarProvider; PerformPrecheck
    ''' uses it as the entry's Provider.
    ''' </summary>
    Private Function GetContractProvider(entry As clTokenSaleSpoolEntry) As String
        If (entry.FondsIdentifier Is Nothing) Then Return ""
        Dim clFunds = New clFonds(dataBlock, entry.FondsIdentifier.Owner)
        Return If(clFunds.RegistrarProvider, "")
    End Function

    ' This helper ensures ITokenSale can always read the Key from your SettingDB
    Private Function ResolveSettings(entry As clTokenSaleSpoolEntry) As Func(Of String, Object)
        ' The closure captures the entry and looks up the web setting on every key request, so it
        ' uses the entry's Provider at call time. A missing web setting gives Nothing for every
        ' key.
        Dim resolver As Func(Of String, Object) = Function(key As String) As Object
                                                      Dim webSetting = clSettings.clWebSettings.GetWebSetting(entry.Provider, Settings.DBProps.UID.Value)
                                                      If webSetting Is Nothing Then Return Nothing
                                                      Return webSetting.GetSetting(key)
                                                  End Function
        Return resolver
    End Function

    ''' <summary>
    ''' Runs at most one stage per call; callers must call again to advance further. Precheck
    ''' entries bypass the group check here, and PerformPrecheck checks it only for sync actions.
    ''' Statuses 500, 900 and 990 reach Case Else and throw.
    ''' </summary>
    Sub ProcessNextStep(entry As clTokenSaleSpoolEntry)
        ' Safety Guard: Block execution if any other job in this group isn't done.

        If entry.JobStatus <> c_strStatus100_Precheck AndAlso HasBlockingPredecessors(entry) Then
            Exit Sub
        End If

        ' If we reach here, this task is the oldest active one in its group.
        Select Case entry.JobStatus
            Case c_strStatus100_Precheck
                PerformPrecheck(entry)
            Case c_strStatus110_Approval
                ' AUTO-BYPASS: If no verification is required, perform the bypass automatically
                If Not entry.RequiresVerification Then
                    PerformFourEyesApproval(entry, "SYS_AUTO_NO_APPROVAL_REQUIRED")
                Else
                    ' Approval with Nothing succeeds only for entries already verified; otherwise
                    ' PerformFourEyesApproval throws and the entry stays at 110.
                    PerformFourEyesApproval(entry, Nothing)
                End If
            Case c_strStatus115_WalletUnlock
                UnlockWallet(entry)
            Case c_strStatus120_Signature
                SignEntry(entry)
            Case c_strStatus125_Funding
                FundWallet(entry)
            Case c_strStatus130_Broadcast
                SubmitToNetwork(entry)
            Case c_strStatus200_Confirmation
                ValidateConfirmation(entry)
            Case Else
                Throw New InvalidOperationException($"No automated execution action is available for status: {entry.JobStatus}")
        End Select
    End Sub

    ''' <summary>
    ''' Stage 100: validates the entry against its fund's contract and fills chain, contract and
    ''' provider from it. It then sends sync actions straight to 200 and all others to 110. A
    ''' deployment fails if the fund already has a contract; a non-deployment with no contract
    ''' returns without a save and stays at 100, so it is re-checked on each call.
    ''' </summary>
    Sub PerformPrecheck(entry As clTokenSaleSpoolEntry)
        If entry.JobStatus <> c_strStatus100_Precheck Then
            Throw New InvalidOperationException($"Cannot run Precheck. Current status is {entry.JobStatus}")
        End If

        Try
            Dim _ContractAddress As String = GetContractAddress(entry)

            If (entry.Payloads.Count > 0) AndAlso TypeOf entry.Payloads.First Is clTokenSaleDeploymentAction Then
                If IsNotEmpty(_ContractAddress) Then
                    Throw New InvalidOperationException($"Failed Precheck. Cannot create a smartcontract if a (old) one is existing.")
                End If
            Else
                If String.IsNullOrEmpty(_ContractAddress) Then
                    ' Precheck passed: No contract address available. We are done here.
                    Return
                End If
            End If

            ' Precheck passed -> chain validated and confirmed by actually preparing the action
            If IsNotEmpty(_ContractAddress) AndAlso (String.IsNullOrEmpty(entry.ChainName) OrElse String.IsNullOrEmpty(entry.ContractAddress) OrElse String.IsNullOrEmpty(entry.Provider)) Then
                Dim chain As clChain = Nothing
                Dim parsedAddress As String = Nothing
                clWallet.ParseAddress(_ContractAddress, chain, parsedAddress)
                entry.ChainName = chain?.Name
                entry.Provider = GetContractProvider(entry)
                entry.ContractAddress = _ContractAddress
            End If

            ' Deployments have no contract to parse, so ChainName must already be set. Without it
            ' the entry stays at 100, and this path does not call Save.
            If String.IsNullOrEmpty(entry.ChainName) Then
                entry.Message = "Precheck: no chainname set"
                Return
            End If

            ' Sync actions skip approval, signing and broadcast and go straight to confirmation,
            ' where ValidateConfirmation accepts them without a JobID. A blocked group leaves them
            ' at 100 without a save.
            If (entry.Action = enTokenSaleActionType.SyncSharetransferFromBC) Then
                If (HasBlockingPredecessors(entry)) Then
                    Exit Sub
                End If
                entry.JobStatus = c_strStatus200_Confirmation
            Else
                ' Transition to Approval stage on success
                entry.JobStatus = c_strStatus110_Approval
            End If

            entry.Save()


        Catch ex As Exception
            entry.Message = "Precheck Error: " & ex.Message
            entry.JobStatus = c_strStatus500_Failed
            entry.Save()
            Throw
        End Try
    End Sub


End Class
