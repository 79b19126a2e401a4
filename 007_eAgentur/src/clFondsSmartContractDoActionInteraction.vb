' Turns a requested token-sale smart-contract action on a fund into a queued spool entry. Each
' constructor overload accepts one argument shape. It maps the function-type string (and, where
' rows are given, their table IDs) to an enTokenSaleActionType and stores the rows in
' TargetWallet, SourceTrans or TargetTrans; an unsupported combination throws at construction.
' WorkAsync later reads the fund's contract address and registrar provider, validates the stored
' rows for the chosen action, resolves wallet addresses through account rows and calls the
' matching Spool method of clTokenSaleAsyncWrapper, adding the returned entry to ResultEntries.
' The two hash actions ask the user to confirm before anything is spooled.
Imports mimevel.common.Exceptions

<TableID("21")>
Public Class clFondsSmartContractDoActionInteraction
    Inherits clInteractionTask

    ''' <summary>
    ''' Fund whose contract address and provider WorkAsync reads; every constructor loads it, either
    ''' from the interaction's own row or from a product ID.
    ''' </summary>
    Public Fonds As clFonds
    ''' <summary>
    ''' Chosen in the constructor and branched on in WorkAsync; the constructor that takes only the
    ''' row identifier never sets it, so it keeps the enum's default value.
    ''' </summary>
    Public Action As mimevel.crypto.enTokenSaleActionType

    ''' <summary>
    ''' Set only for the two allowlist actions, from a row whose table ID is "19", and later
    ''' resolved to an address through ZKToWallet.
    ''' </summary>
    Public TargetWallet As clRowIdentifier
    ''' <summary>
    ''' Set for redeem and force transfer; for redeem the single passed row is stored here rather
    ''' than in TargetTrans.
    ''' </summary>
    Public SourceTrans As clRowIdentifier
    Public TargetTrans As clRowIdentifier
    ''' <summary>
    ''' Collects the spool entry created by a successful WorkAsync branch; the instance starts with
    ''' an empty list.
    ''' </summary>
    Public ResultEntries As New List(Of clTokenSaleSpoolEntry)

    Public Sub New(oProgress As clProgressCallback,
                   ri As clRowIdentifier)
        MyBase.New(oProgress, ri)
        ' Loads the fund from the row this interaction was created for; Action is not assigned in
        ' this overload.
        Fonds = New clFonds(DataBlock, Row)
        SuccessTitle = _T("SmartContract-Aktion erfolgreich")
        ErrorTitle = _T("SmartContract-Aktion fehlgeschlagen")
    End Sub

    Public Sub New(oProgress As clProgressCallback,
                   ri As clRowIdentifier,
                   strProductId As String,
                   strFunctionType As String)

        MyBase.New(oProgress, ri)
        Fonds = New clFonds(DataBlock, strProductId)

        ' Overload for actions without a row payload; each accepted string maps to exactly one
        ' action and any other value throws.
        Select Case strFunctionType
            Case "pauseContract"
                Action = mimevel.crypto.enTokenSaleActionType.PauseContract
            Case "unpauseContract"
                Action = mimevel.crypto.enTokenSaleActionType.UnpauseContract
            Case "clearHash"
                Action = mimevel.crypto.enTokenSaleActionType.ClearTermsHash
            Case "updateHash"
                Action = mimevel.crypto.enTokenSaleActionType.UpdateTermsHash
            Case "syncFromBlockchain"
                Action = mimevel.crypto.enTokenSaleActionType.SyncState
            Case Else
                ' The numeric suffix (1), (2) or (3) in each message identifies which overload
                ' rejected the input.
                Throw New MimevelException($"Action {strFunctionType} not supported with this signature (1)")
        End Select
    End Sub

    Public Sub New(oProgress As clProgressCallback,
                   ri As clRowIdentifier,
                   strProductId As String,
                   strFunctionType As String,
                   target As clRowIdentifier)

        MyBase.New(oProgress, ri)
        Fonds = New clFonds(DataBlock, strProductId)

        ' A missing target is rejected before its TableID is read. This check also catches the
        ' case where the string overload's deserialization yields Nothing.
        If target Is Nothing Then
            Throw New MimevelException($"Action {strFunctionType} not supported with this payload (2)")
        End If

        ' The target's table decides which names are valid: "8A" rows go to issue or redeem and
        ' are later loaded as share transactions, "19" rows go to the allowlist actions. For
        ' example, "issueTransfer" with a "19" row throws the signature (2) error.
        Select Case target.TableID
            Case "8A"
                Select Case strFunctionType
                    Case "issueTransfer"
                        Action = mimevel.crypto.enTokenSaleActionType.IssueTransferToken
                        TargetTrans = target
                    Case "redeemTransfer"
                        Action = mimevel.crypto.enTokenSaleActionType.RedeemTransferToken
                        SourceTrans = target
                    Case Else
                        Throw New MimevelException($"Action {strFunctionType} not supported with this signature (2)")
                End Select

            Case "19"
                Select Case strFunctionType
                    Case "addToAllowList"
                        Action = mimevel.crypto.enTokenSaleActionType.AddToAllowlist
                    Case "removeFromAllowList"
                        Action = mimevel.crypto.enTokenSaleActionType.RemoveFromAllowlist
                    Case Else
                        Throw New MimevelException($"Action {strFunctionType} not supported with this signature (2)")
                End Select
                ' Assigned after the inner Select, so both allowlist actions store the row; any
                ' other name has already thrown by then.
                TargetWallet = target
            Case Else
                Throw New MimevelException($"Action {strFunctionType} not supported with this signature (2)")
        End Select
    End Sub

    Public Sub New(oProgress As clProgressCallback,
                   ri As clRowIdentifier,
                   strProductId As String,
                   strFunctionType As String,
                   strTarget As String)

        ' Deserializes the target from its web full ID text and delegates to the row-identifier
        ' overload, so all of that overload's checks apply.
        Me.New(oProgress, ri, strProductId, strFunctionType, clRowIdentifier.DeSerializeWebFullID(strTarget))
    End Sub

    Public Sub New(oProgress As clProgressCallback,
                   ri As clRowIdentifier,
                   strProductId As String,
                   strFunctionType As String,
                   source As clRowIdentifier,
                   target As clRowIdentifier)

        MyBase.New(oProgress, ri)
        Fonds = New clFonds(DataBlock, strProductId)
        ' The function type is checked before the payload, so an unknown name reports the
        ' signature (3) error even when the rows are also invalid.
        Select Case strFunctionType
            Case "forceTransfer"
                Action = mimevel.crypto.enTokenSaleActionType.ForceTransfer
            Case Else
                Throw New MimevelException($"Action {strFunctionType} not supported with this signature (3)")
        End Select

        ' Both rows must be present and come from table "8A", because WorkAsync loads each of them
        ' as a share transaction.
        If source Is Nothing OrElse
            target Is Nothing OrElse
            source.TableID <> "8A" OrElse
            target.TableID <> "8A" Then
            Throw New MimevelException($"Action {strFunctionType} not supported with this payload (3)")
        End If

        SourceTrans = source
        TargetTrans = target
    End Sub

    Public Sub New(oProgress As clProgressCallback,
                   ri As clRowIdentifier,
                   strProductId As String,
                   strFunctionType As String,
                   strSource As String,
                   strTarget As String)

        ' Deserializes both web full IDs and delegates, so the name and payload checks of the
        ' row-identifier overload apply.
        Me.New(oProgress, ri, strProductId, strFunctionType, clRowIdentifier.DeSerializeWebFullID(strSource), clRowIdentifier.DeSerializeWebFullID(strTarget))
    End Sub

    Public Function GetContract(cProvider As String, settingID As String, smartAddress As String, Optional oWallet As mimevel.crypto.clWallet = Nothing) As mimevel.crypto.ITokenSale
        ' Only the text before the first colon is used as the wallet address, so "abc:xyz" gives
        ' "abc". A value without a colon is used whole, and the full smartAddress is still passed
        ' to LoadTokenSale.
        Dim strAddress = smartAddress.Split(":"c)(0)
        ' A read-only wallet is built only for the "mimevel" provider when no wallet is passed.
        ' Other providers receive Nothing.
        If oWallet Is Nothing AndAlso cProvider = "mimevel" Then
            oWallet = New mimevel.crypto.clWalletReadonly(strAddress)
        End If
        ' The factory picks the implementation by provider name. Settings are read through the
        ' delegate, each name looked up in the web settings for this provider and settingID.
        Dim oTokenContract As mimevel.crypto.ITokenSale = clTokenSale.Factory(cProvider, Function(strName) clSettings.clWebSettings.GetWebSetting(cProvider, settingID).GetSetting(strName))
        oTokenContract.LoadTokenSale(oWallet, smartAddress)
        Return oTokenContract
    End Function

    ''' <summary>
    ''' Resolves a wallet row to a normalized address in two hops. The usage row must name an
    ''' account in KontoVerbindung, and that account must carry the address in KontoNr; a gap at
    ''' either hop throws.
    ''' </summary>
    Private Function ZKToWallet(ri As clRowIdentifier) As String
        Dim oZK As New clBankAccountUsage(DataBlock, ri)
        If String.IsNullOrEmpty(oZK.KontoVerbindung) Then
            Throw New MimevelException($"Wallet not assigned on ZK {ri.Key}")
        End If
        Dim oKV As New clBankAccountLight(DataBlock, oZK.KontoVerbindung)
        If String.IsNullOrEmpty(oKV.KontoNr) Then
            Throw New MimevelException($"Walletaddress not set on KV {oZK.KontoVerbindung}")
        End If
        Return mimevel.crypto.clWalletTools.GetWellformedAddress(oKV.KontoNr)
    End Function

    ''' <summary>
    ''' Performs the same two-hop resolution starting from a share transaction's BankAccountUsageID,
    ''' and also reconciles the transaction's own BankAccountID.
    ''' </summary>
    Private Function ZKToWallet(oTrans As clShareTransaction) As String
        Dim oZKri As New clRowIdentifier(oTrans.BankAccountUsageID, xtbl.ZK.Table)
        Dim oZK As New clBankAccountUsage(DataBlock, oZKri)
        If String.IsNullOrEmpty(oZK.KontoVerbindung) Then
            Throw New MimevelException($"Wallet not assigned on ZK {oZKri.Key}")
        End If
        Dim oKV As New clBankAccountLight(DataBlock, oZK.KontoVerbindung)
        If String.IsNullOrEmpty(oKV.KontoNr) Then
            Throw New MimevelException($"Walletaddress not set on KV {oZK.KontoVerbindung}")
        End If
        ' An existing BankAccountID must equal the resolved account key, otherwise the call
        ' throws. An empty one is filled in and saved at once, so this write persists even if
        ' spooling fails later.
        If IsNotEmpty(oTrans.BankAccountID) Then
            If oTrans.BankAccountID <> oKV.Key Then
                Throw New MimevelException($"Walletaddress and Bankaccountusage differ on Sharetrans {oTrans.Identifier.WebFullID}")
            End If
        Else
            oTrans.BankAccountID = oKV.Key
            oTrans.Save()
        End If
        Return mimevel.crypto.clWalletTools.GetWellformedAddress(oKV.KontoNr)
    End Function

    ''' <summary>
    ''' Queries account rows whose field B2805 equals the address and whose B2807 equals 2. It
    ''' returns the first row as a light account, or Nothing when no row matches; with several
    ''' matches, the result depends on the query's row order.
    ''' </summary>
    Public Function GetFirstCryptoAccount(strWalletAddress As String) As clBankAccountLight
        Dim ziQuery As New clSQLQueryNew(xtbl.KV.Table)
        ziQuery.Where.AddSimplePart("B2805", strWalletAddress)
        ziQuery.Where.AddSimplePart("B2807", 2)
        Dim RowDataList As List(Of clRowData) = ziQuery.GetRowDataList(DataBlock)
        If RowDataList.Count > 0 Then
            Return New clBankAccountLight(DataBlock, RowDataList(0))
        Else
            Return Nothing
        End If

    End Function

    Private Function ExecuteSync(stateFilter As clShareTransactionTaskList.clShareTransactionTask.enShareTransactionTaskState,
                                 Optional keyFilter As Func(Of clShareTransactionTaskList.clShareTransactionTask, Boolean) = Nothing,
                                 Optional successMessage As String = "",
                                 Optional emptyMessage As String = "",
                                 Optional errorMessage As String = "") As Boolean

        Return True
    End Function

    Protected Overrides Function ProgressMax() As Integer
        Return 30
    End Function

    Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
        ' Both values come from the fund; if either is blank or whitespace-only, the run ends with
        ' an error before anything is spooled.
        Dim smartAddress = Fonds.SmartContractAddress
        Dim cProvider = Fonds.RegistrarProvider

        If String.IsNullOrWhiteSpace(smartAddress) OrElse String.IsNullOrWhiteSpace(cProvider) Then
            Progress.AddError(_TF("Notwendige Daten nicht vorhanden."))
            Progress.Terminate()
            Return False
        End If

        ' One wrapper is built per run from the data block alone, and every branch below spools
        ' through it.
        Dim wrapper As New clTokenSaleAsyncWrapper(DataBlock, Nothing, Nothing)

        Select Case Action
            Case mimevel.crypto.enTokenSaleActionType.AddToAllowlist,
            mimevel.crypto.enTokenSaleActionType.RemoveFromAllowlist

                ' Unlike the other validation failures, a missing wallet throws instead of adding
                ' a progress error and returning False.
                If TargetWallet Is Nothing OrElse String.IsNullOrEmpty(TargetWallet.Key) Then
                    Throw New Exception(_T("Es muss mind. eine Walletadresse mitgegeben werden"))
                End If

                ' The wallet row array and the address array passed to the wrapper are
                ' index-aligned; here each holds one element.
                Dim lst As New List(Of String)
                lst.Add(ZKToWallet(TargetWallet))
                Dim spoolEntry As clTokenSaleSpoolEntry = Nothing

                If Action = mimevel.crypto.enTokenSaleActionType.AddToAllowlist Then
                    spoolEntry = wrapper.SpoolAddToAllowlist(Fonds.Identifier, {TargetWallet}, lst.ToArray())
                Else
                    spoolEntry = wrapper.SpoolRemoveFromAllowlist(Fonds.Identifier, {TargetWallet}, lst.ToArray())
                End If

                ResultEntries.Add(spoolEntry)
                SuccessTitle = _T("Wallets zur Allowlist hinzugefügt (in Verarbeitung)")

                ' This branch has no Return of its own; like pause, unpause and update hash, it
                ' ends at the Return True after the Select.
                Progress.Increment(100)
                Progress.Done(True)


            Case mimevel.crypto.enTokenSaleActionType.PauseContract
                Dim spollEntry = wrapper.SpoolPauseContract(Fonds.Identifier)
                ResultEntries.Add(spollEntry)
                SuccessTitle = _T("Smart Contract Pausierung in Warteschlange angelegt")

                Progress.Increment(100)
                Progress.Done(True)

            Case mimevel.crypto.enTokenSaleActionType.UnpauseContract
                Dim spollEntry = wrapper.SpoolUnpauseContract(Fonds.Identifier)
                ResultEntries.Add(spollEntry)
                SuccessTitle = _T("Smart Contract Entpausierung in Warteschlange angelegt")
                Progress.Increment(100)
                Progress.Done(True)

            Case mimevel.crypto.enTokenSaleActionType.ClearTermsHash
                Dim qty As New clUserInteraction.clPart("title") With {
                    .Title = _TF("Clear Hash"),
                    .Message = _TF("Möchten Sie den Hash bereinigen?"),
                    .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion
                }
                ' The dialog result alone is not enough: the part's BooleanResult must also be
                ' True, so closing the dialog without answering Yes counts as cancelled.
                Dim institutionResult = Await Progress.ShowUserActionAsync(
                    New clUserInteraction With {
                    .Parts = {qty},
                    .Style = New clUserInteraction.clStyle With {
                        .Icon = "info"
                    }
                })


                ' Cancelling sets the success title to the cancel text, terminates the progress
                ' and returns False without spooling anything.
                If institutionResult = DialogResult.Cancel OrElse qty.BooleanResult <> TriState.True Then
                    SuccessTitle = _T("Interaktion abgebrochen")
                    Progress.Terminate()
                    Return False
                End If

                Dim spollEntry = wrapper.SpoolClearTerms(Fonds.Identifier)
                ResultEntries.Add(spollEntry)
                SuccessTitle = _T("Hash bereinigt")

                Progress.Increment(100)
                Progress.Done(True)
                Return True

            Case mimevel.crypto.enTokenSaleActionType.UpdateTermsHash
                Dim qty As New clUserInteraction.clPart("title") With {
                    .Title = _TF("Update Hash"),
                    .Message = _TF("Möchten Sie den Hash auf Basis der aktuellen Zeichnungsbedingungen aktualisieren?"),
                    .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion
                }
                Dim institutionResult = Await Progress.ShowUserActionAsync(
                    New clUserInteraction With {
                    .Parts = {qty},
                    .Style = New clUserInteraction.clStyle With {
                        .Icon = "info"
                    }
                })


                If institutionResult = DialogResult.Cancel OrElse
                    qty.BooleanResult <> TriState.True Then
                    SuccessTitle = _T("Interaktion abgebrochen")
                    Progress.Terminate()
                    Return False
                End If
                ' The terms file comes from the fund's CMS entry under "TermsAndConditions". A
                ' missing entry or empty file name stops with an error and, unlike the
                ' missing-data check, without terminating the progress.
                Dim oTermsFile As clFile = Fonds.GetCmsEntries("TermsAndConditions")
                If oTermsFile Is Nothing OrElse String.IsNullOrEmpty(oTermsFile.File) Then
                    Progress.AddError(_TF("Für das Produkt sind keine Zeichnungsbedingungen im CMS hinterlegt. (product, key={0}).", "TermsAndConditions"))
                    Return False
                End If
                Dim strFileSha256 As String = ""
                ' Any exception while hashing the stored file is reported as a missing file and
                ' ends the branch.
                Try
                    strFileSha256 = clArchiveStorage.GetFileSha256(oTermsFile.File)
                Catch ex As Exception
                    Progress.AddError(_TF("Für das Produkt sind Zeichnungsbedingungen im CMS hinterlegt, die Datei konnte aber nicht gefunden werden. (product, key={0}).", "TermsAndConditions"))
                    Return False
                End Try
                ' The hash text must convert through clBLOB to exactly 32 bytes, the length of a
                ' SHA-256 digest; only the text form is spooled.
                Dim oHash = New clBLOB(strFileSha256).BinaryData
                If oHash Is Nothing OrElse oHash.Length <> 32 Then
                    Progress.AddError(_TF("Für das Produkt sind Zeichnungsbedingungen im CMS hinterlegt, die Datei konnte aber nicht gefunden werden. (product, key={0}).", "TermsAndConditions"))
                    Return False
                End If
                Dim spollEntry = wrapper.SpoolUpdateTerms(Fonds.Identifier, strFileSha256)
                ResultEntries.Add(spollEntry)
                SuccessTitle = _T("Hash geupdatet")

                Progress.Increment(100)
                Progress.Done(True)

            Case mimevel.crypto.enTokenSaleActionType.ForceTransfer
                ' Both rows are loaded fresh from the data block; ShareCount can be Nothing, so it
                ' is checked before any arithmetic.
                Dim oQuellTrans As New clShareTransaction(DataBlock, DataBlock.QueryRow(SourceTrans))
                Dim oZielTrans As New clShareTransaction(DataBlock, DataBlock.QueryRow(TargetTrans))
                ' A force transfer needs mirrored share counts. Source -5 with target +5 sums to 0
                ' and passes, while -5 with +4 leaves 1 and is rejected.
                If oQuellTrans.ShareCount Is Nothing OrElse
                    oZielTrans.ShareCount Is Nothing OrElse
                    Math.Abs(oQuellTrans.ShareCount.Value + oZielTrans.ShareCount.Value) <> 0 Then
                    Progress.AddError(_TF("Für den ForceTransfer wurden unterschiedliche Stücke übergeben (AB_ID={0}, {1}).", SourceTrans.Key, TargetTrans.Key))
                    Return False
                End If

                ' A filled TransferID on either row marks it as already sent, so the pair cannot
                ' be spooled again.
                If IsNotEmpty(oQuellTrans.TransferID) OrElse IsNotEmpty(oZielTrans.TransferID) Then
                    Progress.AddError(_TF("Für den ForceTransfer wurden eine bereits gesendete Transaktion übergeben (AB_ID={0}).", TargetTrans.Key))
                    Return False
                End If
                ' The target's count is the amount transferred and must be positive. Source +5
                ' with target -5 passes the sum check above but fails here with -5.
                Dim amount As Decimal = oZielTrans.ShareCount
                If amount <= 0 Then
                    Progress.AddError(_TF("Für den ForceTransfer wurde kein positiver Zielwert übergeben (AB_ID={0}).", TargetTrans.Key))
                    Return False
                End If
                ' Resolving a wallet may write BankAccountID onto either transaction, and it can
                ' throw; such an exception leaves WorkAsync instead of becoming a progress error.
                Dim strSourceWallet As String = ZKToWallet(oQuellTrans)
                Dim strTargetWallet As String = ZKToWallet(oZielTrans)
                ' Both transaction rows are passed so the spool entry covers the pair, while the
                ' amount is taken from the target only.
                Dim spollEntry = wrapper.SpoolForceTransferToken(Fonds.Identifier, {SourceTrans, TargetTrans}, strSourceWallet, strTargetWallet, amount)
                ResultEntries.Add(spollEntry)
                SuccessTitle = _T("Force Transfer in Verarbeitung")

                Progress.Increment(100)
                Progress.Done(True)
                Return True

            Case mimevel.crypto.enTokenSaleActionType.IssueTransferToken
                ' Issuing uses the target transaction, which needs a count, must not be sent yet
                ' and must be positive. A count of 10 issues 10, while 0 or -10 is rejected.
                Dim oZielTrans As New clShareTransaction(DataBlock, DataBlock.QueryRow(TargetTrans))
                If oZielTrans.ShareCount Is Nothing Then
                    Progress.AddError(_TF("Für den Issuetoken wurden keine Stücke übergeben (AB_ID={0}).", TargetTrans.Key))
                    Return False
                End If
                If IsNotEmpty(oZielTrans.TransferID) Then
                    Progress.AddError(_TF("Für den Issuetoken wurden eine bereits gesendete Transaktion übergeben (AB_ID={0}).", TargetTrans.Key))
                    Return False
                End If
                Dim amount As Decimal = oZielTrans.ShareCount
                If amount <= 0 Then
                    Progress.AddError(_TF("Für den Issuetoken wurde kein positiver Wert übergeben (AB_ID={0}).", TargetTrans.Key))
                    Return False
                End If
                Dim strTargetWallet As String = ZKToWallet(oZielTrans)
                ' Single-element parallel arrays hold the row, its web full ID, the wallet address
                ' and the amount, all at index 0.
                Dim spollEntry = wrapper.SpoolIssueTokens(Fonds.Identifier, {TargetTrans}, {TargetTrans.WebFullID}, {strTargetWallet}, {amount})
                ResultEntries.Add(spollEntry)
                SuccessTitle = _T("Issue Token in Verarbeitung")

                Progress.Increment(100)
                Progress.Done(True)
                Return True

            Case mimevel.crypto.enTokenSaleActionType.RedeemTransferToken
                Dim oQuellTrans As New clShareTransaction(DataBlock, DataBlock.QueryRow(SourceTrans))
                If oQuellTrans.ShareCount Is Nothing Then
                    Progress.AddError(_TF("Für den Redeemtoken wurden keine Stücke übergeben (AB_ID={0}).", SourceTrans.Key))
                    Return False
                End If
                If IsNotEmpty(oQuellTrans.TransferID) Then
                    Progress.AddError(_TF("Für den Redeemtoken wurden eine bereits gesendete Transaktion übergeben (AB_ID={0}).", SourceTrans.Key))
                    Return False
                End If
                ' Redeeming expects a negative share count and negates it. A count of -3 gives an
                ' amount of 3 and is spooled, while +3 gives -3 and is rejected.
                Dim amount As Decimal = -oQuellTrans.ShareCount
                If amount <= 0 Then
                    Progress.AddError(_TF("Für den Redeemtoken wurde kein negativer Wert übergeben (AB_ID={0}).", SourceTrans.Key))
                    Return False
                End If
                ' The address belongs to the source transaction's wallet, the one the tokens are
                ' redeemed from.
                Dim strctargetWallet As String = ZKToWallet(oQuellTrans)
                Dim spollEntry = wrapper.SpoolRedeemTokens(Fonds.Identifier, {SourceTrans}, {SourceTrans.WebFullID}, {strctargetWallet}, {amount})
                ResultEntries.Add(spollEntry)
                SuccessTitle = _T("Redeem Token in Verarbeitung")

                Progress.Increment(100)
                Progress.Done(True)
                Return True

            Case mimevel.crypto.enTokenSaleActionType.SyncState
                ' Sync takes no payload and spools a state import for the fund alone.
                Dim spollEntry = wrapper.SpoolSyncFromChain(Fonds.Identifier)
                ResultEntries.Add(spollEntry)
                SuccessTitle = _TF("Import abgeschlossen")
                Progress.Increment(100)
                Progress.Done(True)
                Return True


        End Select
        ' Reached by the branches without their own Return, and by any Action value not matched
        ' above, which spools nothing yet still reports True.
        Return True
    End Function

End Class
