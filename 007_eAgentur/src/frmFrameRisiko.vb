' Builds the risk-management workspace on top of frmMandatorManagementDataExplorerForm.
' GetInstance obtains the form from GetSingletonFormInstance and passes the DataBlock as the
' constructor argument. AddNewRecord seeds new I0 records with I0801 = 0 unless the caller already
' supplied that field, then defers to the base form. The menu handlers do one of three things:
' open custom dialogs on the explorer's current selection, forward report actions to base-class
' handlers after a rights check, or create risk objects and per-mandator timeseries from SQL
' queries. All of them work on the shared DataBlock and DataExplorer.
Option Strict On

Imports eAgentur.Fields
Imports Mimevel.Tools.Extensions
Imports OutputPro.Core


''' <summary>
''' Workspace form for risk management, opened as a single shared instance through GetInstance and
''' licensed by StartDalmeRiaRisk.
''' </summary>
Public Class frmFrameRisiko
	Inherits frmMandatorManagementDataExplorerForm

#Region "Init"
	''' <summary>
	''' Title, metareport group, icon and escape behaviour are set before Initialized is raised and
	''' Init is called, so they are already in place when Init runs.
	''' </summary>
	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock, "Main_Risk", True, True)

		SetTitle(_T("Risiko"))
		MetaReportsGroup = "Risiko-Metareports"

		Icon = SoftwareIcon
		CloseOnEscape = False

		Initialized = True
		Init()
	End Sub

	''' <summary>
	''' The DataBlock is wrapped in a one-element object array as the constructor arguments; when
	''' the caller omits it, Nothing is passed on.
	''' </summary>
	Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameRisiko
		Return CType(GetSingletonFormInstance(GetType(frmFrameRisiko), New Object() {DataBlock}), frmFrameRisiko)
	End Function

	Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
		Return mdLicense.enLicenseTask.StartDalmeRiaRisk
	End Function

#End Region

	''' <summary>
	''' Only table I0 is changed. Without defaults, a fresh TE row marked for adding is created;
	''' defaults lacking I0801 get it added; a caller-supplied I0801 is kept. Example:
	''' AddNewRecord("I0") reaches the base with a new row holding I0801 = 0, while
	''' AddNewRecord("P0", x) passes x through untouched.
	''' </summary>
	Public Overrides Sub AddNewRecord(strTableID As String, Optional oDefaultValues As clRowData = Nothing)

		If strTableID = "I0" Then
			' Zeitreihen auf Risikobewertung setzen
			If oDefaultValues Is Nothing OrElse Not oDefaultValues.Fields.Contains(FieldMap("I0801")) Then
				If oDefaultValues Is Nothing Then
					oDefaultValues = New clRowData(TE.Table)
					oDefaultValues.Status = clRowData.enRowStatus.enPreparedForAdding
				End If

				oDefaultValues.SetFieldData("I0801", 0)
			End If
		End If

		MyBase.AddNewRecord(strTableID, oDefaultValues)
	End Sub

	''' <summary>
	''' Nothing is created unless Q2000 has a value in the DataBlock and AskProduct returns a
	''' non-empty product.
	''' </summary>
	Private Sub AddNewPlan()

		If IsNothing(DataBlock.GetFieldData("Q2000")) Then
			MsgBox(_T("Es wurde kein Risikostyp für den neuen Plan Ausgewählt !"), vbOKOnly Or vbInformation)
			Return
		End If

		Dim strProdukt As String = frmComboBoxBox.AskProduct(DataBlock)
		If String.IsNullOrEmpty(strProdukt) Then Return

		Dim oNewPlan As New clRowData(PL.Table)
		oNewPlan.Status = clRowData.enRowStatus.enPreparedForAdding

		' The key comes from the auto counter of the PL table, and the chosen product is written
		' to both P0800 and P0621 before the base AddNewRecord for table P0 takes over.
		oNewPlan.SetAutoCounterKey(PL.Table, DataBlock)
		oNewPlan.Owner = PL.Table.DefaultOwner
		oNewPlan.SetFieldData("P0800", strProdukt)
		oNewPlan.SetFieldData("P0621", strProdukt)

		MyBase.AddNewRecord("P0", oNewPlan)
	End Sub

#Region "Risiko"

	Public Sub mnuRisikoGesamtDiagramme(sender As Object)

		Dim dlgCustomDialog As New frmCustomFormDialog(DataBlock, "Risiko_DashboardChartAnzeige", _T("Risiko - Diagramme"))
		Dim dctInputData As New Dictionary(Of String, Object)

		' The selected item of the active tab, or Nothing when no tab is active, is handed to the
		' dialog together with an empty input dictionary.
		dlgCustomDialog.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, dctInputData, Me)

	End Sub
	''' <summary>
	''' Veraltet / Nicht mehr nötig wegen neuer Mandantenstruktur.
	''' </summary>
	<Obsolete("Veraltet / Nicht mehr nötig wegen neuer Mandantenstruktur.")>
	Public Sub mnuRisikoGesamtObjekte(sender As Object)

		Dim dlgCustomDialog As New frmCustomFormDialog(DataBlock, "Risiko_ObjektListe", _T("Risiko - Dashboard"))
		Dim dctInputData As New Dictionary(Of String, Object)

		dlgCustomDialog.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, dctInputData, Me)

	End Sub

	<Obsolete("frmMandatorManagementDataExplorerForm.mnuMandatorManagementToolsCreateReport verwenden")>
	Public Sub mnuRiskCreateReport(sender As Object)

		' The base handler runs only when the rights manager grants the right of the same name;
		' otherwise the call ends silently.
		If RightsManager.CheckRight("mnuMandatorManagementToolsCreateReport") Then mnuMandatorManagementToolsCreateReport(sender)

	End Sub

	''' <summary>
	''' Veraltet / Nicht mehr nötig wegen neuer Mandantenstruktur.
	''' </summary>
	<Obsolete("Veraltet / Nicht mehr nötig wegen neuer Mandantenstruktur.")>
	Public Sub mnuRiskReloadReport(sender As Object)

		' If any level of the null-conditional chain is missing, the result is Nothing, which VB
		' compares as an empty string, so the error path is taken; the cast below can therefore
		' dereference the chain directly.
		If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "Reports" Then
			ShowError(_T("Die Berichte können nur im Reiter ""Reports"" geladen werden."))
			Return
		End If

		' The child form of the Reports tab is cast to frmCustomForm and asked to run its
		' LoadReports action.
		CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("LoadReports")

	End Sub

	<Obsolete("frmMandatorManagementDataExplorerForm.mnuMandatorManagementToolsApproveReport verwenden")>
	Public Sub mnuRiskApproveReport(sender As Object)

		' Same rights-gated forwarding as mnuRiskCreateReport, for approval.
		If RightsManager.CheckRight("mnuMandatorManagementToolsApproveReport") Then mnuMandatorManagementToolsApproveReport(sender)

	End Sub

	<Obsolete("frmMandatorManagementDataExplorerForm.mnuMandatorManagementToolsUploadReport verwenden")>
	Public Sub mnuRiskUploadReport(sender As Object)

		If RightsManager.CheckRight("mnuMandatorManagementToolsUploadReport") Then mnuMandatorManagementToolsUploadReport(sender)

	End Sub

	''' <summary>
	''' Veraltet / Nicht mehr nötig wegen neuer Mandantenstruktur.
	''' </summary>
	<Obsolete("Veraltet / Nicht mehr nötig wegen neuer Mandantenstruktur.")>
	Public Sub mnuRiskUpdateObjects(sender As Object)

		'abfrage der Quelle/Ebene
		Dim strSource As String = frmComboBoxBox.AskEx(DataBlock, "Neuanlage: Quelle", "Quelle", "lookup,RisikoObjektNeuAnlage",, Me, frmComboBoxBox.enStyle.enCombo)
		' Both prompts are shown before any check. Only an empty level cancels here; a source
		' other than PR or GS falls to Case Else below and also returns.
		Dim strLevel As String = frmComboBoxBox.AskEx(DataBlock, "Neuanlage: Ebene", "Ebene", "list,R5",, Me, frmComboBoxBox.enStyle.enCombo)

		'abfrage abbrechen
		If String.IsNullOrEmpty(strLevel) Then Return

		'Abfrage/Insert der fehlenden Risikoobjekte
		Dim strQuery As String
		' Each source shapes its rows into RO_ columns: PR takes product and name from the
		' products table, and GS takes the company code and company name from companies joined to
		' their addresses. The chosen level and the RO table's owner are embedded as literals with
		' single quotes doubled.
		Select Case strSource
			Case "PR"
				strQuery = "SELECT RO_Produkt = PR_Produktname" & vbNewLine & _
			   "	, RO_Ebene = '" & strLevel.Replace("'", "''") & "'" & vbNewLine & _
			   "	, RO_Name = PR_NameLang" & vbNewLine & _
			   "	, RO_AssetID = ''" & vbNewLine & _
			   "	, RO_Gesellschaft = ''" & vbNewLine & _
			   "	, RO_Owner = '" & MakeText(DataBlock.GetOwner(RO.Table)).Replace("'", "''") & "'" & vbNewLine & _
			   "FROM Agentur_PR_Produkte"
			Case "GS"
				strQuery = "SELECT RO_Gesellschaft = GS_Kuerzel" & vbNewLine & _
			   "	, RO_Ebene = '" & strLevel.Replace("'", "''") & "'" & vbNewLine & _
			   "	, RO_Name = AD_Firma" & vbNewLine & _
			   "	, RO_AssetID = ''" & vbNewLine & _
			   "	, RO_Produkt = ''" & vbNewLine & _
			   "	, RO_Owner = '" & MakeText(DataBlock.GetOwner(RO.Table)).Replace("'", "''") & "'" & vbNewLine & _
			   "FROM Agentur_GS_Gesellschaften" & vbNewLine & _
			   "INNER JOIN Agentur_AD_Adressen On AD_ID = GS_AddressID And AD_Owner = GS_Owner"
			Case Else
				Return
		End Select

		Dim dtMissingObjects As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(strQuery)

		' Rows are walked from the last index down so that RemoveAt does not shift rows still to
		' be checked. A row is dropped when any RO record already has the same name and level,
		' regardless of product or company.
		For i As Integer = dtMissingObjects.Rows.Count - 1 To 0 Step -1
			If IsNotEmpty(MakeText(DataBlock.GetDataEngine().GetValueFromQuery("Select RO_ID" & vbNewLine &
														"FROM AIFM_RO_RisikoObjekte" & vbNewLine &
														"WHERE RO_Name = '" & MakeText(dtMissingObjects.Rows(i)("RO_Name")).Replace("'", "''") & "'" & vbNewLine &
														"	AND RO_Ebene = '" & MakeText(dtMissingObjects.Rows(i)("RO_Ebene")).Replace("'", "''") & "'"))) Then
				dtMissingObjects.Rows.RemoveAt(i)
			End If
		Next

		Dim intInsertedRows As Integer = 0
		' With no remaining rows the user only gets a message; otherwise the count is confirmed
		' before anything is written, e.g. three missing products produce the question for 3
		' objects.
		If dtMissingObjects.Rows.Count = 0 Then
			MsgBox(_T("Es sind aktuell alle Risikoobjekte vorhanden"), vbOKOnly Or vbInformation)
			Return
		Else
			If MsgBox(_TF("Wollen Sie {0} Risikoobjekte anlegen?", dtMissingObjects.Rows.Count), vbYesNo) = vbNo Then Return
		End If

		' Each remaining row gets the RO table's default owner and an auto-counter key, and is
		' saved individually with its own Save call; the counter rises only after Save returns.
		For Each dtrEntry As DataRow In dtMissingObjects.Rows
			Dim oRow As New clRowData(New clRowIdentifier("", RO.Table.DefaultOwner, RO.Table))
			oRow.SetAutoCounterKey(RO.Table, DataBlock)
			oRow.SetFieldData("R6800", dtrEntry.Item("RO_Name"))
			oRow.SetFieldData("R66R5", dtrEntry.Item("RO_Ebene"))
			oRow.SetFieldData("R6621", dtrEntry.Item("RO_Produkt"))
			oRow.SetFieldData("R66P7", dtrEntry.Item("RO_AssetID"))
			oRow.SetFieldData("R662A", dtrEntry.Item("RO_Gesellschaft"))
			oRow.Status = clRowData.enRowStatus.enPreparedForAdding

			oRow.Save(DataBlock)
			intInsertedRows += 1
		Next
		MsgBox(_TF("Es wurden erfolgreich {0} Risikoobjekte angelegt.", intInsertedRows))

		DataExplorer.Requery()

	End Sub

	<Obsolete("use ribEditLookupLOOKUPGROUP")>
	Public Sub mnuEditRiskRatingSourceLookup(sender As Object)
		' The explorer is notified before the lookup editor opens; the current item is reselected
		' only when ShowEditDialog returns True.
		DataExplorer.NotifyBeforeSelChange()
		If LookupList.ShowEditDialog("RisikoRatingQuelle", Me) Then
			DataExplorer.ReselectItem(True)
		End If
	End Sub

	<Obsolete("use mnuTimeseriesCreateTemplate")>
	Public Sub mnuRiskCreateDefaultTimeseries(sender As Object)

		' The creation runs only when ShowInfo returns 1000.
		If ShowInfo(_T("Risikozeitreihen anlegen"), _T("Sollen fehlende Zeitreihen mit den jeweiligen gewichteten Risikowerten im Risikomanagement angelegt werden?"), , , {_T("Ja"), _T("Nein")}) = 1000 Then

			' Only mandators that do not yet own a timeseries named Gewichtete Risikowerte are
			' selected, so a rerun skips mandators already handled.
			Dim dtMandanten = DataBlock.GetDataEngine().GetDataTableFromQuery("SELECT * FROM Agentur_MO_Mandator WHERE MO_ID NOT IN (SELECT MO_ID FROM Agentur_MO_Mandator INNER JOIN AIFM_TE_Timeseries ON TE_Owner = MO_ID AND TE_Name = 'Gewichtete Risikowerte')")
			Dim dctImportRights As New Dictionary(Of TableMap.Entry, clImport.clImportRights)
			dctImportRights.Add(TE.Table, New clImport.clImportRights(True, False))
			dctImportRights.Add(TI.Table, New clImport.clImportRights(True, False))
			' The progress range equals the number of mandators and advances once per mandator.
			Using objProgressCallback As New clProgressCallback(dtMandanten.Rows.Count, GetRunningMainForm())
				Dim oBulkCreate As New clRowObjectsBulk
				For Each dtrMandant As DataRow In dtMandanten.Rows

					objProgressCallback.IncrementQuick()

					' The start plan type is looked up per mandator from CounterStartPlanType for
					' I2. It is stored in I2813 and is also the base of TI_DataKey numbering in
					' the query below when the mandator has no timeseries items yet.
					Dim intStartPlanTyp = clPlanPart.GetNextAcctType(DataBlock, Settings.DBProps.CounterStartPlanType.Value, "I2", dtrMandant.Item("MO_ID").ToString())

					' Neuen TimeseriesItem anlegen
					Dim oItemRow = clRowData.GetRowForAddNew(DataBlock, TI.Table, dtrMandant.Item("MO_ID").ToString())
					oItemRow.SetFieldData("I2800", "Kumulierter Risikowert") 'Bezeichnung
					oItemRow.SetFieldData("I2811", 0)
					oItemRow.SetFieldData("I2804", "EUR")
					oItemRow.SetFieldData("I2805", 1)
					oItemRow.SetFieldData("I2813", intStartPlanTyp)
					oItemRow.SetFieldData("I2803", "backblue,fontbold") 'Design
					oItemRow.SetFieldData("I2806", "Formel")
					oItemRow.SetFieldData("I2802", "[subsum]")
					oItemRow.SaveBulk(oBulkCreate)

					'Neue Timeseries anlegen
					Dim oTimeseriesRow = clRowData.GetRowForAddNew(DataBlock, TE.Table, dtrMandant.Item("MO_ID").ToString())
					oTimeseriesRow.SetFieldData("I0800", "Gewichtete Risikowerte") 'Bezeichnung
					oTimeseriesRow.SetFieldData("I0803", 4) 'Itemtype = 4 = Risiko-Timeseries
					' The query stored in I0811 uses the placeholders @Owner, @PeriodeStart and
					' @PeriodeEnde. It yields one item per risk of the mandator whose composed
					' name, the base-risk name plus an optional additional name, is not yet in
					' this timeseries. Each item is attached to the new structure item and reads
					' the latest weighted rating ending in the period. Keys: with an existing
					' maximum TI_DataKey of 50, the first risk gets 52; with none and a start type
					' of 100, it gets 101.
					oTimeseriesRow.SetFieldData("I0811", "Select TI_DataKey = Coalesce((Select MAX(TI_DataKey) From AIFM_TI_TimeseriesItem Where TI_Owner = @Owner) + ROW_NUMBER() OVER(Order By RI_ID) + 1, ROW_NUMBER() OVER(Order By RI_ID ASC) + " & intStartPlanTyp & ") " &
						", TI_Name = (/*RI_Bezeichner*/ (SELECT IsNull((AIFM_RB_RisikoBasis.RB_Name), '') FROM AIFM_RB_RisikoBasis WITH (NOLOCK)  WHERE RI_BasisRisikoID = RB_ID AND RI_Owner = RB_Owner)) + (CASE WHEN IsNull(RI_AdditionalName, '') = '' THEN '' ELSE (' ' + RI_AdditionalName) END) " &
						", TI_Unit = 'EUR' " &
						" , TI_Owner = @Owner " &
						" , TI_DataSource = 'SQL' " &
						" , TI_Type = '0' " &
						" , TI_RiskID = RI_ID " &
						" , TI_Vertrieb = RI_Owner " &
						" , TI_Constantly = '1' " &
						" , TI_StructureItem = '" & MakeText(oItemRow.FieldData("I2000").ValueString).Replace("'", "''") & "'" &
						" , TI_DataParameter = 'SELECT TOP 1 RU_RisikoWertGewichtet FROM AIFM_RU_RisikoBewertung INNER JOIN AIFM_RI_Risiko ON RI_ID = RU_RisikoID AND RI_Owner = RU_Owner WHERE RI_ID = ''' + (SELECT RI_ID) + ''' AND RU_ENDE BETWEEN @PeriodeStart AND @PeriodeEnde ORDER BY RU_Ende DESC, RU_Modified DESC'" &
						" From AIFM_RI_Risiko " &
						" Where RI_MandatorID = @Owner AND ((SELECT IsNull((AIFM_RB_RisikoBasis.RB_Name), '') FROM AIFM_RB_RisikoBasis WITH (NOLOCK)  WHERE RI_BasisRisikoID = RB_ID AND RI_Owner = RB_Owner)) + (CASE WHEN IsNull(RI_AdditionalName, '') = '' THEN '' ELSE (' ' + RI_AdditionalName) END) NOT IN (SELECT TI_Name FROM AIFM_TI_TimeseriesItem INNER JOIN AIFM_TU_TimeseriesStructure ON TU_TimeseriesItemID = TI_ID AND TU_TimeSeriesItemOwner = TI_Owner INNER JOIN AIFM_TE_Timeseries ON TU_TimeseriesID = TE_ID AND TU_TimeSeriesOwner = TE_Owner WHERE TE_ID = '" & MakeText(oTimeseriesRow.FieldData("I0000").ValueString).Replace("'", "''") & "')")
					oTimeseriesRow.SetFieldData("I0801", 0) 'Risikotyp = Kein Risikotyp (Standard)
					oTimeseriesRow.SetFieldData("I0805", "IST")

					' Timeseries, item and their structure relation are queued in the same bulk,
					' which is saved only after the loop.
					oTimeseriesRow.SaveBulk(oBulkCreate)

					clTimeSeriesStructure.CreateRelation(DataBlock, oTimeseriesRow, oItemRow).SaveBulk(oBulkCreate)

					' PostenAktualisieren is called for each mandator while its new rows are still
					' only queued in the bulk.
					clPlan.PostenAktualisieren(DataBlock, oTimeseriesRow, dctImportRights)

					' Cancelling exits before oBulkCreate.Save, so the queued rows of this run are
					' never saved; Using still disposes the progress callback.
					If objProgressCallback.UserTerminated Then Exit Sub

				Next

				oBulkCreate.Save(DataBlock)

			End Using

		End If

	End Sub
#End Region

End Class
