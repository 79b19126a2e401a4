' Three reporting frame forms derive from frmFrameMeldungen, one per report type, and differ
' mainly in the keys they pass to the base constructor, their license task and the transmission
' type of their configuration dialog. Each menu handler first checks which tree item or tab is
' active in DataExplorer and shows a hint if it is the wrong one. It then hands the work to a
' custom-form action, to a reporting helper (clReportingBBkAWZEL or clReportingAIFMD), or saves
' new rows itself, and afterwards reselects or requeries the explorer so the view shows the
' result. Each form is reached through its shadowing GetInstance as a singleton, and the obsolete
' handlers forward to their replacements only when RightsManager grants the replacement's right.
Imports System.Runtime.InteropServices
Imports eAgentur.mdTypes
Imports eAgentur.PDF
Imports eAgentur.xtbl
Imports mdFieldmap
Imports mdGlobals
Imports mdLicense
Imports mdPublicEnums

''' <summary>
''' Report frame for AWZEL; every form in this file sets Initialized to True before calling
''' Init(Nothing).
''' </summary>
Public Class frmFrameMeldungBbkAWZEL : Inherits frmFrameMeldungen

	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock, "Main_MeldungenBbkAWZEL", "BBk_AWZEL", "AWZEL")

		SetTitle(_T("Bbk AWZEL mit Features", Nothing))

		CloseOnEscape = False

		Initialized = True
		Call Me.Init(Nothing)

	End Sub

	''' <summary>
	''' Old menu entry; if the right is not granted nothing happens and no message is shown.
	''' </summary>
	<Obsolete("mnuReportingConfigAccessDataAPI verwenden")>
	Public Sub mnuZugangsdatenBbk(sender As Object)
		If RightsManager.CheckRight("mnuReportingConfigAccessDataAPI", "") = True Then
			Call mnuReportingConfigAccessDataAPI(sender)
		End If
	End Sub

	''' <summary>
	''' Opens the modal access-data dialog configured for the AWZEL transmission type.
	''' </summary>
	Public Overrides Sub mnuReportingConfigAccessDataAPI(sender As Object)

		Dim dlgAZKonfiguration As New frmBbkKonfigurationDialog(clFileTransmission.enTransmissionType.enBbkAWZEL)
		dlgAZKonfiguration.ShowDialog()

	End Sub

	Public Sub mnuMeldungKurseHolenBerechnen(sender As Object)

		' With the null-conditional chain, a missing tab yields a Nothing string, which VB
		' compares as an empty string, so the hint is shown instead of an exception being thrown.
		If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungAWZELWerte" Then
			Call ShowHint(_T("In diesem Verzeichnis wird kein Kurs benötigt.", Nothing))
			Return
		End If

		' The child form of the checked tab is cast to frmCustomForm, and the exchange-rate work
		' happens inside its "CalcExRate" action.
		Call CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("CalcExRate")

	End Sub

	Public Overrides Sub mnuReportingConfigReportsUpdateReports(sender As Object)

		' Runs only when the selected tree item belongs to table Q3; a missing selection becomes
		' an empty text and fails the check.
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			Call ShowHint(_T("Diese Funktion ist nur in Meldungen verfügbar.", Nothing))
			Return
		End If

		Dim sqlQueryStaticProducts As New clSQLQueryNew(enSqlFlags.None)
		sqlQueryStaticProducts.Fields.AddRange(xtbl.PL.Table.Fields)
		sqlQueryStaticProducts.Where.AddSimplePart(FieldMap("P06Q2"), "AWZEL")

		' Candidate products come from a filter on P06Q2 with the pattern %AWZEL%.
		Dim riProduct = GetPossibleReports("P06Q2,~%AWZEL%")

		' Only an empty list stops here; a Nothing result is passed on to CreateMissingReports
		' unchanged.
		If riProduct IsNot Nothing AndAlso riProduct.Count = 0 Then Exit Sub

		' The progress callback is sized for a single step and is disposed when the Using block
		' ends.
		Using progress As New clProgressCallback(1)
			clReportingBBkAWZEL.CreateMissingReports(DataBlock, riProduct, progress)
		End Using

		Call DataExplorer.ReselectItem(True)

	End Sub

	<Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
	Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)
		If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports", "") = True Then
			Call mnuReportingConfigReportsUpdateReports(sender)
		End If

	End Sub

	''' <summary>
	''' Shadows the base GetInstance; DataBlock travels as the single constructor argument of the
	''' singleton.
	''' </summary>
	Public Shared Shadows Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMeldungBbkAWZEL
		Return GetSingletonFormInstance(GetType(frmFrameMeldungBbkAWZEL), New Object() {DataBlock}, False)
	End Function

	Public Overrides Function GetLicenseKey() As enLicenseTask
		Return enLicenseTask.StartDalmeRiaReportingAWZEL
	End Function

End Class

''' <summary>
''' Report frame for AUSWI, laid out the same way as the AWZEL frame.
''' </summary>
Public Class frmFrameMeldungBbkAUSWI : Inherits frmFrameMeldungen

	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock, "Main_MeldungenBbkAUSWI", "BBk_AUSWI", "AUSWI")
		SetTitle(_T("Bbk AUSWI mit Features", Nothing))

		CloseOnEscape = False

		Initialized = True
		Call Me.Init(Nothing)

	End Sub

	<Obsolete("mnuReportingConfigAccessDataAPI verwenden")>
	Public Sub mnuZugangsdatenBbk(sender As Object)
		If RightsManager.CheckRight("mnuReportingConfigAccessDataAPI", "") = True Then
			Call mnuReportingConfigAccessDataAPI(sender)
		End If
	End Sub

	Public Overrides Sub mnuReportingConfigAccessDataAPI(sender As Object)

		Dim dlgAZKonfiguration As New frmBbkKonfigurationDialog(clFileTransmission.enTransmissionType.enBbkAUSWI)
		dlgAZKonfiguration.ShowDialog()

	End Sub

	Public Sub mnuMeldungKurseHolenBerechnen(sender As Object)

		' A tab that is not TabMeldungAUSWIWerte, or no tab at all, only shows the hint.
		If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungAUSWIWerte" Then
			Call ShowHint(_T("In diesem Verzeichnis wird kein Kurs benötigt.", Nothing))
			Return
		End If

		Call CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("CalcExRate")

	End Sub

	Public Overrides Sub mnuReportingConfigReportsUpdateReports(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			Call ShowHint(_T("Diese Funktion ist nur in Meldungen verfügbar.", Nothing))
			Return
		End If

		' Uses the pattern %AUSWI% and then calls the same CreateMissingReports helper that the
		' AWZEL frame uses.
		Dim riProduct = GetPossibleReports("P06Q2,~%AUSWI%")

		If riProduct IsNot Nothing AndAlso riProduct.Count = 0 Then Exit Sub

		Using progress As New clProgressCallback(1)
			clReportingBBkAWZEL.CreateMissingReports(DataBlock, riProduct, progress)
		End Using

		Call DataExplorer.ReselectItem(True)

	End Sub

	<Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
	Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)
		If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports", "") = True Then
			Call mnuReportingConfigReportsUpdateReports(sender)
		End If

	End Sub

	Public Shared Shadows Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMeldungBbkAUSWI
		Return GetSingletonFormInstance(GetType(frmFrameMeldungBbkAUSWI), New Object() {DataBlock}, False)
	End Function

	Public Overrides Function GetLicenseKey() As enLicenseTask
		Return enLicenseTask.StartDalmeRiaReportingAUSWI
	End Function

End Class

''' <summary>
''' Report frame for AIFMD, which also creates report and product rows itself and starts the
''' feedback download.
''' </summary>
Public Class frmFrameMeldungAIFMD : Inherits frmFrameMeldungen

	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock, "Main_MeldungenAIFMD", "AIFMD", "AIFMD")
		SetTitle(_T("AIFMD mit Features", Nothing))

		CloseOnEscape = False

		Initialized = True
		Call Me.Init(Nothing)

	End Sub

	Public Shared Shadows Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMeldungAIFMD
		Return GetSingletonFormInstance(GetType(frmFrameMeldungAIFMD), New Object() {DataBlock}, False)
	End Function

	Public Overrides Function GetLicenseKey() As enLicenseTask
		Return enLicenseTask.StartDalmeRiaReportingAIFMD
	End Function

	''' <summary>
	''' Links the open report header to products: for each PL row whose P06Q2 is "AIFMD" and which
	''' is among the candidates, an ML row is saved unless one already exists for that header and
	''' plan.
	''' </summary>
	Public Overrides Sub mnuReportingConfigReportsUpdateReports(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q3" Then
			Call ShowHint(_T("Diese Funktion ist nur in Meldungen verfügbar.", Nothing))
			Return
		End If

		Dim sqlQueryStaticProducts As New clSQLQueryNew(enSqlFlags.None)
		sqlQueryStaticProducts.Fields.AddRange(xtbl.PL.Table.Fields)
		sqlQueryStaticProducts.Where.AddSimplePart(FieldMap("P06Q2"), "AIFMD")

		Dim riProduct = GetPossibleReports("P06Q2,~%AIFM%")

		' A Nothing candidate list is not an exit case; in the loop below it lets every static
		' product through.
		If riProduct IsNot Nothing AndAlso riProduct.Count = 0 Then Exit Sub

		Dim rodStaticProducts As List(Of clRowData) = sqlQueryStaticProducts.GetRowDataList(DataBlock)

		' The progress total equals the number of static products, and each iteration adds one
		' step labelled with the product's P0621 value.
		Using progress As New clProgressCallback(rodStaticProducts.Count)
			progress.ShowDialog(Me)

			For Each rowStaticProducts In rodStaticProducts
				progress.Increment(1, _T("AIF-Produkte erzeugen", Nothing) + $" | {rowStaticProducts.FieldData("P0621", Nothing).ValueString}")

				If riProduct Is Nothing OrElse riProduct.Exists(Function(ri) ri.Key = rowStaticProducts.Key) Then
					' Counts the existing AIFM_ML_Meldungen rows for Q3000 and P0000, with single
					' quotes doubled inside the SQL literals, so a value ab'c is sent as 'ab''c';
					' a new row is created only when the count is 0.
					If MakeInt(DataBlock.DataEngine.GetValueFromQuery($"SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '{Replace(DataBlock("Q3000").ValueString, "'", "''")}'	AND ML_PlanID = '{Replace(rowStaticProducts.FieldData("P0000", Nothing).ValueString, "'", "''")}'", False, Nothing, True)) = 0 Then
						' The new row's ID comes from the ML table's counter, with the table's
						' default owner.
						Dim newRow As clRowData = New clRowData(New clRowIdentifier(DataBlock.DataEngine.CounterValue(DataBlock, xtbl.ML.Table.TableID), xtbl.ML.Table.DefaultOwner(), xtbl.ML.Table.TableID))
						newRow.SetFieldData("Q06Q3", DataBlock("Q3000"), False)
						newRow.SetFieldData("Q06P0", rowStaticProducts.FieldData("P0000", Nothing), False)
						' Marking the row enPreparedForAdding makes Save insert it rather than
						' update it.
						newRow.Status = clRowData.enRowStatus.enPreparedForAdding
						newRow.Save(DataBlock, Nothing, Nothing)
					End If
				End If
			Next
		End Using

		Call DataExplorer.ReselectItem(True)

	End Sub

	Public Sub mnuReportingOverviewAIFMDDetails(sender As Object)

		' Each of these three overview entries only passes a fixed report name to
		' MeldungBerichtAnzeigen.
		Call MeldungBerichtAnzeigen("AIFMD_Meldung_Check_Werte_Details")

	End Sub

	Public Sub mnuReportingOverviewAIFMDGeneral(sender As Object)

		Call MeldungBerichtAnzeigen("AIFMD_Meldung_Check_Werte_Allgemein")

	End Sub

	Public Sub mnuReportingOverviewAIFMDRawData(sender As Object)

		Call MeldungBerichtAnzeigen("AIFMD_Meldung_Check_Rohdaten")

	End Sub

	<Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
	Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)
		If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports", "") = True Then
			Call mnuReportingConfigReportsUpdateReports(sender)
		End If
	End Sub

	''' <summary>
	''' Works only in the 'AIFM-Manager' tab. Unsaved explorer changes are first passed through
	''' NotifyBeforeSelChange, and then the custom form's "CalcValuesAndKeyFigures" action runs.
	''' </summary>
	Public Sub mnuCalculateValues(sender As Object)
		If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungAIFMDAIFM" Then
			ShowHint(_T("Diese Funktion ist nur im Verzeichnis 'AIFM-Manager' verfügbar.", Nothing))
			Return
		End If

		If DataExplorer.Dirty = True Then
			DataExplorer.NotifyBeforeSelChange()
		End If

		CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("CalcValuesAndKeyFigures")
	End Sub

	Public Sub mnuWerteAbfragen(sender As Object)
		If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungAIFMDAIF" Then
			Call ShowHint(_T("Diese Funktion ist nur im Verzeichnis 'AIF' verfügbar.", Nothing))
			Exit Sub
		End If

		' The buttons return 1000, 2000 and 3000. Only 3000 cancels, 2000 restricts the query to
		' chosen rows, and any other value loads all rows.
		Dim iAnswer As Integer = ShowInfo(_T("Welche Daten sollen geladen werden?", Nothing), _T("Daten abfragen", Nothing), Nothing, Nothing, New String() {_T("Alle Datenzeilen", Nothing) & "|1000", _T("Gewählte Datenzeilen", Nothing) & "|2000", _T("Abbruch", Nothing) & "|3000"})

		If iAnswer <> 3000 Then
			If DataExplorer.Dirty = True Then
				DataExplorer.NotifyBeforeSelChange()
			End If

			Dim rowMK = DataBlock.Rows(xtbl.MK.Table)

			' The work clone gets unique IDs, and the queried ML rows are loaded into it rather
			' than into the form's DataBlock.
			Dim dbQ3Work As clDataBlock = DataBlock.Clone("frmFrameMeldung:muWerteAbfragen", clDataBlock.enCloneFlags.UniqueIDs, False)
			Dim rowQ3 = DataBlock.GetRow("Q3", False)

			Dim MLSQLQuery = New clSQLQueryNew(xtbl.ML.Table, enSqlFlags.None)

			MLSQLQuery.Fields.AddRange(xtbl.ML.Table.Fields)
			' Selects the ML rows whose Q06Q3 equals the key of the current Q3 row.
			MLSQLQuery.Where.AddSimplePart(FieldMap("Q06Q3"), rowQ3.Key)

			Dim Meldungen As clRowData() = MLSQLQuery.GetRowDataList(DataBlock).ToArray

			' If the report has no ML rows at all, the method exits silently before any selection
			' dialog appears.
			If Meldungen Is Nothing OrElse Meldungen.Length = 0 Then
				Exit Sub
			End If

			Dim rodMLs As List(Of clRowData)

			If iAnswer = 2000 Then
				' The user's choice replaces Meldungen, and an OR filter over the chosen row
				' identifiers is added as a further part of the query's Where.
				Meldungen = clReporting.GetMultiValueBoxForReports(DataBlock, rowMK)

				If Meldungen Is Nothing OrElse Meldungen.Length = 0 Then Exit Sub

				Dim selectedML As New List(Of clRowIdentifier)
				selectedML.AddRange(Meldungen.Select(Function(row) row.Identifier))

				Dim condition As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)

				For Each rowML In selectedML
					condition.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(rowML))
				Next

				MLSQLQuery.Where.Parts.Add(condition)
			End If

			rodMLs = MLSQLQuery.GetRows(dbQ3Work)

			' Each row is given ten progress steps, so three ML rows give a total of 30, which
			' QueryAIFValues advances.
			Using progress = New clProgressCallback(rodMLs.Count * 10)
				progress.ShowDialog(Nothing)
				progress.Start()

				progress.SubMessage = _T("Warte auf Rückmeldung von .../...", Nothing)

				Call clReportingAIFMD.QueryAIFValues(rodMLs, rowQ3, dbQ3Work, progress)
			End Using

			Call DataExplorer.ReselectItem(True)

			Call ShowInfo(_T("Abruf abgeschlossen", Nothing), _T("Abruf Meldewerte", Nothing), Nothing, Nothing, Nothing)
		End If
	End Sub

	Public Sub mnuMeldungUpdatePlanungen(sender As Object)

		' Needs an AIF (table Q2) selected in the tree; otherwise an error is shown rather than a
		' hint.
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q2" Then
			Call ShowError(_T("Bitte wählen Sie im Baum einen AIF aus, um dessen Produkte zu aktualisieren.", Nothing))
			Return
		End If

		Dim sqlQueryStaticProducts As New clSQLQueryNew(enSqlFlags.None)
		' The outer list holds the values of field 21000, and the inner query holds the P0621
		' values of products already stored under this Q2000.
		sqlQueryStaticProducts.Fields.Add("21000")

		Dim v_Q2000 As String = DataBlock("Q2000").ValueString

		Dim sqlAIFMDProducts As New clSQLQueryNew(enSqlFlags.None)
		sqlAIFMDProducts.Fields.Add("P0621")
		sqlAIFMDProducts.Where.AddSimplePart("P06Q2", v_Q2000)

		' The progress total is the DOM count of P0621 for P06Q2 = Q2000, while the loop below
		' steps once per static product.
		Using progress As New clProgressCallback(MakeInt(
				DataBlock.GetDom("P0621", enDOMFunction.DOMCount, $"P06Q2,{v_Q2000}", Nothing, Nothing, False))
		)
			progress.Message = _T("Produkte zum tatsächlichen Datum aktualisieren", Nothing)
			progress.ShowDialog(Me)

			For Each strStaticProduct As String In DataBlock.DataEngine.GetListFromQuery(sqlQueryStaticProducts.GetSQL, False, False, Nothing, True, -1)
				Dim existingProducts As New List(Of String)
				' The existing products are queried again on every iteration, so a product saved
				' earlier in the loop is seen. A static value listed twice therefore produces only
				' one row. The first result only serves as the emptiness check.
				Dim products = DataBlock.DataEngine.GetListFromQuery(sqlAIFMDProducts.GetSQL, False, False, Nothing, True, -1)

				If products IsNot Nothing AndAlso products.Length <> 0 Then
					For Each strProduct As String In DataBlock.DataEngine.GetListFromQuery(sqlAIFMDProducts.GetSQL, False, False, Nothing, True, -1)
						existingProducts.Add(strProduct)
					Next
				End If

				If Not existingProducts.Contains(strStaticProduct) Then
					' The ID counter is keyed by the mapped P0000 field, and the row gets the PL
					' table's default owner.
					Dim rowProduct = New clRowData(New clRowIdentifier(DataBlock.DataEngine.CounterValue(DataBlock, FieldMap("P0000")), xtbl.PL.Table.DefaultOwner(), xtbl.PL.Table.TableID))

					rowProduct.SetFieldData("P0621", strStaticProduct, False)
					rowProduct.SetFieldData("P06Q2", v_Q2000, False)
					' The P0800 text joins the AIF key and the product with a space, so F1 and X
					' give "F1 X".
					rowProduct.SetFieldData("P0800", v_Q2000 & " " & strStaticProduct, False)
					rowProduct.Status = clRowData.enRowStatus.enPreparedForAdding
					rowProduct.Save(DataBlock, Nothing, Nothing)
				End If

				progress.Increment(1, Nothing)
			Next
		End Using

		' Requery reloads the explorer, so the new product rows appear under the AIF.
		Call DataExplorer.Requery()

	End Sub

	<Obsolete("mnuReportingConfigAccessDataAPI verwenden")>
	Public Sub mnuZugangsdatenBaFin(sender As Object)

		If RightsManager.CheckRight("mnuReportingConfigAccessDataAPI", "") = True Then
			Call mnuReportingConfigAccessDataAPI(sender)
		End If

	End Sub

	Public Overrides Sub mnuReportingConfigAccessDataAPI(sender As Object)
		' Opens the modal BaFin access-data dialog for the AIFMD transmission type.
		Dim dlgAIFMDKonfiguration As New frmBafinKonfigurationDialog(clFileTransmission.enTransmissionType.enAIFMD)
		dlgAIFMDKonfiguration.ShowDialog()
	End Sub

	Public Overrides Sub MeldungRueckmeldungAbholung()

		' Feedback can be fetched only from the AIFM folder (Q0) or an open report (Q3); every
		' other selection exits with the hint.
		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" OrElse MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then
		Else
			ShowHint(_T("Diese Funktion ist nur im Verzeichnis 'AIFM' oder einer geöffneten Meldung verfügbar.", Nothing))
			Return
		End If

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "C6" Then
		Else
			ShowHint(_T("Diese Funktion ist nur im Verzeichnis 'AIFM' oder einer geöffneten Meldung verfügbar.", Nothing))
			Return
		End If

		Dim rowMK As clRowData = DataBlock.GetRow(xtbl.MK.Table, False)


		Dim strTitle As String = _T("ACHTUNG", Nothing)
		Dim strText As String = _T("Um Rückmeldungen aus der BaFin Meldeplattform zu erhalten, muss eine Verbindung zur BaFin Meldeplattform geöffnet werden. Sobald diese erfolgt ist, kann nicht mehr auf die AIFMD-Daten zugegriffen werden. Aus diesem Grund wird die Formularansicht nochmals aufgefrischt. Dessen wird sich der Anwender bewusst sein und die Daten entsprechend sichern. Anwender setzt sich dafür ein, dass in der Formularansicht keine Daten im Bearbeitungsmodus offen sind bzw. gesichert werden.", Nothing)
		' Only an answer of 1000 continues; any other value ends the method before anything is
		' disabled.
		Dim iAnswer As Integer = ShowInfo(strTitle, strText, Nothing, Nothing, New String() {_T("Fortsetzen", Nothing), _T("Abbrechen", Nothing)})

		If iAnswer <> 1000 Then
			Exit Sub
		End If

		Dim strTitle2 As String = _T("Information", Nothing)
		Dim strText2 As String = _T("Um Daten der Meldeplattform zu erhalten, nutzen Sie jetzt die Funktion bitte erst mit dem Rechtsklick, dann mit der linken Maustaste.", Nothing)
		Call ShowInfo(strTitle2, strText2, Nothing, Nothing, Nothing)

		' The menu action stays disabled while the feedback is being fetched and is re-enabled
		' inside integrationAction.
		If Actions IsNot Nothing AndAlso Actions.ContainsKey("mnuMeldungRueckmeldungAbholung") Then
			Actions("mnuMeldungRueckmeldungAbholung").Enabled = False
		End If

		' GetFeedback receives this callback. It refreshes the form and reselects the item on the
		' UI thread through Invoke, ignores exceptions raised there, and then re-enables the
		' action.
		Dim integrationAction As New System.Action(
		Sub()
			Invoke(Sub()
						 Try
							 Refresh()
							 DataExplorer.ReselectItem(True)
						 Catch ex As Exception
							 SilentlyIgnoreException(ex)
						 End Try
					 End Sub
			)

			Actions("mnuMeldungRueckmeldungAbholung").Enabled = True
		End Sub)

		' The indeterminate progress form is created on the UI thread and disposed when this Using
		' block ends, which is right after the worker thread starts.
		Using AsyncMode = Invoke(Function() frmIndeterminatedProgress.ShowProgress(Me))

			Dim thrThread As New Threading.Thread(Sub()
													   Call clReportingAIFMD.GetFeedback(DataBlock, clReporting.GetIssuerId(DataBlock, DataExplorer.ActiveTab?.SelectedItem), integrationAction)
												   End Sub)

			' The apartment state has to be set before Start, and the worker then runs GetFeedback
			' with the issuer ID of the current selection.
			thrThread.SetApartmentState(Threading.ApartmentState.STA)
			thrThread.Start()
		End Using

	End Sub
End Class
