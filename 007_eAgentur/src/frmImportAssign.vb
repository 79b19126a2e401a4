''' <summary>
''' Assignment of imported bank entries (xTbl: IB, e.g. from MT940 statements) to open items and
''' contracts: automatic for all entries (clAccountAssign.TryAssignAll) or entry by entry, where
''' the open items found are split over the entry and the split is saved as bookings.
''' </summary>
Public Class frmImportAssign

    ''' <summary>
    ''' Products whose entries are listed and auto-assigned; empty until StartDialog fills it.
    ''' </summary>
    Private marrAllowedFonds() As String = {}
    ''' <summary>
    ''' Proposal of the last Assign; set back to Nothing on each refresh, so Save does nothing until
    ''' Assign has run again.
    ''' </summary>
    Private moAssign As clAccountAssign = Nothing
    ''' <summary>
    ''' Lock taken in StartDialog and held until the window closes.
    ''' </summary>
    Private moLock As clSessionInfo.clLockAction = Nothing

    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        Initialized = True
    End Sub

    ''' <summary>
    ''' Opens the assignment for the entries of a product (strOwner; empty: all products). Only one
    ''' session at a time may assign the entries of a product.
    ''' </summary>
    ''' <param name="strAccountingMandatorType">the kind of accounting mandator chosen with the import ("23": distributor)</param>
    Public Shared Sub StartDialog(oParent As Form, strOwner As String, Optional strAccountingMandatorType As String = Nothing)
        ' The dialog gets a data block of its own from the engine of the running main form.
        Dim oDataBlock = mdForm.GetRunningMainForm.DataBlock.GetDataEngine.GetNewDataBlock("frmImportAssign", True)
        Dim frm As New frmImportAssign(oDataBlock)
        frm.moLock = SessionInfo.CreateLockAction(oDataBlock.GetDataEngine, clSessionInfo.enLockAction.enImportAssign, MakeText(strOwner))
        ' If another session holds the lock for this product, its warning is shown and the form is
        ' disposed without being shown.
        If Not frm.moLock.LockAction() Then
            frm.moLock.ShowWarnMessage(Nothing)
            frm.Dispose()
            Return
        End If
        If IsNotEmpty(strOwner) Then
            frm.marrAllowedFonds = {strOwner}
        Else
            ' Without a product, the keys of all PR rows become the allowed products; only field
            ' "21000" is queried.
            Dim oQuery As New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
            oQuery.Fields.Add("21000")
            frm.marrAllowedFonds = (From rd As clRowData In oQuery.GetRows(oDataBlock) Select rd.Key).ToArray
        End If
        frm.SetTitle(_TF("Bankbuchungen zuweisen {0}", MakeText(strOwner)))
        frm.ShowWithPos(oParent)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Columns are added before the first load, which runs at the end of OnLoad.
        dataImport.AddColumn(_T("Ausführung", Nothing), "Executiondate", GetType(Date), "d")
        dataImport.AddColumn(_T("Valuta", Nothing), "Valutadate", GetType(Date), "d")
        dataImport.AddColumn(_T("Text", Nothing), "TextContent", GetType(String), "")
        dataImport.AddColumn(_T("Betrag", Nothing), "Amount", GetType(Decimal), "N2")
        dataImport.AddColumn(_T("Währung", Nothing), "Currency", GetType(String), "")
        dataImport.AddColumn(_T("IBAN/Kontonummer", Nothing), "IBAN", GetType(String), "")
        dataImport.AddColumn(_T("Beteiligung", Nothing), "BeteiligungsNr", GetType(String), "")
        dataImport.AddColumn(_T("Vertrag", Nothing), "VertragsNr", GetType(String), "")
        dataParts.AddColumn("", "Checked", GetType(Boolean), "")
        dataParts.AddColumn(_T("Posten", Nothing), "Bezeichner", GetType(String), "")
        dataParts.AddColumn(_T("Vertrag", Nothing), "VertragsNr", GetType(String), "")
        dataParts.AddColumn(_T("Konto", Nothing), "Konto", GetType(Integer), "")
        dataParts.AddColumn(_T("Text", Nothing), "Text", GetType(String), "")
        dataParts.AddColumn(_T("Summe", Nothing), "Summe", GetType(Decimal), "N2")
        dataParts.AddColumn(_T("Währung", Nothing), "Waehrung", GetType(String), "")
        RefreshEntries()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Released before the base call, so the lock taken when the dialog opened is given up on
        ' every close.
        If moLock IsNot Nothing Then
            moLock.ReleaseAction()
            moLock = Nothing
        End If
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub RefreshEntries()
        ' The proposal and the parts grid are cleared together, so a split made for an earlier
        ' list cannot be saved after the reload.
        moAssign = Nothing
        dataParts.DataSource = Nothing
        dataImport.DataSource = New clBindingListView(Of clAccountAssign.clAccountTransactionMini)(clAccountAssign.QueryOpenTransactions(DataBlock, False, marrAllowedFonds, Nothing))
    End Sub

    Private Function SelectedEntry() As clAccountTransaction
        If dataImport.CurrentRow Is Nothing Then Return Nothing
        Dim oMini = TryCast(dataImport.CurrentRow.DataBoundItem, clAccountAssign.clAccountTransactionMini)
        If oMini Is Nothing Then Return Nothing
        ' The grid holds light items; the full transaction is loaded from the database by the
        ' item's identifier.
        Return New clAccountTransaction(DataBlock, DataBlock.GetRow(oMini.Identifier, True, False))
    End Function

    Private Sub cmdAutoAssign_Click(sender As Object, e As EventArgs) Handles cmdAutoAssign.Click
        Dim nAssigned As Integer = 0
        Using oProgress As New clProgressCallback(1, Me)
            For Each strOwner In marrAllowedFonds
                ' Each allowed product is assigned in turn and the counts are summed; products
                ' with 3 and 2 assigned entries give "5 Buchungen".
                nAssigned += clAccountAssign.TryAssignAll(DataBlock, oProgress, strOwner)
            Next
        End Using
        ShowHint(_TF("Es wurden {0} Buchungen zugewiesen.", nAssigned))
        RefreshEntries()
    End Sub

    ''' <summary>
    ''' Proposes the split of the selected entry over its open items
    ''' </summary>
    Private Sub cmdAssign_Click(sender As Object, e As EventArgs) Handles cmdAssign.Click
        Dim oTrans = SelectedEntry()
        If oTrans Is Nothing Then Return
        ' The proposal gets a new empty split list and the entry's product as a PR row identifier.
        moAssign = New clAccountAssign(DataBlock, New clBindingListView(Of clSplitTransaction), New clRowIdentifier(oTrans.Owner, oTrans.Owner, xtbl.PR.Table),
                                       oTrans, marrAllowedFonds, New clExchangeRateManager(DataBlock, Nothing))
        oTrans.TryAssignWorker(marrAllowedFonds)
        Using oProgress As New clProgressCallback(1, Me)
            ' The open items are added with the progress shown over this window; the return check
            ' box is passed on.
            moAssign.AddOpos(oProgress, Me, chkRetoure.Checked)
        End Using
        ' The parts grid is bound to the proposal's own list, so check boxes set there are part of
        ' what Save writes.
        dataParts.DataSource = moAssign.Parts
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        If moAssign Is Nothing Then Return
        Using oProgress As New clProgressCallback(1, Me)
            ' Saving writes the proposal from the last Assign; the reload then drops it.
            moAssign.Save(oProgress)
        End Using
        RefreshEntries()
    End Sub

    Private Sub cmdPark_Click(sender As Object, e As EventArgs) Handles cmdPark.Click
        Dim oTrans = SelectedEntry()
        If oTrans Is Nothing Then Return
        ' The selected entry is parked and the list reloaded.
        oTrans.Park()
        RefreshEntries()
    End Sub

End Class
