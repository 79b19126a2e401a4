' Handles the data explorer's menu commands for the time-series module, the data feed settings,
' copying time-series postings and editing lookup lists. Most time-series handlers first require
' that the selected item's TableID is "I0" and that the active pane's child form is a
' frmPlanEingabe, then cast that form and hand the work to it. The other handlers open a
' frmCustomFormDialog by form name, sometimes with a parameter dictionary. After steps that change
' data, DataExplorer.ReselectItem(True) is called so the explorer re-reads the current selection.
Imports eAgentur.mdGlobals

Partial Public Class frmDataExplorerForm
	Inherits frmManagedForm
	Implements IMessageFilter


#Region "Zeitreihen"


	''' <summary>
	''' Chooses the import by the name of the active data pane tab: the Edit tab passes the call to
	''' frmPlanEingabe.Import, the Structure tab runs the custom form action "ImportDataPosten", and
	''' the Threshold tab imports thresholds from a chosen file. Any other tab, or no tab at all,
	''' shows an error.
	''' </summary>
	Public Sub mnuTimeseriesImport(sender As Object)

		' If any link in the ?. chain is missing, the comparison is not True, so control moves on
		' to the next ElseIf instead of throwing.
		If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabTimeseries_Edit" Then

			' MakeText also turns a missing selection into text, so having no selected item fails
			' this check and shows the same hint.
			If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "I0" Then

				ShowInfo(_T("Import"), _T("Nur im Fenster 'Stammdaten' im Modul Zeitreihen."))
				Exit Sub

			End If

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe = False Then

				ShowInfo(_T("Import"), _T("Nur im Fenster 'Stammdaten' im Modul Zeitreihen."))
				Exit Sub

			End If

			' Plain member access is used here because the TypeOf check above passes only when
			' every link in the chain is non-null.
			Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

			dlg.Import(sender)

		ElseIf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabTimeseries_Structure" Then

			' The child form's CustomForm is wrapped by ucCustomForm.Factory, and the named action
			' runs on it. The reselect that follows makes the explorer re-read the selected item
			' after the import.
			ucCustomForm.Factory(DataBlock, DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).CustomForm).ExecuteAction("ImportDataPosten")

			DataExplorer.ReselectItem(True)


		ElseIf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabTimeseries_Threshold" Then

			Dim strFilename As String = String.Empty

			Dim oCommonDialog As New clCommonDialog

			Dim oFilter As String = "Excel (*.xlsx;*.csv)|*.xlsx;*.csv"

			' The chosen path comes back in strFilename and is then used by ImportThresholds. Only
			' .xlsx and .csv files are offered. A False result skips the import, the reselect and
			' the closing message.
			If oCommonDialog.VBGetOpenFileName(strFilename, , True, , , , oFilter, , System.IO.Path.GetDirectoryName(strFilename), , Nothing) Then

				' The Using block disposes the progress callback once ImportThresholds returns or
				' throws.
				Using oProgressCallback As New clProgressCallback(1)

					clTimeSeries.ImportThresholds(DataBlock, strFilename, oProgressCallback, Nothing)

				End Using

				DataExplorer.ReselectItem(True)

				ShowInfo(_T("Import"), _T("TimeseriesImportThresholdsFinished"))

			End If

		Else

			ShowError(_T("Import ist im aktuellen View nicht verfügbar."))

		End If

	End Sub

	''' <summary>
	''' Uses the same two guards as the Edit branch of mnuTimeseriesImport but does not check the
	''' tab name, then calls ImportSpecial.
	''' </summary>
	Public Sub mnuTimeseriesBuhaImport(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "I0" Then

			ShowInfo(_T("Import"), _T("Nur im Fenster 'Stammdaten' im Modul Zeitreihen."))
			Exit Sub

		End If

		If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe = False Then

			ShowInfo(_T("Import"), _T("Nur im Fenster 'Stammdaten' im Modul Zeitreihen."))
			Exit Sub

		End If

		Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

		dlg.ImportSpecial(sender)

	End Sub

	''' <summary>
	''' Unlike the import handlers, this one does nothing when the guards fail and shows no hint.
	''' </summary>
	Public Sub mnuTimeseriesSort(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				dlg.SortReset()

			End If

		End If

	End Sub

	Public Sub mnuTimeseriesHistory(sender As Object)

		' Add needed parameters
		Dim dlg As New frmCustomFormDialog(DataBlock, "Timeseries_Log", _T("Historie"), String.Empty, False, False)

		' Find the first Plaineingabe form to start with
		Dim oEing As List(Of frmPlanEingabe) = FindForms(Of frmPlanEingabe)(True, True)

		' When no frmPlanEingabe is open, the dictionary stays empty and the log dialog opens
		' without the term and reason entries.
		Dim params As New Dictionary(Of String, Object)

		If oEing.Count > 0 Then

			Dim frmEing As frmPlanEingabe = oEing(0)

			params.Add("Timeseries_History_Term", frmEing.Navigator.CurrentTerm)
			params.Add("Timeseries_History_Reason1", frmEing.cboReason1.SelectedKey)
			params.Add("Timeseries_History_Reason2", frmEing.cboReason2.SelectedKey)

		End If

		dlg.ShowAndFill(, False, params)

	End Sub

	''' <summary>
	''' Calls JournalTransactions on the active frmPlanEingabe, and only when both guards pass.
	''' </summary>
	Public Sub mnuTimeseriesJournalTimeseriesData(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				dlg.JournalTransactions(sender)

			End If

		End If

	End Sub

	''' <summary>
	''' Calls ApproveTransactions on the active frmPlanEingabe, and only when both guards pass.
	''' </summary>
	Public Sub mnuTimeseriesApproveTimeseriesData(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				dlg.ApproveTransactions(sender)

			End If

		End If

	End Sub

	''' <summary>
	''' Limits the source import to the form's view interval (ViewStart to ViewEnd), while the
	''' Complete variant uses the full data interval.
	''' </summary>
	Public Sub mnuTimeseriesImportSourcesView(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				dlg.ImportSources(sender, dlg.Calculator.Intervalls.ViewStart, dlg.Calculator.Intervalls.ViewEnd)

			End If

		End If

	End Sub

	Public Sub mnuTimeseriesImportSourcesComplete(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				' The rights map, keyed by table map entry, gives the TE and TI tables
				' clImportRights(True, False) for the posting update below.
				Dim importRights As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)

				importRights.Add(xtbl.TE.Table, New clImport.clImportRights(True, False))

				importRights.Add(xtbl.TI.Table, New clImport.clImportRights(True, False))

				' The posting for the selected I0 row is updated first. Only afterwards are its
				' sources imported over the whole range from DataStart to DataEnd.
				clPlan.PostenAktualisieren(DataBlock, DataBlock.QueryRow(DataExplorer.ActiveTab.SelectedItem, False), importRights)

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				dlg.ImportSources(sender, dlg.Calculator.Intervalls.DataStart, dlg.Calculator.Intervalls.DataEnd)

			End If

		End If

	End Sub

	''' <summary>
	''' Calls RecalcView on the active frmPlanEingabe, while mnuTimeseriesRecalcComplete below calls
	''' Recalc.
	''' </summary>
	Public Sub mnuTimeseriesRecalcView(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				dlg.RecalcView(sender)

			End If

		End If

	End Sub

	Public Sub mnuTimeseriesRecalcComplete(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				dlg.Recalc(sender)

			End If

		End If

	End Sub

	Public Sub mnuTimeseriesCopyTimeseriesData(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				' Recalc runs right after the copy with no sender, so the form recalculates with
				' the copied data.
				dlg.CopyTransactions(sender)

				dlg.Recalc(Nothing)

			End If

		End If

	End Sub

	''' <summary>
	''' Calls DeleteTransactions on the active frmPlanEingabe. No Recalc follows, unlike the copy
	''' handler.
	''' </summary>
	Public Sub mnuTimeseriesDeleteTimeseriesData(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then

			If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then

				Dim dlg As frmPlanEingabe = DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)

				dlg.DeleteTransactions(sender)

			End If

		End If

	End Sub

	Public Sub mnuTimeseriesShowReport(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "I0" Then

			ShowInfo(_T("Bericht anzeigen"), _T("Nur im Zeitreihen->Stammdaten Fenster verfügbar."))
			Exit Sub

		End If

		If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe = False Then

			ShowInfo(_T("Bericht anzeigen"), _T("Nur im Zeitreihen->Stammdaten Fenster verfügbar."))
			Exit Sub

		End If

		' Uses the first open frmPlanEingabe that FindForms returns, which is not necessarily the
		' child form checked just above.
		Dim dlg As frmPlanEingabe = FindForms(Of frmPlanEingabe)(True, True).Item(0)

		If dlg Is Nothing Then

			Throw New ArgumentException(_T("Kein Report geöffnet!"))

		End If

		Dim params As New Dictionary(Of String, Object)

		' The report parameters come from the form's controls: the limit checkbox, the year of the
		' navigator's current date as an integer, the interval text, and the period count
		' converted by MakeInt.
		Dim oShowLimit As Boolean = dlg.chkShowLimit.Checked
		Dim iYear As Integer = dlg.Navigator.CurrentDate.Year
		Dim strPeriod As String = dlg.AnsichtsIntervall.Text
		Dim iPeriods As Integer = MakeInt(dlg.txtPeriods.Value)

		params.Add("Controlling_Zeitreihe_Einzelbericht_Limit", oShowLimit)
		params.Add("Controlling_Zeitreihe_Einzelbericht_StartDate", iYear)
		params.Add("Controlling_Zeitreihe_Einzelbericht_Intervall", strPeriod)
		params.Add("Controlling_Zeitreihe_Einzelbericht_Perioden", iPeriods)

		BerichtAnzeigen("Zeitreihe_Einzelbericht", params, Nothing)

	End Sub

#End Region

#Region "DataFeed"

	Public Sub mnuDataFeedData(sender As Object)

		' Opens the module settings form for the MN table row keyed by Settings.UID, and saves
		' only when the dialog returns OK.
		Dim dlg As New frmCustomFormDialog(DataBlock, "DataFeed_General", _T("Modul-Einstellungen"), String.Empty, True, False, xtbl.DF.Table.Icon)

		If dlg.ShowAndFill(New clRowIdentifier(mdGlobals.Settings.UID, xtbl.MN.Table), True, , Me) = DialogResult.OK Then

			dlg.Save()

		End If

	End Sub

#End Region

#Region "Buchhaltung"

	''' <summary>
	''' Checks only the TableID, not the type of the child form, before opening the copy dialog.
	''' </summary>
	Public Sub mnuTimeseriesCopyPosten(sender As Object)

		If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "I0" Then

			ShowInfo(_T("Zeitreihen Posten kopieren"), _T("Nur im Zeitreihen->Stammdaten Fenster verfügbar."))
			Exit Sub

		End If

		Dim dlg As New frmCustomFormDialog(DataBlock, "Timeseries_TimeseriesItemCopy", _T("Zeitreihe kopieren"), String.Empty, False)

		' The dialog is filled from the row identifier for the TE table. The reselect runs
		' whatever the dialog's result was.
		dlg.ShowAndFill(DataBlock.GetRowIdentifier(xtbl.TE.Table), True, , Me)

		DataExplorer.ReselectItem(True)

	End Sub

#End Region


	''' <summary>
	''' Each of the obsolete lookup handlers follows the same pattern and differs only in the lookup
	''' list name passed to ShowEditDialog.
	''' </summary>
	<Obsolete("use ribEditLookupLOOKUPGROUP")>
	Public Sub mnuEditMandatorTypeLookup(sender As Object)

		' The explorer is told before the modal edit that the selection may change. It reselects
		' only when ShowEditDialog returns True.
		DataExplorer.NotifyBeforeSelChange()

		If LookupList.ShowEditDialog("MandatorTypes", Me) Then

			DataExplorer.ReselectItem(True)

		End If

	End Sub

	<Obsolete("use ribEditLookupLOOKUPGROUP")>
	Public Sub mnuEditTimeSeriesTypeLookup(sender As Object)

		DataExplorer.NotifyBeforeSelChange()

		If LookupList.ShowEditDialog("TimeseriesType", Me) Then

			DataExplorer.ReselectItem(True)

		End If

	End Sub

	<Obsolete("use ribEditLookupLOOKUPGROUP")>
	Public Sub mnuEditTimeSeriesReasonLookup(sender As Object)

		DataExplorer.NotifyBeforeSelChange()

		If LookupList.ShowEditDialog("TimeseriesReason", Me) Then

			DataExplorer.ReselectItem(True)

		End If

	End Sub

	<Obsolete("use ribEditLookupLOOKUPGROUP")>
	Public Sub mnuEditAgreementsTypesLookup(sender As Object)

		DataExplorer.NotifyBeforeSelChange()

		If LookupList.ShowEditDialog("AgreementTypes", Me) Then

			DataExplorer.ReselectItem(True)

		End If

	End Sub

	<Obsolete("use ribEditLookupLOOKUPGROUP")>
	Public Sub mnuEditAgreementsStatusLookup(sender As Object)

		DataExplorer.NotifyBeforeSelChange()

		If LookupList.ShowEditDialog("AgreementStatus", Me) Then

			DataExplorer.ReselectItem(True)

		End If

	End Sub

	<Obsolete("use ribEditLookupLOOKUPGROUP")>
	Public Sub mnuEditTextCategoryLookup(sender As Object)

		DataExplorer.NotifyBeforeSelChange()

		If LookupList.ShowEditDialog("TexteKategorie", Me) Then

			DataExplorer.ReselectItem(True)

		End If

	End Sub

	<Obsolete("use ribEditLookupLOOKUPGROUP")>
	Public Sub mnuEditCurrencyLookup(sender As Object)

		DataExplorer.NotifyBeforeSelChange()

		If LookupList.ShowEditDialog("Currency", Me) Then

			DataExplorer.ReselectItem(True)

		End If

	End Sub

	''' <summary>
	''' Opens the item list for the selected item with an empty parameter dictionary. If nothing is
	''' selected, Nothing is passed on.
	''' </summary>
	Public Sub mnuTimeseriesItemList(sender As Object)

		Dim dlg As New frmCustomFormDialog(DataBlock, "Timeseries_ItemList", _T("Elementliste"), String.Empty, False)

		Dim params As New Dictionary(Of String, Object)

		dlg.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, params, Me)

	End Sub

	Public Sub mnuTimeseriesRefresh(sender As Object)

		DataExplorer.NotifyBeforeSelChange()

		Dim sqlQuery As New clSQLQueryNew(xtbl.TE.Table)

		' Counts TE rows with the GROUPFUNC_DOMCount function on I0000, limited to rows whose
		' I0807 flag is True. A count of zero shows a hint and ends the method.
		sqlQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("I0000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
		sqlQuery.Where.AddSimplePart("I0807", True)

		Dim transCount As Integer = DataBlock.GetDataEngine().GetIntFromQuery(sqlQuery)

		If transCount = 0 Then

			ShowInfo(_T("Aktualisieren"), _TF("Keine Zeitreihen gefunden, die ""Aut. Aktualisierung"" gesetzt haben."))
			Exit Sub

		End If

		' Only a result of 1000 from the two-button question continues. Any other result ends the
		' method without refreshing.
		If ShowInfo(_T("Aktualisieren"), _TF("Sollen {0} Zeitreihen und deren Referenzen aktualisiert werden?", transCount), Nothing, Nothing, {_T("Ja"), _T("Nein")}) <> 1000 Then
			Exit Sub
		End If

		' The reselect runs inside the lambda passed to StartInThread. The Using block closes the
		' progress display once ReselectItem returns.
		StartInThread(Sub()

										  Using oCallback As clProgressCallback = ProgressBegin(-1, _T("Aktualisiere Zeitreihen..."), Me)

											  DataExplorer.ReselectItem(True)

										  End Using

									  End Sub)

	End Sub

	''' <summary>
	''' Same call shape as the item list, but passes False instead of True as the second ShowAndFill
	''' argument.
	''' </summary>
	Public Sub mnuTimeseriesCreateTemplate(sender As Object)

		Dim dlg As New frmCustomFormDialog(DataBlock, "Timeseries_Templates", _T("Vorlage erstellen"), String.Empty, False)

		Dim params As New Dictionary(Of String, Object)

		dlg.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, False, params, Me)

	End Sub



	''' <summary>
	''' WithEvents lets handlers elsewhere in this partial class attach to these objects' events
	''' with Handles clauses.
	''' </summary>
	Public WithEvents moWiedervorlageList As clWiedervorlageList

	Public WithEvents sbStatusBar_Panel1 As ToolStripStatusLabel

	Public WithEvents sbStatusBar_Panel4 As ToolStripStatusLabel
End Class
