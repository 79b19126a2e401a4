''' <summary>
''' Payment transactions (Zahlungsverkehr) of an accounting mandator at a due date: the receivables
''' (Sollstellungen) grouped into payment files are checked and written, and the written files are
''' submitted to the bank. clZahlungsVerkehrWorker does the work.
''' </summary>
Public Class frmZahlungsVerkehr

    ''' <summary>
    ''' This mandator is passed to every worker query. It stays Nothing after the parameterless
    ''' constructor, and the title then shows no key.
    ''' </summary>
    Private moMandator As clRowIdentifier
    ''' <summary>
    ''' Nothing unless arrMandators was given; it is handed to the worker queries unchanged.
    ''' </summary>
    Private mlstAllowedMandators As List(Of String)
    ''' <summary>
    ''' Holds the receivable groups bound to dataSoll. RefreshData replaces the whole list, and the
    ''' check, save, rapid-transfer and delete actions all work on it.
    ''' </summary>
    Private moDataSoll As New clBindingListView(Of clSollTransactionList)

    ''' <summary>
    ''' Adds no grid columns and sets no mandator.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    ''' <param name="riMandator">the accounting mandator, distributor or product whose receivables are paid</param>
    ''' <param name="arrMandators">further mandators to show besides riMandator</param>
    Public Sub New(oDataBlock As clDataBlock, riMandator As clRowIdentifier, Optional arrMandators As String() = Nothing)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        moMandator = riMandator
        If arrMandators IsNot Nothing Then mlstAllowedMandators = arrMandators.ToList()
        SetTitle(_TF("Zahlungsverkehr {0}", riMandator?.Key))
        AddColumns()
        Initialized = True
    End Sub

    ''' <summary>
    ''' The second argument of each call names the member shown from the bound item:
    ''' clSollTransactionList for dataSoll, clSollTransactionSet for dataFiles.
    ''' </summary>
    Private Sub AddColumns()
        dataSoll.AddColumn("", "Checked", GetType(Boolean), "")
        dataSoll.AddColumn(_T("Produkt", Nothing), "Produkt", GetType(String), "")
        dataSoll.AddColumn(_T("Dateityp", Nothing), "DateiTyp", GetType(String), "")
        dataSoll.AddColumn(_T("Art", Nothing), "Art", GetType(String), "")
        dataSoll.AddColumn(_T("Konto", Nothing), "Konto", GetType(Integer), "")
        dataSoll.AddColumn(_T("Anzahl", Nothing), "Count", GetType(Integer), "")
        dataSoll.AddColumn(_T("Summe", Nothing), "Total", GetType(Decimal), "N2")
        dataSoll.AddColumn(_T("Währung", Nothing), "Currency", GetType(String), "")
        dataSoll.AddColumn(_T("Status", Nothing), "Status", GetType(String), "")
        dataSoll.AddColumn(_T("Geprüft", Nothing), "Geprüft", GetType(Boolean), "")
        dataSoll.AddColumn(_T("Fehler", Nothing), "Fehler", GetType(String), "")
        dataFiles.AddColumn(_T("Transaktion", Nothing), "TransactionID", GetType(Integer), "")
        dataFiles.AddColumn(_T("Dateityp", Nothing), "FileType", GetType(String), "")
        dataFiles.AddColumn(_T("Datei", Nothing), "FileName", GetType(String), "")
        dataFiles.AddColumn(_T("Anzahl", Nothing), "Count", GetType(Integer), "")
        dataFiles.AddColumn(_T("Betrag", Nothing), "Amount", GetType(Decimal), "N2")
        dataFiles.AddColumn(_T("Währung", Nothing), "Currency", GetType(String), "")
        dataFiles.AddColumn(_T("Fällig", Nothing), "DateDue", GetType(Date), "d")
        dataFiles.AddColumn(_T("Übermittelt", Nothing), "DateSubmit", GetType(Date), "d")
    End Sub

    ''' <summary>
    ''' Shows the receivables and files due on dDueDate (today when not given)
    ''' </summary>
    Public Function RunDialog(Optional dDueDate As Date? = Nothing) As DialogResult
        ' Setting the date does not refresh by itself here, because the form is not yet visible
        ' and dtpDate_ValueChanged skips it. RefreshData therefore runs explicitly.
        dtpDate.Value = If(dDueDate, Date.Today)
        RefreshData()
        Return ShowDialogWithPos(mdForm.GetRunningMainForm)
    End Function

    Private Sub RefreshData()
        ' Only the date part is passed, so a time on the picker does not shift the due date.
        moDataSoll = New clBindingListView(Of clSollTransactionList)(clZahlungsVerkehrWorker.GetData(DataBlock, dtpDate.Value.Date, moMandator, mlstAllowedMandators))
        dataSoll.DataSource = moDataSoll
        dataFiles.DataSource = New clBindingListView(Of clSollTransactionSet)(clZahlungsVerkehrWorker.GetZVData(DataBlock, dtpDate.Value.Date, chkOnlyOpen.Checked, False, moMandator, mlstAllowedMandators))
        ' Every reload disables saving again, so files can only be written after cmdCheck has
        ' passed on the current list.
        cmdSave.Enabled = False
        ' Rapid transfer is offered only when the worker finds a SEPA transfer among the loaded
        ' receivables.
        cmdRapid.Enabled = clZahlungsVerkehrWorker.ContainsSepaTransfer(moDataSoll)
    End Sub

    Private Sub dtpDate_ValueChanged(sender As Object, e As EventArgs) Handles dtpDate.ValueChanged, chkOnlyOpen.CheckedChanged
        ' Also fires for chkOnlyOpen. It is skipped during construction and before the dialog is
        ' shown.
        If Initialized AndAlso Visible Then RefreshData()
    End Sub

    Private Sub cmdCheck_Click(sender As Object, e As EventArgs) Handles cmdCheck.Click
        Dim oResult = clZahlungsVerkehrWorker.TryFiles(DataBlock, Me, moDataSoll)
        ' Receivables that don't fit the file they were grouped in come back as lists of their own.
        For Each oList In oResult.NotCompatible
            ' The split-off groups are appended to the bound list so they appear as extra rows;
            ' dataSoll.Refresh then redraws the grid.
            moDataSoll.Add(oList)
        Next
        dataSoll.Refresh()
        ' Saving is enabled only when the worker reports the whole check as OK.
        cmdSave.Enabled = oResult.OK
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Dim lstResults = clZahlungsVerkehrWorker.SaveFiles(DataBlock, Me, dtpDate.Value.Date, moDataSoll)
        ShowHint(_TF("Es wurden {0} Zahlungsdateien erstellt.", lstResults.Count))
        ' Reloads so both grids reflect what SaveFiles wrote, which also disables saving until the
        ' next check.
        RefreshData()
    End Sub

    Private Sub cmdRapid_Click(sender As Object, e As EventArgs) Handles cmdRapid.Click
        Dim oCheck = clZahlungsVerkehrWorker.CheckRapidMoneyTransfer(moDataSoll)
        If Not oCheck.CanBeSet Then
            ShowHint(_T("Für die ausgewählten Zahlungen kann keine Eilüberweisung gesetzt werden.", Nothing))
            Return
        End If
        ' AndAlso skips the question when there are no partial payments, and bSetInSub is then
        ' False.
        Dim bSetInSub As Boolean = oCheck.ContainsSubTrans AndAlso
            MsgBox(_T("Sollen auch die Teilzahlungen als Eilüberweisung gekennzeichnet werden?", Nothing), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes
        clZahlungsVerkehrWorker.SetRapidMoneyTransferFlag(DataBlock, Me, moDataSoll, bSetInSub)
        RefreshData()
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As EventArgs) Handles cmdDelete.Click
        ' Any answer but Yes leaves the data untouched.
        If MsgBox(_T("Sollen die ausgewählten Sollstellungen gelöscht werden?", Nothing), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Return
        Dim lstLog = clZahlungsVerkehrWorker.DeleteData(DataBlock, Me, moDataSoll)
        ' The worker's log lines are shown only when there are any.
        If lstLog.Count > 0 Then ShowHint(String.Join(vbNewLine, lstLog))
        RefreshData()
    End Sub

    Private Function SelectedFile() As clSollTransactionSet
        If dataFiles.CurrentRow Is Nothing Then Return Nothing
        ' TryCast gives Nothing for a row bound to another type, so callers treat that like no
        ' selection.
        Return TryCast(dataFiles.CurrentRow.DataBoundItem, clSollTransactionSet)
    End Function

    Private Sub cmdSubmit_Click(sender As Object, e As EventArgs) Handles cmdSubmit.Click
        Dim oSet = SelectedFile()
        If oSet Is Nothing Then Return
        ' Only the file set of the current row is submitted; the reload then shows its state after
        ' submission.
        oSet.SubmitToBank()
        RefreshData()
    End Sub

    Private Sub cmdFolder_Click(sender As Object, e As EventArgs) Handles cmdFolder.Click
        ' Does nothing when no file set is selected.
        SelectedFile()?.ShowFolder()
    End Sub

    Private Sub cmdDeleteFile_Click(sender As Object, e As EventArgs) Handles cmdDeleteFile.Click
        Dim oSet = SelectedFile()
        If oSet Is Nothing Then Return
        oSet.DeleteFiles(DataBlock, Me)
        RefreshData()
    End Sub

End Class
