' Three report frames for CRS, FATCA and FSAK share one pattern on top of frmFrameMeldungen and
' differ in the strings they pass on: form key, configuration name, license task, duplicate-check
' field and the Q3815 prefix they filter on. A caller gets a form through GetInstance, which has
' mdForm build or return a singleton from the constructor's DataBlock argument. Fetching responses
' first checks which explorer table is selected. It then either runs a custom-form action or
' builds an ML/DU/MK query for clReporting, and afterwards refreshes the explorer on the UI
' thread. Updating reports walks the plan rows of the matching type and adds one ML row per plan
' not yet linked to the current header Q3000.
Option Explicit On
Option Strict On

Imports eAgentur.xtbl

''' <summary>
''' CRS variant: Q3815 values are matched against "CRS_LU" and "CRS%", and duplicates on import are
''' detected through field Q4114.
''' </summary>
Public Class frmFrameMeldungCrs : Inherits frmFrameMeldungen

#Region " - - - Constructor"

	Public Sub New(DataBlock As clDataBlock)

		' The base constructor receives the form key, the configuration name and the short type
		' token that tell the three variants apart.
		MyBase.New(DataBlock, "Main_MeldungenCrs", "BZSt_CRS", "CRS")

		Me.SetTitle(_T("CRS-Meldung"))

		Me.CloseOnEscape = False

		' Title, escape behaviour and Initialized are all set before Init runs, so Init sees their
		' final values; Init gets Nothing as its argument.
		Me.Initialized = True
		Me.Init(Nothing)

	End Sub

	''' <summary>
	''' The single-element argument array matches the constructor's one DataBlock parameter; with
	''' the default, that parameter is Nothing. CType throws InvalidCastException if the returned
	''' form is of another type.
	''' </summary>
	Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMeldungCrs
		Return CType(mdForm.GetSingletonFormInstance(GetType(frmFrameMeldungCrs), New Object() {DataBlock}, False), frmFrameMeldungCrs)
	End Function

	''' <summary>
	''' Ties this form to the CRS reporting license task; FATCA and FSAK return their own task.
	''' </summary>
	Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
		Return mdLicense.enLicenseTask.StartDalmeRiaReportingCRS
	End Function

	Public Overrides Sub mnuReportingConfigAccessDataAPI(sender As Object)
		clKiStAMManager.ShowConfiguration()
	End Sub

	''' <summary>
	''' FieldMap turns field id Q4114 into its real column name, and both go to the shared
	''' duplicate-checking import. rdML and the ByRef delete count pass straight through, so the
	''' caller sees whatever count that routine sets.
	''' </summary>
	<Obsolete("Funktion wird direkt von PostenAktualisieren aufgerufen")>
	Public Overrides Sub ImportTable(DataBlock As clDataBlock, oProgress As clProgressCallback, oData As DataTable, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), Optional rdML As clRowData = Nothing, Optional ByRef nDeleteCount As Integer? = Nothing)
		clReporting.ImportTableCheckDuplicate(DataBlock, oProgress, oData, oRights, FieldMap("Q4114").RealFieldName, "Q4114", rdML, nDeleteCount)
	End Sub

	Public Overrides Sub MeldungRueckmeldungAbholung()

		' Only a selected item from table Q0 or Q3 reaches the fetch; every other table, including
		' none, ends at the hint in the Else branch.
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" OrElse
		   MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then

			If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "C6" Then
				mdTools.ShowHint(_T("Eine Abholung ist nur in der Detailansicht der Meldung oder im Meldungsfall möglich."))
				Exit Sub
			End If

			' A header whose Q3815 is exactly "CRS_LU" runs the custom form's StoreFiles action
			' and skips the confirmation dialog. The active child form must be a frmCustomForm, or
			' the CType throws.
			If DataBlock.GetRow(MK.Table, False).FieldData("Q3815", Nothing).ValueString = "CRS_LU" Then
				CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("StoreFiles")
				Exit Sub
			End If

			If ShowInfo(_T("Rückmeldungen abholen"),
					 _T("Es werden alle Rückmeldungen transferiert und zu bereits versendeten Meldungen zugeordnet. Bitte bestätigen Sie die Verarbeitung der Rückmeldungen vor dem Freigeben der Rückmeldungen im Webservice."),
					 Nothing, Nothing,
					 New String() {_T("&Rückmeldungen abholen"), _T("&Abbrechen")}) = 1000 Then

				Try
					' With the debug flag absent or false (the default passed is False), the
					' custom form's StoreFilesDIP action handles the fetch. Only a true flag takes
					' the query path below.
					If Not mdTools.IsDebugFlagTrue("USE_ELMA_XML_REPORTING_HEADERS", False) Then
						CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("StoreFilesDIP")
					Else
						' The query starts at ML, inner-joins DU and MK, and keeps rows whose
						' Q3815 is LIKE 'CRS%'. For example, both "CRS" and "CRS_LU" match, while
						' "FATCA" does not.
						Dim qry As New clSQLQueryNew(ML.Table, enSqlFlags.None)
						qry.From.AddTable(DU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
						qry.From.AddTable(MK.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
						qry.Where.AddSimplePart("Q3815", "CRS%", mdPublicEnums.enClause_Operator.Clause_Like)

						' The issuer id is derived from the currently selected explorer item, and
						' responses are fetched and processed for the rows the query selects.
						clReporting.FetchAndProcessElma5Responses(DataBlock, clReporting.GetIssuerId(DataBlock, DataExplorer.ActiveTab?.SelectedItem), qry)

					End If

					' Invoke runs the refresh synchronously on the form's thread. Exceptions there
					' are swallowed, so a failed refresh never reaches the outer Catch and is not
					' reported as a failed fetch.
					Me.Invoke(New Action(Sub()
											 Try
												 Me.Refresh()
												 DataExplorer.ReselectItem(True)
											 Catch ex As System.Exception
												 SilentlyIgnoreException(ex)
											 End Try
										 End Sub))


				Catch ex As Exception
					' Any failure in the fetch or the action is shown to the user with its message
					' and not rethrown; the refresh above is skipped in that case.
					mdTools.ShowError(Nothing, _T("Abholung der Rückmeldungen"), ex.Message, Nothing, Nothing)
				End Try
			End If

		Else
			mdTools.ShowHint(_T("Eine Abholung ist nur in der Detailansicht der Meldung oder im Meldungsfall möglich."))
		End If

	End Sub

#End Region


	Public Overrides Sub mnuReportingConfigReportsUpdateReports(sender As Object)

		' Updating works only from a list selection (table Q3); any other table, or no selection,
		' ends at the hint.
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			mdTools.ShowHint(_T("Eine Aktualisierung ist nur für eine Liste möglich."))
			Exit Sub
		End If

		' Loads all PL fields of plans whose P06Q2 equals "CRS". GetPossibleReports then narrows
		' which of these rows may be linked.
		Dim qrD4501 As New clSQLQueryNew(enSqlFlags.None)
		qrD4501.Fields.AddRange(PL.Table.Fields)
		qrD4501.Where.AddSimplePart("P06Q2", "CRS")

		Dim lstReportPlans As List(Of clRowIdentifier) = GetPossibleReports("P06Q2,~%CRS%")

		' A Nothing list puts no restriction on the loop (the check below lets every row through).
		' An empty list ends here, before any dialog or query runs.
		If lstReportPlans IsNot Nothing AndAlso lstReportPlans.Count = 0 Then
			Exit Sub
		End If

		With qrD4501.GetRowDataList(DataBlock)
			' The progress dialog is sized to the number of plan rows and advanced once per row,
			' with the row's P0621 value as its label.
			Using oProgress As New clProgressCallback(.Count)
				oProgress.ShowDialog(Me)

				For Each rdProduct In .AsEnumerable
					oProgress.Increment(1, _T("Datenbereich von Sparten wird gesucht...") & " | " & rdProduct.FieldData("P0621", Nothing).ValueString)

					If lstReportPlans Is Nothing OrElse lstReportPlans.Exists(Function(riProduct) riProduct.Key = rdProduct.Key) Then

						' Counts existing ML rows for this header (Q3000) and plan (P0000); single
						' quotes are doubled so each value stays inside its literal, e.g. O'X
						' becomes O''X. vbTab only separates the two conditions. A new row is made
						' only at count 0, so repeated runs add no duplicates.
						If MakeInt(DataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '" & Replace(DataBlock("Q3000").ValueString, "'", "''") & "'" &
																		  vbTab & "AND ML_PlanID = '" & Replace(rdProduct.FieldData("P0000", Nothing).ValueString, "'", "''") & "'", False, Nothing, True)) = 0 Then

							' The new row's id comes from the ML table counter with the table's
							' default owner. Q06Q3 links it to the header and Q06P0 to the plan,
							' and the PreparedForAdding status marks it as new before Save.
							Dim rdML As New clRowData(New clRowIdentifier(DataBlock.DataEngine.CounterValue(DataBlock, ML.Table.TableID), ML.Table.DefaultOwner(), ML.Table.TableID))
							rdML.SetFieldData("Q06Q3", DataBlock("Q3000"), False)
							rdML.SetFieldData("Q06P0", rdProduct.FieldData("P0000", Nothing), False)
							rdML.Status = clRowData.enRowStatus.enPreparedForAdding
							rdML.Save(DataBlock, Nothing, Nothing)
						End If
					End If
				Next
			End Using
			' Runs after the Using block has disposed the progress dialog, so the reselect happens
			' once, after all rows are saved.
			DataExplorer.ReselectItem(True)
		End With

	End Sub

	''' <summary>
	''' Forwards to the update handler only when the user holds the right for it; without the right,
	''' nothing happens and no hint is shown.
	''' </summary>
	<Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
	Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)

		If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports", "") Then
			Me.mnuReportingConfigReportsUpdateReports(sender)
		End If
	End Sub

#Region " - - - Akquisition und Bearbeitung von Meldungsdaten"

	''' <summary>
	''' Delegates to the shared copy routine with this form's DataBlock and passes bCopyAccounts on;
	''' the result is the identifier that routine returns.
	''' </summary>
	Protected Overrides Function CopyMeldungsDaten(rdOldMeldungsdaten As clRowData, oKopfNeu As clRowData, Optional oProgress As clProgressCallback = Nothing, Optional bCopyAccounts As Boolean = True) As clRowIdentifier
		Return clReporting.CopyMeldungsDatenBZSt(DataBlock, rdOldMeldungsdaten, oKopfNeu, bCopyAccounts)
	End Function

#End Region

End Class

#Region " - - - FATCA"

''' <summary>
''' FATCA variant: it matches Q3815 against "FATCA_LU" and "FATCA%" and detects duplicates on import
''' through field Q4204.
''' </summary>
Public Class frmFrameMeldungFATCA : Inherits frmFrameMeldungen

#Region " - - - Constructor"

	Public Sub New(DataBlock As clDataBlock)

		MyBase.New(DataBlock, "Main_MeldungenFATCA", "BZSt_FATCA", "FATCA")

		Me.SetTitle(_T("FATCA-Meldung"))

		Me.CloseOnEscape = False

		Me.Initialized = True
		Me.Init(Nothing)

	End Sub

	Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMeldungFATCA
		Return CType(mdForm.GetSingletonFormInstance(GetType(frmFrameMeldungFATCA), New Object() {DataBlock}, False), frmFrameMeldungFATCA)
	End Function

	Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
		Return mdLicense.enLicenseTask.StartDalmeRiaReportingFATCA
	End Function

	Public Overrides Sub mnuReportingConfigAccessDataAPI(sender As Object)
		clKiStAMManager.ShowConfiguration()
	End Sub

	<Obsolete("Funktion wird direkt von PostenAktualisieren aufgerufen")>
	Public Overrides Sub ImportTable(DataBlock As clDataBlock, oProgress As clProgressCallback, oData As DataTable, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), Optional rdML As clRowData = Nothing, Optional ByRef nDeleteCount As Integer? = Nothing)
		' Same duplicate-checking import as the CRS form, keyed on field Q4204.
		clReporting.ImportTableCheckDuplicate(DataBlock, oProgress, oData, oRights, FieldMap("Q4204").RealFieldName, "Q4204", rdML, nDeleteCount)
	End Sub

	Public Overrides Sub MeldungRueckmeldungAbholung()

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" OrElse
		   MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then

			If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "C6" Then
				mdTools.ShowHint(_T("Eine Abholung ist nur in der Detailansicht der Meldung oder im Meldungsfall möglich."))
				Exit Sub
			End If

			' Exactly "FATCA_LU" goes straight to the custom form's StoreFiles action, skipping
			' the confirmation dialog.
			If DataBlock.GetRow(MK.Table, False).FieldData("Q3815", Nothing).ValueString = "FATCA_LU" Then
				CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("StoreFiles")
				Exit Sub
			End If

			If ShowInfo(_T("Rückmeldungen abholen"),
					 _T("Es werden alle Rückmeldungen transferiert und zu bereits versendeten Meldungen zugeordnet. Bitte bestätigen Sie die Verarbeitung der Rückmeldungen vor dem Freigeben der Rückmeldungen im Webservice."),
					 Nothing, Nothing,
					 New String() {_T("&Rückmeldungen abholen"), _T("&Abbrechen")}) = 1000 Then

				Try
					If Not mdTools.IsDebugFlagTrue("USE_ELMA_XML_REPORTING_HEADERS", False) Then
						CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("StoreFilesDIP")
					Else
						Dim qry As New clSQLQueryNew(ML.Table, enSqlFlags.None)
						qry.From.AddTable(DU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
						qry.From.AddTable(MK.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
						' LIKE 'FATCA%' keeps every header type beginning with FATCA, including
						' "FATCA_LU".
						qry.Where.AddSimplePart("Q3815", "FATCA%", mdPublicEnums.enClause_Operator.Clause_Like)


						clReporting.FetchAndProcessElma5Responses(DataBlock, clReporting.GetIssuerId(DataBlock, DataExplorer.ActiveTab?.SelectedItem), qry)

					End If

					' Refresh failures are swallowed here, just as in the CRS form.
					Me.Invoke(New Action(Sub()
											 Try
												 Me.Refresh()
												 DataExplorer.ReselectItem(True)
											 Catch ex As System.Exception
												 SilentlyIgnoreException(ex)
											 End Try
										 End Sub))


				Catch ex As Exception
					mdTools.ShowError(Nothing, _T("Abholung der Rückmeldungen"), ex.Message, Nothing, Nothing)
				End Try
			End If

		Else
			mdTools.ShowHint(_T("Eine Abholung ist nur in der Detailansicht der Meldung oder im Meldungsfall möglich."))
		End If

	End Sub

#End Region


	Public Overrides Sub mnuReportingConfigReportsUpdateReports(sender As Object)
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			mdTools.ShowHint(_T("Eine Aktualisierung ist nur für eine Liste möglich."))
			Exit Sub
		End If

		Dim qrD4501 As New clSQLQueryNew(enSqlFlags.None)
		qrD4501.Fields.AddRange(PL.Table.Fields)
		' Plan rows are selected where P06Q2 equals "FATCA".
		qrD4501.Where.AddSimplePart("P06Q2", "FATCA")

		' This variant does not stop early on an empty list. With an empty list, Exists is false
		' for every row, so the dialog still steps through all rows but adds nothing.
		Dim lstReportPlans As List(Of clRowIdentifier) = GetPossibleReports("P06Q2,~%FATCA%")

		With qrD4501.GetRowDataList(DataBlock)
			Using oProgress As New clProgressCallback(.Count)
				oProgress.ShowDialog(Me)

				For Each rdProduct In .AsEnumerable
					oProgress.Increment(1, _T("Datenbereich von Sparten wird gesucht...") & " | " & rdProduct.FieldData("P0621", Nothing).ValueString)

					If lstReportPlans Is Nothing OrElse lstReportPlans.Exists(Function(riProduct) riProduct.Key = rdProduct.Key) Then

						' The same header-and-plan count as in the CRS form; only plans with no
						' existing ML row get one.
						If MakeInt(DataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '" & Replace(DataBlock("Q3000").ValueString, "'", "''") & "'" &
																		  vbTab & "AND ML_PlanID = '" & Replace(rdProduct.FieldData("P0000", Nothing).ValueString, "'", "''") & "'", False, Nothing, True)) = 0 Then

							Dim rdML As New clRowData(New clRowIdentifier(DataBlock.DataEngine.CounterValue(DataBlock, ML.Table.TableID), ML.Table.DefaultOwner(), ML.Table.TableID))
							rdML.SetFieldData("Q06Q3", DataBlock("Q3000"), False)
							rdML.SetFieldData("Q06P0", rdProduct.FieldData("P0000", Nothing), False)
							rdML.Status = clRowData.enRowStatus.enPreparedForAdding
							rdML.Save(DataBlock, Nothing, Nothing)
						End If
					End If
				Next
			End Using
			DataExplorer.ReselectItem(True)
		End With

	End Sub

	<Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
	Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)

		' As in the other variants, the forward happens only when the user holds the right for it.
		If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports", "") Then
			Me.mnuReportingConfigReportsUpdateReports(sender)
		End If
	End Sub

#Region " - - - Akquisition und Bearbeitung von Meldungsdaten"

	''' <summary>
	''' Uses the same shared copy routine as the CRS form; bCopyAccounts decides whether accounts
	''' are copied with the data.
	''' </summary>
	Protected Overrides Function CopyMeldungsDaten(rdOldMeldungsdaten As clRowData, oKopfNeu As clRowData, Optional oProgress As clProgressCallback = Nothing, Optional bCopyAccounts As Boolean = True) As clRowIdentifier
		Return clReporting.CopyMeldungsDatenBZSt(DataBlock, rdOldMeldungsdaten, oKopfNeu, bCopyAccounts)
	End Function


#End Region

End Class

#End Region

#Region " - - - FSAK"

''' <summary>
''' FSAK variant: it filters Q3815 on "FSAK%" and detects duplicates on import through field Q4802.
''' </summary>
Public Class frmFrameMeldungFSAK : Inherits frmFrameMeldungen

#Region " - - - Constructor"

	Public Sub New(DataBlock As clDataBlock)

		MyBase.New(DataBlock, "Main_MeldungenFSAK", "BZSt_FSAK", "FSAK")

		Me.SetTitle(_T("FSAK-Meldung"))

		Me.CloseOnEscape = False

		Me.Initialized = True
		Me.Init(Nothing)

	End Sub

	Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMeldungFSAK
		Return CType(mdForm.GetSingletonFormInstance(GetType(frmFrameMeldungFSAK), New Object() {DataBlock}, False), frmFrameMeldungFSAK)
	End Function

	Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
		Return mdLicense.enLicenseTask.StartDalmeRiaReportingFSAK
	End Function

	Public Overrides Sub mnuReportingConfigAccessDataAPI(sender As Object)
		clKiStAMManager.ShowConfiguration()
	End Sub

	<Obsolete("Funktion wird direkt von PostenAktualisieren aufgerufen")>
	Public Overrides Sub ImportTable(DataBlock As clDataBlock, oProgress As clProgressCallback, oData As DataTable, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), Optional rdML As clRowData = Nothing, Optional ByRef nDeleteCount As Integer? = Nothing)
		' Duplicate detection on import is keyed on field Q4802.
		clReporting.ImportTableCheckDuplicate(DataBlock, oProgress, oData, oRights, FieldMap("Q4802").RealFieldName, "Q4802", rdML, nDeleteCount)
	End Sub

	Public Overrides Sub MeldungRueckmeldungAbholung()

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" OrElse
		   MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then

			If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "C6" Then
				mdTools.ShowHint(_T("Eine Abholung ist nur in der Detailansicht der Meldung oder im Meldungsfall möglich."))
				Exit Sub
			End If

			' Unlike CRS and FATCA, there is no "_LU" shortcut, so a Q0 or Q3 selection always
			' leads to the confirmation dialog.
			If ShowInfo(_T("Rückmeldungen abholen"),
					 _T("Es werden alle Rückmeldungen transferiert und zu bereits versendeten Meldungen zugeordnet. Bitte bestätigen Sie die Verarbeitung der Rückmeldungen vor dem Freigeben der Rückmeldungen im Webservice."),
					 Nothing, Nothing,
					 New String() {_T("&Rückmeldungen abholen"), _T("&Abbrechen")}) = 1000 Then

				Try
					If Not mdTools.IsDebugFlagTrue("USE_ELMA_XML_REPORTING_HEADERS", False) Then
						CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("StoreFilesDIP")
					Else
						Dim qry As New clSQLQueryNew(ML.Table, enSqlFlags.None)
						qry.From.AddTable(DU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
						qry.From.AddTable(MK.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
						' LIKE 'FSAK%' selects the FSAK header types for the response fetch.
						qry.Where.AddSimplePart("Q3815", "FSAK%", mdPublicEnums.enClause_Operator.Clause_Like)


						clReporting.FetchAndProcessElma5Responses(DataBlock, clReporting.GetIssuerId(DataBlock, DataExplorer.ActiveTab?.SelectedItem), qry)

					End If

					Me.Invoke(New Action(Sub()
											 Try
												 Me.Refresh()
												 DataExplorer.ReselectItem(True)
											 Catch ex As System.Exception
												 SilentlyIgnoreException(ex)
											 End Try
										 End Sub))


				Catch ex As Exception
					' Errors are reported the same way as in the other variants and are not
					' rethrown.
					mdTools.ShowError(Nothing, _T("Abholung der Rückmeldungen"), ex.Message, Nothing, Nothing)
				End Try
			End If

		Else
			mdTools.ShowHint(_T("Eine Abholung ist nur in der Detailansicht der Meldung oder im Meldungsfall möglich."))
		End If

	End Sub

#End Region


	Public Overrides Sub mnuReportingConfigReportsUpdateReports(sender As Object)
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			mdTools.ShowHint(_T("Eine Aktualisierung ist nur für eine Liste möglich."))
			Exit Sub
		End If

		Dim qrD4501 As New clSQLQueryNew(enSqlFlags.None)
		qrD4501.Fields.AddRange(PL.Table.Fields)
		' Plan rows are selected where P06Q2 equals "FSAK".
		qrD4501.Where.AddSimplePart("P06Q2", "FSAK")

		Dim lstReportPlans As List(Of clRowIdentifier) = GetPossibleReports("P06Q2,~%FSAK%")

		' As in the CRS form, an empty list ends the update before any dialog opens.
		If lstReportPlans IsNot Nothing AndAlso lstReportPlans.Count = 0 Then
			Exit Sub
		End If

		With qrD4501.GetRowDataList(DataBlock)
			Using oProgress As New clProgressCallback(.Count)
				oProgress.ShowDialog(Me)

				For Each rdProduct In .AsEnumerable
					oProgress.Increment(1, _T("Datenbereich von Sparten wird gesucht...") & " | " & rdProduct.FieldData("P0621", Nothing).ValueString)

					If lstReportPlans Is Nothing OrElse lstReportPlans.Exists(Function(riProduct) riProduct.Key = rdProduct.Key) Then

						' Only plans without an ML row for header Q3000 get a new one.
						If MakeInt(DataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '" & Replace(DataBlock("Q3000").ValueString, "'", "''") & "'" &
																		  vbTab & "AND ML_PlanID = '" & Replace(rdProduct.FieldData("P0000", Nothing).ValueString, "'", "''") & "'", False, Nothing, True)) = 0 Then

							Dim rdML As New clRowData(New clRowIdentifier(DataBlock.DataEngine.CounterValue(DataBlock, ML.Table.TableID), ML.Table.DefaultOwner(), ML.Table.TableID))
							rdML.SetFieldData("Q06Q3", DataBlock("Q3000"), False)
							rdML.SetFieldData("Q06P0", rdProduct.FieldData("P0000", Nothing), False)
							rdML.Status = clRowData.enRowStatus.enPreparedForAdding
							rdML.Save(DataBlock, Nothing, Nothing)
						End If
					End If
				Next
			End Using
			DataExplorer.ReselectItem(True)
		End With

	End Sub

	<Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
	Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)

		' Without the right, the obsolete entry point does nothing and gives no feedback.
		If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports", "") Then
			Me.mnuReportingConfigReportsUpdateReports(sender)
		End If
	End Sub

End Class

#End Region
