''' <summary>
''' Hosts the DAC 6 reporting frame as a singleton form on frmFrameMeldungen, with its own layout,
''' source and area keys. Fetching authority responses is allowed for explorer items from table Q0
''' or Q3. It either runs the child form's "StoreFilesDIP" action or, under a debug flag, pulls ELMA
''' responses through clReporting, and then refreshes the explorer on the UI thread. Updating
''' reports creates one ML row for each DAC6 plan that has none yet for the header in DataBlock.
''' Table import is not available and throws.
''' </summary>
Public Class frmFrameMeldungDAC6
	Inherits frmFrameMeldungen
	Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMeldungDAC6
		Return DirectCast(GetSingletonFormInstance(GetType(frmFrameMeldungDAC6), New Object() {DataBlock}), frmFrameMeldungDAC6)
	End Function
	Public Sub New(DataBlock As clDataBlock)
		MyBase.new(DataBlock, "Main_MeldungenDAC6", "BZSt_DAC6", "DAC6")

		SetTitle(_T("Directive on Administrative Cooperation (DAC 6)"))
		CloseOnEscape = False

		Initialized = True
		Init()
	End Sub

	Public Overrides Function GetLicenseKey() As enLicenseTask
		Return enLicenseTask.StartDalmeRiaReportingDac6
	End Function
	Public Overrides Sub mnuReportingConfigAccessDataAPI(sender As Object)
		clKiStAMManager.ShowConfiguration()
	End Sub

	Public Overrides Sub MeldungRueckmeldungAbholung()
		' Only Q0 or Q3 selections go on; any other table falls through to the hint at the end of
		' the method.
		If mdTypes.MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" OrElse mdTypes.MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then
			If mdTypes.MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "C6" Then
				' ShowInfo returns 1000 for the first button, so only "Rückmeldungen abholen"
				' continues; any other result ends the method.
				If Me.ShowInfo(_T("Abholung der Rückmeldungen"),
							   _T("Sollen alle Rückmeldungen von der Behörde abgeholt werden?"),
							   vbNullString,
							   vbNullString,
							   {
								   _T("Rückmeldungen abholen"),
								   _T("Abbruch")
							   }) <> 1000 Then Exit Sub
				Try

					If Not mdTools.IsDebugFlagTrue("USE_ELMA_XML_REPORTING_HEADERS") Then
						' The default path hands fetching to the custom "StoreFilesDIP" action of
						' the active child form, which the cast expects to be a frmCustomForm.
						DirectCast(Me.DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("StoreFilesDIP")
					Else
						' The debug-flag path joins ML with DU and MK and keeps rows whose Q3815
						' starts with "DAC6". FetchAndProcessElma5Responses receives this query
						' together with the issuer id of the selected item.
						Dim sqlIssuerIDs As New clSQLQueryNew(xtbl.ML.Table, enSqlFlags.None)
						sqlIssuerIDs.From.AddTable(xtbl.DU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
						sqlIssuerIDs.From.AddTable(xtbl.MK.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
						sqlIssuerIDs.Where.AddSimplePart("Q3815", "DAC6%", mdPublicEnums.enClause_Operator.Clause_Like)

						Call clReporting.FetchAndProcessElma5Responses(DataBlock, clReporting.GetIssuerId(DataBlock, DataExplorer.ActiveTab?.SelectedItem), sqlIssuerIDs)
					End If

					' The refresh is marshalled to the UI thread with Invoke, and failures there
					' are logged silently, so a successful fetch is never reported as failed.
					Me.Invoke(Sub()
								  Try
									  Me.Refresh()
									  DataExplorer.ReselectItem()
								  Catch ex As Exception
									  mdLogger.SilentlyIgnoreException(ex)
								  End Try
							  End Sub)

				Catch ex As Exception
					' An exception from either path ends up here and is shown with its message,
					' pointing to credentials or certificate.
					mdTools.ShowError(Nothing,
									  _T("Die Abholung ist fehlgeschlagen. Bitte überprüfen Sie Ihre Zugangsdaten und Ihr Zertifikat."),
									  ex.Message
									  )

				End Try
				' Leaves before the hint below, which is meant for selections that are not
				' allowed.
				Exit Sub
			End If
		End If

		mdTools.ShowHint(_T("Die Nachrichten können nur im Reiter ""Meldungen, Allgemein"" heruntergeladen werden."))
	End Sub

	Public Overrides Sub ImportTable(DataBlock As clDataBlock,
									  oProgress As clProgressCallback,
									  oData As DataTable,
									  oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights),
									  Optional rdML As clRowData = Nothing,
									  Optional ByRef nDeleteCount As Integer? = Nothing)
		Throw New NotImplementedException(_T("Funktion noch nicht verfügbar"))
	End Sub
	Public Overrides Sub mnuReportingConfigReportsUpdateReports(sender As Object)
		' Requires a Q3 selection, because each new row is linked to the DataBlock's Q3000 value.
		If mdTypes.MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			mdTools.ShowHint(_T("Die Meldungen können nur im Reiter ""Meldungen"" aktualisiert werden."))
			Exit Sub
		End If
		Dim sqlPLs As New clSQLQueryNew(enSqlFlags.None)
		sqlPLs.Fields.AddRange(xtbl.PL.Table.Fields)
		sqlPLs.Where.AddSimplePart("P06Q2", "DAC6")
		' GetPossibleReports narrows the plans. An empty list means nothing may be created and
		' ends here. Nothing means no restriction, and every DAC6 plan is used by the check in the
		' loop.
		Dim lsRIPossibleReports As List(Of clRowIdentifier) = GetPossibleReports("P06Q2,~%DAC%")
		If lsRIPossibleReports IsNot Nothing AndAlso lsRIPossibleReports.Count = 0 Then
			Exit Sub
		End If
		Dim lsRowPL As List(Of clRowData) = sqlPLs.GetRowDataList(Me.DataBlock)
		Using pg As New clProgressCallback(lsRowPL.Count)
			pg.ShowDialog(Me)

			For Each rdPL In lsRowPL
				pg.Increment(1, _T("Meldungen werden angelegt") & " | " & rdPL.FieldData("P0621").ValueString)
				If lsRIPossibleReports Is Nothing OrElse lsRIPossibleReports.Exists(Function(riProduct) riProduct.Key = rdPL.Key) Then
					' Skips plans that already have an ML row for this header, so running the
					' update twice adds nothing. Quotes are doubled for the SQL literals, e.g.
					' AB'1 becomes 'AB''1'.
					If mdTypes.MakeInt(Me.DataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '" & Me.DataBlock.FieldData("Q3000").ValueString.Replace("'", "''") & "'" &
																			"    AND ML_PlanID = '" & rdPL.FieldData("P0000").ValueString.Replace("'", "''") & "'")) = 0 Then

						' The new ML row takes the ML table's next counter value as key. It links
						' to the header through Q06Q3 and to the plan through Q06P0, and is saved
						' as an addition.
						Dim rdML As New clRowData(New clRowIdentifier(Me.DataBlock.DataEngine.CounterValue(Me.DataBlock, xtbl.ML.Table.TableID), xtbl.ML.Table.DefaultOwner, xtbl.ML.Table.TableID))
						rdML.SetFieldData("Q06Q3", Me.DataBlock.FieldData("Q3000"))
						rdML.SetFieldData("Q06P0", rdPL.FieldData("P0000"))
						rdML.Status = clRowData.enRowStatus.enPreparedForAdding
						rdML.Save(Me.DataBlock)
					End If
				End If
			Next
		End Using
		Me.DataExplorer.ReselectItem()
	End Sub
	<Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
	Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)
		' Forwards to mnuReportingConfigReportsUpdateReports, gated by that entry's right rather
		' than a right of its own.
		If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports") Then
			mnuReportingConfigReportsUpdateReports(sender)
		End If
	End Sub

End Class
