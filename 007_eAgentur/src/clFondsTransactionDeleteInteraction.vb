' Deletes a fund transaction interactively and unlinks everything tied to it: the import booking
' it was split from, source and successor chains, receivables (Opos with their Soll bookings) and
' payment plan values. WorkAsync runs the checks and asks the questions first. It then does all
' writes in one SQL transaction: ClearOposAndStorno, reassigning Soll bookings, deleting imported
' siblings and the transaction itself, and commit. The shared DeleteTransactionsCache, always
' accessed under SyncLock, marks transactions in progress, so the child interactions spawned for
' chain members skip rows already being handled. UpdateOposForTransactionDeleteNonActive is a
' non-interactive variant that returns messages instead of asking, and only clears links when
' nothing needs a decision.
Imports eAgentur.DataEngine.clDataEngine
Imports mimevel.common.csharp

<TableID("60")>
Public Class clFondsTransactionDeleteInteraction
  Inherits clInteractionTask

#Region "Properties"
  ''' <summary>
  ''' The transaction to delete, wrapped around the row the base task loaded in the constructor;
  ''' WorkAsync aborts with an error when it is Nothing.
  ''' </summary>
  Public oTrans As clFondsTransaction_new
  ''' <summary>
  ''' Collects every transaction whose OposID ClearOposAndStorno cleared, plus the transactions
  ''' clOpos.Delete returned when the cleared one was the Opos source.
  ''' </summary>
  Public ClearOpos As New List(Of clFondsTransaction_new)
  ''' <summary>
  ''' Collects the parent transactions whose ParentID ClearOposAndStorno reset while unlinking a
  ''' child.
  ''' </summary>
  Public ClearParentID As New List(Of clFondsTransaction_new)
  ''' <summary>
  ''' Collects transactions removed by this run: imported siblings, chain sources and successors
  ''' deleted through child interactions.
  ''' </summary>
  Public RemoveTrans As New List(Of clFondsTransaction_new)
  ''' <summary>
  ''' Nothing on the root interaction; on children it holds the root transaction's identifier. It is
  ''' the cache key under which children register, and successors equal to it are not deleted again.
  ''' </summary>
  Private OriginalDeleteFondsTransation As clRowIdentifier
  ''' <summary>
  ''' Set by the parent on children to the merge target picked in the selection dialog. A child then
  ''' uses that row as its source transaction instead of showing the dialog itself.
  ''' </summary>
  Private DeleteToFondsTransation As clRowIdentifier
  ''' <summary>
  ''' True on child interactions: yes/no questions are skipped and treated as answered Yes, so one
  ''' confirmation at the root covers the whole chain.
  ''' </summary>
  Private AcceptAllQuestions As Boolean = False

#End Region


#Region "Constructor"

  ''' <summary>
  ''' Key is the identifier of a transaction currently being deleted; the value lists children
  ''' registered under a root key. Shared by all instances and by the non-interactive check, hence
  ''' the SyncLock around every access.
  ''' </summary>
  Shared DeleteTransactionsCache As New Dictionary(Of clRowIdentifier, List(Of clRowIdentifier))

  Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
    MyBase.New(oProgress, ri)
    ' Built from the base task's DataBlock and Row, so the transaction is read from the row
    ' identified by ri.
    oTrans = New clFondsTransaction_new(DataBlock, Row)
  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  ''' Unlinks t in two independent parts and saves each change; callers supply the SQL transaction.
  ''' First the Opos link: a Payed Soll booking of the Opos source goes back to Charged, t loses its
  ''' OposID and is recorded. If t is the Opos source, the whole Opos is deleted; otherwise its open
  ''' amount is recomputed. Second the parent link: t and its parent both lose ParentID, and the
  ''' parent is recorded.
  ''' </summary>
  Private Shared Sub ClearOposAndStorno(ByVal oDataBlock As clDataBlock, t As clFondsTransaction_new, colClearOpos As List(Of clFondsTransaction_new), colClearParentID As List(Of clFondsTransaction_new))
    If IsNotEmpty(t.OposID) Then
      Dim oOpos As New clOpos(oDataBlock, t.OposID, t.Owner)
      Dim oSourceTrans As clFondsTransaction_new = oOpos.GetSourceTrans(oDataBlock)
      If IsNotEmpty(oSourceTrans.SollBuchungsID) Then
        Dim oSollTrans As New clSollTransaction(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(oSourceTrans.SollBuchungsID, oSourceTrans.Owner, xtbl.SB.Table)))
        ' Only a Payed Soll booking is touched; any other state is left as it is, so repeated
        ' calls do not change it twice.
        If oSollTrans.TransactionState = clSollTransaction.enSollTransactionState.Payed Then
          oSollTrans.TransactionState = clSollTransaction.enSollTransactionState.Charged
          oSollTrans.Save()
        End If
      End If
      t.OposID = Nothing
      t.Save()
      colClearOpos.Add(t)
      ' If t created the open item, the Opos cannot remain. Delete removes it and returns its
      ' linked transactions, which are recorded as cleared. Otherwise only the open amount is
      ' recomputed, and it is saved only when UpdateOpenAmount reports a change.
      If oOpos.SourceTransactionID = t.Key Then
        For Each clearedTran As clFondsTransaction_new In oOpos.Delete()
          colClearOpos.Add(clearedTran)
        Next
      Else
        If oOpos.UpdateOpenAmount() Then
          oOpos.Save()
        End If
      End If
    End If

    If IsNotEmpty(t.ParentID) Then
      ' The parent is read with t's owner before t's ParentID is cleared, because the identifier
      ' comes from that field.
      Dim parentTrans As New clFondsTransaction_new(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(t.ParentID, t.Owner, xtbl.BD.Table)))

      t.ParentID = Nothing
      t.Save()

      ' The parent's own ParentID is cleared as well, so neither row keeps a parent link after the
      ' call.
      parentTrans.ParentID = Nothing
      parentTrans.Save()

      colClearParentID.Add(parentTrans)
    End If
  End Sub

  Protected Overrides Function ProgressMax() As Integer
    ' Base step count for WorkAsync's progress; the import loop adds one more step per imported
    ' transaction through Progress.ProgressMax.
    Return 10
  End Function

  ''' <summary>
  ''' Runs the same checks as WorkAsync without a user, and returns German messages instead of
  ''' asking. An empty list means the transaction was skipped or its links were cleared. Clearing
  ''' runs ClearOposAndStorno only when no import split, chain, reassignable Soll booking or payment
  ''' plan value is found. The transaction row itself is not deleted here.
  ''' </summary>
  Friend Shared Function UpdateOposForTransactionDeleteNonActive(ByVal DataBlock As clDataBlock, ByVal riTrans As clRowIdentifier) As List(Of String)
    Dim errorMsgList As New List(Of String)

    ' When the current DataBlock work is a set deletion that already lists riTrans among its
    ' additional ids, that set handles it and no message is produced.
    Dim nonActiveChanger = TryCast(DataBlock.CurrentTransactionInfo, clDataEngine.clDeleteFondsTransactionSetTransactionInfo)
    If nonActiveChanger IsNot Nothing AndAlso nonActiveChanger.AdditionalDeleteTransactionsIds.Contains(riTrans) Then
      Return errorMsgList
    End If

    SyncLock DeleteTransactionsCache
      ' A transaction that WorkAsync has registered as in progress is left to that run.
      If DeleteTransactionsCache.ContainsKey(riTrans) Then Return errorMsgList
    End SyncLock

    If riTrans Is Nothing Then
      errorMsgList.Add(_T("Vorgang abgebrochen. Die Buchung existiert nicht"))
      Return errorMsgList
    End If

    Dim oTrans As New clFondsTransaction_new(DataBlock, riTrans)
    ' First: Do we have any foreign register with stuff that makes clearing this transaction impossible?
    '        This should actually be checked when issuing the storno. But better late than never.

    ' Import Assignment ?
    If IsNotEmpty(oTrans.ImportbuchungsID) Then
      Dim oImportOwner As String
      ' With multi-product import assignment enabled, the import booking's owner is looked up
      ' through GetDom filtered by the import ID; otherwise the transaction's own owner is used.
      If Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value Then
        oImportOwner = MakeText(clDataEngine.GetDom(DataBlock, "68999", enDOMFunction.DOMFirst, "68000," & oTrans.ImportbuchungsID))
      Else
        oImportOwner = oTrans.Owner
      End If
      Dim oImportBuchung As New clAccountTransaction(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oTrans.ImportbuchungsID, oImportOwner, xtbl.IB.Table)))
      ' A row status of enPreparedForAdding after QueryRow means no stored import booking was
      ' found, which the message reports as nonexistent.
      If oImportBuchung.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
        errorMsgList.Add(_TF("Vorgang abgebrochen - Die Importbuchung {0} der Buchung {1} existiert nicht.", oTrans.ImportbuchungsID, oTrans.Identifier.WebFullID))
        Return errorMsgList
      End If

      Dim all As clFondsTransactionCollection = oImportBuchung.GetAllTransactions()
      If IsNotEmpty(oImportOwner) Then

        ' Only one case passes: a parked import booking with exactly one transaction. A split into
        ' several, for example 3, gives the joint-delete message with "3", and any other single
        ' booking gives the abort message.
        If all.Count > 1 Then
          errorMsgList.Add(_TF("Die zu löschende Buchung wurde ursprünglich über den Dialog ""Kontodaten zuweisen"" verbucht und auf {0} Buchungen aufgeteilt. Diese Buchungen können nur gemeinsam gelöscht werden.", all.Count.ToString))
          Return errorMsgList

        ElseIf oImportBuchung.ErrorMsg = clAccountTransaction.enImportErrors.enParked AndAlso all.Count = 1 Then
          ' get the fuck on!!!
        Else
          errorMsgList.Add(_T("Vorgang abgebrochen - Die Importbuchung [2] aufgeteilt."))
          Return errorMsgList
        End If
      Else
        errorMsgList.Add(_TF("Vorgang abgebrochen - Importbuchung {0} der Buchung {1} hat leeren Owner.", oTrans.ImportbuchungsID, oTrans.Identifier.WebFullID))
        Return errorMsgList
      End If
    End If

    Dim ListSucceedingTransactions As List(Of clFondsTransaction_new) = GetSucceedingTransactions(DataBlock, oTrans)
    ' Any chain link blocks clearing. Three messages distinguish both directions, source only, and
    ' successors only.
    If IsNotEmpty(oTrans.SourceID) OrElse ListSucceedingTransactions.Count > 0 Then
      ' 2.2012: na gern!
      If IsNotEmpty(oTrans.SourceID) AndAlso ListSucceedingTransactions.Count > 0 Then
        errorMsgList.Add(_T("Vorgang abgebrochen - Es sind sowohl Quell-Buchungen, als auch Nachfolger-Buchungen mit der Buchung verbunden. Umbuchungsketten können nur aufgelöst werden, indem nacheinander immer nur einzelne Buchungen aufgelöst werden."))
      ElseIf IsNotEmpty(oTrans.SourceID) Then
        errorMsgList.Add(_T("Vorgang abgebrochen - Es ist eine Quellbuchung,auf die keine Nachfolge- oder Zielbuchung verweist, mit der Buchung verbunden. Umbuchungsketten können nur gemeinsam aufgelöst werden."))
      Else
        errorMsgList.Add(_T("Vorgang abgebrochen - Es ist eine Nachfolge- oder Zielbuchung mit der Buchung verbunden. Umbuchungsketten können nur gemeinsam aufgelöst werden."))
      End If

    Else

      ' Ok, now we can start clearing anything..

      ' Zahlplan ? - Check dialog edit.. (will we have to do something with paid?)

      Dim oOpos = GetReasignDebitTransactions(DataBlock, oTrans, Nothing, Nothing)
      ' Soll bookings that could move to the Opos source need a decision, so only a message is
      ' returned and nothing is cleared. One match and several matches get different texts.
      If oOpos.Count > 0 Then
        ' 9/2012
        If oOpos.Count > 1 Then
          errorMsgList.Add(_TF("Es sind {0} Sollbuchungen, die mit den zu löschenden Buchungen verknüpft.", oOpos.Count))
        Else
          errorMsgList.Add(_T("Es ist eine Sollbuchung die mit der zu löschenden Buchung verknüpft ist. Soll die Aktion fortgesetzt werden?"))
        End If

      Else

        Dim PPVs As List(Of clPaymentPlanValue) = GetSourcePaymentPlanValues(DataBlock, oTrans)
        ' Payment plan values originating from this transaction also need a decision, so they
        ' produce only a message.
        If PPVs.Count > 0 Then
          If PPVs.Count > 1 Then
            errorMsgList.Add(_TF("Es sind {0} Zahlungsplanwerte als Ursprung der Buchung verknüpft.", PPVs.Count))
          Else
            errorMsgList.Add(_T("Es ist ein Zahlplanwert als Ursprung der Buchung verknüpft. Soll die Aktion fortgesetzt werden?"))
          End If
        Else

          ' If we get to here, we got nothing that warns us from taking more decisions in the user interface. so do it:

          Dim oTrans1 As clExecLayer.clSqlTransaction = Nothing

          ' A transaction is started only when none is running. A caller's transaction stays in
          ' charge, and commit and rollback below apply only to the one begun here.
          If Not DataBlock.ExecLayer.TransactionRunning Then
            oTrans1 = DataBlock.ExecLayer.TryBeginTrans()
          End If

          Try
            Dim ListClearOpos As New List(Of clFondsTransaction_new)
            Dim ListClearParentID As New List(Of clFondsTransaction_new)

            ' The cleared lists are local and discarded; only the saves inside ClearOposAndStorno
            ' matter here.
            ClearOposAndStorno(DataBlock, oTrans, ListClearOpos, ListClearParentID)

            If Not oTrans1 Is Nothing Then
              DataBlock.ExecLayer.CommitTrans(oTrans1)
            End If

          Catch ex As Exception
            ' Rollback applies only to the transaction begun here. The exception is logged and
            ' turned into a returned message instead of being rethrown.
            If Not oTrans1 Is Nothing Then
              DataBlock.ExecLayer.RollbackTrans(oTrans1)
            End If
            LogException("clFondsTransactionDeleteInteraction", ex)
            ' Report the exception.

            errorMsgList.Add(_T("Vorgang abgebrochen - Unvorhergesehene Aktion bei der Bearbeitung dieser Transaktion."))
            Return errorMsgList
          End Try
        End If

      End If

    End If

    ' Reached after clearing, or after one of the chain, Soll or payment plan messages was added.
    Return errorMsgList
  End Function

  ''' <summary>
  ''' Finds rows with the same owner whose 60660 field holds this transaction's Key. Rows sharing
  ''' this transaction's 60006 value are excluded when that value exists. The result is empty when
  ''' the running set deletion covers this transaction's number and owner.
  ''' </summary>
  Private Shared Function GetSucceedingTransactions(ByVal DataBlock As clDataBlock, ByVal oTrans As clFondsTransaction_new) As List(Of clFondsTransaction_new)
    ' Find nother fondstran that lists as a succeding transaction.

    Dim nonActiveChanger = TryCast(DataBlock.CurrentTransactionInfo, clDataEngine.clDeleteFondsTransactionSetTransactionInfo)
    ' TransactionNumber is converted with MakeInt before the comparison. The owner must match too,
    ' so equal numbers under another owner still get queried.
    If nonActiveChanger IsNot Nothing AndAlso oTrans.Transaction.HasValue AndAlso oTrans.Transaction.Value = MakeInt(nonActiveChanger.TransactionNumber) AndAlso oTrans.Owner = nonActiveChanger.TransactionId.Owner Then
      Return New List(Of clFondsTransaction_new)
    End If
    Dim oSql As New clSQLQueryNew(xtbl.BD.Table)
    oSql.Where.AddSimplePart("60660", oTrans.Key)
    oSql.Where.AddSimplePart("60999", oTrans.Owner)
    If oTrans.Transaction.HasValue Then
      oSql.Where.AddSimplePart("60006", oTrans.Transaction.Value, enClause_Operator.Clause_NotEqual)
    End If
    ' Each result row is wrapped as a clFondsTransaction_new through the factory lambda, on the
    ' same DataBlock.
    Return oSql.GetRows(Of clFondsTransaction_new)(DataBlock, Function(db As clDataBlock, rd As clRowData) (New clFondsTransaction_new(db, rd)))

  End Function

  ''' <summary>
  ''' Builds a map of transactions whose Soll booking can move to their Opos's source transaction.
  ''' Key is the transaction holding both SollBuchungsID and OposID; the value pairs the Opos with
  ''' its source. Imported siblings are checked first when an import booking is given, then oTrans.
  ''' Siblings equal to oTrans are skipped, so the two parts cannot add the same key.
  ''' </summary>
  Private Shared Function GetReasignDebitTransactions(ByVal DataBlock As clDataBlock, ByVal oTrans As clFondsTransaction_new, ByVal oImportBuchung As clAccountTransaction, ByVal oImported As clFondsTransactionCollection) As Dictionary(Of clRowIdentifier, Pair(Of clOpos, clFondsTransaction_new))

    ' Find other transactions that do not list this ones as source transaction but
    ' rather as source-transaction for a corresponding receivable.

    Dim ret As New Dictionary(Of clRowIdentifier, Pair(Of clOpos, clFondsTransaction_new))

    '10/2012 - neu
    If oImportBuchung IsNot Nothing Then
      For Each t As clFondsTransaction_new In oImported
        If Not t.Identifier.Compare(oTrans.Identifier) Then
          If IsNotEmpty(t.SollBuchungsID) AndAlso IsNotEmpty(t.OposID) Then
            Dim oOpos As clOpos = Nothing
            Dim oDebitTrans As clFondsTransaction_new = Nothing
            oOpos = New clOpos(DataBlock, New clRowIdentifier(t.OposID, t.Owner, xtbl.OP.Table))
            oDebitTrans = oOpos.GetSourceTrans(DataBlock)

            ' The move is offered only when the source has no Soll booking of its own and is a
            ' different transaction. Example: t holds Soll S and Opos O, and O's source D has
            ' none, giving the entry t → (O, D).
            If IsEmpty(oDebitTrans.SollBuchungsID) AndAlso Not oDebitTrans.Identifier.Equals(t.Identifier) Then
              ret.Add(t.Identifier, New Pair(Of clOpos, clFondsTransaction_new)(oOpos, oDebitTrans))
            End If
          End If
        End If
      Next
    End If

    If IsNotEmpty(oTrans.SollBuchungsID) AndAlso IsNotEmpty(oTrans.OposID) Then
      Dim oOpos As clOpos
      Dim oDebitTrans As clFondsTransaction_new
      oOpos = New clOpos(DataBlock, New clRowIdentifier(oTrans.OposID, oTrans.Owner, xtbl.OP.Table))
      oDebitTrans = oOpos.GetSourceTrans(DataBlock)

      If IsEmpty(oDebitTrans.SollBuchungsID) AndAlso Not oDebitTrans.Identifier.Equals(oTrans.Identifier) Then
        ret.Add(oTrans.Identifier, New Pair(Of clOpos, clFondsTransaction_new)(oOpos, oDebitTrans))
      End If
    End If

    Return ret
  End Function

  ''' <summary>
  ''' Payment plan values with the same owner whose 6R660 field holds this transaction's Key;
  ''' WorkAsync can detach them before the delete.
  ''' </summary>
  Private Shared Function GetSourcePaymentPlanValues(oDataBlock As clDataBlock, oTrans As clFondsTransaction_new) As List(Of clPaymentPlanValue)
    ' Find other payment plan values that are defined by this fondstransaction

    Dim oSql As New clSQLQueryNew(xtbl.ZT.Table)
    oSql.Where.AddSimplePart("6R660", oTrans.Key)
    oSql.Where.AddSimplePart("6R999", oTrans.Owner)

    Return oSql.GetRows(Of clPaymentPlanValue)(oDataBlock, Function(db As clDataBlock, rd As clRowData) (New clPaymentPlanValue(db, rd)))

  End Function

  ''' <summary>
  ''' Registers in the cache, settles the import split and the chain, asking where needed, and
  ''' recursively deletes chain members through child interactions. It then asks about Soll
  ''' reassignment and payment plan values before any write. Writes and delete run in one SQL
  ''' transaction. Returns True on success or when skipped as already handled, and False on cancel,
  ''' a declined question or an error.
  ''' </summary>
  Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
    If oTrans Is Nothing Then
      Progress.AddError(_T("Vorgang abgebrochen - Transaktion schon nicht mehr vorhanden."))
      Return False
    End If
    SyncLock DeleteTransactionsCache
      ' On a child, being the root itself or already listed under the root means the work is done
      ' elsewhere, so it returns True. Otherwise it appends itself to the root's list.
      If OriginalDeleteFondsTransation IsNot Nothing Then
        If OriginalDeleteFondsTransation.Equals(oTrans.Identifier) Then
          Return True
        End If
        If DeleteTransactionsCache.ContainsKey(OriginalDeleteFondsTransation) Then
          If DeleteTransactionsCache(OriginalDeleteFondsTransation).Contains(oTrans.Identifier) Then Return True
          DeleteTransactionsCache(OriginalDeleteFondsTransation).Add(oTrans.Identifier)
        End If
      End If
      ' Every run, root or child, also adds its own key, which the chain loops and the
      ' non-interactive check test.
      DeleteTransactionsCache.Add(oTrans.Identifier, New List(Of clRowIdentifier))
    End SyncLock

    Progress.Increment(1)

    Dim Importbuchung As clAccountTransaction = Nothing
    Dim Imported As clFondsTransactionCollection = Nothing

    ' Same import lookup as UpdateOposForTransactionDeleteNonActive, but a split is confirmed by
    ' the user and its siblings are deleted later, instead of aborting.
    If IsNotEmpty(oTrans.ImportbuchungsID) Then

      Dim ImporOwner As String
      If Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value Then
        ImporOwner = MakeText(clDataEngine.GetDom(DataBlock, "68999", enDOMFunction.DOMFirst, "68000," & oTrans.ImportbuchungsID))
      Else
        ImporOwner = oTrans.Owner
      End If
      Importbuchung = New clAccountTransaction(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oTrans.ImportbuchungsID, ImporOwner, xtbl.IB.Table)))
      If Importbuchung.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
        Progress.SetProgress(100, _TF("Vorgang abgebrochen - Die Importbuchung {0} der Buchung {1} existiert nicht.", oTrans.ImportbuchungsID, oTrans.Identifier.WebFullID))
        Return False
      End If

      Imported = Importbuchung.GetAllTransactions()
      If IsNotEmpty(ImporOwner) Then
        Dim importineractionQuestionText As String
        ' With more than one split transaction the question names the count, for example 3, and
        ' states that all will be deleted and the import booking re-marked.
        If Imported.Count > 1 Then
          importineractionQuestionText = _TF("Die zu löschende Buchung wurde ursprünglich über den Dialog ""Kontodaten zuweisen"" verbucht und auf {0} Buchungen aufgeteilt. Diese Buchungen können nur gemeinsam gelöscht werden." & vbNewLine & "Sollen diese {0} Buchungen gelöscht und die zugehörige Importbuchung zur erneuten Verbuchung markiert werden?", Imported.Count.ToString)
        Else
          importineractionQuestionText = _T("")
        End If
        Dim importineractionQuestion As New clUserInteraction.clPart("title") With {.Title = _T("Buchung löschen"), .Message = importineractionQuestionText, .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion}
        Dim importinteractionResultDialog As DialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {importineractionQuestion}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
        ' Cancel, or any answer other than Yes, aborts before any write. Only the root removes its
        ' own cache entry here; a child leaves its entry in place.
        If importinteractionResultDialog = DialogResult.Cancel OrElse importineractionQuestion.BooleanResult <> TriState.True Then
          Progress.SetProgress(100, _T("Vorgang abgebrochen!"))

          SyncLock DeleteTransactionsCache
            If OriginalDeleteFondsTransation Is Nothing Then
              DeleteTransactionsCache.Remove(oTrans.Identifier)
            End If
          End SyncLock
          Return False
        End If
      Else
        Progress.SetProgress(100, _TF("Vorgang abgebrochen - Die Importbuchung {0} der Buchung {1} hat einen leeren Owner.", oTrans.ImportbuchungsID, oTrans.Identifier.WebFullID))
        Return False
      End If
    End If

    ' Reassignment?

    Dim oSourceTrans As clFondsTransaction_new
    Dim ListSucceedingTransactions As List(Of clFondsTransaction_new) = GetSucceedingTransactions(DataBlock, oTrans)
    ' A chain exists when the transaction has a source or some transaction lists it as
    ' predecessor; the first branch picks a merge target.
    If IsNotEmpty(oTrans.SourceID) OrElse ListSucceedingTransactions.Count > 0 Then
      oSourceTrans = Nothing
      If IsNotEmpty(oTrans.SourceID) Then
        ' A child takes the target its parent chose, so the dialog appears once per chain.
        If DeleteToFondsTransation IsNot Nothing Then
          oSourceTrans = New clFondsTransaction_new(DataBlock, DataBlock.QueryRow(DeleteToFondsTransation))
        Else
          Dim questionText As String
          If ListSucceedingTransactions.Count > 0 Then
            questionText = _T("Die Vorgängertransaktionen die Ausgangs- und Zielbuchung miteinander verbinden. Um die Buchungen zu erhalten sollen sie Vorgängerbuchung und die Folgebuchungen auf eine zusammengefasst werden.")
          Else
            questionText = _T("Die Vorgängertransaktionen die Ausgangs- und Endbuchung miteinander verbinden. Um die Buchungen zu erhalten sollen sie zusammengeführt werden.")
          End If

          Dim detailsText = _T("Zusammenführung von Rechtsnachfolge-Transaktionen.")

          Dim oSourceTrans2 As New List(Of clFondsTransaction_new)
          ' Walks back through SourceID until a row without one, collecting every step and using
          ' oTrans's owner throughout. Example: oTrans → B → A, with A having no SourceID, gives
          ' [B, A].
          Dim oSourceTrans3 As New clFondsTransaction_new(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oTrans.SourceID, oTrans.Owner, xtbl.BD.Table)))
          Do Until oSourceTrans3 Is Nothing
            oSourceTrans2.Add(oSourceTrans3)
            If IsNotEmpty(oSourceTrans3.SourceID) Then
              oSourceTrans3 = New clFondsTransaction_new(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oSourceTrans3.SourceID, oTrans.Owner, xtbl.BD.Table)))
            Else
              oSourceTrans3 = Nothing
            End If
          Loop
          Dim TransactionsNumberDictionary = New Dictionary(Of Integer, KeyValuePair(Of String, clFondsTransaction_new))
          Dim SelectorList As New List(Of KeyValuePair(Of String, String))
          Dim Itemnumber As Integer = 1000
          Dim counter As Integer = 1
          ' Iterates backwards so the original comes first, keyed 1000, 2000 and so on. For [B,
          ' A]: A is 1000 "Quellvertrag", B is 2000 "Rechtsnachfolger 1", and the final no-merge
          ' option gets 3000.
          For i = oSourceTrans2.Count - 1 To 0 Step -1
            Dim item = oSourceTrans2.Item(i)
            If IsEmpty(item.SourceID) Then
              Dim vtKey As String = _TF("Quellvertrag: {0}", DataBlock.GetRecordCaption(New clRowIdentifier(item.VertragsNr, item.Owner, xtbl.VT.Table)))
              TransactionsNumberDictionary.Add(Itemnumber, New KeyValuePair(Of String, clFondsTransaction_new)(vtKey, item))

              SelectorList.Add(New KeyValuePair(Of String, String)(Itemnumber.ToString, vtKey))
            Else
              Dim vtKey As String = _TF("Rechtsnachfolger {0}: {1}", counter, DataBlock.GetRecordCaption(New clRowIdentifier(item.VertragsNr, item.Owner, xtbl.VT.Table)))
              TransactionsNumberDictionary.Add(Itemnumber, New KeyValuePair(Of String, clFondsTransaction_new)(vtKey, item))
              SelectorList.Add(New KeyValuePair(Of String, String)(Itemnumber.ToString, vtKey))
              counter += 1
            End If
            Itemnumber += 1000
          Next
          SelectorList.Add(New KeyValuePair(Of String, String)(Itemnumber.ToString, _T("Transaktionen nicht zusammenführen")))
          Itemnumber += 1

          Dim selectQuestion As New clUserInteraction.clPart("title") With {.Title = _T("Transaktionsverknüpfung auflösen"), .Message = questionText, .Details = detailsText, .PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption, .Options = SelectorList}
          ' Only Cancel aborts here; a chosen option, including the no-merge option, continues.
          Dim selectResultDialog As DialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {selectQuestion}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
          If selectResultDialog = DialogResult.Cancel Then
            Progress.SetProgress(100, _T("Vorgang abgebrochen!"))
            SyncLock DeleteTransactionsCache
              If OriginalDeleteFondsTransation Is Nothing Then
                DeleteTransactionsCache.Remove(oTrans.Identifier)
              End If
            End SyncLock
            Return False
          End If

          ' The option key is parsed back to an integer. A key missing from the dictionary, such
          ' as the no-merge option, leaves oSourceTrans Nothing.
          Dim searchItem = MakeInt(selectQuestion.Result)

          If TransactionsNumberDictionary.ContainsKey(searchItem) Then
            Dim findkeyValuePair As KeyValuePair(Of String, clFondsTransaction_new) = TransactionsNumberDictionary.Item(searchItem)
            oSourceTrans = findkeyValuePair.Value
          End If
        End If

      Else
        ' Folgebuchung
        Dim questionText = _T("Die Buchung leitet sich von einer oder mehreren anderen Buchungen ab. Um die Buchung alleine zu löschen, müssen die Quell-Buchungen mit dieser Buchung verknüpft werden. Soll die Verknpüfung zu den Quell-Buchungen aufgelöst werden? Die Quell-Buchungen bleiben dabei so verknüpft, wie sie sind.'")
        ' Successor-only case: the user confirms dissolving the link to the source bookings;
        ' children skip the question.
        Dim reconnectQuestion As New clUserInteraction.clPart("title") With {.Title = _T("Rechtsnachfolge-Buchung löschen."), .Message = questionText, .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion}
        If Not AcceptAllQuestions Then
          Dim reconnectResultDialog As DialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {reconnectQuestion}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
          If reconnectResultDialog = DialogResult.Cancel OrElse reconnectQuestion.BooleanResult <> TriState.True Then
            Progress.SetProgress(100, _T("Vorgang abgebrochen!"))
            SyncLock DeleteTransactionsCache
              If OriginalDeleteFondsTransation Is Nothing Then
                DeleteTransactionsCache.Remove(oTrans.Identifier)
              End If
            End SyncLock
            Return False
          End If
        End If
      End If

      ' Same problem here. Deleting some of the subsequent trans causes new deletion to be issue for some other subsequent transaction.

      If IsNotEmpty(oTrans.SourceID) AndAlso oTrans.SourceID <> oTrans.Key AndAlso oTrans.SourceID <> oSourceTrans.Key Then
        ' Deletion of the direct source runs only when it is neither this transaction nor the
        ' chosen merge target.
        Dim doNextDelete As Boolean = True

        ' Check if transaction is in work queue
        SyncLock DeleteTransactionsCache
          ' A source already registered in the cache is being deleted by another run and is not
          ' started again.
          If DeleteTransactionsCache.ContainsKey(New clRowIdentifier(oTrans.SourceID, oTrans.Owner, xtbl.BD.Table)) Then
            doNextDelete = False
          End If
        End SyncLock

        If doNextDelete Then
          ' The child reports on one sub-progress step and inherits the root identifier, falling
          ' back to this transaction when this run is the root. Questions are suppressed and the
          ' merge target is passed on. Run executes it before this method continues.
          Using oDeleteSrcTrans As New clFondsTransactionDeleteInteraction(Progress.SubProgress(1, _T("Quellbuchungen wird entfernt.")), New clRowIdentifier(oTrans.SourceID, oTrans.Owner, xtbl.BD.Table))
            oDeleteSrcTrans.OriginalDeleteFondsTransation = If(OriginalDeleteFondsTransation Is Nothing, oTrans.Identifier, OriginalDeleteFondsTransation)
            oDeleteSrcTrans.AcceptAllQuestions = True
            oDeleteSrcTrans.DeleteToFondsTransation = oSourceTrans.Identifier
            RemoveTrans.Add(New clFondsTransaction_new(DataBlock, New clRowIdentifier(oTrans.SourceID, oTrans.Owner, xtbl.BD.Table)))
            oDeleteSrcTrans.Run()
          End Using
        End If
      End If

      ' 3.1.2022 - Get all transactions to delete...

      ' 2.2012: Here we need a correct decision algorithm 
      ' This will only work  if es aren´t customer-relevant chan.ges !

      For Each oDeleteItem As clFondsTransaction_new In ListSucceedingTransactions
        ' Successors are deleted the same way, except the root itself and any already in the
        ' cache. Each one is added to RemoveTrans after its child run.
        If Not oDeleteItem.Identifier.Equals(OriginalDeleteFondsTransation) Then
          SyncLock DeleteTransactionsCache
            If DeleteTransactionsCache.ContainsKey(oDeleteItem.Identifier) Then
              Continue For
            End If
          End SyncLock
          Using oDeleteFwdTrans As New clFondsTransactionDeleteInteraction(Progress.SubProgress(1, _T("Quellbuchungen wird entfernt.")), oDeleteItem.Identifier)

            oDeleteFwdTrans.OriginalDeleteFondsTransation = If(OriginalDeleteFondsTransation Is Nothing, oTrans.Identifier, OriginalDeleteFondsTransation)
            oDeleteFwdTrans.AcceptAllQuestions = True
            oDeleteFwdTrans.DeleteToFondsTransation = oSourceTrans.Identifier
            oDeleteFwdTrans.Run()
          End Using
          RemoveTrans.Add(oDeleteItem)
        End If
      Next
      If oSourceTrans IsNot Nothing Then
        ' Successors of the chosen merge target are also deleted by child runs, each again pointed
        ' at the target through DeleteToFondsTransation.
        Dim ListSucceedingSourceTransactions As List(Of clFondsTransaction_new) = GetSucceedingTransactions(DataBlock, oSourceTrans)
        If ListSucceedingSourceTransactions.Count > 0 Then
          For Each oDeleteItem As clFondsTransaction_new In ListSucceedingSourceTransactions
            If Not oDeleteItem.Identifier.Equals(OriginalDeleteFondsTransation) Then
              SyncLock DeleteTransactionsCache
                If DeleteTransactionsCache.ContainsKey(oDeleteItem.Identifier) Then
                  Continue For
                End If
              End SyncLock
              Using oDeleteSrcTrans As New clFondsTransactionDeleteInteraction(Progress.SubProgress(1, _T("Quellbuchungen wird entfernt.")), oDeleteItem.Identifier)
                oDeleteSrcTrans.OriginalDeleteFondsTransation = If(OriginalDeleteFondsTransation Is Nothing, oTrans.Identifier, OriginalDeleteFondsTransation)
                oDeleteSrcTrans.AcceptAllQuestions = True
                oDeleteSrcTrans.DeleteToFondsTransation = oSourceTrans.Identifier
                oDeleteSrcTrans.Run()
              End Using
              RemoveTrans.Add(oDeleteItem)
            End If
          Next
        End If
      End If

    End If
    Progress.Increment(1)
    ' Computed after the chain is handled, and including imported siblings, so the question covers
    ' every Soll booking the writes below will move.
    Dim oSOpos As Dictionary(Of clRowIdentifier, Pair(Of clOpos, clFondsTransaction_new)) = GetReasignDebitTransactions(DataBlock, oTrans, Importbuchung, Imported)

    Dim Change As Boolean = False
    If oSOpos.Count > 0 Then
      Dim FragenText As String
      If oSOpos.Count > 1 Then
        ' Example: 2 reassignable Soll bookings across 3 imported transactions fills the
        ' placeholders with 2 and 3.
        FragenText = _TF("Die {0} Sollbuchungen, die mit den {1} zu löschenden Buchungen verknüpft sind, werden den Buchungen zugeordnet, die die Ursprungsbuchungen der jeweils zugehörigen offenen Posten sind." & vbNewLine & "Soll die Aktion fortgesetzt werden?", oSOpos.Count, Imported.Count)
      Else
        FragenText = _T("Es ist eine Sollbuchung, die mit der zu löschenden Buchung verknüpft ist, sie wird der Buchung zugeordnet, die die Ursprungsbuchung des zugehörigen offenen Postens ist. Soll die Aktion fortgesetzt werden?")
      End If
      Dim Question2 As New clUserInteraction.clPart("reassigndeibttransacction") With {.Title = _T("Verknüpfung der Sollbuchung überprüfen"), .Message = FragenText, .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion}
      ' Children accept silently. The root asks, and any answer but Yes aborts before the SQL
      ' transaction starts.
      Change = AcceptAllQuestions
      If Not AcceptAllQuestions Then
        Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {Question2}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
        If Question2.BooleanResult <> TriState.True Then
          Progress.SetProgress(100, _T("Vorgang abgebrochen!"))
          Return False
        End If
        Change = True
      End If
    End If

    Dim oPPV As List(Of clPaymentPlanValue) = GetSourcePaymentPlanValues(DataBlock, oTrans)
    Dim ReassignPPV As Boolean = False
    If oPPV.Count > 0 Then
      Dim FragenText As String
      If oPPV.Count > 1 Then
        FragenText = _TF("Es sind {0} Zahlungsplanwerte als Ursprung der Buchung verknüpft, soll die Buchung aus den Zahlplanwerten entfernt werden, sodass diese wieder geöffnet sind?.", oPPV.Count)
      Else
        FragenText = _T("Es ist ein Zahlplanwert als Ursprung der Buchung verknüpft, soll die Buchung aus dem Zahlplanwert entfernt werden, sodass dieser wieder geöffnet ist?")
      End If
      Dim Question2 As New clUserInteraction.clPart("reasignpaymentplanvalue") With {.Title = _T("Verknüpfung der Zahlplanwerte überprüfen"), .Message = FragenText, .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion}
      ' Same pattern for payment plan values: accepted on children, confirmed on the root, and a
      ' refusal aborts before any write.
      ReassignPPV = AcceptAllQuestions
      If Not AcceptAllQuestions Then
        Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {Question2}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
        If Question2.BooleanResult <> TriState.True Then
          Progress.SetProgress(100, _T("Vorgang abgebrochen!"))
          Return False
        End If
        ReassignPPV = True
      End If
    End If

    ' Everything from here runs in a single SQL transaction; any exception rolls back all the
    ' sibling deletes, reassignments and this delete together.
    Dim oTrans1 As clExecLayer.clSqlTransaction = DataBlock.ExecLayer.BeginTrans()

    Try
      ' UseDefault means no one has been asked yet. The first Declined Soll booking asks once, and
      ' the answer is reused for later siblings and for oTrans.
      Dim changeSollTransState As TriState = TriState.UseDefault
      If Importbuchung IsNot Nothing Then

        ' One extra progress step per imported transaction, and termination is disabled while the
        ' loop writes inside the transaction.
        Progress.ProgressMax += Imported.Count
        Progress.CanTerminate = False
        For Each Trans As clFondsTransaction_new In Imported
          Progress.Increment(1)

          ' The transaction being deleted is skipped here and handled after the loop with the same
          ' steps.
          If Trans.Identifier.Compare(oTrans.Identifier) Then Continue For

          ' Order matters: the Opos link is cleared first, then the Soll booking ID moves to the
          ' Opos source and is saved, and only then is the sibling's own SollBuchungsID removed.
          If Change AndAlso oSOpos.ContainsKey(Trans.Identifier) Then
            ClearOposAndStorno(DataBlock, Trans, ClearOpos, ClearParentID)
            oSOpos.Item(Trans.Identifier).Value.SollBuchungsID = Trans.SollBuchungsID
            oSOpos.Item(Trans.Identifier).Value.Save()
            Dim oSollTrans As New clSollTransaction(DataBlock, DataBlock.QueryRow(New clRowIdentifier(Trans.SollBuchungsID, Trans.Owner, xtbl.SB.Table)))
            ' A Declined Soll booking is set to Payed only with confirmation, or silently on a
            ' child; a refusal aborts inside the Try and rolls back.
            If oSollTrans.TransactionState = clSollTransaction.enSollTransactionState.Declined Then
              If changeSollTransState = TriState.UseDefault Then
                Dim qText As String
                If Imported.Count > 1 Then
                  qText = _T("Die Quell-Sollbuchung wurde abgelehnt. Die ursprüngliche verbuchte Importerzeugt mit dem Import aber auch Sollbuchungen, deren Davon ist nur eine betroffen. Soll nun der Zustand der Sollbuchungen, die von den zu löschenden Buchungen betroffen sind auf 'verbucht' abgesetzt werden? (Alle anderen Sollbuchungen dürfte nicht geändert werden)?")
                Else
                  qText = _T("Die Quell-Sollbuchung wurde abgelehnt. Die ursprüngliche verbuchte Importerzeugt mit dem Import aber auch Sollbuchungen. Es ist noch eine davon betroffen. Soll nun der Zustand der Sollbuchung, die von der zu löschenden Buchung betroffen ist auf 'verbucht' abgesetzt werden? (Die andere Sollbuchung dürfte nicht geändert werden)?")
                End If

                Dim aq As New clUserInteraction.clPart("resetsolltransactionstate") With {.Title = _T("Sollbuchung verbuchen"), .Message = qText, .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion}

                If Not AcceptAllQuestions Then
                  ' Check state of the sollbuchung
                  Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {aq}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
                  If aq.BooleanResult <> TriState.True Then
                    Progress.SetProgress(100, _T("Vorgang abgebrochen!"))
                    Return False
                  Else
                    changeSollTransState = aq.BooleanResult
                  End If
                Else
                  changeSollTransState = TriState.True
                End If
              End If
              If changeSollTransState = TriState.True Then
                oSollTrans.TransactionState = clSollTransaction.enSollTransactionState.Payed
                oSollTrans.Save()
              End If
            End If
            Trans.SollBuchungsID = Nothing
            Trans.Save()
          Else
            ClearOposAndStorno(DataBlock, Trans, ClearOpos, ClearParentID)
          End If

          ' The sibling is marked in progress while Delete runs, so code checking the cache, such
          ' as UpdateOposForTransactionDeleteNonActive, leaves it alone. It is unmarked right
          ' after.
          SyncLock DeleteTransactionsCache
            If Not DeleteTransactionsCache.ContainsKey(Trans.Identifier) Then
              DeleteTransactionsCache.Add(Trans.Identifier, New List(Of clRowIdentifier))
            End If
          End SyncLock

          ' Import gelöscht ...
          Trans.Delete()
          SyncLock DeleteTransactionsCache
            DeleteTransactionsCache.Remove(Trans.Identifier)
          End SyncLock
          RemoveTrans.Add(Trans)
        Next
        ' The import booking is reset to no error and not done, so it can be booked again, as the
        ' confirmation question announced.
        Importbuchung.ErrorMsg = clAccountTransaction.enImportErrors.enNoError
        Importbuchung.Done = False
        Importbuchung.Save()
        ' A linked payment set loses its booking date only when its row status is the zero value.
        If Importbuchung.ZahlungsverkehrID.HasValue Then
          Dim oSTSet As New clSollTransactionSet(DataBlock, DataBlock.QueryRow(New clRowIdentifier(Importbuchung.ZahlungsverkehrID.Value.ToString, Importbuchung.Owner, xtbl.ZV.Table)))
          If CInt(oSTSet.Row.Status) = 0 Then
            oSTSet.DateBooking = Nothing
            oSTSet.Save()
          End If
        End If
      End If

      ' Cascading delete on follow trans ???

      ' Provision geht bei der Sollbuchung flöten!

      ' Delete opos

      Progress.Increment(5)

      ' More clear...
      ClearOposAndStorno(DataBlock, oTrans, ClearOpos, ClearParentID)
      ' This transaction's own Opos and parent links are cleared after its siblings, before its
      ' Soll booking is moved.
      Progress.Increment(1)

      ' Same reassignment as for siblings, now for oTrans. It reuses the Declined answer from the
      ' loop when one was given.
      If Change AndAlso oSOpos.ContainsKey(oTrans.Identifier) Then
        oSOpos.Item(oTrans.Identifier).Value.SollBuchungsID = oTrans.SollBuchungsID
        oSOpos.Item(oTrans.Identifier).Value.Save()
        Dim oSollTrans As New clSollTransaction(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oTrans.SollBuchungsID, oTrans.Owner, xtbl.SB.Table)))
        If oSollTrans.TransactionState = clSollTransaction.enSollTransactionState.Declined Then

          If changeSollTransState = TriState.UseDefault Then
            Dim qText As String
            ' Imported is Nothing when there was no import booking, hence the check before Count.
            If Imported IsNot Nothing AndAlso Imported.Count > 1 Then
              qText = _T("Die Quell-Sollbuchung wurde abgelehnt. Die ursprüngliche verbuchte Importerzeugt mit dem Import aber auch Sollbuchungen, deren Davon ist nur eine betroffen. Soll nun der Zustand der Sollbuchungen, die von den zu löschenden Buchungen betroffen sind auf 'verbucht' abgesetzt werden? (Alle anderen Sollbuchungen dürfte nicht geändert werden)?")
            Else
              qText = _T("Die Quell-Sollbuchung wurde abgelehnt. Die ursprüngliche verbuchte Importerzeugt mit dem Import aber auch Sollbuchungen. Es ist noch eine davon betroffen. Soll nun der Zustand der Sollbuchung, die von der zu löschenden Buchung betroffen ist auf 'verbucht' abgesetzt werden? (Die andere Sollbuchung dürfte nicht geändert werden)?")
            End If

            Dim aq As New clUserInteraction.clPart("resetsolltransactionstate") With {.Title = _T("Sollbuchung verbuchen"), .Message = qText, .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion}

            If Not AcceptAllQuestions Then
              ' Check state of the sollbuchung
              Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {aq}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
              If aq.BooleanResult <> TriState.True Then
                Progress.SetProgress(100, _T("Vorgang abgebrochen!"))
                Return False
              Else
                changeSollTransState = aq.BooleanResult
              End If
            Else
              changeSollTransState = TriState.True
            End If
          End If
          If changeSollTransState = TriState.True Then
            oSollTrans.TransactionState = clSollTransaction.enSollTransactionState.Payed
            oSollTrans.Save()
          End If
        End If
        oTrans.SollBuchungsID = Nothing
        oTrans.Save()
      End If

      ' Reset or delete the associated PPV

      ' Zahlplanwert zurück setzen oder löschen??

      If ReassignPPV Then
        ' Detached values lose both the transaction key and the transaction, and are saved through
        ' DataBlock inside the same SQL transaction.
        For Each ppv As clPaymentPlanValue In oPPV
          ppv.FondsTransactionKey = Nothing
          ppv.Transaction = Nothing
          ppv.Save(DataBlock)
        Next
      End If

      Progress.Increment(1)

      ' moved: for the sake of disposing!
      oTrans.Delete()

      Progress.Increment(1)

      ' Commit happens only after the delete succeeds; earlier failures fall into the Catch and
      ' roll back.
      DataBlock.ExecLayer.CommitTrans(oTrans1)

      Progress.Increment(1)

      ' Removed here and again in Finally. Dictionary.Remove on a missing key just returns False,
      ' so the second removal does no harm.
      SyncLock DeleteTransactionsCache
        DeleteTransactionsCache.Remove(oTrans.Identifier)
      End SyncLock
    Catch ex As Exception
      ' Any failure undoes every write since BeginTrans, is logged, and is reported through
      ' Progress instead of being rethrown.
      DataBlock.ExecLayer.RollbackTrans(oTrans1)
      LogException("clFondsTransactionDeleteInteraction", ex)
      ' Report the exception.
      Progress.AddError(_T("Vorgang abgebrochen - Unvorhergesehene Aktion bei der Verbuchung dieser Transaktion."))
      Return False
    Finally
      ' Finally also runs on the early Return False inside the Try, so declined Soll questions and
      ' errors unregister this transaction too.
      SyncLock DeleteTransactionsCache
        DeleteTransactionsCache.Remove(oTrans.Identifier)
      End SyncLock
    End Try
    ' Reached only after a successful commit.
    Return True
  End Function

#End Region


End Class ' clFondsTransactionDeleteInteraction
