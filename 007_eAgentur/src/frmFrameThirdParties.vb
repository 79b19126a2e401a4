' Provides the third-party workspace form, set up like the risk workspace but with its own tab
' definition, title, metareport group and license task. New I0 records get I0801 = 5 unless the
' caller already set it. The assessment handlers inspect the explorer's active tab and data pane
' to decide what to do. Starting an assessment builds a DV valuation row for a selected L6 record
' or hands an R7 selection to StartNewRiskAssessment. Approval is delegated to the detail form,
' and copying clones the newest valuation onto chosen DA records in one bulk save.
Option Strict On

Imports eAgentur.Fields

Public Class frmFrameThirdParties
	Inherits frmMandatorManagementDataExplorerForm

#Region "Init"
	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock, "Main_ThirdParties", True, True)

		SetTitle(_T("Drittparteien"))
		MetaReportsGroup = "Drittparteien-Metareports"

		Icon = SoftwareIcon
		CloseOnEscape = False

		Initialized = True
		Init()
	End Sub
	Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameThirdParties
		Return CType(GetSingletonFormInstance(GetType(frmFrameThirdParties), New Object() {DataBlock}), frmFrameThirdParties)
	End Function

	Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
		Return mdLicense.enLicenseTask.StartThirdParties
	End Function

#End Region

	''' <summary>
	''' Same defaulting as the risk workspace, but with 5; a caller-supplied I0801 is kept and
	''' tables other than I0 pass through unchanged.
	''' </summary>
	Public Overrides Sub AddNewRecord(strTableID As String, Optional oDefaultValues As clRowData = Nothing)
		If strTableID = "I0" Then
			' Zeitreihen auf RisikoTyp setzen
			If oDefaultValues Is Nothing OrElse Not oDefaultValues.Fields.Contains(FieldMap("I0801")) Then
				If oDefaultValues Is Nothing Then
					oDefaultValues = New clRowData(TE.Table)
					oDefaultValues.Status = clRowData.enRowStatus.enPreparedForAdding
				End If

				oDefaultValues.SetFieldData("I0801", 5)
			End If
		End If

		MyBase.AddNewRecord(strTableID, oDefaultValues)

	End Sub

#Region "IKT-Bewertung"

	''' <summary>
	''' The row is placed in DataBlock.Rows for its table before the dialog opens. Only on OK are
	''' the dialog's field values copied into the row, the row saved and the explorer item
	''' reselected.
	''' </summary>
	Public Sub ShowThirdPartyBewertung(oRow As clRowData)

		Dim oForm As New frmCustomFormDialog(DataBlock, "DORAAgreement_Valuation_AddNew", _T("Bearbeitung/Anzeige einer Bewertung"),, True, False)
		DataBlock.Rows(oRow.Table) = oRow

		If oForm.ShowAndFill(oRow, True) = DialogResult.OK Then
			oRow.SetFieldData(oForm.GetFieldData)
			oRow.Save(DataBlock)
			DataExplorer.ReselectItem(True)
		End If

	End Sub


	Public Sub mnuThirdPartyStartBewertung(sender As Object)

		' A missing active tab or selection ends here with an error, so the TableID checks below
		' can dereference SelectedItem.
		If DataExplorer.ActiveTab?.SelectedItem Is Nothing Then
			ShowError(_T("Es wurde noch kein Datensatz ausgewählt."))
			Return
		End If

		If DataExplorer.ActiveTab?.SelectedItem.TableID = "L6" Then
			' For an L6 selection, the new valuation is linked to the current L6 key and the
			' logged-on user.
			Dim oDAValuationRow = clRowData.GetRowForAddNew(DataBlock, DV.Table)
			oDAValuationRow.SetFieldData("M06L6", DataBlock("L6000").ValueString)
			oDAValuationRow.SetFieldData("M0815", User.LogonUserID)

			Dim oSQL = New clSQLQueryNew(AV.Table)
			oSQL.From.AddTable(AG.Table, JOIN_TYPE.INNER_JOIN)
			oSQL.From.AddTable(DA.Table, JOIN_TYPE.INNER_JOIN)

			oSQL.Where.AddSimplePart("L6000", DataBlock("L6000").ValueString)

			' The key of the first AV row found through inner joins with AG and DA for that L6 key
			' fills M06J4; with no match the field stays unset.
			Dim oAgreementRow = oSQL.GetFirstRowData(DataBlock)
			If oAgreementRow IsNot Nothing Then oDAValuationRow.SetFieldData("M06J4", oAgreementRow.Key)
			ShowThirdPartyBewertung(oDAValuationRow)

		ElseIf DataExplorer.ActiveTab?.SelectedItem.TableID = "R7" Then
			StartNewRiskAssessment()
		Else
			ShowError(_T("Für die Bewertungen muss ein IKT-Vertrags-Datensatz oder ein Risikodatensatz ausgewählt sein."))
			Return
		End If

	End Sub

	Public Sub mnuThirdPartyApproveAssessment(sender As Object)


		' The valuation tab is rejected first with its own message; after that, any tab other than
		' TabRisikoBewertungen is rejected.
		If MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name).IsAnyOf({"TabDORAAgreementValuation"}) Then
			ShowError(_T("IKT-Bewertungsdatensätze können nicht freigegeben werden."))
			Return
		End If

		If Not MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name).IsAnyOf({"TabRisikoBewertungen"}) Then
			ShowError(_T("Für die Freigabe muss ein Risiko-Bewertungsdatensatz ausgewählt sein."))
			Return
		End If

		' The captions carry their return values after the bar, so Ja returns 1000 and Nein
		' returns 2000; any other result does nothing.
		Dim intAntwort As Integer = ShowInfo(_T("Bewertung freigeben"), _T("Soll die Bewertung freigegeben werden? Die Bewertung kann danach nicht mehr bearbeitet werden!" & vbCrLf), ,, {_T("Ja") & "|1000", _T("Nein") & "|2000"})
		If intAntwort = 2000 Then Exit Sub

		'Freigabe durch die Detail-Form ausführen
		If intAntwort = 1000 Then CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).MasterDetail.ExecuteAction("ApproveAssessment")

	End Sub

	Public Sub mnuThirdPartyCopyAssessment(sender As Object)

		' Outside TabMainThirdParties the call is handed to
		' mnuRiskActionsAssessmentsCopyNextPeriod; inside it, the TabDORAAgreementValuation data
		' pane tab must be active.
		If MakeText(DataExplorer.ActiveTab?.TabDef?.Name).Equals("TabMainThirdParties") Then
			If Not MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name).Equals("TabDORAAgreementValuation") Then
				ShowError(_T("Es muss ein IKT-Bewertungsdatensatz ausgewählt werden."))
				Exit Sub
			End If
		Else
			mnuRiskActionsAssessmentsCopyNextPeriod(sender)
			Exit Sub
		End If

		Dim daRow = DataBlock.GetRow(DA.Table)

		' The newest valuation is the first DV row for the current DA key, sorted by M0812
		' descending.
		Dim oSortEntry As New clSQLQueryNew.clSortList.clSortListEntry
		oSortEntry.Field = DataBlock.FieldMap("M0812")
		oSortEntry.SortAsc = False

		Dim DVQuery As New clSQLQueryNew(DV.Table)
		DVQuery.Where.AddSimplePart("M06L6", daRow.Identifier.Key)
		DVQuery.Sort.Add(oSortEntry)
		Dim oAssessmentRow = DVQuery.GetFirstRowData(DataBlock)

		If oAssessmentRow Is Nothing Then
			ShowError(_T("Es existiert keine zu kopierende Bewertung!"))
			Exit Sub
		End If

		Dim intAntwort As Integer = ShowInfo(_T("Letze Bewertung kopieren"), _T("Soll die aktuellste Bewertung kopiert werden ?" & vbCrLf), ,, {_T("Ja") & "|1000", _T("Nein") & "|2000"})
		If intAntwort = 2000 Then Exit Sub                       'Nein Button


		If intAntwort = 1000 Then                                'Ja

			Dim oTargetQuery = New clSQLQueryNew(DA.Table)

			'Tabelle wählen
			Dim tbl As TableMap.Entry = DA.Table
			Dim objExpectedCustName As New Dictionary(Of String, String)
			' The picker only offers DA rows whose L66J1 equals the current record's value.
			objExpectedCustName.Add(tbl.TableID, DomCond("L66J1", DataBlock("L66J1").ValueString))

			Dim ltcPath As ucDataExplorer.TabLevel() = {New ucDataExplorer.TabLevel With {.Table = tbl.TableID, .Icon = TableMap(.Table).Icon, .Fields = {"L6816", "L6803", "L6000", "L66J1"}}}
			Dim strTitel As String = _T("Bewertungen wählen")

			Dim lstIdent = eAgentur.frmComboBoxBox.AskMultiIdentifiersEx(DataBlock, strTitel, ltcPath, New clRowIdentifier, , tbl.TableID, objExpectedCustName)

			If lstIdent.Count = 0 Then                                                    ' wenn kein Ziel ausgewählt wurde beende die Funktion
				ShowInfo(_T("Letze Bewertung kopieren"), _T("Es wurde kein Ziel ausgewählt"))
				Exit Sub
			End If

			' kopieren der letzten Bewertung zu den ausgewählten Objekten
			Dim oCriteria As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)

			For Each objRowIndent As clRowIdentifier In lstIdent
				oCriteria.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(objRowIndent))
			Next

			oTargetQuery.Where.Parts.Add(oCriteria)
			Dim lstRows As List(Of clRowData) = oTargetQuery.GetRows(DataBlock)

			Using objProgressCallback As New clProgressCallback(lstRows.Count * 10)

				' The progress dialog is shown and started before the copy loop begins.
				objProgressCallback.ShowDialog()
				objProgressCallback.Start()
				objProgressCallback.SubMessage = _T("Bewertungen kopieren")

				Dim oBulkCreate As New clRowObjectsBulk

				For Each objRow As clRowData In lstRows
					' Each target gets a clone of the newest valuation with a new auto-counter
					' key, its own L6000 in M06L6, and M0816 and M0817 cleared; all clones are
					' written together by the bulk save after the loop.
					Dim assRow = oAssessmentRow.CloneRowForAddNew(DataBlock)
					assRow.Status = clRowData.enRowStatus.enPreparedForAdding
					assRow.SetAutoCounterKey(DV.Table, DataBlock)
					assRow.SetFieldData("M06L6", objRow.FieldData("L6000").ValueString)
					assRow.SetFieldData("M0816", "")
					assRow.SetFieldData("M0817", "")
					assRow.SaveBulk(oBulkCreate)

					objProgressCallback.Increment(1)

				Next
				oBulkCreate.Save(DataBlock)

			End Using

			ShowInfo(_T("Letzte Bewertung kopieren"), _T("Kopieren der letzten Bewertung wurde abgeschlossen."))

		End If

	End Sub
#End Region

End Class
