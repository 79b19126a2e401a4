' Hosts the Informationsregister reporting frame as a singleton form on frmFrameMeldungen, with
' its own layout, source and area keys. Its menu actions work on the report header held in
' DataBlock (Q3000, period Q3800). Querying values runs fifteen stored report SQL templates and
' writes each result row as an IS row, while importing loads the IS values from a ZIP archive.
' Both value actions first delete the header's existing IS rows after confirmation and refresh the
' explorer by reselecting the item. Copying duplicates the header into another period through
' clReporting and then selects the copy.
Imports System.Windows.Forms
Public Class frmFrameMeldungInfoReg
	Inherits frmFrameMeldungen
	Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMeldungInfoReg
		Return DirectCast(GetSingletonFormInstance(GetType(frmFrameMeldungInfoReg), New Object() {DataBlock}), frmFrameMeldungInfoReg)
	End Function
	Public Sub New(DataBlock As clDataBlock)
		MyBase.new(DataBlock, "Main_MeldungenInfoReg", "BaFin_InfoReg", "InfoReg")

		SetTitle(_T("Informationsregister"))
		CloseOnEscape = False

		Initialized = True
		Init()
	End Sub

	Public Overrides Function GetLicenseKey() As enLicenseTask
		Return enLicenseTask.StartReportingRegisterOfInformation
	End Function

	Public Overrides Sub mnuReportingConfigAccessDataAPI(sender As Object)
		clKiStAMManager.ShowConfiguration()
	End Sub

	Public Overrides Sub MeldungRueckmeldungAbholung()
		' Fetching responses has no tab check here; it runs the child form's "StoreFiles" action,
		' which the cast expects to be a frmCustomForm.
		DirectCast(Me.DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("StoreFiles")
	End Sub
	Public Sub mnuWerteAbfragen(sender As Object)
		' Values are queried on the Werte tab only; any other tab gets a hint.
		If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungInfoRegWerte" Then
			mdTools.ShowHint(_T("Die Werte können nur im Reiter ""Meldungen, Werte"" abgefragt werden."))
			Exit Sub
		End If
		Dim strMO As String = DataBlock.FieldData("Q332A").ValueString
		' The reference date is the last date of the period term in Q3800 as computed by
		' clCalcTerms. It is formatted by DateTime.ToString in the current culture, and that text
		' replaces FILLER_REFERENCE_DATE below.
		Dim dtRP As DateTime = New clCalcTerms(DataBlock.FieldData("Q3800").ValueString).LastDate
		Dim strRefDate As String = dtRP.ToString
		Dim sqlIS As New clSQLQueryNew(xtbl.IS.Table, enSqlFlags.None)
		sqlIS.Where.AddSimplePart("Q96Q3", DataBlock.FieldData("Q3000").ValueString)
		Dim lsRowIS As List(Of clRowData) = sqlIS.GetRowDataList(Me.DataBlock)
		If lsRowIS.Count > 0 Then
			If Me.ShowInfo(_T("Werte abfragen"),
						   _T("Es existieren bereits Einträge für diesen Meldungskopf. Wollen Sie die neuen Werte abfragen?"),
						   _T("Achtung! Die bisherigen Datensätze werden dadurch überschrieben!"),
						   vbNullString,
						   {
							   _T("Ja"),
							   _T("Nein")
						   }) <> 1000 Then Exit Sub
			' After confirmation, all IS rows of this header are deleted before any template runs.
			lsRowIS.ForEach(Sub(rdIS) rdIS.Delete(DataBlock))
		End If

		' Each code selects one report by name, e.g. b_01.01 gives
		' Informationsregister_Meldung_b_01.01.
		For Each tIS In {"b_01.01", "b_01.02", "b_01.03", "b_02.01", "b_02.02", "b_02.03", "b_03.01", "b_03.02", "b_03.03", "b_04.01", "b_05.01", "b_05.02", "b_06.01", "b_07.01", "b_99.01"}

			Dim ReportName As String = "Informationsregister_Meldung_" & tIS
			Dim sqlReports As New clSQLQueryNew(xtbl.RE.Table, enSqlFlags.None)
			sqlReports.Where.AddSimplePart("90001", ReportName)
			Dim rdReport As clRowData = sqlReports.GetFirstRowData(DataBlock)
			' A missing report can be downloaded. Declining, or a failed download, throws and
			' stops the loop; templates handled earlier stay saved, and the old rows stay deleted.
			If rdReport Is Nothing Then
				If (ShowInfo(_T("Werte abfragen"), _TF("Der Bericht ""{0}"" wurde nicht gefunden, möchten Sie den Bericht herunterladen?", ReportName),
													   Nothing, Nothing, {_T("Ja"), _T("Nein")}) = 1000) Then
					rdReport = DataBlock.QueryRow(frmNewReport.DownloadReport(DataBlock, ReportName))
					If rdReport Is Nothing Then
						Throw New ArgumentNullException(_TF("Der Bericht mit dem Namen {0} konnte nicht heruntergeladen werden. Bitte legen Sie den Bericht über die Vorlagen an.", ReportName))
					End If
				Else
					Throw New ArgumentNullException(_TF("Der Bericht mit dem Namen {0} fehlt. Bitte legen Sie den Bericht über die Vorlagen an.", ReportName))
				End If
			End If
			Dim SQLCode As String = rdReport.FieldData("90003").ValueString
			' The placeholders are plain text replacements, so the values land in the SQL exactly
			' as formatted above.
			SQLCode = SQLCode.Replace("FILLER_MELDE_MO", strMO)
			SQLCode = SQLCode.Replace("FILLER_REFERENCE_DATE", strRefDate)

			Dim oRows As New clRowObjectsBulk
			Dim Table As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(SQLCode)
			For Each r As DataRow In Table.Rows
				Dim rdIS As clRowData = clRowData.GetRowForAddNew(DataBlock, xtbl.IS.Table,)
				rdIS.SetFieldData("Q96Q3", DataBlock.GetFieldData("Q3000"))
				rdIS.SetFieldData("Q9800", tIS)
				' Result columns map by position: column 1 goes to Q9801 and, through the
				' two-digit format, column 10 goes to Q9810. The report's column order therefore
				' decides the target fields.
				For i = 1 To r.Table.Columns.Count
					rdIS.SetFieldData("Q98" & i.ToString("00"), r(i - 1))
				Next
				' Rows are collected in oRows and written together once for each template by
				' oRows.Save.
				rdIS.SaveBulk(oRows)
			Next
			oRows.Save(DataBlock)
		Next
		Me.DataExplorer.ReselectItem()
		Me.ShowInfo(_T("Werte Abfragen"), _T("Die Werte wurden erfolgreich abgefragt."))
	End Sub
	Public Sub mnuMeldungDatenKopieren(sender As Object)
		Dim rid As clRowIdentifier
		Dim rdMK As clRowData = DataBlock.Rows(xtbl.MK.Table)

		rid = DataExplorer.SelectedItem
		Dim strP01 As String = rdMK.FieldData("Q3800").ValueString
		Dim dtPeriod As String

		' AskPeriodToCopy receives the current period from Q3800 and returns the target period; an
		' empty result means the user cancelled.
		dtPeriod = AskPeriodToCopy(strP01)
		If mdTools.IsEmpty(dtPeriod) Then Exit Sub
		' Three progress steps are counted: the copy (which is handed pg), the display refresh and
		' completion.
		Using pg As New clProgressCallback(3)

			pg.Message = _T("Kopiere Meldungskopf")
			pg.ShowDialog(Me)


			Dim rdNewMK As clRowData = clReporting.CopyMeldungsKopf(DataBlock, rdMK, dtPeriod, pg)

			' rid now points at the copy, so the explorer selects the new header instead of the
			' old one.
			rid = rdNewMK.Identifier

			pg.Increment(1, _T("Aktualisiere Anzeige"))

			If rid IsNot Nothing Then
				Me.Invoke(Sub()
							  Try
								  Me.Refresh()
								  ' Selection runs on the UI thread with a clone of the
								  ' identifier, and errors there are logged silently.
								  Me.DataExplorer.SelectItem(rid.Clone())
							  Catch ex As Exception
								  mdLogger.SilentlyIgnoreException(ex)
							  End Try
						  End Sub)
			End If

			pg.Increment(1)
		End Using
		If rid IsNot Nothing Then
			Me.ShowInfo(_T("Daten kopieren"), _T("Die Daten wurden erfolgreich in den nächsten Zeitraum kopiert."))
		End If
	End Sub
	Public Sub mnuMeldungWerteImportieren(sender As Object)
		' Import is refused while the header has no period in Q3800.
		If mdTools.IsEmpty(DataBlock.GetRow(xtbl.MK.Table).FieldData("Q3800").ValueString) Then
			Me.ShowInfo(_T("Werte importieren"), _T("Es muss ein Meldungskopf mit gültiger Meldungsperiode ausgewählt werden"))
			Exit Sub
		End If
		' The second button returns 2000 and cancels the import.
		If Me.ShowInfo(_T("Werte importieren"),
					   _T("Sollen die Werte importiert werden?"),
					   vbNullString,
					   vbNullString, {"Werte importieren", "Abbrechen"}) = 2000 Then Exit Sub
		Dim sqlIS As New clSQLQueryNew(xtbl.IS.Table, enSqlFlags.None)
		sqlIS.Where.AddSimplePart("Q96Q3", DataBlock.FieldData("Q3000").ValueString)
		Dim lsRowIS As List(Of clRowData) = sqlIS.GetRowDataList(Me.DataBlock)
		If lsRowIS.Count > 0 Then
			If Me.ShowInfo(_T("Werte importieren"),
							_T("Es existieren bereits Einträge für diesen Meldungskopf. Sollen die Werte trotzdem importiert werden?"),
						   _T("Achtung! Die bisherigen Datensätze werden dadurch überschrieben!"),
						   vbNullString,
						   {
							   _T("Ja"),
							   _T("Nein")
						   }) = 2000 Then Exit Sub

			' Deletion happens before the file dialog, so cancelling the dialog afterwards leaves
			' this header with no IS rows.
			lsRowIS.ForEach(Sub(rdIS) rdIS.Delete(DataBlock))

		End If

		Dim oOpenFileDialog As New clCommonDialog
		Dim strFilenameArchive As String = ""
		' Import runs only when a file was chosen and clArchiveStorage finds it; the stream is
		' closed by Using after ImportInfoRegValues returns.
		If oOpenFileDialog.VBGetOpenFileName(strFilenameArchive,,,,,, "ZIP files (*.zip)|*.zip") AndAlso clArchiveStorage.Exists(strFilenameArchive) Then

			Using oStream As IO.Stream = clArchiveStorage.OpenArchiveFileStreamForReading(strFilenameArchive)
				mdImport.ImportInfoRegValues(oStream, strFilenameArchive, DataBlock)
			End Using
			DataExplorer.ReselectItem()
		End If
	End Sub
End Class
