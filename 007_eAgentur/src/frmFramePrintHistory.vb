' Lists spooled print jobs of one status within a date range and lets the user print the checked
' ones again. OnLoad restores the last filter, printer and preletter choices from the
' "PrintHistory" settings section, sets mbInitDone and then calls RefreshList. RefreshList builds
' the query from cbType and binds the resulting entries to the grid. The change handlers that save
' settings do nothing until mbInitDone is set, so values restored during loading are not written
' back. btnPrint sends the identifiers of the checked entries to the mass print action, and
' double-clicking a row opens that job's document.
Imports eAgentur.Core
Imports MimevelControls

Public Class frmFramePrintHistory


	''' <summary>
	''' One cache instance is handed to every entry built in RefreshList, and it is kept across
	''' refreshes.
	''' </summary>
	Private moAddressCache As New clBackgroundFillingCache(Of clAddress)
	''' <summary>
	''' Guards RefreshList and most setting handlers; it is false until OnLoad has restored every
	''' control.
	''' </summary>
	Private mbInitDone As Boolean = False


	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock, False)

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

		DataBlock.AutoQueryData = True

		SetTitle(_T("Druckhistorie"))
		Name = "PrintHistory"

		Initialized = True

		CloseOnEscape = False
		Me.Icon = IconStore.GetImageAsIcon("printhistory", 32)
	End Sub

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		' Reset first so that the selections made below, which raise change events, neither query
		' nor overwrite stored settings.
		mbInitDone = False

		btCheckAll.image = mimevel.res.Image("check_checked_16")
		btUncheckAll.image = mimevel.res.Image("check_unchecked_16")

		dgvPrintedList.SetCheckControls(btCheckAll, btUncheckAll, Nothing)

		TranslateControl(Me)

		' The default range covers the last 32 days up to now.
		dateFrom.Value = Date.Now.Subtract(TimeSpan.FromDays(32))
		dateTo.Value = Date.Now

		DataBlock.FillControls(ucGroupDruck.Controls)

		' Each row holds an empty first column, a key and a caption; the keys match the branches
		' in RefreshList.
		Dim aList(,) As String = {{"", "Collected", _T("Gesammelte")},
								  {"", "Printed", _T("Bereits gedruckte")},
								  {"", "Shelved", _T("Verzögerte Zustellung")}}


		cbType.LoadWithArray(aList)
		' Falls back to "Collected" when nothing is stored; the printer keeps its current
		' selection as the default.
		cbType.SelectedKey = GetSetting("Type", "Collected", "PrintHistory")
		cbPrinter.SelectedKey = GetSetting("Printer", cbPrinter.SelectedKey, "PrintHistory")
		cbPreletter.SelectedKey = GetSetting("Vorbrief", "", "PrintHistory")
		chkCollateByRecipient.Checked = MakeBool(GetSetting("Checked", "False", "PrintHistory"))
		' Set only after every control is restored, so the following RefreshList runs exactly once
		' with all the restored filters.
		mbInitDone = True

		RefreshList()

	End Sub

	''' <summary>
	''' Passes DataBlock as the constructor argument to GetSingletonFormInstance.
	''' </summary>
	Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFramePrintHistory
		Return CType(GetSingletonFormInstance(GetType(frmFramePrintHistory), New Object() {DataBlock}), frmFramePrintHistory)
	End Function

	Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)

	End Sub

	Public Sub RefreshList()
		If Not mbInitDone Then Return
		Try

			' $SP_JobStatus$ is replaced by a fixed condition below, while the user's dates are
			' bound as parameters.
			Dim sSQL As String = "SELECT Config_SP_Spool.* FROM Config_SP_Spool 
									WHERE SP_Providertyp=@SpoolType AND SP_AddressID IS NOT NULL AND SP_AddressID IS NOT NULL AND SP_AddressID != '' 
									AND SP_Startdatum BETWEEN @DateFrom AND @DateTo AND $SP_JobStatus$
								ORDER BY SP_Startdatum DESC, SP_ID DESC"
			' The provider type is always "Printed"; cbType only chooses the job status.
			Dim sSpoolType As String = "Printed"

			If cbType.SelectedKey = "Collected" Then
				sSQL = sSQL.Replace("$SP_JobStatus$", "SP_JobStatus = '101 collected'")
			ElseIf cbType.SelectedKey = "Shelved" Then
				sSQL = sSQL.Replace("$SP_JobStatus$", "SP_JobStatus = '102 shelved'")
			ElseIf cbType.SelectedKey = "Printed" Then
				' This is a string comparison, so a status such as '950 ...' is included, while
				' '101 collected' and '102 shelved' sort lower and are excluded.
				sSQL = sSQL.Replace("$SP_JobStatus$", "SP_JobStatus >= '900 - Abgeschlossen'")
			Else
				' An unknown key gives a condition that is always false, so the list is empty.
				sSQL = sSQL.Replace("$SP_JobStatus$", "1=0")
			End If

			' On failure the error is shown and the grid keeps its previous contents.
			Dim oPrintedList = DataBlock.DataEngine.GetRowDataList(sSQL, {SqlParam("@SpoolType", sSpoolType), SqlParam("@DateFrom", dateFrom.Value), SqlParam("@DateTo", dateTo.Value)}).ConvertAll(Function(x) New clPrintHistorySpoolEntry(DataBlock, x, moAddressCache))
			dgvPrintedList.DataSource = New clBindingListView(Of clPrintHistorySpoolEntry)(oPrintedList)


		Catch ex As Exception
			ShowError(ex)
		End Try

	End Sub

	Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
		Me.Close()
	End Sub

	Private Sub dateFrom_ValueChanged(sender As Object, e As EventArgs)
		RefreshList()
	End Sub

	Private Sub dateTo_ValueChanged(sender As Object, e As EventArgs)
		RefreshList()
	End Sub

	Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
		RefreshList()
	End Sub

	Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
		' The query is lazy and is evaluated again by Any, by Count and inside Process.
		Dim oRowIDs = dgvPrintedList.Rows.Cast(Of DataGridViewRow).Select(Function(row) CType(row.DataBoundItem, clPrintHistorySpoolEntry)).Where(Function(oEntry) oEntry.Checked).Select(Function(oEntry) oEntry.Identifier)

		If oRowIDs.Any = False Then
			ShowInfo(_T("Druckhistorie"), _T("Keine Dokumente ausgewählt"))
			Exit Sub
		End If

		' The progress total equals the number of checked entries.
		Dim oProgressCallback As New clProgressCallback(oRowIDs.Count)

		clPrintSpoolerDocumentsMassAction.Process(DataBlock, oProgressCallback, oRowIDs, cbPrinter.SelectedKey, chkCollateByRecipient.Checked, cbPreletter.SelectedKey)

	End Sub


	Private Sub rbCollating_CheckedChanged(sender As Object, e As EventArgs)
		RefreshList()

	End Sub

	Private Sub cbType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbType.SelectedIndexChanged
		If Not mbInitDone Then Return
		RefreshList()
		' Stored under the same key that OnLoad reads.
		SetSetting("Type", cbType.SelectedKey, "PrintHistory")
	End Sub

	Private Sub dgvPrintedList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvPrintedList.CellDoubleClick
		' A negative row index means the header row was double-clicked.
		If e.RowIndex < 0 Then Return
		Dim sDocument As String = CType(dgvPrintedList.Rows(e.RowIndex).DataBoundItem, clPrintHistorySpoolEntry).DocumentPath
		If IsEmpty(sDocument) Then
			ShowError(_T("Der Druckauftrag enthält kein Dokument"))
		Else
			ShowFile(sDocument)
		End If
	End Sub

	Private Sub chkCollateByRecipient_CheckedChanged(sender As Object, e As EventArgs) Handles chkCollateByRecipient.CheckedChanged
		' This handler is not guarded by mbInitDone, so restoring the checkbox in OnLoad writes
		' the same value back.
		SetSetting("Checked", chkCollateByRecipient.Checked, "PrintHistory")
	End Sub

	Private Sub cbPrinter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbPrinter.SelectedIndexChanged
		If Not mbInitDone Then Return
		SetSetting("Printer", cbPrinter.SelectedKey, "PrintHistory")
	End Sub

	Private Sub cbPreletter_TextChanged(sender As Object, e As EventArgs) Handles cbPreletter.Change
		If Not mbInitDone Then Return
		SetSetting("Vorbrief", MakeText(cbPreletter.SelectedKey), "PrintHistory")
	End Sub
End Class
