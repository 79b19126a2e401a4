''' <summary>
''' Lists commission transaction rows that match the filter controls, and lets the user book the
''' checked rows into an accounting transaction or delete them. On load and on each date navigation,
''' DeadLine_Navigated swaps the session lock and then calls FillGrid. FillGrid queries only when
''' that lock succeeded, so one booking session holds the lock per term, or per term and mandator.
''' mColComTransactions feeds the grid and is read back by GetSelectedProvs through each item's
''' Checked flag. A successful booking recalculates costs and fixes carer sums per company, then
''' offers follow-up dialogs such as PayOut.
''' </summary>
Public Class frmProvBooking

    ''' <summary>
    ''' Binding source of the grid; FillGrid refills it and GetSelectedProvs reads its Checked
    ''' flags, so the selection lives on the items, not on the grid rows.
    ''' </summary>
    Private mColComTransactions As New clBindingListView(Of clComTransaction)
    ''' <summary>
    ''' Set only by SetFilter; when set, it extends the lock key and is handed to StartProvPayOut.
    ''' </summary>
    Private mstrSelectedAccountingMandator As String
    ''' <summary>
    ''' Set on every text change of the transaction number box and cleared after a successful query.
    ''' </summary>
    Private mbTransactionFilterChanged As Boolean = False
    ''' <summary>
    ''' Booking lock: FillGrid refuses to run without it and only queries when its Success is true;
    ''' it is released and replaced on each navigation and released on closing.
    ''' </summary>
    Private mLock As clSessionInfo.clLockAction = Nothing

    Sub New()

        ' This call inside cf needed by Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Constructor used by GetInstance; it sets initialized, which FillGrid requires before it
    ''' queries anything.
    ''' </summary>
    Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)

        ' This call inside cf needed by Windows Form Designer.
        InitializeComponent()

        initialized = True

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' Column configuration and data source are set before DeadLine_Navigated, so the first lock
    ''' and query fill an already bound grid.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        mdLocalizer.TranslateControl(Me)

        MyBase.OnLoad(e)
        SetIcon("euro_calc")

        btnBookProv.Image = mdGlobals.IconStore.GetImageSmall("calcreceipt")
        btnDeleteProvs.Image = mdGlobals.IconStore.GetImageSmall("delete")
        btnReferesh.Image = mdGlobals.IconStore.GetImageSmall("refresh")

        GridProvData.SearchTextBoxControl = txtSearchProv

        GridProvData.SetCheckControls(btCheckAllProv, btUnCheckAllProv, txtPartialStart, txtPartialStop, btCheckPartProv, btnPartialSkip, btnPartialSkipBack, Nothing)

        SetTitle(mdGlobals._T("7caf3a8a-74df-4097-b075-eac0eeca4e09", "Begleichung von Provisionen"))

        DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillDescAndLists, Nothing)

        GridProvData.ColumnConfiguration = Configuration.GetConfig("ComTransColumns")
        GridProvData.DataSource = mColComTransactions


        DeadLine.Intervall = clCalcTerms.enCalcTermTypes.enDaily

        ' Called directly to create the first lock and run the first query; without it mLock stays
        ' Nothing and FillGrid only shows its internal error message.
        DeadLine_Navigated(DeadLine)



    End Sub


    Private Sub frmProvBooking_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load
        LoadSplitter(SplitContainerMain, Me, SplitContainerMain.Name)
    End Sub


    ''' <summary>
    ''' Releasing the lock here lets another session book for the same key once this form closes.
    ''' </summary>
    Private Sub frmProvBooking_FormClosing(eventSender As Object, eventArgs As EventArgs) Handles MyBase.FormClosing
        SaveSplitter(SplitContainerMain, Me, SplitContainerMain.Name)
        If Not mLock Is Nothing Then
            mLock.ReleaseAction()
            mLock = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The form is obtained through GetSingletonFormInstance, with the data block passed as the
    ''' constructor argument.
    ''' </summary>
    Public Shared Function GetInstance(ByVal DataBlock As clDataBlock) As frmProvBooking
        Return GetSingletonFormInstance(GetType(frmProvBooking), New Object() {DataBlock}, False)
    End Function

    Friend Sub ClearFilter()
        txtTransactionNumber.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Example: SetFilter(42, Nothing, Nothing) writes "42" into the number box and sets the date
    ''' to today, but leaves the distributor selection and the lock key unchanged. A non-empty
    ''' distributor pins the selection, disables that box and rebuilds the lock with the distributor
    ''' in its key.
    ''' </summary>
    Friend Sub SetFilter(ByVal nTransaction As Integer?, ByVal dDate As Date?, ByVal strDistributor As String)
        If nTransaction.HasValue Then
            txtTransactionNumber.Text = nTransaction.Value.ToString
        Else
            txtTransactionNumber.Text = String.Empty
        End If

        If dDate.HasValue Then
            DeadLine.CurrentDate = dDate.Value
        Else
            DeadLine.CurrentDate = Date.Today
        End If

        If IsNotEmpty(strDistributor) Then
            DataBlock.SetUniqueID(New clRowIdentifier(strDistributor, xtbl.MN.Table))
            mstrSelectedAccountingMandator = strDistributor
            mvbDistributors.SelectedValues = strDistributor
            mvbDistributors.Enabled = False

            ' Called only to rebuild the lock with the new mandator key and refill; the sender
            ' argument is not used.
            DeadLine_Navigated(mvbDistributors)
        End If

    End Sub

    Private Sub FilterChanged() Handles sbAgent.Change, sbContract.Change, sbProduct.Change, mvbProvType.Changed, mvbDistributors.Changed, txtTransactionNumber.LostFocus
        FillGrid()
    End Sub

    ''' <summary>
    ''' The old lock is released before a new one is made, so the form holds at most one. The action
    ''' id is user id, "-" and the current ticks; the key is the current term, or term "_" mandator,
    ''' e.g. T and M1 give "T_M1".
    ''' </summary>
    Private Sub DeadLine_Navigated(ByVal sender As Object) Handles DeadLine.Navigated
        If Not mLock Is Nothing Then
            mLock.ReleaseAction()
            mLock = Nothing
        End If

        If IsEmpty(mstrSelectedAccountingMandator) Then
            mLock = New clSessionInfo.clLockAction(DataBlock.DataEngine, clSessionInfo.enLockAction.enProvBooking, mdGlobals.Settings.UID, mdGlobals.User.UserID & "-" & Now.Ticks.ToString, DeadLine.CurrentTerm)
        Else
            mLock = New clSessionInfo.clLockAction(DataBlock.DataEngine, clSessionInfo.enLockAction.enProvBooking, mdGlobals.Settings.UID, mdGlobals.User.UserID & "-" & Now.Ticks.ToString, DeadLine.CurrentTerm & "_" & mstrSelectedAccountingMandator)
        End If

        Try
            ' If this throws, the error is shown and the grid is not refilled; if it returns
            ' without Success, FillGrid shows the lock warning instead of querying.
            mLock.LockAction(8)

            FillGrid()
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an Edit column after the standard ones. Its action opens the row in a custom dialog,
    ''' and on OK saves it and reloads the bound item from the stored row; on cancel the item is
    ''' left as it was.
    ''' </summary>
    Private Sub GridProvData_AddIndividualColumns(sender As ucDataGridView, bBefore As Boolean) Handles GridProvData.AddIndividualColumns
        If Not bBefore Then
            GridProvData.AddColumn(mdGlobals._T("a6dc9b29-4ee8-4919-b5ae-d439403aa62d", "Edit"), "EditData", Nothing, _
            Sub(oRow As DataGridViewRow)
                Dim oContractTransaction As clComTransaction = oRow.DataBoundItem
                Dim NEW_DATABLOCK As frmCustomFormDialog = New frmCustomFormDialog(DataBlock, "Agent_CommTransaction", mdGlobals._T("391bc789-af07-48fc-a44a-179f45533dad", "Bearbeiten"), "", True, True, Nothing, False, False)

                Dim dlgRes As DialogResult = NEW_DATABLOCK.ShowAndFill(oContractTransaction.Identifier, True, Nothing, Me)

                If dlgRes = DialogResult.OK Then
                    NEW_DATABLOCK.Save(Nothing)
                    oContractTransaction.FillObject(DataBlock.QueryRow(oContractTransaction.Identifier, True))
                End If
            End Sub, "edit,16", "", 1000, "")

        End If
    End Sub

    ''' <summary>
    ''' Marshals itself onto the UI thread, since it changes controls and the bound list.
    ''' </summary>
    Private Sub FillGrid()
        If InvokeRequired Then
            Invoke(New Action(AddressOf FillGrid))
            Exit Sub
        End If
        If Initialized AndAlso Not DataBlock Is Nothing Then

            If mLock Is Nothing Then

                ShowError(mdGlobals._T("31f56c82-d1e4-42a3-9eac-5832b1b56ea6", "Internes Programmierproblem! Kein Sperr-Objekt erstellt!"))
                Exit Sub
            End If

            ' Cleared before the lock check, so a failed lock leaves an empty grid and nothing can
            ' be booked or deleted.
            mColComTransactions.Clear()

            If mLock.Success Then
                Dim oSQLMain As New clSQLQueryNew(xtbl.PB.Table, enSqlFlags.None)
                oSQLMain.Fields.AddRange(xtbl.PB.Table.Fields)

                ' Unless booked values are to be shown, only rows whose field "34360" is empty or
                ' null are listed.
                If chkShowBookedProvisionValues.Checked = False Then oSQLMain.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("34360"))
                ' An OR filter with a single part: with the deadline box checked it matches the
                ' current date, otherwise only rows whose field "34003" is empty or null.
                Dim DeadLineFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
                If chkDeadLine.Checked Then
                    DeadLineFilter.AddSimplePart("34003", DeadLine.CurrentDate)
                Else
                    DeadLineFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("34003"))
                End If
                oSQLMain.Where.Parts.Add(DeadLineFilter)

                ' Multi-select values are split on the box's own separator, with empty entries
                ' dropped, into an IN condition.
                If IsNotEmpty(mvbDistributors.SelectedValues) Then oSQLMain.Where.Parts.Add(New clSQLQueryNew.clConditionIn("34623", mvbDistributors.SelectedValues.Split(mvbDistributors.Separator, StringSplitOptions.RemoveEmptyEntries)))
                If IsNotEmpty(mvbProvType.SelectedValues) Then oSQLMain.Where.Parts.Add(New clSQLQueryNew.clConditionIn("34633", mvbProvType.SelectedValues.Split(mvbProvType.Separator, StringSplitOptions.RemoveEmptyEntries)))

                If IsNotEmpty(sbProduct.SelectedKey) Then oSQLMain.Where.AddSimplePart("34720", sbProduct.SelectedKey)
                If IsNotEmpty(sbContract.SelectedKey) Then oSQLMain.Where.AddSimplePart("34620", sbContract.SelectedKey)
                If IsNotEmpty(sbAgent.SelectedKey) Then oSQLMain.Where.AddSimplePart("34650", sbAgent.SelectedKey)
                ' Example: "12, 15;20" splits on comma, semicolon and space into 12, 15 and 20,
                ' each passed through MakeInt, and becomes an IN clause.
                If IsNotEmpty(txtTransactionNumber.Text) Then oSQLMain.Where.AddSimplePart("3466A", txtTransactionNumber.Text.Split(New String() {",", ";", " "}, StringSplitOptions.RemoveEmptyEntries).Select(Function(strTransaction) MakeInt(strTransaction)).ToArray, mdPublicEnums.enClause_Operator.Clause_IN)

                ' Every loaded item starts checked, so booking right after a refresh takes all
                ' listed rows.
                mColComTransactions.AddRange(oSQLMain.GetRows(Of clComTransaction)(DataBlock, Function(db, rd) New clComTransaction(db, rd) With {.Checked = True}))

                mbTransactionFilterChanged = False
            Else
                ShowInfo(mdGlobals._T("d18e3b43-bf34-4784-b9e7-1bcf2796beda", "Provisionsverbuchung im Moment nicht möglich!"), mLock.GetWarnMessage(True, True), mdGlobals._T("f33df757-494e-4de3-aac6-c2b6f2645253", "Nur ein User kann gleichzeitig Provision verbuchen!"), Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects the checked identifiers, asks for a description, creates the accounting
    ''' transaction, then adjusts every company's sums and offers follow-up steps. Cancelling the
    ''' description prompt only refreshes the grid.
    ''' </summary>
    Public Sub btnBookProv_Click(ByVal sender As System.Object, ByVal args As EventArgs) Handles btnBookProv.Click
        Dim arrProvisionIDs As List(Of clRowIdentifier) = GetSelectedProvs()
        If arrProvisionIDs.Count = 0 Then
            ShowHint(mdGlobals._T("d63f74cf-6efb-482b-82ac-41933536b528", "Keine Provisionen ausgewählt!"))
            Exit Sub
        Else
            Try

                Dim strBemerkung As String = String.Empty

                If TextInputBox(Me, mdGlobals._T("312ed009-28a1-4aef-884a-aafdde159187", "Bitte eine Bezeichnung eingeben!"), mdGlobals._T("af17440a-a412-4867-b629-4c8aefaf3c66", "Bezeichnung eingeben"), strBemerkung, Nothing, Nothing) <> DialogResult.OK Then
                    FillGrid()
                Else
                    Dim nTransaction As Integer?

                    Using oProgress As New clProgressCallback(1, Me)
                        oProgress.Start()

                        nTransaction = CreateAccountingTransactions(DataBlock, arrProvisionIDs.ToArray, "Provision", txtDueDate.DateValue, Nothing, strBemerkung, oProgress)

                        ' A missing number, or one below 1, ends the booking with the progress
                        ' marked as failed, skipping both the per-company work and the follow-up
                        ' choice.
                        If nTransaction.HasValue = False OrElse nTransaction.Value < 1 Then
                            oProgress.Done(False)
                            Exit Sub
                        End If

                        Dim nTotCosts As Integer = 0

                        Dim oCoCarerSums As New Dictionary(Of clCompany, clCarerSumList)

                        ' Each row of the list fetched for "23000", up to 100000 rows, is used as
                        ' a company key.
                        For Each oRow As clRowData In DataBlock.GetDataEngine().GetList(DataBlock, New String() {"23000"}, Nothing, "", 100000, True, False, Nothing, Nothing, Nothing, 0).Rows
                            Dim oCompany As New clCompany(DataBlock, oRow.Key)

                            ' The pay list is loaded before the cost calculation and again after
                            ' it, so only the second load, taken after CalcProvisionCosts ran, is
                            ' stored and checked.
                            Dim carerSumList As clCarerSumList = clCarerSumList.GetPayList(DataBlock, oCompany, mdGlobals.CurrentCalcTerm, Nothing, Nothing, Nothing)

                            nTotCosts += CalcProvisionCosts(DataBlock, "ProvCostCalculation", oCompany, carerSumList, mdGlobals.CurrentCalcTerm, nTransaction.Value)

                            carerSumList = clCarerSumList.GetPayList(DataBlock, oCompany, mdGlobals.CurrentCalcTerm, Nothing, Nothing, Nothing)
                            oCoCarerSums.Add(oCompany, carerSumList)

                            For Each oBs As clCarerSum In carerSumList
                                ' Only sums carrying the new transaction number are touched: the
                                ' carry-forward is fixed first, and if the sum still fails
                                ' CheckOK, the payout transfer is fixed, passing Decimal.MaxValue.
                                If oBs.TransactionNrs.Contains(nTransaction.Value) = True Then
                                    oBs.FixVortrag(DataBlock)

                                    If oBs.CheckOK = False Then
                                        oBs.FixAuszahlungUebertrag(DataBlock, Decimal.MaxValue)
                                    End If
                                End If
                            Next oBs

                        Next oRow

                        oProgress.Done(True)
                    End Using

                    ' Option values are divided by 1000 into User, e.g. 1000 gives 1 and 9000
                    ' gives 9. Choice 3 has no branch below, so it only gets the grid refresh.
                    Dim User As Integer = MakeInt(ShowInfo(mdGlobals._T("600c6955-ceb1-4168-a80e-fa1f1355a4db", "Provision ist verbucht und aktualisiert worden."), mdGlobals._T("f1d77c21-b497-4a1a-bcaf-d5103a54f988", "Weiter mit:"), Nothing, Nothing, New String() {mdGlobals._Option("Weiter zum Zahlungsverkehrs-Dialog", 1000), mdGlobals._Option("Weiter zum Offene Posten-Dialog", 2000), mdGlobals._Option("Weitere Provisionen verbuchen", 3000), mdGlobals._Option("Weiter zum Belegdruck und zur Erfassung von Vorschüssen, Abschläge o.Ä.", 4000), mdGlobals._Option("Provisionsverbuchung beenden", 9000)}) / 1000)

                    ' The grid is refreshed whatever the user chose, before any follow-up dialog
                    ' opens.
                    FillGrid()

                    If User = 9 Then
                        Me.Close()
                    ElseIf User = 1 Then
                        If nTransaction.HasValue Then
                            ' Open items for the new transaction are queried and passed to PayOut;
                            ' an empty or missing result only shows a hint.
                            Dim auszuzahlendeTransaktionen As List(Of clOposTransaction) = clOposTransaction.QueryOpos(DataBlock, True, nTransaction, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, Nothing, Nothing)

                            If auszuzahlendeTransaktionen IsNot Nothing AndAlso auszuzahlendeTransaktionen.Count > 0 Then
                                Me.PayOut(auszuzahlendeTransaktionen.ToArray)
                            Else
                                ShowHint(Me, mdGlobals._T("934426dc-300a-4c51-aea8-a34e49837c39", "Es gibt keine Transaktionen zur Auszahlung."))
                            End If

                        Else
                            ShowHint(Me, mdGlobals._T("934426dc-300a-4c51-aea8-a34e49837c39", "Es gibt keine Transaktionen zur Auszahlung."))
                        End If
                    ElseIf User = 2 Then
                        Using oFrmOpos As New frmOposAuswahl(DataBlock)
                            ' The open-items dialog is started with the new transaction number,
                            ' and only on OK are the chosen transactions paid out.
                            If oFrmOpos.RunDialog(mdForm.GetRunningMainForm, True, True, Nothing, nTransaction, True, 0D) = DialogResult.OK Then PayOut(oFrmOpos.DataTrans.ToArray)
                        End Using
                    ElseIf User = 4 Then
                        mdForm.GetRunningMainForm.StartProvPayOut(mstrSelectedAccountingMandator)
                    End If
                End If

            Catch ex As Exception
                ShowError(Me, ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The due date comes from the form, or else from a prompt; if neither gives one, nothing
    ''' happens. Collected errors are shown together, and the payment dialog opens only for the
    ''' owner of the first created transaction.
    ''' </summary>
    Private Sub PayOut(ByVal arrOposTransactions As clOposTransaction())
        Dim dblSollDueDate As Date? = txtDueDate.DateValue

        If dblSollDueDate Is Nothing Then
            dblSollDueDate = clOpos.AskDueDate()
        End If

        If dblSollDueDate IsNot Nothing Then
            Dim oMassError As New clMassError(Of clOposTransaction)
            Dim arrSollTrans() As clSollTransaction

            arrSollTrans = clSollTransactionSet.CreateSollTrans(DataBlock, mdForm.GetRunningMainForm, oMassError, dblSollDueDate.Value, arrOposTransactions, Nothing, 15, clOpos.enCurrencySelector.enOposCurrency, False, Nothing)

            If oMassError.HasErrors Then
                clSollTransactionWorker.ShowErrors(DataBlock, mdForm.GetRunningMainForm, dblSollDueDate.Value, oMassError, False)
            End If

            If arrSollTrans Is Nothing = False AndAlso arrSollTrans.Length > 0 Then
                Dim AFdlg As New frmZahlungsVerkehr(DataBlock, New clRowIdentifier(arrSollTrans(0).Owner, xtbl.AF.Table))
                AFdlg.RunDialog(dblSollDueDate)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the checked rows with a progress sized to their count, then refreshes; no
    ''' confirmation is asked here.
    ''' </summary>
    Public Sub btnDeleteProvs_Click(ByVal sender As System.Object, ByVal args As EventArgs) Handles btnDeleteProvs.Click
        Dim arrProvisionIDs As List(Of clRowIdentifier) = GetSelectedProvs()

        If arrProvisionIDs.Count > 0 Then
            Using oProgress As New clProgressCallback(arrProvisionIDs.Count, Me)
                oProgress.Start()

                clDataEngine.DeleteData(DataBlock, oProgress, arrProvisionIDs.ToArray, True, Nothing, Nothing)
            End Using

            FillGrid()
        Else
            ShowHint(mdGlobals._T("d63f74cf-6efb-482b-82ac-41933536b528", "Keine Provisionen ausgewählt!"))
        End If
    End Sub

    Public Sub btnReferesh_Click(ByVal sender As System.Object, ByVal args As EventArgs) Handles btnReferesh.Click
        FillGrid()
    End Sub

    ''' <summary>
    ''' Returns identifiers in list order, or an empty list when nothing is checked or the grid is
    ''' empty.
    ''' </summary>
    Private Function GetSelectedProvs() As List(Of clRowIdentifier)
        GetSelectedProvs = New List(Of clRowIdentifier)

        For Each oComTransaction As clComTransaction In mColComTransactions
            If oComTransaction.Checked Then
                GetSelectedProvs.Add(oComTransaction.Identifier)
            End If
        Next
    End Function

    Private Sub chkDeadLine_CheckedChanged(sender As Object, e As EventArgs) Handles chkDeadLine.CheckedChanged
        ' The date navigator is disabled whenever the query ignores the date and takes only
        ' undated rows.
        DeadLine.Enabled = chkDeadLine.Checked
        FillGrid()
    End Sub

    Private Sub chkShowBookedProvisionValues_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowBookedProvisionValues.CheckedChanged

        ' While booked values are shown, the controls in frmActions are disabled.
        If chkShowBookedProvisionValues.Checked = True Then
            frmActions.Enabled = False

        Else
            frmActions.Enabled = True
        End If

        FillGrid()
    End Sub

    Private Sub ctrFilter_Changed(sender As Object, e As EventArgs) Handles sbAgent.Change, sbContract.Change, sbProduct.Change, mvbProvType.Changed, mvbDistributors.Changed, txtTransactionNumber.LostFocus
        FillGrid()
    End Sub

    Private Sub txtTransactionNumber_TextChanged(sender As Object, e As EventArgs) Handles txtTransactionNumber.TextChanged
        ' Lets the LostFocus handler below refill only after the text has actually changed.
        mbTransactionFilterChanged = True
    End Sub

    Private Sub txtTransactionNumber_LostFocus(sender As Object, e As EventArgs) Handles txtTransactionNumber.LostFocus
        If mbTransactionFilterChanged = True Then

            FillGrid()
        End If
    End Sub
End Class
