' Provides the menu handlers of a reporting explorer form and a nested value recalculation for the
' selected report. Most handlers first check which table the selected explorer item comes from,
' then either pass Token, Recipient, the explorer and the DataBlock to frmFrameMeldungen or
' clReporting, or do the work here. The work done here is copying a header with its report rows
' into a later period, creating report rows per plan, and copying item queries between plan types.
' clTaxDataRecalc reads its item, value, structure and group lists lazily from the form's current
' rows and caches them. Each item's SQL result becomes TX rows attached to DG groups; groups are
' saved at once, while values wait in one bulk that is saved at the end, so a cancel or failure
' only has to delete the groups it created.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports eAgentur.xtbl


Public Class frmTaxDeclaration
	Inherits frmStyledDataExplorerForm


#Region "Properties"
	''' <summary>
	''' Set only by the constructor; Recipient is passed to frmFrameMeldungen when posting items are
	''' updated and when the value template file is opened.
	''' </summary>
	Private strRecipient As String
	Public ReadOnly Property Recipient As String
		Get
			Return strRecipient
		End Get
	End Property

	''' <summary>
	''' Set only by the constructor; Token prefixes the master-data check report name and the plan
	''' type filter in mnuTaxDeclarationUpdateReports, and is passed to every ExecuteReportingAction
	''' call.
	''' </summary>
	Private strToken As String
	Public ReadOnly Property Token As String
		Get
			Return strToken
		End Get
	End Property
#End Region

	''' <summary>
	''' The two reporting strings are stored once here and never changed, so every handler of one
	''' form instance uses the same token and recipient.
	''' </summary>
	Public Sub New(DataBlock As clDataBlock, strMainName As String, strReportingRecipient As String, strReportingToken As String)
		MyBase.New(DataBlock, strMainName, True, True)

		Me.Icon = SoftwareIcon

		Me.strRecipient = strReportingRecipient
		Me.strToken = strReportingToken

	End Sub

	''' <summary>
	''' ShowInfo numbers its buttons 1000, 2000 and 3000 in order, so only "Ja (Auswahl)" opens the
	''' selection. Any other answer returns Nothing, which mnuTaxDeclarationUpdateReports treats as
	''' "all plans". An empty list means nothing was picked.
	''' </summary>
	Public Function GetPossibleReports(strFilter As String) As List(Of clRowIdentifier)
		If mdTools.ShowInfo(GetRunningMainForm(), _T("Meldungen anlegen"), _T("Sollen die Meldungen jetzt angelegt werden?"), buttons:={"Ja (Alle)", "Ja (Auswahl)", "Abbrechen"}) = 2000 Then
			Dim lstPlanungen As New List(Of clRowIdentifier)

			'Selektion, es werden nur Gruppen-Reports wie S01 ausgelassen, nur einzelne Reports (ML_ID != 9999999) anlegen
			Dim frmParent As New frmComboBoxBox(Me.DataBlock)
			' The picker lists P0 rows with their default list fields, narrowed by the caller's
			' static filter and sorted by P06Q2 and then P0621; the chosen identifiers are written
			' into lstPlanungen.
			Dim configTable As New ucDataExplorer.TabLevel
			configTable.Table = "P0"
			configTable.Fields = Settings.DBProps.DefaultListFields(configTable.Table, True)
			configTable.Icon = TableMap(configTable.Table).Icon
			configTable.StaticFilter = strFilter
			configTable.SortFields = {"P06Q2", "P0621"}
			frmParent.AskMultiIdentifiers(Me.DataBlock, _T("Pläne wählen"), {configTable}, New Dictionary(Of String, String), Nothing, lstPlanungen, GetRunningMainForm())

			Return lstPlanungen
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Only calls the base toolbar setup; it exists as an override point.
	''' </summary>
	Protected Overrides Sub InitToolbar()
		MyBase.InitToolbar()
	End Sub

	Public Overridable Sub mnuTaxDeclarationCheckStammdatenAnzeigen(sender As Object)
		' Runs only when the selected item comes from table Q3; the report name is built from
		' Token, e.g. token "ABC" opens "ABC_Meldung_Check_Stammdaten".
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			ShowHint(_T("Die Stammdaten können nur auf Ebene der Meldungsköpfe geprüft werden."))
			Return
		End If

		BerichtAnzeigen(Token & "_Meldung_Check_Stammdaten")
	End Sub

	Public Overridable Sub mnuTaxDeclarationCheckTaxData(sender As Object)
		' Unlike the master-data check, this report name is fixed and does not depend on Token or
		' on the selected level.
		BerichtAnzeigen("FEIN_Meldung_Check_Steuermerkmale")
	End Sub

	Public Overridable Sub mnuJahresPrüfungAnzeigen(sender As Object)
		BerichtAnzeigen("FEIN_Meldung_Check_Jahresdokumentationspruefung")
	End Sub

	Public Overridable Sub mnuTaxDeclarationApproveFile(sender As Object)
		' Each of these handlers passes Token, the explorer, an action name and a hint to
		' frmFrameMeldungen.ExecuteReportingAction; the hint is shown when the selection is at the
		' wrong level, and only the action name and hint differ between them.
		frmFrameMeldungen.ExecuteReportingAction(Token, Me.DataExplorer, "ApproveFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf freigegeben werden."))
	End Sub

	Public Overridable Sub mnuTaxDeclarationShowFile(sender As Object)
		frmFrameMeldungen.ExecuteReportingAction(Token, Me.DataExplorer, "OpenFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf geöffnet werden."))
	End Sub

	Public Overridable Sub mnuTaxDeclarationUploadFile(sender As Object)
		frmFrameMeldungen.ExecuteReportingAction(Token, Me.DataExplorer, "SubmitFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf hochgeladen werden."))
	End Sub

	Public Overridable Sub mnuTaxDeclarationStoreFeedback(sender As Object)
		frmFrameMeldungen.ExecuteReportingAction(Token, Me.DataExplorer, "StoreFiles", _T("Die Nachrichten können nur im Reiter ""Meldungen, Allgemein"" heruntergeladen werden."))
	End Sub

	Public Overridable Sub mnuTaxDeclarationOpenFeedback(sender As Object)
		frmFrameMeldungen.ExecuteReportingAction(Token, Me.DataExplorer, "OpenResponseFile", _T("Die Nachrichten können nur im Reiter ""Allgemein"" im Meldungskopf geöffnet werden."))
	End Sub

	Public Overridable Sub mnuTaxDeclarationNullifyFile(sender As Object)
		frmFrameMeldungen.ExecuteReportingAction(Token, Me.DataExplorer, "InvalidateFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf annulliert werden."))
	End Sub

	Public Overridable Sub mnuTaxDeclarationShowErrors(sender As Object)
		frmFrameMeldungen.ExecuteReportingAction(Token, Me.DataExplorer, "OpenErrorFile", _T("Die Fehlerdatei kann nur im Reiter ""Meldungen, Allgemein"" geöffnet werden."))
	End Sub

	Public Sub mnuReportingConfigReportsUpdatePlans(sender As Object)
		' Alias so that both menu names reach the same plan update logic.
		mnuTaxDeclarationUpdatePlans(sender)
	End Sub

	''' <summary>
	''' Daten aus letztem Zeitraum übernehmen
	''' </summary>
	Public Sub mnuMeldungDatenKopieren(sender As Object)

		'variablen
		Dim newPeriodStart As String = String.Empty

		'Einlesen
		Dim rdMK As clRowData = Me.DataBlock.Rows(MK.Table)
		' The selected item is kept so it can later be replaced by the new header's identifier.
		' The period of the MK row is read from Q3800.
		Dim riMK_ID As clRowIdentifier = Me.DataExplorer.SelectedItem()
		Dim strOldPeriod As String = rdMK.FieldData("Q3800").ValueString

		' The old period seeds clCalcTerms with offset 0, and ShiftTerm then moves it on, so the
		' dialog opens with the following period preselected.
		Dim calculationFrame As New clCalcTerms(strOldPeriod, 0)

		'Neue Periode ermitteln
		Dim frmCalcTermInput As New frmCalcTermInput With {.Text = _T("Periode auswählen")}
		calculationFrame.ShiftTerm()
		frmCalcTermInput.UpdateCalcTerm(calculationFrame, False)
		frmCalcTermInput.ShowDialogWithPos(Me)

		' Only OK fills newPeriodStart. Any other way of closing leaves it empty, and the next
		' check ends the method before anything changes.
		If frmCalcTermInput.Result = MsgBoxResult.Ok Then
			newPeriodStart = frmCalcTermInput.Navigator.CurrentTerm
		End If

		If IsEmpty(newPeriodStart) Then
			Return
		End If

		' Loads every ML row of this header, matching Q06Q3 to the header key and Q0999 to its
		' owner; the number found decides which buttons are offered.
		Dim sql As New clSQLQueryNew(xtbl.ML.Table, enSqlFlags.None)
		sql.Fields.AddRange(xtbl.ML.Table.NormalFields())
		sql.Where.AddSimplePart("Q06Q3", rdMK.Key)
		sql.Where.AddSimplePart("Q0999", rdMK.Owner)

		Dim rdReports As clRowData() = sql.GetRowDataList(Me.DataBlock).ToArray()
		Dim intResult As Integer = 0
		' With zero or one report only "Ja" (1000) and "Abbruch" (9000) are offered. With more,
		' "Auswahl" (2000) is added.
		If rdReports.Length <= 1 Then
			intResult = ShowInfo(_T("Daten kopieren"), _T("Wollen Sie die Daten in den nächsten Zeitraum kopieren?"), buttons:={_Option("Ja", 1000), _Option("Abbruch", 9000)})
		Else
			intResult = ShowInfo(_T("Daten kopieren"), _T("Wollen Sie die Daten in den nächsten Zeitraum kopieren?"), buttons:={_Option("Ja", 1000), _Option("Auswahl", 2000), _Option("Abbruch", 9000)})
		End If

		If intResult = 9000 Then
			Return
		End If

		If intResult = 2000 Then
			' An empty or cancelled selection ends the method before the header is copied.
			rdReports = clReporting.GetMultiValueBoxForReports(Me.DataBlock, rdMK)
			If rdReports Is Nothing OrElse rdReports.Length = 0 Then
				Return
			End If
		End If

		' The header is copied first because every copied report row is attached to rdMK_New.
		Using ofpProgress As New clProgressCallback(4)
			ofpProgress.Message = _T("Kopiere Meldungskopf")
			ofpProgress.ShowDialog(Me)

			Dim rdMK_New As clRowData = clReporting.CopyMeldungsKopf(Me.DataBlock, rdMK, newPeriodStart, Nothing)

			ofpProgress.Increment(1, _T("Kopiere Meldungsdatensatz"))

			' Rewrites the query so that ML rows sharing all normal fields except Q0000 collapse
			' into one row, whose ML_ID is the smallest ID for that plan. The header key and owner
			' are embedded with single quotes doubled, so a quote cannot end the literal.
			sql.Fields.Remove(Me.DataBlock.FieldMap.Item("Q0000"))
			sql.Fields.Add(New clSQLQueryNew.clConstantField("(SELECT MIN(ML_ID) FROM AIFM_ML_Meldungen ML WHERE ML.ML_MeldungsKopfID = '" & Replace(rdMK.Key, "'", "''") & "' AND ML.ML_Owner = '" & Replace(rdMK.Owner, "'", "''") & "' AND ML.ML_PlanID = AIFM_ML_Meldungen.ML_PlanID)", "ML_ID"))
			sql.GroupBy.AddRange(xtbl.ML.Table.NormalFields())
			sql.GroupBy.Remove(Me.DataBlock.FieldMap.Item("Q0000"))

			' Reloads the report set from the rewritten query. For example, two rows for one plan
			' with IDs 17 and 23 and otherwise equal fields come back once, as 17.
			rdReports = sql.GetRowDataList(Me.DataBlock).ToArray()

			' Matches four letters, two digits and four digits separated by underscores. Group 1
			' keeps the prefix, e.g. "ABCD_12_3456" yields "ABCD_12_", and the new period is
			' appended to it to name the new report type.
			Dim strPattern As String = "^([A-Za-z]{4}_\d{2}_)(\d{4})$"
			Dim lstMessages As New List(Of String)

			For Each rdReport As clRowData In rdReports
				' The plan is found through the report's Q06P0. When the plan type does not match
				' the pattern, the copy stays exactly as CopyMeldungsDaten produced it.
				Dim rdPlan As clRowData = Me.DataBlock.QueryRow(New clRowIdentifier(rdReport.FieldData("Q06P0").ValueString, xtbl.PL.Table), False)
				Dim rdReportNew As clRowData = clReporting.CopyMeldungsDaten(rdReport, rdMK_New, Me.DataBlock)
				Dim oMatch As Match = Regex.Match(rdPlan.FieldData("P06Q2").ValueString, strPattern)

				If oMatch.Success Then
					Dim strNewType As String = MakeText(oMatch.Groups(1).Value) & MakeText(newPeriodStart)
					Dim sqlMA As New clSQLQueryNew(xtbl.MA.Table, enSqlFlags.None)
					sqlMA.Where.AddSimplePart("Q16Q2", strNewType)

					' Without an MA row for the new type, the copy is deleted again. The Contains
					' check shows each distinct message once, even when many reports share the
					' missing type.
					If sqlMA.GetFirstRowData(Me.DataBlock) Is Nothing Then
						Dim strMessage As String = _TF("{0} ist noch nicht hinterlegt. Bitte aktualisieren Sie Ihre Software oder wenden Sie sich an den Fabrikam Support, sodass die neue Meldungsdefinition eingespielt wird.", strNewType)
						If Not lstMessages.Contains(strMessage) Then
							lstMessages.Add(strMessage)
						End If
						rdReportNew.Delete(Me.DataBlock)
					Else
						' Q0814 is split at commas. An empty field gives one empty element, which
						' the IsEmpty check treats as "no forms", so the form comparison is
						' skipped.
						Dim arrForms() As String = rdReport.FieldData("Q0814").ValueString.Split(","c)
						Dim lstForms As List(Of String) = arrForms.ToList

						If arrForms.Length <> 0 AndAlso Not IsEmpty(arrForms(0)) Then
							' The declarations of the new type are the MA_Datamodel values cut at
							' the first slash. Appending '/' inside CharIndex keeps values without
							' a slash whole, e.g. "A/B" gives "A" and "A" gives "A".
							Dim strQuery As String = "SELECT DISTINCT Declaration = LEFT(MA_Datamodel, CharIndex('/', MA_Datamodel + '/') - 1) FROM AIFM_MA_MeldungsAufbau WHERE MA_Typ = @Meldungstyp"
							Dim arrValues As Object(,) = Me.DataBlock.DataEngine.GetListFromQuery(strQuery, False, False, {DBLayer.NewParameter("Meldungstyp", strNewType)}, True)
							Dim lstDeclarations As New List(Of String)
							For Each oValue As Object In arrValues
								lstDeclarations.Add(CStr(oValue))
							Next

							If lstDeclarations IsNot Nothing AndAlso lstDeclarations.Count > 0 Then
								Dim lstMissing As New List(Of String)
								For Each strForm As String In arrForms
									' Each missing form is listed once and removed from lstForms,
									' so only forms the new type still knows are saved. For
									' example, "F1,F2,F3" with F2 unknown reports 2 of 3 copied
									' and stores "F1,F3".
									If Not lstDeclarations.Contains(strForm) AndAlso Not lstMissing.Contains(strForm) Then
										lstMissing.Add(strForm)
										lstForms.Remove(strForm)
									End If
								Next

								If lstMissing.Count > 0 Then
									Dim strMessage As String = _TF("Es konnten {0} von {1} Formulare in den nächsten Zeitraum kopiert werden." & vbCrLf &
																   "ACHTUNG: Formulare {2} sind in {3} nicht mehr enthalten!" & vbCrLf &
																   "Bitte prüfen Sie, OB die Formulare entfallen sind oder nun in anderen Feldern gemeldet werden!" & vbCrLf &
																   "Wenden Sie sich für eine neue Konfiguration bitte an den Fabrikam Support.",
																   MakeText(arrForms.Length - lstMissing.Count), MakeText(arrForms.Length), String.Join(", ", lstMissing), strNewType)
									If Not lstMessages.Contains(strMessage) Then
										lstMessages.Add(strMessage)
									End If
									rdReportNew.SetFieldData("Q0814", String.Join(","c, lstForms))
								End If
							End If
						End If

						' The new plan must have the new type and the same P0621 value as the old
						' plan. Without such a plan the copy is deleted; otherwise it is repointed
						' to the new plan and saved.
						Dim sqlPL As New clSQLQueryNew(xtbl.PL.Table, enSqlFlags.None)
						sqlPL.Where.AddSimplePart("P06Q2", strNewType)
						sqlPL.Where.AddSimplePart("P0621", rdPlan.FieldData("P0621").ValueString)
						Dim rdNewPlan As clRowData = sqlPL.GetFirstRowData(Me.DataBlock)

						If rdNewPlan Is Nothing Then
							rdReportNew.Delete(Me.DataBlock)
							lstMessages.Add(_TF("Für das Produkt {0} existiert noch keine Definition für den Meldungstyp {1}.", rdPlan.FieldData("P0621").ValueString, strNewType))
						Else
							rdReportNew.SetFieldData("Q06P0", rdNewPlan.Key)
							rdReportNew.Save(Me.DataBlock)
						End If
					End If
				End If
			Next

			'Den Aktuellen Datensatz auswählen
			riMK_ID = rdMK_New.Identifier

			ofpProgress.Increment(1, _T("Aktualisiere Anzeige"))

			If lstMessages.Count > 0 Then
				ShowHint(String.Join(vbCrLf & vbCrLf, lstMessages))
			End If

			If riMK_ID IsNot Nothing Then
				' Refresh and reselection run through Invoke on the form's thread and select a
				' clone of the identifier. Any exception there is swallowed, so the success
				' message still follows.
				Me.Invoke(
					Sub()
						Try
							Me.Refresh()
							Me.DataExplorer.SelectItem(riMK_ID.Clone)
						Catch ex As Exception
							SilentlyIgnoreException(ex)
						End Try
					End Sub)
			End If

			ofpProgress.Increment(1)
		End Using

		'Fertigmeldung
		If riMK_ID IsNot Nothing Then
			' Depends only on riMK_ID, which now holds the new header, so this message also
			' appears after hints about deleted reports.
			ShowInfo(_T("Daten kopieren"), _T("Die Daten wurden erfolgreich In den nächsten Zeitraum kopiert."))
		End If

	End Sub

	Public Sub mnuTaxDeclarationUpdatePlans(sender As Object)
		' Creating a report type is offered only when a Q3 row is selected and its Q3800 value is
		' filled. In all other cases, and after the prompt, the method continues to
		' UpdatePlanungenInternal.
		If MakeText(Me.DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then
			If Not IsEmpty(Me.DataBlock("Q3800").ValueString) Then
				Dim intResult As Integer = ShowInfo(_T("Definitionen anlegen"), _T("Soll der Meldungstyp für den aktuellen Zeitraum angelegt werden?"), buttons:={"Ja", "Abbrechen"})

				If intResult = 2000 Then
					Return
				End If

				If intResult = 1000 Then
					' The first MT row whose Q2000 starts with "FEIN" is the template. Its clone
					' gets the key "FEIN_90_" plus Q3800, e.g. period "X" gives "FEIN_90_X". When
					' that key equals the template's key, only an error is shown and plan updating
					' still runs.
					Dim sql As New clSQLQueryNew(xtbl.MT.Table, enSqlFlags.None)
					sql.Where.AddSimplePart("Q2000", "FEIN%", enClause_Operator.Clause_Like)

					If sql.GetFirstRowData(Me.DataBlock) IsNot Nothing Then
						Dim rdNew As clRowData = sql.GetFirstRowData(Me.DataBlock).CloneRowForAddNew(Me.DataBlock)
						rdNew.Key = String.Format("{0}_90_{1}", "FEIN", Me.DataBlock("Q3800").ValueString)
						If rdNew.Key <> sql.GetFirstRowData(Me.DataBlock).Key Then
							rdNew.Save(Me.DataBlock)

							'Auswählen
							GetRunningMainForm.DataExplorer.SelectItem(rdNew.Identifier)
						Else
							ShowError(_TF("Für die Periode {0} existiert bereits ein Meldungstyp", Me.DataBlock("Q3800").ValueString))
						End If
					Else
						' Without any template the method returns, and plan updating is skipped.
						ShowError(_T("Es wurde kein Standard-Meldungstyp zur Kopie gefunden"))
						Return
					End If
				End If
			End If
		End If

		frmFrameMeldungen.UpdatePlanungenInternal(Me.DataExplorer, DataBlock, Me)

	End Sub

	Public Sub mnuReportingConfigReportsCreateItems(sender As Object)
		' The obsolete mnuCreateReportingItems below makes the same call.
		frmFrameMeldungen.CreateReportingItems(Me.DataExplorer, Me.DataBlock, Me)
	End Sub

	<Obsolete("mnuReportingConfigReportsCreateItems verwenden")>
	Public Sub mnuCreateReportingItems(sender As Object)
		frmFrameMeldungen.CreateReportingItems(Me.DataExplorer, Me.DataBlock, Me)
	End Sub

	Public Sub mnuReportingConfigReportsCopyItems(sender As Object)
		mnuCopyReportingItems(sender)
	End Sub

	Public Sub mnuCopyReportingItems(sender As Object)
		frmFrameMeldungen.CopyReportingItems(DataExplorer, DataBlock, Me)
	End Sub

	Public Sub mnuCreateMeldungsArtWVs(sender As Object)
		frmFrameMeldungen.CreateMeldungsArtWVs(Me.DataBlock, Me, Me.Token)
	End Sub

	Public Sub mnuReportingConfigAccessDataAPI(sender As Object)
		mnuReportingAccessDataAPI(sender)
	End Sub

	Public Overridable Sub mnuReportingAccessDataAPI(sender As Object)
		' The base form provides no data API access; a derived form must override this.
		Throw New NotImplementedException(_TF("Für das Meldewesen-Modul besteht kein gesonderter Zugang"))
	End Sub

	<Obsolete("mnuReportingAccessDataAPI verwenden")>
	Public Sub mnuLoginElster(sender As Object)
		' The obsolete entry checks the mnuReportingAccessDataAPI right before forwarding, while
		' mnuReportingConfigAccessDataAPI forwards without that check.
		If RightsManager.CheckRight("mnuReportingAccessDataAPI") Then
			mnuReportingAccessDataAPI(sender)
		End If
	End Sub

	Public Sub mnuReportingConfigReportsUpdateReports(sender As Object)
		mnuTaxDeclarationUpdateReports(sender)
	End Sub

	Public Sub mnuTaxDeclarationUpdateReports(sender As Object)
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			ShowHint(_T("Die Meldungen können nur im Reiter ""Meldungen"" aktualisiert werden."))
			Return
		End If

		' Candidate plans are all PL rows whose P06Q2 starts with Token, e.g. token "ABC" matches
		' "ABC_01_X".
		Dim sql As New clSQLQueryNew(enSqlFlags.None)
		sql.Fields.AddRange(xtbl.PL.Table.Fields)
		sql.Where.AddSimplePart("P06Q2", Token & "%", enClause_Operator.Clause_Like)


		'Selektion, es werden nur Gruppen-Reports wie S01 ausgelassen, nur einzelne Reports (ML_ID != 9999999) anlegen
		Dim lstPlanungen As List(Of clRowIdentifier) = GetPossibleReports("P06Q2,~%FEIN%" & DataBlock("Q3800").ValueString & "%")

		' Nothing means every candidate plan is used; an empty selection skips creation entirely.
		If (lstPlanungen Is Nothing) OrElse (lstPlanungen.Count <> 0) Then
			'Planungen anlegen
			Dim strPeriod = New clRowData(Me.DataBlock.GetRow("Q3", False)).FieldData("Q3800").ValueString
			Dim rdList As List(Of clRowData) = sql.GetRowDataList(Me.DataBlock)

			Using ofp As New clProgressCallback(rdList.Count)
				ofp.Message = _TF("Meldungen {0} werden angelegt", Token)
				ofp.ShowDialog(Me)

				' A candidate qualifies when it is in the selection and the last "_" part of its
				' P06Q2 equals the header's Q3800 period, e.g. "ABC_01_X" qualifies only in period
				' "X".
				For Each rdTP As clRowData In rdList
					ofp.Increment()

					If (lstPlanungen Is Nothing) OrElse (lstPlanungen.Exists(Function(riProduct) riProduct.Key = rdTP.Key)) Then

						Dim tokens() As String = Split(rdTP.FieldData("P06Q2").ValueString, "_")

						If tokens(tokens.Length - 1) = strPeriod Then

							' Both keys are embedded with single quotes doubled. An ML row linking
							' this Q3000 header and plan P0000 is created only when none exists,
							' so a rerun adds no duplicates.
							If MakeInt(DataBlock.DataEngine.GetValueFromQuery(String.Format("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '{0}' AND ML_PlanID = '{1}'", Replace(DataBlock("Q3000").ValueString, "'", "''"), Replace(rdTP.FieldData("P0000").ValueString, "'", "''")))) = 0 Then

								Dim rdML As clRowData = clRowData.GetRowForAddNew(Me.DataBlock, xtbl.ML.Table)

								rdML.SetFieldData("Q06Q3", Me.DataBlock("Q3000"))
								rdML.SetFieldData("Q06P0", rdTP.FieldData("P0000"))

								rdML.Save(Me.DataBlock)

							End If
						End If
					End If
				Next
			End Using

			' Reloads the explorer so that the new ML rows appear.
			Me.DataExplorer.ReselectItem()
		End If
	End Sub

	Public Sub mnuTaxDeclarationCalculateValues(sender As Object)
		' A fresh recalculation with its own empty bulk is built on each call, so cached item and
		' group lists never carry over between runs.
		Dim RecalcFein As New clTaxDataRecalc(New clRowObjectsBulk, Me)
		RecalcFein.Recalculate()
	End Sub
	Public Sub mnuTaxDeclarationCopyValues(sender As Object)
		' Works only in the inner tab "TabTaxDeclarationFEINValues"; its child form is cast to
		' frmCustomForm to run the custom action "WerteUebernehmen".
		If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabTaxDeclarationFEINValues" Then
			ShowHint(_T("Die Werte können nur im Reiter ""Werte"" kopiert werden."))
			Return
		End If

		DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("WerteUebernehmen")
	End Sub

	Public Sub mnuMeldungPostenAktualisieren(sender As Object)
		frmFrameMeldungen.MeldungPostenAktualisieren(Me.DataBlock, Me, False, Me.Recipient)
	End Sub

	Public Sub mnuReportingConfigDataImportTemplatesValues(sender As Object)
		frmFrameMeldungen.OpenValueTemplateFile(Me.Recipient)
	End Sub

	Public Sub mnuTaxDeclarationValidateData(sender As Object)
		' Runs only at the Q0 level. It loads the MK row, the GS row named by the header's Q362A
		' and Q3999, and the reports clReporting.GetReports returns, then hands them to
		' clTaxDeclarationFEIN to produce the files.
		If MakeText(Me.DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q0" Then
			ShowError(_T("Die Werte können nur auf Ebene der Einzelmeldung geprüft werden."))
			Return
		End If

		Dim rowMK As clRowData = Me.DataBlock.GetRow(MK.Table, False)
		Dim rowGS As clRowData = Me.DataBlock.QueryRow(New clRowIdentifier(rowMK.FieldData("Q362A").ValueString, rowMK.FieldData("Q3999").ValueString, GS.Table), False)
		Dim rowMLList As List(Of clRowData) = clReporting.GetReports(Me.DataBlock, rowMK, Me.DataBlock.GetRow(ML.Table, False))
		Dim newfile As New clTaxDeclarationFEIN(Me.DataBlock, rowGS, rowMK, rowMLList, True)

		newfile.GetFiles(True)
	End Sub

#Region "Aktionen Daten kopieren"

	''' <summary>
	''' Kopiert die Abfragen aus einer alternierenden Periode in die nächste.
	''' </summary>
	Public Sub mnuTaxDeclarationCopyQueries(sender As Object)
		'Auslesen von Tokens und letzter Strukturposten
		If MakeText(Me.DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "P0" Then
			' Must be started from a selected P0 row; any other level ends with an error.
			ShowError(_T("Die Abfragen können nur auf Ebene der Planungen kopiert werden"))
			Return
		End If

		'Sicherheitsabfrage
		If ShowInfo(_T("Abfragen kopieren"),
					_T("Sollen die Abfragen aus der letzten Periode kopiert werden?"),
					buttons:={"Ja", "Abbrechen"}) <> 1000 Then
			'Abruch durch den Nutzer.
			ShowInfo(_T("Abfragen kopieren"), _T("Kopiervorgang durch den Nutzer abgebrochen"))
			Exit Sub
		End If

		'Query für die Auslesung aller Daten
		Dim strQueryPosten As String = "SELECT PP_ID, PP_Land, PP_MandatorID, " &
											"PP_StrukturPosten, PP_Typ, PP_AssetID, PP_Vertrieb, PP_Name, " &
			"PP_SollKto, PP_IstKto, PP_Berechnung, PP_Bemerkung, PP_Style, " &
											"PP_Currency, PP_Extern, PP_Sort, " &
											"PP_Param1, PP_Param2, PP_Param3, " &
											"PP_Sektor, PP_Fristigkeit, PP_MindestReservePflichtig, PP_VerbUnternehmen, " &
											"PP_Bestand, PP_QuelleArt = QuelleArt, PP_QuelleQuery = Query, PP_WPArt, PP_WPEmission, PP_WPFaelligkeit, " &
											"PP_WPLeihgeschaeft, PP_WPPensionsgeschaeft, PP_WPISIN, PP_NameZusatz, " &
											"PP_Precision, PP_Distribution, PP_InhaberOffen, PP_Belegart, PP_Kennzahl, " &
											"PP_Zahlungszweck, PP_Warencode, PP_WPStueck, PP_WPIstNominal, PP_Anlass, " &
											"PP_ValueType, PP_Changed, PP_Replicationdate, PP_Created, PP_CreatedBy, " &
											"PP_Modified, PP_ModifiedBy, PP_ConfigHash, PP_ConfigPath, PP_Owner " &
										"FROM AIFM_PP_PlanPosten " &
										"INNER JOIN AIFM_PN_PlanAufbau ON PN_PlanPostenID = PP_ID AND PN_PlanPostenOwner = PP_Owner " &
										"INNER JOIN AIFM_PL_Planungen ON PL_ID = PN_PlanID AND PL_Owner = PN_Owner " &
										"INNER JOIN (SELECT Typ = PP_Typ, Query = PP_QuelleQuery, NameZusatz = PP_NameZusatz, QuelleArt = PP_QuelleArt " &
														"FROM AIFM_PP_PlanPosten " &
														"INNER JOIN AIFM_PN_PlanAufbau ON PN_PlanPostenID = PP_ID AND PN_PlanPostenOwner = PP_Owner " &
														"INNER JOIN AIFM_PL_Planungen ON PL_ID = PN_PlanID AND PL_Owner = PN_Owner " &
														"WHERE PP_Owner = @Owner AND PL_MeldungsTyp = @MeldungstypAlt) alt ON Typ = PP_Typ AND NameZusatz = PP_NameZusatz " &
										"WHERE PL_MeldungsTyp = @Meldungstyp " &
										"AND PP_Owner = @Owner"

		' The third "_" part of the selected P06Q2 goes through clCalcTerms with offset -1, and
		' the result replaces that part, e.g. "ABCD_12_X" becomes "ABCD_12_" plus the resulting
		' term. A type with fewer than three parts fails here.
		Dim strMeldungsKopfAlt As String = Me.DataBlock("P06Q2").ValueString
		Dim strMeldungsKopfNeu As String

		Dim tokens = strMeldungsKopfAlt.Split("_"c)
		Dim clFrame = New clCalcTerms(tokens(2), -1)
		strMeldungsKopfNeu = tokens(0) & "_" & tokens(1) & "_" & clFrame.Term

		'Loop über jeder alte Planung
		Dim rowObjectsBulk As New clRowObjectsBulk

		' The outer query picks the items of plans with the selected type (@Meldungstyp). It joins
		' the items of the same owner that have the computed type (@MeldungstypAlt) on equal
		' PP_Typ and PP_NameZusatz, and takes PP_QuelleArt and PP_QuelleQuery from them. Source
		' kind and query therefore flow from the computed type into the selected type's items;
		' items with NULL in a join column are not matched.
		For Each rowP0Source As clRowData In clDataEngine.GetRowDataList(Me.DataBlock, strQueryPosten,
																		 DBLayer.NewParameter("Owner", Me.DataBlock("P0621").ValueString),
																		 DBLayer.NewParameter("Meldungstyp", strMeldungsKopfAlt),
																		 DBLayer.NewParameter("MeldungstypAlt", strMeldungsKopfNeu))
			' Rows with an empty key are skipped. The count after DeDupe sizes the progress of the
			' bulk save.
			If IsNotEmpty(rowP0Source.Key) Then
				rowP0Source.SaveBulk(rowObjectsBulk)
			End If
		Next

		Using ofpProgress As New clProgressCallback(rowObjectsBulk.DeDupe.Count, GetRunningMainForm())
			ofpProgress.Start()
			rowObjectsBulk.Save(Me.DataBlock, Nothing, ofpProgress)
		End Using

		ShowInfo(_T("Abfragen kopieren"), _T("Die Daten wurden erfolgreich kopiert"))
		DataExplorer.ReselectItem()

	End Sub

#End Region

	''' <summary>
	''' Recalculates values for the selected Q0 report: each item runs its stored SQL, and every
	''' result row becomes a TX row attached to a DG group. Groups are saved at once, values wait in
	''' moBulk, and lstSavedRows lets a cancel or failure delete the groups this run created.
	''' </summary>
	Public Class clTaxDataRecalc

#Region "Constructor"


		''' <summary>
		''' Nothing marks a list as not loaded yet for the lazy properties. lstSavedRows starts
		''' empty because rollback iterates it.
		''' </summary>
		Public Sub New(oBulk As clRowObjectsBulk, frmMain As frmTaxDeclaration)
			moBulk = oBulk
			moFrmMain = frmMain
			lstItems = Nothing
			lstGroups = Nothing
			lstTaxData = Nothing
			lstStructures = Nothing
			lstSavedRows = New List(Of clRowData)
		End Sub

		''' <summary>
		''' All queries read the current row values through the owning form, so results follow
		''' whatever is selected there when a property is first read.
		''' </summary>
		Private ReadOnly Property DataBlock As clDataBlock
			Get
				Return moFrmMain.DataBlock
			End Get
		End Property

#End Region
#Region "Properties"

		Private lstItems As List(Of clRowData)

		Private moBulk As clRowObjectsBulk

		Private moFrmMain As frmTaxDeclaration

		Public ReadOnly Property Items As List(Of clRowData)
			Get
				' The first read asks the user and caches the result, even an empty one, so later
				' reads never ask again.
				If lstItems IsNot Nothing Then
					Return lstItems
				End If

				lstItems = New List(Of clRowData)

				mbCompleteRecalc = False

				Dim intResult As Integer = mdTools.ShowInfo(moFrmMain, _T("Daten aktualisieren"), _T("Sollen die Daten aktualisiert werden?"), buttons:={"Ja (Alle)", "Ja (Auswahl)", "Nein"})

				Select Case intResult
					Case 1000
						' "Ja (Alle)" loads the PP rows joined through PN, PL and ML where Q0000
						' is the current row and P1819 is "SQL". It is the only answer that sets
						' mbCompleteRecalc.
						Dim sql As New clSQLQueryNew(PP.Table)

						sql.From.AddTable(PN.Table, JOIN_TYPE.INNER_JOIN)
						sql.From.AddTable(PL.Table, JOIN_TYPE.INNER_JOIN)
						sql.From.AddTable(ML.Table, JOIN_TYPE.INNER_JOIN)

						sql.Where.AddSimplePart("Q0000", Me.DataBlock("Q0000").ValueString, enClause_Operator.Clause_Equals)
						sql.Where.AddSimplePart("P1819", "SQL", enClause_Operator.Clause_Equals)

						' With a filled Q0814, an item is kept only when its PP_NameZusatz, cut
						' before the first slash, appears in ML_Forms next to a comma. For
						' example, "F2/x" gives "F2", which matches ",F1,F2," and "F1,F2".
						Dim whereGroup As New clSQLQueryNew.clConditionComplex("ML_Forms LIKE '%,' + (CASE WHEN CharIndex('/', PP_NameZusatz) > 0 THEN LEFT(PP_NameZusatz, CharIndex('/', PP_NameZusatz) - 1) ELSE PP_NameZusatz END) + ',%' OR ML_Forms LIKE '%,' + (CASE WHEN CharIndex('/', PP_NameZusatz) > 0 THEN LEFT(PP_NameZusatz, CharIndex('/', PP_NameZusatz) - 1) ELSE PP_NameZusatz END) + '%' OR ML_Forms LIKE '%' + (CASE WHEN CharIndex('/', PP_NameZusatz) > 0 THEN LEFT(PP_NameZusatz, CharIndex('/', PP_NameZusatz) - 1) ELSE PP_NameZusatz END) + ',%'")
						If IsNotEmpty(Me.DataBlock("Q0814").ValueString) Then
							sql.Where.Parts.Add(whereGroup)
						End If


						lstItems = sql.GetRowDataList(Me.DataBlock)

						mbCompleteRecalc = True
					Case 2000
						'Meldungsdaten-Bulk anhand entsprechender Abfrage erstellen
						Using frmCustomDiag As New frmCustomFormDialog(moFrmMain.DataBlock, "TaxDeclarationFEIN_AskRequery", _T("Postenselektion"), "")
							' The dialog receives the empty list under "Items", and on OK the list
							' it leaves there becomes the item set. Cancelling keeps the empty
							' list, which stops Recalculate.
							Dim paramDic As New Dictionary(Of String, Object)
							paramDic.Add("Items", lstItems)
							If frmCustomDiag.ShowAndFill(Me.DataBlock.GetRowIdentifier(ML.Table), True, paramDic, moFrmMain) <> DialogResult.OK Then
								Return lstItems
							Else
								lstItems = DirectCast(paramDic("Items"), List(Of clRowData))
							End If
						End Using
					Case 3000
						Return lstItems
				End Select

				' Items are sorted by their number of model paths with cardinality above 1, then
				' by total path count, so flatter items are stored first. Deeper items then find
				' groups created earlier by reference ID. lstItems is already assigned here, so
				' Structures reads the unsorted list instead of prompting again. A missing
				' structure throws.
				lstItems = lstItems.OrderBy(Function(rdTemp) New clTaxDeclarationFEIN.clFEINReportingStructure(Me.DataBlock, GetStructure(rdTemp)).ModelPaths.Where(Function(oPath) oPath.Cardinality > 1).Count).ThenBy(Function(rdTemp) New clTaxDeclarationFEIN.clFEINReportingStructure(Me.DataBlock, GetStructure(rdTemp)).ModelPaths.Count).ToList

				Return lstItems
			End Get
		End Property

		Private lstTaxData As List(Of clRowData)
		''' <summary>
		''' Loads TX rows joined with PP and ML for the current Q0000 and source "SQL". Only rows
		''' whose Q76P1/Q73P1 pair equals some item's P1000/P1999 are kept. Reading this loads Items
		''' first if needed, and removal waits until the scan is done.
		''' </summary>
		Public ReadOnly Property TaxData As List(Of clRowData)
			Get
				If lstTaxData IsNot Nothing Then
					Return lstTaxData
				End If

				Dim sql As New clSQLQueryNew(PP.Table)
				sql.From.AddTable(TX.Table, JOIN_TYPE.INNER_JOIN)
				sql.From.AddTable(ML.Table, JOIN_TYPE.INNER_JOIN)

				sql.Fields.AddRange(TX.Table.Fields)

				sql.Where.AddSimplePart("Q0000", Me.DataBlock("Q0000").ValueString)
				sql.Where.AddSimplePart("P1819", "SQL")

				lstTaxData = sql.GetRowDataList(Me.DataBlock)

				Dim ItemsToRemove As New List(Of clRowData)
				For Each rowTX As clRowData In lstTaxData
					Dim ItemFound As Boolean = False
					For Each rowPP As clRowData In Items
						If rowTX.FieldData("Q76P1").ValueString = rowPP.FieldData("P1000").ValueString AndAlso
						   rowTX.FieldData("Q73P1").ValueString = rowPP.FieldData("P1999").ValueString Then
							ItemFound = True
							Exit For
						End If
					Next
					If Not ItemFound Then
						ItemsToRemove.Add(rowTX)
					End If
				Next


				For Each rowTX As clRowData In ItemsToRemove
					lstTaxData.Remove(rowTX)
				Next


				Return lstTaxData
			End Get
		End Property

		Private lstStructures As List(Of clRowData)
		''' <summary>
		''' Loads the MA rows whose Q16Q2 equals the P06Q2 of the P0 row named by the current Q06P0
		''' and Q0999. Rows whose Q1808 matches no item's P1802 are dropped, and GetStructure
		''' searches only this list.
		''' </summary>
		Public ReadOnly Property Structures As List(Of clRowData)
			Get
				If lstStructures IsNot Nothing Then
					Return lstStructures
				End If

				Dim sql As New clSQLQueryNew(MA.Table)


				sql.Where.AddSimplePart("Q16Q2", Me.DataBlock.QueryRow(New clRowIdentifier(Me.DataBlock("Q06P0").ValueString, Me.DataBlock("Q0999").ValueString, "P0"), False).FieldData("P06Q2").ValueString)

				lstStructures = sql.GetRowDataList(Me.DataBlock)

				Dim ItemsToRemove As New List(Of clRowData)
				For Each rowMA As clRowData In lstStructures
					Dim ItemFound As Boolean = False
					For Each rowPP As clRowData In Items
						If rowMA.FieldData("Q1808").ValueString = rowPP.FieldData("P1802").ValueString Then
							ItemFound = True
							Exit For
						End If
					Next
					If Not ItemFound Then
						ItemsToRemove.Add(rowMA)
					End If
				Next


				For Each rowMA As clRowData In ItemsToRemove
					lstStructures.Remove(rowMA)
				Next


				Return lstStructures
			End Get
		End Property

		Private lstGroups As List(Of clRowData)
		''' <summary>
		''' Caches the DG rows of the current Q0000 and never reloads them, so code that creates or
		''' deletes groups must update this list itself.
		''' </summary>
		Public ReadOnly Property DataGroups As List(Of clRowData)
			Get
				If lstGroups IsNot Nothing Then
					Return lstGroups
				End If

				Dim sql As New clSQLQueryNew(DG.Table)

				sql.Where.AddSimplePart("Q86Q0", Me.DataBlock("Q0000").ValueString)

				lstGroups = sql.GetRowDataList(Me.DataBlock)
				Return lstGroups
			End Get
		End Property


		''' <summary>
		''' Rebuilt on every read from the current Q3800 term, so callers may append to it. Start
		''' and end dates each come under two names, so an item query can use either.
		''' </summary>
		Public ReadOnly Property StaticParameters As List(Of DbParameter)
			Get
				Dim ct As New clCalcTerms(Me.DataBlock("Q3800").ValueString)
				Return New List(Of DbParameter) From {
					DBLayer.NewParameter("PeriodeStart", ct.FirstDate),
					DBLayer.NewParameter("DateFrom", ct.FirstDate),
					DBLayer.NewParameter("PeriodeEnde", ct.LastDate),
					DBLayer.NewParameter("DateUntil", ct.LastDate),
					DBLayer.NewParameter("Periode", ct.Term)
				}
			End Get
		End Property

#End Region

		''' <summary>
		''' Set only by "Ja (Alle)"; it selects one bulk delete of all old values instead of a
		''' delete per item.
		''' </summary>
		Private mbCompleteRecalc As Boolean = False

#Region "Functions"


		''' <summary>
		''' Hängt alle existierenden Werte und Felder zu einem Posten und löscht diese in der Datenbank
		''' </summary>
		''' <param name="rdPP">Posten Datenzeile</param>
		Private Sub DeletePreviousValue(rdPP As clRowData)
			' Finds the item's TX rows by key and owner. Each value leaves its group's value list,
			' is queued for deletion and is dropped from TaxData. A group left without values is
			' removed from DataGroups and deleted, and the deletions are saved at once, not
			' through moBulk.
			Dim collectedData As New List(Of clRowData)
			For Each rowTX As clRowData In TaxData
				If rowTX.FieldData("Q76P1").ValueString = rdPP.Key AndAlso rowTX.FieldData("Q73P1").ValueString = rdPP.Owner Then
					collectedData.Add(rowTX)
				End If
			Next

			Dim delBulk As New clRowObjectsBulk
			For Each rowTX As clRowData In collectedData
				Dim tempValue As New clTaxDeclarationFEIN.clFEINValue(DataBlock, rowTX, Nothing)
				Dim tempGroup As clTaxDeclarationFEIN.clFeinValueGroup = tempValue.Group
				tempGroup.Values.RemoveAll(Function(oTempValue) oTempValue.Key = tempValue.Key)
				rowTX.DeleteBulk(delBulk)
				TaxData.Remove(rowTX)
				If tempGroup.Values.Count = 0 Then
					DataGroups.Remove(tempValue.Group.Row)
					tempGroup.DeleteBulk(delBulk)
				End If
			Next
			delBulk.Save(DataBlock)
		End Sub

		''' <summary>
		''' Deletes in two saved steps. First go all TX rows of the current Q0000 whose item source
		''' is "SQL". Then go DG rows of that Q0000 whose key is no group ID of any TX row, so
		''' groups emptied by the first step are caught. Null group IDs become '' so that NOT IN is
		''' not voided by nulls.
		''' </summary>
		Public Sub DeletePreviousValues()
			Dim recalcTX As New clSQLQueryNew(TX.Table)
			recalcTX.From.AddTable(PP.Table, JOIN_TYPE.INNER_JOIN)
			recalcTX.Fields.AddRange(TX.Table.Fields)
			recalcTX.Where.AddSimplePart("Q76Q0", Me.DataBlock("Q0000").ValueString, enClause_Operator.Clause_Equals)
			recalcTX.Where.AddSimplePart("P1819", "SQL")
			Dim recalcTXBulk As New clRowObjectsBulk
			For Each rowTX As clRowData In recalcTX.GetRowDataList(Me.DataBlock)
				rowTX.DeleteBulk(recalcTXBulk)
			Next
			Using ofp As New clProgressCallback(recalcTXBulk.DeleteList.Count, moFrmMain)
				ofp.Start()
				ofp.MainMessage = _T("Lösche alte Daten (1/3)")
				recalcTXBulk.Save(Me.DataBlock, Nothing, ofp)
			End Using

			Dim recalcDGSql As New clSQLQueryNew(DG.Table)
			Dim recalcDGNotInTX As New clSQLQueryNew(TX.Table)
			recalcDGNotInTX.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField("IsNull(TX_GroupID, '')", "GroupID"))
			recalcDGNotInTX.Distinct = True
			recalcDGSql.Where.AddSimpleNotInPart("Q8000", recalcDGNotInTX)
			recalcDGSql.Where.AddSimplePart("Q86Q0", Me.DataBlock("Q0000").ValueString, enClause_Operator.Clause_Equals)
			Dim recalcDGBulk As New clRowObjectsBulk

			For Each rowDG As clRowData In recalcDGSql.GetRowDataList(Me.DataBlock)
				rowDG.DeleteBulk(recalcDGBulk)
			Next

			Using ofp As New clProgressCallback(recalcDGBulk.DeleteList.Count, moFrmMain)
				ofp.Start()
				ofp.MainMessage = _T("Lösche alte Datengruppen (2/3)")
				recalcDGBulk.Save(Me.DataBlock, Nothing, ofp)
			End Using
		End Sub

		''' <summary>
		''' Compares the item's P1802 as an integer with Q1808 of the filtered structures and
		''' returns the first hit. With no hit it throws ArgumentException.
		''' </summary>
		Private Function GetStructure(rdPP As clRowData) As clRowData
			Dim intItem As Integer = rdPP.FieldData("P1802").ValueInteger

			For Each rdMA In Structures
				If rdMA.FieldData("Q1808").ValueInteger = intItem Then
					Return rdMA
				End If
			Next

			Throw New ArgumentException(_TF("Es wurde kein Meldungsaufbau-Datensatz für den Posten mit dem Konto {0} gefunden.", intItem))
		End Function

#End Region
		Private lstSavedRows As List(Of clRowData)


		''' <summary>
		''' Sucht die Datengruppe des übergebenen Elements
		''' </summary>
		''' <param name="strReferenceID">Element, zu dem die Datengruppe gesucht werden soll</param>
		''' <returns>gefundene Datengruppe bzw. Nothing</returns>
		Private Function GetParent(strReferenceID As String, Optional strParentID As String = "", Optional strGroupID As String = "") As clRowData
			' Returns the first cached group that passes every filter. Parent ID and group ID are
			' compared only when given, and a group lacking that field is then skipped. Reference
			' ID and Q86Q0 are compared only when the group has those fields.
			For Each dgTemp As clRowData In Me.DataGroups
				If strParentID <> "" Then
					If Not dgTemp.Fields.Contains(Me.DataBlock.FieldMap.Item("Q86Q8")) Then Continue For
					If dgTemp.FieldData("Q86Q8").ValueString <> strParentID Then Continue For
				End If

				If strGroupID <> "" Then
					If Not dgTemp.Fields.Contains(Me.DataBlock.FieldMap.Item("Q8800")) Then Continue For
					If dgTemp.FieldData("Q8800").ValueString <> strGroupID Then Continue For
				End If

				If dgTemp.Fields.Contains(Me.DataBlock.FieldMap.Item("Q8801")) Then
					If dgTemp.FieldData("Q8801").ValueString <> strReferenceID Then Continue For
				End If

				If dgTemp.Fields.Contains(Me.DataBlock.FieldMap.Item("Q86Q0")) Then
					If dgTemp.FieldData("Q86Q0").ValueString <> Me.DataBlock("Q0000").ValueString Then Continue For
				End If

				Return dgTemp
			Next

			Return Nothing
		End Function

		''' <summary>Speichert einen einfachen Wert aus der TX-Tabelle</summary>
		Public Sub SaveSingleField(rdTX As clRowData, drTX As DataRow)
			' A one-column result stores its first column as the value and gets no group.
			rdTX.SetFieldData("Q7800", drTX.Item(0))
		End Sub

		''' <summary>Speichert einen Zeilenwert in die Daten-Tabellen</summary>
		Public Sub SaveReferencedTarget(rdTX As clRowData, drTX As DataRow, rdPP As clRowData)
			' The two columns must be named ReferenceID and Value. The value is set first; then a
			' group is found or created, and its key goes to Q76Q8.
			Dim strReferenceID As String = MakeText(drTX.Item("ReferenceID"))
			Dim rdParent As clRowData = Nothing

			rdTX.SetFieldData("Q7800", drTX.Item("Value"))

			Dim rptStructure As New clTaxDeclarationFEIN.clFEINReportingStructure(Me.DataBlock, GetStructure(rdPP))

			Dim lstMultiNames As New List(Of String)
			For i As Integer = 0 To rptStructure.ModelPaths.Count - 1
				If rptStructure.ModelPaths.Item(i).Cardinality > 1 Then lstMultiNames.Add(rptStructure.ModelPaths.Item(i).Model)
			Next

			' A group is reused only when at most one model path repeats, the group has no Q86Q8
			' and it belongs to the current Q0000; the last match wins. With two or more repeating
			' paths, every row creates a new group.
			For Each rowDG As clRowData In Me.DataGroups
				If rowDG.FieldData("Q8801").ValueString = strReferenceID Then
					If lstMultiNames.Count <= 1 AndAlso IsEmpty(rowDG.FieldData("Q86Q8").ValueString) AndAlso rowDG.FieldData("Q86Q0").ValueString = Me.DataBlock("Q0000").ValueString Then
						rdParent = rowDG
					End If
				End If
			Next

			If rdParent Is Nothing Then
				rdParent = clRowData.GetRowForAddNew(Me.DataBlock, DG.Table)
				rdParent.SetFieldData("Q86Q0", Me.DataBlock("Q0000").ValueString)

				Dim strMeldsteuer As String

				' Q8800 naming: no repeating path gives the declaration alone. V, SO or V_Sonstige
				' (any case) use DataModel up to the last repeating name, with "declaration/" in
				' front for later periods, e.g. "A/B/C" with "C" gives "A/B/". Other declarations
				' give the declaration, a slash and the last repeating name, e.g. "X/Rows".
				If lstMultiNames.Count = 0 Then
					strMeldsteuer = rptStructure.Declaration
				ElseIf rptStructure.Declaration.IsAnyOfCI("V", "SO", "V_Sonstige") Then
					Dim frame As New clCalcTerms(rptStructure.Period)
					If frame.FirstDate.Year < 2023 Then
						strMeldsteuer = rptStructure.DataModel.Substring(0, rptStructure.DataModel.IndexOf(lstMultiNames.Item(lstMultiNames.Count - 1)))
					Else
						strMeldsteuer = If(IsNotEmpty(rptStructure.Declaration), rptStructure.Declaration & "/", String.Empty) & rptStructure.DataModel.Substring(0, rptStructure.DataModel.IndexOf(lstMultiNames.Item(lstMultiNames.Count - 1)))
					End If
				Else
					strMeldsteuer = rptStructure.Declaration & "/" & lstMultiNames.Item(lstMultiNames.Count - 1)
				End If

				rdParent.SetFieldData("Q8800", strMeldsteuer)

				' With at most one repeating path the group becomes a root keyed by the reference
				' ID. Otherwise the user decides per row: skip returns and leaves rdTX without a
				' group key, though the caller still queues it. Cancel throws UserAbortedException
				' into Recalculate's handler.
				If lstMultiNames.Count <= 1 Then
					rdParent.SetFieldData("Q8801", strReferenceID)
					rdParent.SetFieldData("Q86Q8", DBNull.Value)
				Else
					Dim intResult As Integer = mdTools.ShowInfo(moFrmMain, _T("Datenaktualisierung"), _TF("Es wurde keine eindeutige ParentID für den Posten mit dem Konto {0} vergeben. Soll die erste gültige ID verwendet werden?", rdPP.FieldData("P1802").ValueString), buttons:={_T("Ja"), _T("Datensatz überspringen"), _T("Abbrechen")})

					If intResult = 2000 Then 'Datensatz überspringen
						Return
					ElseIf intResult = 3000 Then
						Throw New UserAbortedException
					End If

					' Uses the first cached group with this reference ID, or else the last row in
					' moBulk's update list whose Q8801 matches. If neither exists, an
					' ArgumentException asks the user to check the query.
					Dim rdMapParent As clRowData = GetParent(strReferenceID)

					If rdMapParent Is Nothing Then
						For Each dgTemp As Tuple(Of clRowData, Action(Of clRowData)) In moBulk.UpdateList
							If dgTemp.Item1.FieldData("Q8801").ValueString = strReferenceID Then
								rdMapParent = dgTemp.Item1
							End If
						Next

						If rdMapParent Is Nothing Then
							Throw New ArgumentException(_TF("Für den Posten mit dem Konto {0} wurde weder eine ParentID hinterlegt noch wurde eine Gruppe mit der Referenz-ID gefunden. Bitte prüfen Sie die Abfrage.", rdPP.FieldData("P1802").ValueString))
						End If
					End If

					rdParent.SetFieldData("Q86Q8", rdMapParent.Key)
					TraceInfo(_TF("Es wurde keine eindeutige ParentID für den Posten mit dem Konto {0} vergeben. Die erste gefundene ID ({1}) wird verwendet.", rdPP.FieldData("P1802").ValueString, rdMapParent.Key))
				End If

				' The group is saved at once so that its key exists before rdTX refers to it. It
				' is cached for later lookups and recorded for rollback.
				rdParent.Save(Me.DataBlock)
				Me.DataGroups.Add(rdParent)
				lstSavedRows.Add(rdParent)
			End If

			rdTX.SetFieldData("Q76Q8", rdParent.Key)
		End Sub

		''' <summary>Speichert die Formularzeile als Kind der Zeile mit geforderter ParentID</summary>
		Public Sub SaveTargetChild(rdTX As clRowData, drTX As DataRow, rdPP As clRowData)
			' The columns must be named ReferenceID, ParentID and Value. A cached group matching
			' reference and parent is reused and gets Q86Q0 set only in memory. Otherwise a new
			' group takes Q8800 as named in SaveReferencedTarget, Q8801 and Q86Q8 from this row,
			' and is saved at once.
			Dim strReferenceID As String = MakeText(drTX.Item("ReferenceID"))
			Dim strParentID As String = MakeText(drTX.Item("ParentID"))

			Dim rdParent As clRowData = GetParent(strReferenceID, strParentID)

			If rdParent IsNot Nothing Then
				rdParent.SetFieldData("Q86Q0", Me.DataBlock("Q0000").ValueString)
			End If

			rdTX.SetFieldData("Q7800", drTX.Item("Value"))

			If rdParent Is Nothing Then
				Dim rptStructure As New clTaxDeclarationFEIN.clFEINReportingStructure(Me.DataBlock, GetStructure(rdPP))

				Dim lstMultiNames As New List(Of String)
				For i As Integer = 0 To rptStructure.ModelPaths.Count - 1
					If rptStructure.ModelPaths.Item(i).Cardinality > 1 Then lstMultiNames.Add(rptStructure.ModelPaths.Item(i).Model)
				Next

				rdParent = clRowData.GetRowForAddNew(Me.DataBlock, DG.Table)
				rdParent.SetFieldData("Q86Q0", Me.DataBlock("Q0000").ValueString)
				rdParent.SetFieldData("Q8801", strReferenceID)
				If lstMultiNames.Count > 0 Then
					If rptStructure.Declaration.IsAnyOfCI("V", "SO", "V_Sonstige") Then
						Dim frame As New clCalcTerms(rptStructure.Period)
						If frame.FirstDate.Year < 2023 Then
							rdParent.SetFieldData("Q8800", rptStructure.DataModel.Substring(0, rptStructure.DataModel.IndexOf(lstMultiNames.Item(lstMultiNames.Count - 1))))
						Else
							rdParent.SetFieldData("Q8800", If(IsNotEmpty(rptStructure.Declaration), rptStructure.Declaration & "/", String.Empty) & rptStructure.DataModel.Substring(0, rptStructure.DataModel.IndexOf(lstMultiNames.Item(lstMultiNames.Count - 1))))
						End If
					Else
						rdParent.SetFieldData("Q8800", rptStructure.Declaration & "/" & lstMultiNames.Item(lstMultiNames.Count - 1))
					End If
				Else
					rdParent.SetFieldData("Q8800", rptStructure.Declaration)
				End If
				rdParent.SetFieldData("Q86Q8", strParentID)
				Me.DataGroups.Add(rdParent)
				rdParent.Save(Me.DataBlock)
				lstSavedRows.Add(rdParent)
			End If

			rdTX.SetFieldData("Q76Q8", rdParent.Key)
		End Sub

		''' <summary>Berechnet die Werte aus</summary>
		Public Sub Recalculate()
			' The order matters: the level check, then Items with its prompt, then the optional
			' full delete, so TaxData and DataGroups load only after the old data is gone.
			Try
				If MakeText(moFrmMain.DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q0" Then
					ShowHint(_T("Die Meldungen können nur im Reiter ""Meldungen"" für eine ausgewählte Meldung aktualisiert werden."))
					Return
				End If

				' An empty item set, including a cancelled or "Nein" prompt, ends the run without
				' changes.
				If Me.Items Is Nothing OrElse Me.Items.Count = 0 Then
					Exit Sub
				End If

				If mbCompleteRecalc Then
					DeletePreviousValues()
				End If

				Using ofp As New clProgressCallback(Me.Items.Count, moFrmMain)
					ofp.Start()
					If mbCompleteRecalc Then
						ofp.MainMessage = _T("Werte-Verarbeitung (3/3)")
					Else
						ofp.MainMessage = _T("Werte-Verarbeitung")
					End If

					For Each rowPP As clRowData In Me.Items
						' Each query gets the period parameters plus Produkt and Owner, both set
						' to the item owner, and Konto from P1802.
						Dim params As New List(Of DbParameter)
						params.AddRange(StaticParameters)
						params.Add(DBLayer.NewParameter("Produkt", rowPP.Owner))
						params.Add(DBLayer.NewParameter("Owner", rowPP.Owner))
						params.Add(DBLayer.NewParameter("Konto", rowPP.FieldData("P1802").ValueString))


						' An item marked "SQL" but with no query in P1820 is skipped, and
						' ShowInfoOnce reports it.
						If IsEmpty(rowPP.FieldData("P1820").ValueString) Then
							ShowInfoOnce(moFrmMain, _TF("Für den Posten {0} ist als Quelle 'SQL' hinterlegt, aber keine Abfrage.", rowPP.Identifier.SerializeWithUnderscores))
							Continue For
						End If

						' In a partial run an item's old values are deleted right before its query
						' runs, so a query that returns no rows leaves the item without values.
						If Not mbCompleteRecalc Then
							DeletePreviousValue(rowPP)
						End If

						Dim dt As DataTable = Me.DataBlock.GetDataEngine().GetDataTableFromQuery(rowPP.FieldData("P1820").ValueString, True, params.ToArray)

						' An empty result is skipped. More than three columns throws, which ends
						' the whole run through the catch block.
						If dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 Then
							Continue For
						End If

						If dt.Columns.Count > 3 Then
							Throw New ArgumentException(_TF("Die Abfrage des Postens mit dem Konto {0} hat mehr als drei Spalten zurückgegeben.", rowPP.FieldData("P1802").ValueString))
						End If

						For Each dr As DataRow In dt.Rows
							Dim rowTX As clRowData = clRowData.GetRowForAddNew(Me.DataBlock, TX.Table)
							' The column count picks the handler: one column gives a plain value,
							' two a referenced group, three a group under a parent. Each new TX
							' row then gets the current Q0000, item key and owner, is cached in
							' TaxData, and is only queued in moBulk.
							Select Case dt.Columns.Count
								Case 1 'Ein einfacher Wert
									SaveSingleField(rowTX, dr)
								Case 2 'Ein Wert, der referenziert wird
									SaveReferencedTarget(rowTX, dr, rowPP)
								Case 3 'Ein Baum-Wert
									SaveTargetChild(rowTX, dr, rowPP)
							End Select

							rowTX.SetFieldData("Q76Q0", Me.DataBlock("Q0000").ValueString)

							rowTX.SetFieldData("Q76P1", rowPP.Key)
							rowTX.SetFieldData("Q73P1", rowPP.Owner)
							TaxData.Add(rowTX)

							rowTX.SaveBulk(moBulk)
						Next dr

						ofp.IncrementQuick()

						' On a user cancel the groups saved in this run are deleted. Queued values
						' are never written because moBulk.Save is not reached, while old values
						' that were already deleted stay deleted.
						If ofp.UserTerminated Then
							mdTools.ShowInfo(_T("Werte-Verarbeitung"), _T("Der Vorgang wurde durch den Benutzer abgebrochen"))

							If lstSavedRows IsNot Nothing Then
								Dim delBulk As New clRowObjectsBulk

								For Each row As clRowData In lstSavedRows
									row.DeleteBulk(delBulk)
								Next

								delBulk.Save(DataBlock, "frmTaxDeclaration.Recalculate (User cancelled)")
							End If

							Return
						End If

					Next rowPP

				End Using

				' Values are written only after every item is done. The active inner tab's child
				' form is cast to frmCustomForm and reset, so it shows the new data.
				moBulk.Save(Me.DataBlock)
				CType(moFrmMain.DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("ResetForm")
				mdTools.ShowInfo(_T("Werte-Verarbeitung"), _T("Die Werte wurden erfolgreich abgefragt"))
			Catch ex As Exception
				' Any exception, including a user abort, is shown, and the groups saved so far are
				' deleted under the same audit text used for a cancel.
				ShowError(ex)
				If lstSavedRows IsNot Nothing Then
					Dim delBulk As New clRowObjectsBulk

					For Each row As clRowData In lstSavedRows
						row.DeleteBulk(delBulk)
					Next

					delBulk.Save(DataBlock, "frmTaxDeclaration.Recalculate (User cancelled)")
				End If
			End Try
		End Sub

	End Class
End Class
