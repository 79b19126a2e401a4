''' <summary>
''' Lists every stored report definition, shows the selected report's SQL, converts it to the new
''' address model, and optionally test-runs both versions, writing a status into the grid's
''' Testergebnis column. Control flows from grid selection: OnSelectionChanged loads the report,
''' ConvertQuery fills the right-hand editor, and CheckQueries runs when auto-check is ticked. The
''' navigation buttons only move the selection, so the same chain runs for each new row. Accept
''' writes the converted text back to the report before moving on. IsInitialized keeps the event
''' handlers idle until Load has finished.
''' </summary>
Public Class frmClassicToNewAddressSystemReportQueryConverter


	''' <summary>
	''' Grid data source; the Testergebnis column starts empty for each row and holds test results
	''' in memory only.
	''' </summary>
	Dim moData As DataTable
	''' <summary>
	''' Stays False while Load binds the grid and restores column widths, so those events neither
	''' save widths nor process a selection early.
	''' </summary>
	Dim IsInitialized As Boolean = False
	''' <summary>
	''' Created in Load and passed to every conversion.
	''' </summary>
	Dim moCodeItems As clCodeItems
	''' <summary> Aktuell ausgewählter Bericht bzw. die gerade angezeigten Query-Strings in der GUI </summary>
	Dim moSelectedReportData As clReportData


	''' <summary>
	''' Only builds the controls; no data block reaches the base class and no window text is set.
	''' </summary>
	Protected Sub New()
		MyBase.New()

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

	End Sub


	Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock, True)

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Separate from this form's IsInitialized, which stays False until Load completes.
		Initialized = True

		Text = DataBlock.GetDataEngine.DBInfo.Database & " - " & SoftwareName & " Berichtsabfragen auf neues Adressystem konvertieren"

	End Sub

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)

		TranslateControl(Me)
		SetTitle(_T("Berichtsabfragen auf neues Adressystem konvertieren", Nothing))

	End Sub

	Private Sub frmClassicToNewAddressSystemReportQueryConverter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		moCodeItems = New clCodeItems(DataBlock, True, True, Nothing)
		' The empty Testergebnis literal creates the status column the test methods fill. Ordering
		' by name makes Prev and Next walk the reports alphabetically.
		moData = DataBlock.GetDataEngine.GetDataTableFromQuery("Select ID=RE_ID, Name=RE_ReportName, Berichtsgruppe=RE_Group, Testergebnis='' from Config_RE_Reports Order by RE_ReportName ASC", True, Nothing, -1)
		dgvReports.DataSource = moData
		dgvReports.SearchTextBoxControl = TextSearch

		For Each oColumn As DataGridViewColumn In dgvReports.Columns
			' The key is form name plus column property, so each column keeps its own width. It is
			' restored while IsInitialized is still False.
			oColumn.Width = GetSetting(Me.Name & oColumn.DataPropertyName, oColumn.Width, "ListView_Settings", 20)
		Next

		IsInitialized = True
		' Selection events raised during binding were ignored, so the first row is processed
		' explicitly here.
		OnSelectionChanged()

		If Not clTheme.IsSystemTheme Then TextSearch.BorderStyle = BorderStyle.None

	End Sub

	Private Sub dgvReports_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles dgvReports.ColumnWidthChanged

		If IsInitialized Then
			For Each oColumn As DataGridViewColumn In dgvReports.Columns
				' Any one column change rewrites the widths of all columns.
				SetSetting(Me.Name & oColumn.DataPropertyName, oColumn.Width, "ListView_Settings")
			Next
		End If

	End Sub

	Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
		' Conversion runs first, replacing manual edits in the converted editor, so the test
		' always uses fresh converter output.
		ConvertQuery()
		CheckQueries()
	End Sub

	Public Sub CheckQueries()

		Try
			If moSelectedReportData Is Nothing Then Return
			If Not IsInitialized Then Return


			Dim strParameter As String = moSelectedReportData.Parameter
			' Both builds share this placeholder, report number 0 and one parameter cache, so the
			' two queries differ only in their SQL text.
			Dim strDocumentField As String = "<DocumentNumber>"
			Dim lngReportNumber As Integer = 0


			Dim Cache As New mdReport.ReportParameterCache
			Dim bWithSortFields As Boolean = False
			Dim strQueryOriginal As String
			Dim ReportOutputFields As List(Of clRowData.clFieldData)
			Try
				strQueryOriginal = mdReport.BuildReportQuery(DataBlock, ucCodeOriginal.Text, strParameter, Cache, _
							strDocumentField, lngReportNumber, bWithSortFields, -1, Nothing, True, Nothing)
				' The reader is opened and immediately disposed without reading rows; success
				' means the query executed without throwing.
				Using DataBlock.ExecLayer.ExecuteDataReader(strQueryOriginal, Nothing, Nothing, True, False, -1, CommandBehavior.SequentialAccess)
				End Using
			Catch ex As Exception
				lblQueryTestResult.Text = "Fehler beim Ausführen der Original-Query: " & ex.Message
				dgvReports.SelectedRow.Cells("Testergebnis").Value = "Fehler in Originalabfrage"
				' If the original already fails, the converted query is not tested.
				Return
			End Try

			Dim strQueryConverted As String
			Try
				strQueryConverted = mdReport.BuildReportQuery(DataBlock, ucCodeConverted.Text, strParameter, Cache, _
							strDocumentField, lngReportNumber, bWithSortFields, -1, Nothing, True, Nothing)
				Using DataBlock.ExecLayer.ExecuteDataReader(strQueryConverted, Nothing, Nothing, True, False, -1, CommandBehavior.SequentialAccess)
				End Using
				lblQueryTestResult.Text = "Ok, kein Fehler"
				dgvReports.SelectedRow.Cells("Testergebnis").Value = "OK"

			Catch ex As Exception
				lblQueryTestResult.Text = "Fehler beim Ausführen der Konvertierten-Query: " & ex.Message
				dgvReports.SelectedRow.Cells("Testergebnis").Value = "Fehler in konvertierter Abfrage"
			End Try

		Catch ex As Exception
			ShowError(ex, Nothing, True)
		End Try

	End Sub

	Private Sub dgvReports_SelectionChanged(sender As Object, e As EventArgs) Handles dgvReports.SelectionChanged

		OnSelectionChanged()

	End Sub

	Public Sub OnSelectionChanged()

		If Not IsInitialized Then Return

		lblQueryTestResult.Text = ""
		lblErrorMessage.Text = ""
		lblErrorMessage.Visible = False

		If dgvReports.SelectedRow Is Nothing Then
			moSelectedReportData = Nothing
			Return
		End If

		Dim strreportId As String = MakeText(dgvReports.SelectedRow.Cells("ID").Value)

		moSelectedReportData = New clReportData(DataBlock, strreportId)
		ucCodeOriginal.Text = moSelectedReportData.SQL

		ConvertQuery()

		' Without auto-check, the cell receives the label text. This is empty unless ConvertQuery
		' set "Keine Konvertierung nötig" or an error.
		If chkAutoCheck.Checked Then
			CheckQueries()
		Else
			dgvReports.SelectedRow.Cells("Testergebnis").Value = lblQueryTestResult.Text
		End If

	End Sub

	''' <summary>
	''' Normalises whitespace for comparison only; case is kept. Example: "A,\tB" becomes "A, B",
	''' then "A,B". Each pass halves runs of spaces, so eleven passes collapse runs of up to 2048
	''' spaces to one.
	''' </summary>
	Friend Shared Function MakeTolerantComparable(str As String) As String

		str = str.Replace(vbCrLf & vbCrLf, vbCrLf).Replace(vbCrLf, " ").Replace(vbTab, " ").Trim()
		str = str.Replace(", ", ",").Replace(", ", ",") 'mehrfach-spaces nach kommas entfernen
		For i As Integer = 0 To 10 '11 mal alle 2er-spaces direkt durch einen space ersetzen
			str = str.Replace("  ", " ")
		Next
		Return str

	End Function

	Public Sub ConvertQuery()

		Try
			Dim strReportId As String = MakeText(dgvReports.SelectedRow.Cells("ID").Value)
			' Converts the stored SQL, not the editor text. Edits to the original editor affect
			' only the comparison and the test.
			Dim strNewQuery As String = mdReport.ConvertQueryFromOldToNewAddressModelWithJoin(DataBlock, moSelectedReportData.SQL, strReportId, moCodeItems)
			ucCodeConverted.Text = strNewQuery


			' The label is only set when nothing changed. Otherwise it keeps the empty text set by
			' OnSelectionChanged.
			If MakeTolerantComparable(strNewQuery) = MakeTolerantComparable(ucCodeOriginal.Text) Then
				lblQueryTestResult.Text = "Keine Konvertierung nötig"
				dgvReports.SelectedRow.Cells("Testergebnis").Value = "OK: " & lblQueryTestResult.Text
			End If
		Catch ex As Exception
			lblQueryTestResult.Text = "Fehler beim konvertieren der Abfrage (siehe oben)"
			dgvReports.SelectedRow.Cells("Testergebnis").Value = "Fehler beim konvertieren"
			lblErrorMessage.Text = ex.ToString()
			lblErrorMessage.Visible = True
		End Try

	End Sub

	''' <summary> Setzt sicher, dass der DGV immer eine gültige Auswahl hat/für eine Neuauswahl konvertieren </summary>
	Public Sub MoveGridSelection(diff As Integer)

		Dim i As Integer = dgvReports.SelectedRow.Index
		' Clamps to the grid. With 10 rows at index 9, diff 1 gives Min(9, 10) = 9, so the last
		' row stays selected.
		Dim newindex As Integer = Math.Min(dgvReports.Rows.Count - 1, Math.Max(i + diff, 0))

		dgvReports.Rows(i).Selected = False
		dgvReports.Rows(newindex).Selected = True
		dgvReports.EnsureVisible(newindex, 0)

	End Sub

	Private Sub btnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
		MoveGridSelection(-1)
	End Sub

	Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
		MoveGridSelection(1)
	End Sub

	Private Sub btnAcceptAndNext_Click(sender As Object, e As EventArgs) Handles btnAcceptAndNext.Click
		' Saves whatever is in the converted editor, including manual edits.
		moSelectedReportData.SQL = ucCodeConverted.Text 'an objekt zuweisen
		moSelectedReportData.Save(DataBlock) 'und speichern
		MoveGridSelection(1)
	End Sub

	Private Sub btnWrongSkip_Click(sender As Object, e As EventArgs) Handles btnWrongSkip.Click
		'Queries ignorieren und zum nächsten
		MoveGridSelection(1)
	End Sub

	Private Sub btnDiffWithWinmerge_Click(sender As Object, e As EventArgs) Handles btnDiffWithWinmerge.Click
		ShowDiffer(ucCodeOriginal.Text, ucCodeConverted.Text, "xml", "Original", "Konvertiert", False)
	End Sub

	Private Sub btnCheckAll_Click(sender As Object, e As EventArgs) Handles btnCheckAll.Click
		' Stops at the last row. Each step runs the selection chain, and DoEvents lets the grid
		' repaint between reports.
		Do While dgvReports.SelectedRow.Index < dgvReports.Rows.Count - 1

			MoveGridSelection(1)
			Application.DoEvents()

		Loop


	End Sub
End Class
