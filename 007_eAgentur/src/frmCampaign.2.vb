' Lets the user choose a recipient table, check recipients in a grid and run the selected campaign
' action over the checked rows. Setting Data builds the object list and calls FillSpecial, which
' binds the grid to the chosen table; the table and source radio buttons later repeat this work
' through FillSpecial or LoadData. Starting the progress control calls RunAction, which checks
' that the action has what it needs, stamps the campaign's last run and passes the checked rows
' and every option value to clCampaign.DoAction. Per-item progress events write each recipient's
' status and uncheck the rows that succeeded, so a rerun only picks up those still checked.
Imports System.Threading
Imports System.ComponentModel
Imports eAgentur.Fields

Partial Public Class frmCampaign
	Inherits frmDataPaneForm

	Protected Overrides Sub OnLoad(ByVal e As EventArgs)
		MyBase.OnLoad(e)
        ' Each entry wraps a campaign action; RunAction later casts cboAction.SelectedItem back to
        ' this entry type to read its Value.
        Dim oActionList As List(Of mdTools.clListboxEntry(Of clCampaign.enCampaignAction)) = clCampaign.AvailableCampaignTypes
		cboAction.Items.AddRange(oActionList.ToArray())

		btnCheckPartial.Image = IconStore.GetImage("check_checked,16", 16, clIconStore.enIconState.NormalIcon)
		btCheckAll.Image = IconStore.GetImage("check_checked,16", 16, clIconStore.enIconState.NormalIcon)
		btUncheckAll.Image = IconStore.GetImage("check_unchecked,16", 16, clIconStore.enIconState.NormalIcon)
		btnReloadData.Image = IconStore.GetImage("refresh,16", 16, clIconStore.enIconState.NormalIcon)
        cmdEditReport1.Image = IconStore.GetImage("btnReportEdit,16", 16, clIconStore.enIconState.NormalIcon)
		cmdEditReport2.Image = IconStore.GetImage("btnReportEdit,16", 16, clIconStore.enIconState.NormalIcon)
		cmdEditReport3.Image = IconStore.GetImage("btnReportEdit,16", 16, clIconStore.enIconState.NormalIcon)
		cmdEditReport4.Image = IconStore.GetImage("btnReportEdit,16", 16, clIconStore.enIconState.NormalIcon)
		cmdEditReport5.Image = IconStore.GetImage("btnReportEdit,16", 16, clIconStore.enIconState.NormalIcon)
		cmdEditChargeReport.Image = IconStore.GetImage("btnReportEdit,16", 16, clIconStore.enIconState.NormalIcon)
		cmdEditCaseType.Image = IconStore.GetImage("kanban,16", 16, clIconStore.enIconState.NormalIcon)
		btnRecipientDataDeleteSelectedRows.Image = IconStore.GetImage("delete,16", 16, clIconStore.enIconState.NormalIcon)

		Me.Icon = SoftwareIcon




		ToolTip.SetToolTip(btnPartialSkip, _T(""))
		ToolTip.SetToolTip(btnCheckPartial, _T(""))
		ToolTip.SetToolTip(btCheckAll, _T(""))
		ToolTip.SetToolTip(btUncheckAll, _T(""))

		ToolTip.SetToolTip(cmdEditReport5, _T(""))
		ToolTip.SetToolTip(cmdEditReport4, _T(""))
		ToolTip.SetToolTip(cmdEditReport3, _T(""))
		ToolTip.SetToolTip(cmdEditReport2, _T(""))
		ToolTip.SetToolTip(cmdEditReport1, _T(""))
		ToolTip.SetToolTip(cmdEditChargeReport, _T(""))


		ToolTip.SetToolTip(chkOpenMasterFile, _T(""))

		ToolTip.SetToolTip(chkPrintSpooledDocsCombineDocuments, _T(""))


		' The grid takes over the search box and the check and partial-range buttons, so selection
		' and counting are handled inside the grid rather than in this form.
		gridRecipients.SearchTextBoxControl = RecipientsSearchTextBox
		gridRecipients.SetCheckControls(btCheckAll, btUncheckAll, txtPartialStart, txtPartialStop, btnCheckPartial, btnPartialSkip, btnPartialSkipBack, lblCount)

		sbPropertyType.CategoryControl = sbPropertyGroup
		' The event-type combo only gets this lookup tag when central events are enabled;
		' otherwise its Tag stays as the designer set it.
		If Settings.DBProps.UseCentralEvents.Value Then
			cbDmsEventType.Tag = "lookup,EreignisTyp"
		End If

        Call TranslateControl(Me)

        Call SetTitle(_T(""))
	End Sub

    ''' <summary>
    ''' Reports False when the progress control has no progress object yet, instead of touching a
    ''' missing object.
    ''' </summary>
    Public ReadOnly Property Running As Boolean
        Get
            If Progress.Progress Is Nothing Then Running = False Else Running = Progress.Progress.Running
        End Get
    End Property

    ''' <summary>
    ''' Terminates only a task that is running; when idle the call does nothing.
    ''' </summary>
    Public Sub StopTask()
        If Running Then
            Progress.Progress.Terminate()
        End If
    End Sub

    ''' <summary>
    ''' Runs when the progress control starts. An early Return inside the Try still reaches the
    ''' Finally, so groupTables is always re-enabled, even after an exception.
    ''' </summary>
    Private Sub Progressstart(ByVal sender As ucSpecialProgress, ByVal oProgress As clProgressCallback) Handles Progress.Start
        Try

            ' If the unique-ID check on FillBase is true, the run is abandoned before any state
            ' changes.
            If DataBlock.DataEngine.CheckUniqueID(FillBase) Then
                ShowInfo(_T(""), _T(""))
                Return
            End If

            groupTables.Enabled = False


            ' The maximum is set to 1 for now; RunAction replaces it with the recipient count once
            ' the checked rows are known.
            oProgress.Reset(1)

            oProgress.Start()
            RunAction()
        Catch ex As Exception
            ShowError(ex)
        Finally
            groupTables.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' The checks run in a fixed order: no checked recipients, a print action without a printer, a
    ''' tag action without a tag type, and a property action without a property type. The first
    ''' check that fails shows a message and returns before anything is saved or run.
    ''' </summary>
    Public Sub RunAction()
        Dim listItems = GetRecipients(moRecipientList)

        If listItems.Count = 0 Then
            ShowInfo(_T(""), _T(""), _T(""))
            Return
        End If
        ' Plain print and transaction print each need a key from their own printer combo; the
        ' other actions pass this check whatever the printer combos hold.
        If (CType(cboAction.SelectedItem, mdTools.clListboxEntry(Of clCampaign.enCampaignAction)).Value = clCampaign.enCampaignAction.enPrint AndAlso String.IsNullOrEmpty(cbPrinters.SelectedKey)) OrElse
                (CType(cboAction.SelectedItem, mdTools.clListboxEntry(Of clCampaign.enCampaignAction)).Value = clCampaign.enCampaignAction.enPrintTransaction AndAlso String.IsNullOrEmpty(cbTransPrinters.SelectedKey)) Then
            ShowInfo(_T(""), _T(""))
            Return
        End If
        If CType(cboAction.SelectedItem, mdTools.clListboxEntry(Of clCampaign.enCampaignAction)).Value = clCampaign.enCampaignAction.enCreateTag AndAlso String.IsNullOrEmpty(cboTagType.SelectedKey) Then
            ShowInfo(_T(""), _T(""))
            Return
        End If
        If CType(cboAction.SelectedItem, mdTools.clListboxEntry(Of clCampaign.enCampaignAction)).Value = clCampaign.enCampaignAction.enCreateProperty AndAlso String.IsNullOrEmpty(sbPropertyType.SelectedKey) Then
            ShowInfo(_T(""), _T(""))
            Return
        End If

        ' Only an active campaign gets its LastRun time saved. The campaign object is disposed
        ' before the long DoAction call begins.
        Using oCampaign = New clCampaign(DataBlock, FillBase)
            If oCampaign.Row.Status = clCampaign.enObjectStatus.enActive Then
                oCampaign.LastRun = Now
                oCampaign.Save()
            End If
        End Using

        Dim iSource As clCampaign.enRecipientSource

        ' The hourglass stays up for the whole DoAction call and is released when the Using block
        ' ends.
        Using mdHourglass.SetHourglass(Nothing)
            Progress.Progress.ProgressMax = listItems.Count

            ' The three checks run one after another, so if more than one radio were checked, the
            ' last one that matches wins.
            If radioQuery.Checked Then
                iSource = clCampaign.enRecipientSource.SQL
            End If
            If radioPredefinedQuery.Checked Then
                iSource = clCampaign.enRecipientSource.Report
            End If
            If radioCSV.Checked Then
                iSource = clCampaign.enRecipientSource.List
            End If


            ' Print actions pass chkArchive and every other action passes chkArchiveSMS; the two
            ' handlers below keep both boxes in step. The open-file flags count only when their
            ' box is enabled as well as checked.
            clCampaign.DoAction(DataBlock, Progress.Progress, FillBase,
                                listItems, Me.Action, False, Me.RecipientTable, If(Action = clCampaign.enCampaignAction.enPrint, chkArchive.Checked, chkArchiveSMS.Checked), txtSMS.Text, cbReports1.SelectedKey, cbReports2.SelectedKey, cbReports3.SelectedKey, cbReports4.SelectedKey, cbReports5.SelectedKey, cbPrinters.SelectedKey, txtExportDir.Text, chkOpenFiles.Enabled AndAlso chkOpenFiles.Checked, chkOpenMasterFile.Enabled AndAlso chkOpenMasterFile.Checked, MakeText(cfEventData.Data), chkReportsIdenticalForAllRecipient.Checked, MakeText(txtUploadSettingsXml.Text), MakeText(txtMiscSettings.Text), mstrSQL, txtPrePostScript.Text, mReportParameterCache, iSource)
        End Using

    End Sub


    ''' <summary>
    ''' The progress item ID is the recipient object itself, so it is cast back before the shared
    ''' helper is called.
    ''' </summary>
    Private Sub Progress_ItemStarted(ByVal oID As Object, ByVal strMessage As String) Handles Progress.ItemStarted
        Dim oRecipient As clPossibleObjectsList.clRecipient = CType(oID, clPossibleObjectsList.clRecipient)
        RecipientItemStarted(Of clPossibleObjectsList.clRecipient)(gridRecipients, moRecipientList, oRecipient, strMessage)
    End Sub
    ''' <summary>
    ''' Shared and generic, so another form can reuse it with its own grid and recipient list.
    ''' </summary>
    Public Shared Sub RecipientItemStarted(Of T As {clPossibleObjectsList.clRecipient})(oGridRecipients As ucDataGridView, oRecipientList As clBindingListView(Of T), oRecipient As T, strMessage As String)

        With oGridRecipients
            If oRecipient Is Nothing Then Return

            oRecipient.Status = strMessage
            Dim index = oRecipientList.IndexOf(oRecipient)

            'Thread-Safe aufruf
            .BeginInvoke(Sub()
                         End Sub)
        End With
    End Sub

    Private Sub Progress_ItemFinished(ByVal oID As Object, ByVal strMessage As String, ByVal oError As System.Exception, ByVal oData As Object) Handles Progress.ItemFinished
        Dim oRecipient As clPossibleObjectsList.clRecipient = CType(oID, clPossibleObjectsList.clRecipient)
        RecipientItemFinished(Of clPossibleObjectsList.clRecipient)(gridRecipients, moRecipientList, oRecipient, strMessage, oError)
    End Sub
    ''' <summary>
    ''' Writes the status message on every row. It unchecks only rows that finished without an
    ''' error, so failed rows stay checked for a retry, and it repaints the row at its list index.
    ''' </summary>
    Public Shared Sub RecipientItemFinished(Of T As {clPossibleObjectsList.clRecipient})(ByRef oGridRecipients As ucDataGridView, oRecipientList As clBindingListView(Of T), oRecipient As T, strMessage As String, oError As Exception)
        Try


            If oRecipient Is Nothing Then Return


            oRecipient.Status = strMessage
            If oError Is Nothing AndAlso oRecipient.Checked = True Then
                oRecipient.Checked = False
            End If
            oGridRecipients.InvalidateRow(oRecipientList.IndexOf(oRecipient))

        Catch ex As Exception
			' Errors are logged and not rethrown, so a problem updating the grid does not reach
			' the progress control.
			LogException("frmCampaign.Progress_ItemFinished", ex)
        End Try
    End Sub
    ''' <summary>
    ''' moAllowedTables must already be filled before this is set, because SetAllowedTablesLabels
    ''' reads it straight away.
    ''' </summary>
    Public WriteOnly Property Data As DataTable
        Set(value As DataTable)
            moDataTable = value
            moUsedObjects = New clPossibleObjectsList(DataBlock, value)


            SetAllowedTablesLabels()

            FillSpecial()


        End Set
    End Property

    ''' <summary>
    ''' There are six designer options, optTable0 to optTable5, each shown or hidden by its index.
    ''' For example, with three allowed tables, options 0 to 2 read like "1,234 Name" and options 3
    ''' to 5 are hidden.
    ''' </summary>
    Private Sub SetAllowedTablesLabels()


        For I = 0 To 5
            Dim oOption As RadioButton = CType(groupTables.Controls("optTable" & I), RadioButton)


            If (I < moAllowedTables.Count) Then
                Dim strTableKey As String = moAllowedTables(I).Key
                Dim strTableName As String = moAllowedTables(I).Value
                oOption.Visible = True
                If DataBlock.TableMap.ContainsKey(strTableKey) Then
                    oOption.Text = mdToolsPrivate.Format(moUsedObjects.GetNumberOfObjects(DataBlock.TableMap(strTableKey)), "#,##0") & " " & strTableName

                Else
                    ' A key with no TableMap entry keeps its option visible and labels it as a
                    ' missing table instead of showing a count.
                    oOption.Text = "Tabelle " & strTableKey & " ex. nicht"
                End If

            Else
                oOption.Visible = False
            End If

        Next

    End Sub

    Private Sub opt_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optTable0.CheckedChanged, optTable1.CheckedChanged, optTable2.CheckedChanged, optTable3.CheckedChanged, optTable4.CheckedChanged, optTable5.CheckedChanged

        ' The Initialized flag keeps option changes made during setup from refilling the grid
        ' before the form is ready.
        If Initialized = True Then
            FillSpecial()
        End If

    End Sub

    ''' <summary>
    ''' Does nothing until Data has built moUsedObjects.
    ''' </summary>
    Private Sub FillSpecial()


        If moUsedObjects IsNot Nothing Then

            ' These field values are stored before FillControls so that the lists it fills are
            ' based on the current table and property type.
            DataBlock.SetFieldData("9E806", RecipientTable)
            DataBlock.SetFieldData("7P67N", sbPropertyType.SelectedKey)
            DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillLists)


            ' Deleting selected rows is only offered when recipients come from a list.
            btnRecipientDataDeleteSelectedRows.Visible = RecipientSource = clCampaign.enRecipientSource.List


            Select Case RecipientTable
                Case "20"
                    frProv.Enabled = True
                Case Else
                    frProv.Enabled = False

            End Select

            Dim oTableEntry As mdFieldmap.TableMap.Entry = Nothing
            ' For an unknown table, an error is shown and the grid is bound to Nothing, so
            ' GetRecipients returns an empty list and RunAction stops with its "no recipients"
            ' message.
            DataBlock.TableMap.TryGetValue(RecipientTable, oTableEntry)
            If oTableEntry IsNot Nothing Then
                moRecipientList = moUsedObjects.GetObjectBindingList(oTableEntry)
            Else
                ShowError(_TF("Die Tabelle {0} existiert nicht", RecipientTable))
                moRecipientList = Nothing
            End If

            gridRecipients.AutoGenerateColumns = True
            Dim oConfig As clFormConfig = New clFormConfig(DataBlock, "Config_Campaign")
            gridRecipients.ColumnConfiguration = oConfig.GetConfig("MainColumns")
            ' The columns are cleared before rebinding, and AutoGenerateColumns then rebuilds them
            ' from the new list.
            gridRecipients.Columns.Clear()
            gridRecipients.DataSource = moRecipientList
            Dim iColumnWidth = 0
            ' At most the first two extra-info columns are shown. The header drops the "ZusInfo_"
            ' prefix, so "ZusInfo_Region" becomes "Region".
            If moUsedObjects.ZusatzInfoColumns.Count > 0 Then
                gridRecipients.Columns("Zusatzbezeichnung1").Visible = True
                gridRecipients.Columns("Zusatzbezeichnung1").HeaderText = moUsedObjects.ZusatzInfoColumns(0).ColumnName.Substring("ZusInfo_".Length)
                iColumnWidth += gridRecipients.Columns("Zusatzbezeichnung1").MinimumWidth
            Else
                gridRecipients.Columns("Zusatzbezeichnung1").Visible = False

            End If
            If moUsedObjects.ZusatzInfoColumns.Count > 1 Then

                gridRecipients.Columns("Zusatzbezeichnung2").Visible = True
                gridRecipients.Columns("Zusatzbezeichnung2").HeaderText = moUsedObjects.ZusatzInfoColumns(1).ColumnName.Substring("ZusInfo_".Length)
                iColumnWidth += gridRecipients.Columns("Zusatzbezeichnung2").MinimumWidth
            Else
                gridRecipients.Columns("Zusatzbezeichnung2").Visible = False

            End If
            ' The extra columns' width is taken evenly from the two main columns, using integer
            ' division. For example, two extra columns of 50 give 100, so Bezeichnung and Status
            ' each get a minimum of 200 - 50 = 150.
            gridRecipients.Columns("Bezeichnung").MinimumWidth = 200 - iColumnWidth \ 2
            gridRecipients.Columns("Status").MinimumWidth = 200 - iColumnWidth \ 2
            gridRecipients.Columns("Status").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If
    End Sub

    ''' <summary>
    ''' Returns the checked recipients in list order; a Nothing list gives an empty result.
    ''' </summary>
    Public Shared Function GetRecipients(Of T As {clPossibleObjectsList.clRecipient})(oRecipientList As clBindingListView(Of T)) As List(Of clRowIdentifier)
        Dim Result = New List(Of clRowIdentifier)()

        If oRecipientList IsNot Nothing Then
            For Each oObj In oRecipientList
                If oObj.Checked Then
                    Result.Add(oObj)
                End If
            Next
        End If

        Return Result
    End Function



    Private Sub cbPrinters_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbPrinters.SelectedIndexChanged
        Dim oSelector As ucCustomFormComboBox = sender

        ' Only keys that start with "Datei: " enable the open-files box and the export directory;
        ' the master-file box needs exactly "Datei: PDF Export".
        chkOpenFiles.Enabled = MakeText(oSelector.SelectedKey).StartsWith("Datei: ")
        txtExportDir.Enabled = MakeText(oSelector.SelectedKey).StartsWith("Datei: ")
        cmdSelectExportDir.Enabled = txtExportDir.Enabled

        UpdateArchiveCheckboxEnabledState()
        chkOpenMasterFile.Enabled = MakeText(oSelector.SelectedKey).Equals("Datei: PDF Export")
        ResetchkOpenMasterFile()

        ' The identical-result decision uses the combo's display text, not its key. When the
        ' option is not allowed it is also unchecked, so a hidden True value cannot reach
        ' DoAction.
        If clCampaign.CanUseIdenticalResult(cbPrinters.Text) Then
            ' Abkehr von den Sondercodes. Jetzt kann es für alle Aktionen eingeschaltet werden.
            chkReportsIdenticalForAllRecipient.Enabled = True
        Else
            chkReportsIdenticalForAllRecipient.Enabled = False
            chkReportsIdenticalForAllRecipient.Checked = False
        End If

        ' Bei Postausgabe/Drucke, wird das Sachbegriff/Vorgabefeld aktiviert
        If mbBlockUpdates = False Then
            If oSelector.SelectedKey.Equals("Drucker: Sammeln") Then
                cboLetterReason.Enabled = True
                cboLetterReasonTransactionPrint.Enabled = True
            Else
                cboLetterReason.Enabled = False
                cboLetterReasonTransactionPrint.Enabled = False
                cboLetterReason.SelectedKey = ""
                cboLetterReasonTransactionPrint.SelectedKey = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Together with the handler below, this keeps the two archive boxes equal. Setting Checked to
    ''' the value it already has raises no event, so the two handlers do not loop.
    ''' </summary>
    Private Sub chkArchiveSMS_CheckedChanged(sender As Object, e As EventArgs) Handles chkArchiveSMS.CheckedChanged
        chkArchive.Checked = chkArchiveSMS.Checked
    End Sub

    Private Sub chkArchive_CheckedChanged(sender As Object, e As EventArgs) Handles chkArchive.CheckedChanged
        chkArchiveSMS.Checked = chkArchive.Checked

        chkOpenMasterFile.Enabled = "Datei: PDF Export".Equals(cbPrinters.SelectedKey)
        ResetchkOpenMasterFile()
    End Sub

    Private Sub ResetchkOpenMasterFile()
        If Not chkOpenMasterFile.Enabled Then
            chkOpenMasterFile.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Shared by all three source radios: query editing is enabled only for SQL, and report search
    ''' only for predefined queries.
    ''' </summary>
    Private Sub radioQuery_CheckedChanged(sender As Object, e As EventArgs) Handles radioQuery.CheckedChanged, radioPredefinedQuery.CheckedChanged, radioCSV.CheckedChanged
        cmdEditQuery.Enabled = radioQuery.Checked
        searchReports.Enabled = radioPredefinedQuery.Checked

        If mbBlockUpdates = False Then
            LoadData()
        End If
    End Sub


	''' <summary>
	''' The getter falls back to List whenever neither the SQL radio nor the predefined radio is
	''' checked; the setter sets all three radios from one value.
	''' </summary>
	Private Property RecipientSource As clCampaign.enRecipientSource
		Get
			If (radioQuery.Checked) Then
				Return clCampaign.enRecipientSource.SQL
			ElseIf (radioPredefinedQuery.Checked) Then
				Return clCampaign.enRecipientSource.Report
			Else
				Return clCampaign.enRecipientSource.List
			End If
		End Get

		Set(value As clCampaign.enRecipientSource)
			radioQuery.Checked = value = clCampaign.enRecipientSource.SQL
			radioPredefinedQuery.Checked = value = clCampaign.enRecipientSource.Report
			radioCSV.Checked = value = clCampaign.enRecipientSource.List
		End Set
	End Property
End Class
