' Reconciles token transfers recorded on a smart contract with locally stored share transactions,
' keeping one task row per wallet movement in a bindable list. AddShareTrans brings local records
' in as local-only tasks, and SyncWithSmartContract walks the chain transfer history. It marks
' local tasks synced when their TransferID and per-wallet values match, and adds online-only or
' ignored tasks for the rest. Matching only finds tasks that already carry a ShareTrans, so local
' records must be added before the sync. ImportTransfers then books checked online-only tasks into
' a fund through ProcessWalletTransfer and TransferAB, using the DataBlock given to the
' constructor for every database read and write.
Imports eAgentur.eBC.ConflictResolver

''' <summary>
''' Contains all SharedCustomyTasks
''' </summary>
''' <remarks></remarks>
Public Class clShareTransactionTaskList
    Inherits clBindingListView(Of clShareTransactionTask)


    ''' <summary>
    ''' Creates empty task list
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <remarks></remarks>
    Sub New(ByVal oDataBlock As clDataBlock)
        ' Kept for all later database access; the list starts empty and is filled by AddShareTrans
        ' and SyncWithSmartContract.
        DataBlock = oDataBlock
    End Sub

    Private DataBlock As clDataBlock

    ''' <summary>
    ''' bExport True (the default) selects local-only tasks and False selects online-only tasks;
    ''' only checked redeem tasks are returned, ordered by date.
    ''' </summary>
    Public Function GetRedeemTasks(Optional ByVal bExport As Boolean = True) As List(Of clShareTransactionTask)
        Dim fti = clShareTransactionTask.enShareTransactionTaskState.onlyonline
        If bExport Then fti = clShareTransactionTask.enShareTransactionTaskState.onlylocal

        Dim queryIssue = From t In Me Where t.Task = clShareTransactionTaskList.clShareTransactionTask.enShareTransactionTaskType.redeem _
            AndAlso t.State = fti

        Return (From t In queryIssue Where t.Checked Order By t.Date).ToList
    End Function

    ''' <summary>
    ''' Same selection as GetRedeemTasks, but for issue tasks.
    ''' </summary>
    Public Function GetIssueTasks(Optional ByVal bExport As Boolean = True) As List(Of clShareTransactionTask)
        Dim fti = clShareTransactionTask.enShareTransactionTaskState.onlyonline
        If bExport Then fti = clShareTransactionTask.enShareTransactionTaskState.onlylocal

        Dim queryIssue = From t In Me Where t.Task = clShareTransactionTaskList.clShareTransactionTask.enShareTransactionTaskType.issue _
            AndAlso t.State = fti

        Return (From t In queryIssue Where t.Checked Order By t.Date).ToList
    End Function

    ''' <summary>
    ''' Unlike the two methods above, bExport defaults to False, so by default it returns checked
    ''' online-only tasks; bIncludeIssueRedeem widens the type filter from sec_transfer to issue and
    ''' redeem as well.
    ''' </summary>
    Public Function GetTransferTasks(Optional ByVal bExport As Boolean = False, Optional ByVal bIncludeIssueRedeem As Boolean = True) As List(Of clShareTransactionTask)
        Dim query = From t In Me Where t.Checked
        If bExport Then
            query = From t In query Where t.State = clShareTransactionTask.enShareTransactionTaskState.onlylocal
        Else
            query = From t In query Where t.State = clShareTransactionTask.enShareTransactionTaskState.onlyonline
        End If
        If bIncludeIssueRedeem Then
            query = From t In query Where mdTools.IsOneOf(t.Task, clShareTransactionTask.enShareTransactionTaskType.sec_transfer, _
                clShareTransactionTask.enShareTransactionTaskType.issue, clShareTransactionTask.enShareTransactionTaskType.redeem)
        Else
            query = From t In query Where t.Task = clShareTransactionTask.enShareTransactionTaskType.sec_transfer
        End If
        Return (From t In query Order By t.Date).ToList
    End Function

    ''' <summary>
    ''' Sums Value over checked local-only issue tasks, because GetIssueTasks is called with its
    ''' default bExport True.
    ''' </summary>
    Public Function GetIssueTokenValue() As Decimal
        Dim l = GetIssueTasks()
        Return l.Sum(Function(t) t.Value)
    End Function

    ''' <summary>
    ''' Returns False for an empty address, the issuer (case-insensitive) or the zero address, so
    ''' moves involving those never create customer tasks or addresses.
    ''' </summary>
    Private Function IsCustomerAddress(ByVal address As String, ByVal issuerAddress As String) As Boolean
        'WalletWechsel werden nicht synced
        If String.IsNullOrEmpty(address) OrElse address.EqualsCI(issuerAddress) OrElse address.EqualsCI("0x0000000000000000000000000000000000000000") Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Tasks are appended to this list, and the address cache lives only for this one run.
    ''' </summary>
    Public Sub SyncWithSmartContract(ByVal oTokenSale As mimevel.crypto.ITokenSale)
        Dim dictKVADCache As New Dictionary(Of String, clAddress)
        Dim strIssuer = oTokenSale.issuer?.ToLower

        For Each m In oTokenSale.GetTransferHistory
            ' A transfer to the same wallet changes no ownership, so it is recorded as an
            ' unchecked ignored sec_transfer with the value negated.
            If m.Sender.EqualsCI(m.Recipient) Then
                'ohne Besitzänderung
                Me.Add(CreateIgnoredTask(m.Sender, -m.Value, m, clShareTransactionTask.enShareTransactionTaskType.sec_transfer, _T("Info: transfer innerhalb eines Wallets werden ignoriert")))
            Else
                Dim bIsSenderCustomer = IsCustomerAddress(m.Sender, strIssuer)
                Dim bIsRecipientCustomer = IsCustomerAddress(m.Recipient, strIssuer)

                'burn(/mint) mit besitzänderung innerhalb von 0x0+issuer - burn(/mint) wird nicht synchronisiert
                If Not bIsSenderCustomer AndAlso Not bIsRecipientCustomer Then
                    ' With neither side a customer, a move to the issuer is labelled mint and
                    ' anything else burn; for example issuer to zero address gives burn. The value
                    ' is negated in both cases.
                    Dim nTaskType = If(m.Recipient.EqualsCI(strIssuer), clShareTransactionTask.enShareTransactionTaskType.mint, clShareTransactionTask.enShareTransactionTaskType.burn)
                    Me.Add(CreateIgnoredTask(m.Sender, -m.Value, m, nTaskType, _T("Info: mint/burn innerhalb von 0x0+issuer werden nicht synchronisiert")))
                    Continue For
                End If

                'Adresse anlegen oder mapping nutzen
                Dim oSendAdr = ResolveOrCreateAddress(m.Sender, bIsSenderCustomer, dictKVADCache)
                Dim oRecvAdr = ResolveOrCreateAddress(m.Recipient, bIsRecipientCustomer, dictKVADCache)

                ' True only when both sides are customers, which makes the movement a
                ' customer-to-customer transfer.
                Dim bIsTransfer = bIsSenderCustomer AndAlso bIsRecipientCustomer

                'ggf. offline matching aus DB finden
                'ohne gespeichertes ProcessFonds wurden crypto transfers viermal in db gespeichert bis der fehler entdeckt wurde
                'die synchronisation darf dadurch aber nicht abbrechen
                Dim tasksFound = Me.ToList.FindAll(Function(t) t.ShareTrans IsNot Nothing AndAlso m.TransferID.EqualsCI(t.ShareTrans.TransferID))
                ' The recipient side must sum to +Value and the sender side to -Value. For a
                ' 5-token move from A to B, local tasks for B totalling 5 or for A totalling -5
                ' count as a match. Both calls always run, so each side is marked independently.
                Dim bRecvSynced = MarkSyncedIfValueMatches(tasksFound, m.Recipient, m.Value, bIsTransfer)
                Dim bSendSynced = MarkSyncedIfValueMatches(tasksFound, m.Sender, -m.Value, bIsTransfer)
                ' New online tasks are created only when neither side matched a local record.
                If Not bRecvSynced AndAlso Not bSendSynced Then
                    If bIsTransfer Then
                        'Besitzänderung von Kunde zu Kunde
                        Dim oRedeem = CreateOnlineTask(m.Sender, -m.Value, m, clShareTransactionTask.enShareTransactionTaskType.sec_transfer, oSendAdr)
                        ' The recipient task points to the sender task through ParentTask;
                        ' ImportTransfers finds the pair through this link and processes it once.
                        Dim oIssue = CreateOnlineTask(m.Recipient, m.Value, m, clShareTransactionTask.enShareTransactionTaskType.sec_transfer, oRecvAdr, oRedeem)
                        Me.AddRange({oRedeem, oIssue})
                    ElseIf bIsSenderCustomer Then
                        'Besitzänderung von Kunde weg
                        Me.Add(CreateOnlineTask(m.Sender, -m.Value, m, clShareTransactionTask.enShareTransactionTaskType.redeem, oSendAdr))
                    ElseIf bIsRecipientCustomer Then
                        'Besitzänderung zu Kunden
                        Me.Add(CreateOnlineTask(m.Recipient, m.Value, m, clShareTransactionTask.enShareTransactionTaskType.issue, oRecvAdr))
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works on checked online-only tasks in date order, which GetTransferTasks(False) returns as a
    ''' list built before the loop starts.
    ''' </summary>
    Public Sub ImportTransfers(ByVal oFonds As clFonds)
        For Each t In GetTransferTasks(False)
            'Synchronisierte Tasks werden nicht ausgelesen
            If t.State <> clShareTransactionTask.enShareTransactionTaskState.synced Then
                'es wird immer nur ein child task abgearbeitet und die parent tasks ergänzt
                Dim oIssue As clShareTransactionTask = Nothing
                Dim oRedeem As clShareTransactionTask = Nothing
                Select Case t.Task
                    Case clShareTransactionTask.enShareTransactionTaskType.sec_transfer
                        ' Only the parent (sender) side of a sec_transfer drives processing. The
                        ' child is located by ParentTask reference, and the pair is skipped if no
                        ' child exists.
                        If t.ParentTask IsNot Nothing Then Continue For
                        oRedeem = t
                        oIssue = (From f In Me Where f.ParentTask Is t).FirstOrDefault
                        If oIssue Is Nothing Then Continue For
                    Case clShareTransactionTask.enShareTransactionTaskType.redeem
                        oRedeem = t
                    Case clShareTransactionTask.enShareTransactionTaskType.issue
                        oIssue = t
                End Select
                ' The saved transactions are stored only on the driving task, not on its partner.
                t.Added = ProcessWalletTransfer(oFonds, oRedeem, oIssue)
                'Tasks als verarbeitet markieren
                If t.Added.Count > 0 Then
                    If oIssue IsNot Nothing Then oIssue.State = clShareTransactionTask.enShareTransactionTaskState.synced
                    If oRedeem IsNot Nothing Then oRedeem.State = clShareTransactionTask.enShareTransactionTaskState.synced
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Processes wallet transfers
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ProcessWalletTransfer(ByVal oFonds As clFonds, ByVal tRV As clShareTransactionTask, ByVal tRN As clShareTransactionTask) As List(Of clShareTransaction)
        ' Collects every share transaction saved by TransferAB across all contracts and returns
        ' them to ImportTransfers. tRV is the sending task and tRN the receiving task; either may
        ' be Nothing.
        Dim listAddedTransactions As New List(Of clShareTransaction) 'fehler wegen doppeltem speichern

        If oFonds.RegisterType <> clFonds.enSecurityRegisterType.enSecurities Then
            Throw New mimevel.common.Exceptions.MimevelException("ProcessWalletTransfer is only compatible with Registertype=Securities (SimpleMode)")
        End If

        ' The sender account must already exist, while a receiver account is created when missing.
        Dim oKVRV As clBankAccountLight = If(tRV Is Nothing, Nothing, clBankAccountLight.GetFirstCryptoAccount(Me.DataBlock, tRV.Wallet))
        Dim oKVRN As clBankAccountLight = If(tRN Is Nothing, Nothing, clBankAccountLight.GetOrCreateCryptoAccount(Me.DataBlock, tRN.Wallet))

        If tRV IsNot Nothing AndAlso oKVRV Is Nothing Then
            Throw New mimevel.common.Exceptions.MimevelException("WalletTransfer could not be completed, Wallet of Sender does not exist")
        End If
        If tRN IsNot Nothing AndAlso oKVRN Is Nothing Then
            Throw New mimevel.common.Exceptions.MimevelException("WalletTransfer could not be completed, Wallet of Receiver does not exist")
        End If

        Dim dictContract As New Dictionary(Of String, Dictionary(Of clShareTransaction, Decimal))
        Dim dictContractSum As New Dictionary(Of String, Decimal)
        Dim dictContractObjects As New Dictionary(Of String, clContract)
        ' Number of shares to move, always positive: the receiver value, or the negated sender
        ' value for a redeem, so a redeem of -3 gives 3.
        Dim nCount As Decimal = If(tRN IsNot Nothing, tRN.Value, -tRV.Value)

        Dim oTariff As clTariff = oFonds.GetTariff("-")
        Dim oSharetype As clShareType = oTariff.GetShareType
        If oSharetype Is Nothing Then
            Throw New mimevel.common.Exceptions.MimevelException("WalletTransfer could not be completed, Sharetype not found")
        End If

        'share price from tariff, if not set, use nominal price from sharetype
        Dim SharePrice As Decimal = If(oTariff.SharePrice, If(oSharetype.NominalPrice, 1))

        ' An issue has no source holdings, so an in-memory transaction under the contract key
        ' "dummy" supplies all shares. nCount is zeroed so the shortfall check passes.
        If tRN IsNot Nothing AndAlso tRN.Task = clShareTransactionTask.enShareTransactionTaskType.issue Then

            'Regression
            Dim oCT As New clShareTransaction With {.Owner = oFonds.Owner, .SharePrice = nCount * SharePrice, .ShareCount = nCount,
                                                    .ShareType = oSharetype.Key, .Currency = oFonds.AccountingMandator.Currency}

            ' This source transaction has no Key, so TransferAB saves no debit record for it and
            ' books only the credit side.
            dictContract("dummy") = New Dictionary(Of clShareTransaction, Decimal) From {{oCT, tRN.Value}}
            dictContractObjects("dummy") = New clContract(DataBlock) With {.VertragsNr = "dummy", .Owner = oFonds.Owner}
            dictContractSum("dummy") = nCount
            nCount = 0
        Else

            'Aufteilen der Transaktion auf Anteilsbesitzer zu SharePricePoints
            Dim q As New clSQLQueryNew(enSqlFlags.None)
            q.From.Table = eAgentur.xtbl.AB.Table
            q.Where.AddSimplePart("8A6B2", oKVRV?.Key)
            q.Where.AddSimplePart("8A724", oKVRV?.Owner)
            q.Where.AddSimplePart("8A999", oFonds.Owner)
            q.Where.AddSimplePart("8A802", 0, enClause_Operator.Clause_GreaterThan)
            q.Sort.Add("8A800") 'SharePricePoint
            q.Sort.Add("8A000") 'Key für konsitenten einsatz bei mehrfachtransfers

            ' Allocates FIFO. With 7 shares needed and rows holding 5 and 4 remaining, the first
            ' gives 5 and the second 2, and later rows are skipped once nCount reaches 0.
            ' dictContractSum adds each touched row's full remaining count (5 + 4 = 9), not just
            ' the amount taken.
            For Each r In q.GetRows(Of clShareTransaction)(Me.DataBlock, Function(db, rd) New clShareTransaction(db, rd))
                Dim nRemainingShareCount = r.GetFiFoRemainingShareCount
                If nRemainingShareCount > 0 AndAlso nCount > 0 Then
                    If Not dictContract.ContainsKey(r.VertragsNr) Then
                        dictContract(r.VertragsNr) = New Dictionary(Of clShareTransaction, Decimal)
                        dictContractSum(r.VertragsNr) = 0
                        dictContractObjects(r.VertragsNr) = New clContract(Me.DataBlock, r.VertragsNr, r.Owner)
                    End If
                    dictContractSum(r.VertragsNr) += nRemainingShareCount
                    dictContract(r.VertragsNr)(r) = Math.Min(nCount, nRemainingShareCount)
                    nCount -= Math.Min(nCount, nRemainingShareCount)
                End If
            Next
        End If

        'check if all consumed
        If Convert.ToDouble(nCount) >= 0.00001 Then
            Throw New mimevel.common.Exceptions.MimevelException("WalletTransfer could not be completed, found less shares than necessary")
        End If

        For Each oContract In dictContractObjects.Values

            ' dRate is the number of shares taken from this contract and dVal its touched
            ' holdings. Amount is dRate times the price, so 7 shares at 2 gives 14.
            Dim dRate = dictContract(oContract.VertragsNr).Values.Sum
            Dim dVal = dictContractSum(oContract.VertragsNr)
            ' For a pure redeem oKVRN is Nothing, so the address is built with a Nothing
            ' AddressID.
            Dim oRemaining As New clTransferTarget(New clAddress(Me.DataBlock, oKVRN?.AddressID), Nothing, dVal, New clTransferParams)
            oRemaining.Amount = dRate * SharePrice

            Dim oTarget As clTransferTarget = oRemaining
            'burn nRemaining.TargetContract keeps empty, but NeueSumme must be 0
            If tRN IsNot Nothing OrElse tRV.Task <> clShareTransactionTask.enShareTransactionTaskType.redeem Then

                'target customer
                Dim oTargetCustomer = clUebertragung.GetOrCreateTargetCustomer(Me.DataBlock, oTarget, Nothing)
                Dim lstTargetContracts = oTargetCustomer.GetContracts(Me.DataBlock, oFonds.Owner)
                ' The customer's last existing contract with the fund owner is reused. Otherwise
                ' one is created dated on the task date (time dropped), with the caretaker of the
                ' first source contract.
                If lstTargetContracts.Count > 0 Then
                    oTarget.TargetContract = lstTargetContracts.Last
                Else
                    'CreateContracts
                    Dim dt = mdTools.Coalesce(Of clShareTransactionTask)(tRV, tRN).Date
                    Dim dtD = dt.Date
                    oTarget.TargetContract = clUebertragung.CreateTargetContract(Me.DataBlock, oTargetCustomer,
                                                            New clTransferType With {.AcquisitionType = clUebertragung.enAcquisitionType.enSecondBuyer, .TransferPayType = clUebertragung.enTransferPayType.enPayed},
                                                               dtD, dtD, dtD, Nothing, oFonds.Owner, dictContractObjects.Values.First.BetreuerNr, oSharetype.Key, False, Nothing)
                End If
            End If

            ' Each source row gets its own debit/credit pair; rows with a zero share are skipped,
            ' but the contract totals are still updated for them.
            For Each oCT As KeyValuePair(Of clShareTransaction, Decimal) In dictContract(oContract.VertragsNr)
                Dim oABSRC As clShareTransaction = oCT.Key
                If oCT.Value > 0 Then
                    listAddedTransactions.AddRange(TransferAB(tRV, tRN, oKVRV, oKVRN, oTarget, oCT.Value, mdTools.Coalesce(Of clShareTransactionTask)(tRV, tRN).Date.Date, oABSRC))
                End If

                ' Moves the share count from the source contract total to the target contract
                ' total.
                oContract.Verssumme -= oCT.Value
                If oTarget.TargetContract IsNot Nothing Then oTarget.TargetContract.Verssumme += oCT.Value
            Next

            'Responsible Function may rais unhandled Business Exception (no real error)
            If oTarget.TargetContract IsNot Nothing Then
                oTarget.TargetContract.Save() 'responsible for changed contract
            End If

            'to detect changes in contract, if changed safe to db
            If oContract.Row.Status = clRowData.enRowStatus.enReady Then oContract.Save()

        Next
        Return listAddedTransactions
    End Function

    ''' <summary>
    ''' Transfers AB-Count from one bag to another
    ''' </summary>
    ''' <remarks></remarks>
    Private Function TransferAB(ByVal tRV As clShareTransactionTask, ByVal tRN As clShareTransactionTask, ByVal oKVRV As clBankAccountLight, ByVal oKVRN As clBankAccountLight,
                                ByVal oRemaining As clTransferTarget, ByVal nValue As Decimal, ByVal dDate As Date, ByVal oABSRC As clShareTransaction) As List(Of clShareTransaction)

        Dim listAddedTransactions As New List(Of clShareTransaction)

        ' A zero quantity creates no records.
        If nValue = 0 Then Return listAddedTransactions

        'Aufteilen der Transaktion von Anteil zu SharePricePoints
        Dim oABRV As New clShareTransaction(Me.DataBlock)
        oABRV.Owner = oABSRC.Owner
        oABRV.ParentID = oABSRC.Key
        oABRV.TransactionDate = dDate
        oABRV.ShareCount = -nValue
        oABRV.SharePrice = oABSRC.SharePrice * oABRV.ShareCount / oABSRC.ShareCount
        oABRV.ShareType = oABSRC.ShareType
        oABRV.Currency = oABSRC.Currency

        'link  for BV/BVK create for AB new
        oABRV.BankAccountID = oKVRV?.Key
        oABRV.Vertrieb = xtbl.KV.Table.DefaultOwner()
        oABRV.VertragsNr = oABSRC.VertragsNr
        oABRV.BeteiligungsNr = oABSRC.BeteiligungsNr
        oABRV.TransactionID = tRV?.TransactionID
        oABRV.TransferID = tRV?.TransferID
        oABRV.TransactionSet = oRemaining.TransactionSet

        ' Saved only when the source has a Key, so the synthetic issue source yields no debit.
        ' Setting tRV.ShareTrans also copies its TransferID onto the task.
        If Not String.IsNullOrEmpty(oABSRC.Key) Then
            oABRV.Save()
            If tRV IsNot Nothing Then tRV.ShareTrans = oABRV
            listAddedTransactions.Add(oABRV)
        End If


        ' The credit record mirrors the debit with count and price sign-flipped and is parented to
        ' the debit's Key.
        Dim oABRN As New clShareTransaction(Me.DataBlock)

        oABRN.Owner = oABRV.Owner
        oABRN.ParentID = oABRV.Key
        oABRN.TransactionDate = dDate
        oABRN.ShareCount = -oABRV.ShareCount
        oABRN.SharePrice = -oABRV.SharePrice
        oABRN.ShareType = oABRV.ShareType
        oABRN.Currency = oABRV.Currency

        'link  for BV/BVK create for AB new
        oABRN.BankAccountID = oKVRN?.Key
        oABRN.Vertrieb = xtbl.KV.Table.DefaultOwner()
        ' For a pure redeem there is no target contract, so BeteiligungsNr stays empty and the
        ' credit below is not saved.
        oABRN.VertragsNr = oRemaining.TargetContract?.VertragsNr
        oABRN.BeteiligungsNr = oRemaining.TargetContract?.KundenNr
        oABRN.TransactionID = tRN?.TransactionID
        oABRN.TransferID = tRN?.TransferID
        oABRN.TransactionSet = oRemaining.TransactionSet


        If Not String.IsNullOrEmpty(oABRN.BeteiligungsNr) Then
            oABRN.Save()
            If tRN IsNot Nothing Then tRN.ShareTrans = oABRN
            listAddedTransactions.Add(oABRN)
        End If

        Return listAddedTransactions

    End Function

    Private Function MarkSyncedIfValueMatches(ByVal tasks As List(Of clShareTransactionTask), ByVal wallet As String, ByVal expectedValue As Decimal, ByVal bIsTransfer As Boolean) As Boolean
        ' Filters the tasks of one wallet case-insensitively. They match only if their values sum
        ' exactly to expectedValue, so four copies of 5 (total 20) do not match an expected 5 and
        ' the sync continues without marking them.
        Dim tasksFound = tasks.FindAll(Function(t) wallet.EqualsCI(t.Wallet))

        If tasksFound.Count > 0 AndAlso tasksFound.Sum(Function(t) t.Value) = expectedValue Then
            For Each t In tasksFound
                ' On a customer-to-customer match, local issue/redeem tasks are retyped so both
                ' sides read as sec_transfer.
                If bIsTransfer Then
                    t.Task = clShareTransactionTask.enShareTransactionTaskType.sec_transfer
                End If
                t.State = clShareTransactionTask.enShareTransactionTaskState.synced
            Next
            Return True
        End If

        Return False
    End Function

    Private Function CreateOnlineTask(ByVal wallet As String, ByVal value As Decimal, ByVal logentry As mimevel.crypto.TransferHistory,
                                       ByVal taskType As clShareTransactionTask.enShareTransactionTaskType, ByVal address As clAddress, Optional ByVal parentTask As clShareTransactionTask = Nothing) As clShareTransactionTask
        ' Online tasks stay checked (the default) and carry TransferID and TransactionID from the
        ' log entry, which TransferAB later writes onto the saved records.
        Return New clShareTransactionTask With {.Wallet = wallet, .Value = value, .Date = logentry.Timestamp, .Task = taskType,
                    .State = clShareTransactionTask.enShareTransactionTaskState.onlyonline, .TransferID = logentry.TransferID, .TransactionID = logentry.TransactionID, .Address = address, .ParentTask = parentTask}
    End Function

    Private Function CreateIgnoredTask(ByVal wallet As String, ByVal value As Decimal, ByVal logentry As mimevel.crypto.TransferHistory,
                                       ByVal taskType As clShareTransactionTask.enShareTransactionTaskType, ByVal comment As String) As clShareTransactionTask
        ' Ignored tasks are unchecked and carry no TransferID or address, so later matching and
        ' imports never select them.
        Return New clShareTransactionTask With {.Wallet = wallet, .Value = value, .Date = logentry.Timestamp, .Task = taskType,
                    .State = clShareTransactionTask.enShareTransactionTaskState.ignore, .Checked = False, .Comment = comment}
    End Function

    ''' <summary>
    ''' Find address by wallet either from existing Tasks, cache or log an error
    ''' </summary>
    ''' <param name="strWallet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ResolveOrCreateAddress(ByVal strWallet As String, bIsCustomer As Boolean, ByVal dictKVADCache As Dictionary(Of String, clAddress)) As clAddress

        ' Non-customers and empty wallets get Nothing. Otherwise the cache is tried first, then
        ' the first task with the same wallet; if that task has no address, a crypto account and
        ' its address are created.
        If bIsCustomer AndAlso Not String.IsNullOrEmpty(strWallet) Then
            'existing address still found from sql?
            Dim oKVAD As clAddress = Nothing
            'else it is cached from last loop run
            If dictKVADCache.TryGetValue(strWallet, oKVAD) Then
                Return oKVAD
            End If

            'else address should be found or from InvTransaction
            'if wallet is not existing, address must be created and saved
            oKVAD = (From t In Me Where strWallet.EqualsCI(t.Wallet)).FirstOrDefault?.Address
            If oKVAD IsNot Nothing Then
                dictKVADCache(strWallet) = oKVAD
                Return oKVAD
            Else
                'else address has to be created
                Dim oKV = clBankAccountLight.GetOrCreateCryptoAccount(Me.DataBlock, strWallet)
                oKVAD = New clAddress(Me.DataBlock, oKV.AddressID)

                'cache avoids double creation within one sync
                dictKVADCache(strWallet) = oKVAD
                Return oKVAD
            End If
        End If

        Return Nothing
    End Function

    Public Sub AddShareTrans(ByVal oAB As clShareTransaction, ByVal oAD As clAddress)

        ' The task joins the list before its type and value are known; the ShareTrans setter
        ' already copies TransferID and TransactionID.
        Dim oTask As New clShareTransactionTask With {.ShareTrans = oAB, .Address = oAD,
            .State = clShareTransactionTask.enShareTransactionTaskState.onlylocal}
        Me.Add(oTask)

        ' A positive count makes an issue and a negative count a redeem. A zero count leaves Task
        ' at its default value and unchecks the task.
        oTask.Value = mdTypes.MakeDecimal(oAB.ShareCount, Nothing)
        If oTask.Value > 0 Then
            oTask.Task = clShareTransactionTask.enShareTransactionTaskType.issue
        ElseIf oTask.Value < 0 Then
            oTask.Task = clShareTransactionTask.enShareTransactionTaskType.redeem
        End If

        If oTask.Value = 0 Then
            oTask.Checked = False
            oTask.Comment = "Error: die Anzahl der Token ist null."
        End If

        ' A record with a TransferID is already on chain, so it is unchecked. The value
        ' "ignorechain" additionally sets the ignore state; otherwise the state stays local-only.
        If Not String.IsNullOrEmpty(oTask.ShareTrans.TransferID) Then
            Dim bIgnore = oTask.ShareTrans.TransferID = "ignorechain"
            oTask.State = If(bIgnore, clShareTransactionTask.enShareTransactionTaskState.ignore, oTask.State)
            oTask.Comment = If(bIgnore, _TF("Ignore. (Transaktion {0})", oTask.ShareTrans.TransferID), _TF("OK. (Transaktion {0})", oTask.ShareTrans.TransferID))
            oTask.Checked = False
        End If

        ' When the record names a bank account, that account's number becomes the wallet and the
        ' usage lookup below is skipped; the task is unchecked.
        If mdTools.IsNotEmpty(oAB.BankAccountID) Then
            Dim oKV = New clBankAccountLight(Me.DataBlock, oAB.BankAccountID)
            oTask.Checked = False
            oTask.Wallet = oKV.KontoNr
            Exit Sub
        End If

        Dim oOT As New clOposTransaction(Me.DataBlock) With {.BeteiligungsNr = oAB.BeteiligungsNr, .VertragsNr = oAB.VertragsNr, .Owner = oAB.Owner}
        ' Otherwise the wallet is found through the account usage lookup with code 16. Exactly one
        ' hit whose Kontoart is "2" supplies the wallet, and any other result unchecks the task
        ' with an error comment.
        Dim oKVL = clBankAccountUsage.GetBankAccountUsage(Me.DataBlock, 16, Date.Now, oOT, Nothing)


        If oKVL.Count = 1 Then
            Dim oKV = New clBankAccountLight(Me.DataBlock, oKVL(0).KontoVerbindung)
            If oKV.Kontoart = "2" Then
                oTask.Wallet = oKV.KontoNr
            Else
                oTask.Checked = False
                oTask.Comment = "Error: das vorhandene Zweckkonto mit der Verwendung Depot ist kein Wallet"
            End If
        Else
            oTask.Checked = False
            If oKVL.Count = 0 Then
                oTask.Comment = "Error: keine Zweckkonten mit der Vewendung Depot vorhanden"
            Else
                oTask.Comment = "Error: mehrere Zweckkonten mit der Vewendung Depot vorhanden"
            End If
        End If
    End Sub

    ''' <summary>
    ''' One row of the list: a single wallet movement with type, state and links to the records it
    ''' came from or produced.
    ''' </summary>
    Public Class clShareTransactionTask
        Implements mdColumnStyle.ICheckableRow

        ''' <summary>
        ''' Defaults to True, so new tasks are selected by the Get* queries unless a creator
        ''' unchecks them.
        ''' </summary>
        Public Property Checked As Boolean = True Implements mdColumnStyle.ICheckableRow.Checked
        Public Property Wallet As String

        ''' <summary>
        ''' Type of task
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum enShareTransactionTaskType
            ''' <summary>
            ''' mint is the first member and so the default of Task, which is what a task keeps when
            ''' nothing assigns a type, as with zero-count records in AddShareTrans.
            ''' </summary>
            mint
            burn
            issue
            redeem
            sec_transfer
        End Enum

        ''' <summary>
        ''' Task status
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum enShareTransactionTaskState
            onlylocal    'Offchain only task
            onlyonline   'Onchain only task
            synced      'synchronized (TransferID also in our DB)
            ignore      'ignorechain
        End Enum

        Public Property Task As enShareTransactionTaskType
        Public Property State As enShareTransactionTaskState
        Public ReadOnly Property Name As String
            Get
                ' Null-propagates, so a task without an address shows an empty name.
                Return Me.Address?.Suchname
            End Get
        End Property
        Public Property Value As Decimal

        Public Property Comment As String
        Public Property [Date] As DateTime
        ''' <summary>
        ''' Set by CreateOnlineTask or by the ShareTrans setter, and compared case-insensitively
        ''' during sync.
        ''' </summary>
        Public TransferID As String
        Public TransactionID As String
        ''' <summary>
        ''' Set only on the recipient task of a customer-to-customer pair, pointing to its sender
        ''' task.
        ''' </summary>
        Public ParentTask As clShareTransactionTask

        Private mShareTrans As clShareTransaction
        <mdColumnStyle.NoColumn> Public Property ShareTrans As clShareTransaction
            Get
                Return mShareTrans
            End Get
            Set(ByVal value As clShareTransaction)
                mShareTrans = value
                If mdTools.IsNotEmpty(mShareTrans?.TransferID) Then
                    TransferID = mShareTrans.TransferID
                    ' Keeps the part before the first underscore, so "abc_2" gives "abc".
                    TransactionID = mShareTrans.TransferID.Split("_")(0)
                End If
            End Set
        End Property

        <mdColumnStyle.NoColumn> Public Property Address As clAddress
        ''' <summary>
        ''' Filled only on the task that drove ImportTransfers processing.
        ''' </summary>
        Public Property Added As List(Of clShareTransaction)

    End Class

End Class
