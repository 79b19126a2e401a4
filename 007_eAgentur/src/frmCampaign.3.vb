' Configures what a campaign does and which recipients it targets: stored settings are loaded into
' the controls, edited there, and written back, and the recipient rows are shown as a preview in
' Me.Data. Fill reads hidden text fields (allowed tables, upload XML, misc settings XML) into
' controls and ends with LoadData. Save and the Raise… helpers write control values back into
' those fields and raise change notifications. mbBlockUpdates is True for the whole of Fill, so
' handlers that check it stay quiet while controls are filled. mbLoadData stops LoadData from
' starting again while it runs, and mReportParameterCache carries answered report parameters
' between reloads of the same row. Paired controls on the transaction-print layout forward their
' values to the main controls, which are the ones saved and queried.
Imports eAgentur.Core.Kampagne
Imports System.ComponentModel
Imports System.IO
Imports eAgentur.Fachverfahren.Arbeitsbereich
Imports eAgentur.Core.Ablauf
Imports eAgentur.Core.BPM
Imports Mimevel.TinyS3Client.SharedModels
Imports mimevel.ericclient
Imports eAgentur.Fachverfahren.Dialogdruck
Imports eAgentur.AktenImport
Imports eAgentur.Core.Kuendigung
Imports System.Threading

Partial Public Class frmCampaign
    Inherits frmDataPaneForm

#Region "Datenübernahme"

    ''' <summary>
    ''' The getter returns the key of moAllowedTables at the index of the first checked optTableN
    ''' radio button, so button N must match list entry N. If none is checked, it checks optTable0,
    ''' which raises its CheckedChanged event, and returns the first key. It returns Nothing only
    ''' for an empty list. The setter checks the button whose entry has the given key and does
    ''' nothing for an unknown key.
    ''' </summary>
    Private Property RecipientTable As String
        Get
            For iPos As Integer = 0 To moAllowedTables.Count - 1
                If DirectCast(groupTables.Controls("optTable" & iPos), RadioButton).Checked Then
                    Return moAllowedTables(iPos).Key
                End If
            Next
            If moAllowedTables.Count > 0 Then
                optTable0.Checked = True
                Return moAllowedTables(0).Key
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            For iPos As Integer = 0 To moAllowedTables.Count - 1
                If moAllowedTables(iPos).Key = value Then
                    DirectCast(groupTables.Controls("optTable" & iPos), RadioButton).Checked = True
                    Return
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Setting the action shows only the group boxes whose Tag parses as that enum member. Every
    ''' non-empty Tag must be an enum member name, or Enum.Parse throws. The enPrintReport group is
    ''' shared with enPrintCaseStartDocument, and its controls are reshaped for whichever of the two
    ''' is chosen.
    ''' </summary>
    Private Property Action As clCampaign.enCampaignAction
        Get
            Return mAction
        End Get
        Set(value As clCampaign.enCampaignAction)
            mAction = value
            For Each oGroup As Control In groupAction.Controls.OfType(Of GroupBox)()
                Dim strTag As String = MakeText(oGroup.Tag)
                If IsNotEmpty(strTag) Then
                    oGroup.Visible = CType([Enum].Parse(GetType(clCampaign.enCampaignAction), strTag), clCampaign.enCampaignAction) = value
                    If strTag.Equals("enPrintReport") Then
                        If value = clCampaign.enCampaignAction.enPrintReport OrElse value = clCampaign.enCampaignAction.enPrintCaseStartDocument Then
                            ' For the case start document only one report selector stays visible,
                            ' and the case type controls replace the extra selectors 2 to 5.
                            For Each oControl As Control In New Control() {cbReports2, cbReports3, cbReports4, cbReports5, cmdEditReport2, cmdEditReport3, cmdEditReport4, cmdEditReport5}
                                oControl.Visible = value = clCampaign.enCampaignAction.enPrintReport
                            Next
                            For Each oControl As Control In New Control() {sbCaseType, lblCaseType, cmdEditCaseType}
                                oControl.Visible = value <> clCampaign.enCampaignAction.enPrintReport
                            Next
                            If value <> clCampaign.enCampaignAction.enPrintReport Then
                                lblReports.Text = _T("Bericht:", Nothing)
                                frPrint.Text = _T("Berichte drucken, mit deren Rückläufern die Vorgangsbearbeitung gestartet wird", Nothing)
                            Else
                                lblReports.Text = _T("Berichte:", Nothing)
                                frPrint.Text = _T("Berichte drucken", Nothing)
                            End If
                            ' For enPrintCaseStartDocument, the Tag comparison above has just
                            ' hidden this group, so it must be shown again here.
                            oGroup.Visible = True
                        End If
                    End If
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' A Nothing identifier only drops the parameter cache and leaves the controls alone. Otherwise
    ''' the cache is chosen first, in this order: the cache in the row's Tag when the identifier is
    ''' a clRowData carrying one; the previous cache when the same identifier object is filled again
    ''' and the debug flag is not set; otherwise a new cache. The controls are then restored and the
    ''' preview is reloaded.
    ''' </summary>
    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        If oIdentifier Is Nothing Then
            mReportParameterCache = Nothing
            Return
        End If

        Dim sb As New clXMLPropBag()

        mbBlockUpdates = True
        Dim cacheData As mdReport.ReportParameterCache = Nothing
        If TypeOf oIdentifier Is clRowData Then
            cacheData = TryCast(DirectCast(oIdentifier, clRowData).Tag, mdReport.ReportParameterCache)
        End If

        ' The comparison is by reference, so a new identifier object for the same row does not
        ' reuse the cache.
        If cacheData Is Nothing AndAlso moLastFillIdentifier Is oIdentifier AndAlso Not IsDebugFlagTrue("DISABLE_48864", False) Then
            cacheData = mReportParameterCache
        End If

        mReportParameterCache = If(cacheData, New mdReport.ReportParameterCache())

        moLastFillIdentifier = oIdentifier

        ' A Static local in an instance method is kept per form instance, so the two custom form
        ' layouts and their description lists load only on the first Fill of each form.
        Static once As Boolean = True

        ' Store the last identifier 
        ' Defaults
        If once Then
            once = False

            cfEventData.LoadXML(DataBlock, "Kampagne_Veranstaltungsteilnehmer", Nothing)
            DataBlock.FillControls(cfEventData.ControlsInternal, clDataBlock.enFillMode.enFillDescAndLists, oIdentifier)

            cfCheckMLData.LoadXML(DataBlock, "Kampagne_CheckMLEinstellungen", Nothing)
            DataBlock.FillControls(cfCheckMLData.ControlsInternal, clDataBlock.enFillMode.enFillDescAndLists, oIdentifier)
        End If
        ' The layout is loaded once, but the CheckML form's values are refreshed on every Fill.
        cfCheckMLData.Fill(clDataBlock.enFillMode.enFillAll, oIdentifier, Nothing)

        ' The base fill populates the hidden text fields that the rest of this method parses. It
        ' runs under the same lock as the print-spooler assignments further down.
        Using oLockUpdatePrintSpooledDocsSettingsXml.Lock
            MyBase.Fill(nMode, oIdentifier)
        End Using

        ' An empty field leaves the bag empty, so the loop finds no tables and the default list is
        ' used.
        If Not String.IsNullOrEmpty(txtAllowedTables.Text) Then
            sb.XML = txtAllowedTables.Text
        End If

        moAllowedTables.Clear()
        'aufsteigende Liste der gespeicherten Tabellen ermitteln
        For iPos As Integer = 0 To 5
            Dim strTableID As String = MakeText(sb.GetXMLValue("Table" & iPos, "TableID", Nothing))
            Dim strDesc As String = MakeText(sb.GetXMLValue("Table" & iPos, "Desc", Nothing))
            If IsNotEmpty(strTableID) Then moAllowedTables.Add(New KeyValuePair(Of String, String)(strTableID, strDesc))
        Next
        ' If nothing is stored, six default tables are used, each labelled with the data engine's
        ' friendly name.
        If moAllowedTables.Count = 0 Then
            'Standardtabellen einsetzen
            moAllowedTables.Add(New KeyValuePair(Of String, String)("10", DataBlock.GetDataEngine.FriendlyTableName("10")))
            moAllowedTables.Add(New KeyValuePair(Of String, String)("80", DataBlock.GetDataEngine.FriendlyTableName("80")))
            moAllowedTables.Add(New KeyValuePair(Of String, String)("20", DataBlock.GetDataEngine.FriendlyTableName("20")))
            moAllowedTables.Add(New KeyValuePair(Of String, String)("50", DataBlock.GetDataEngine.FriendlyTableName("50")))
            moAllowedTables.Add(New KeyValuePair(Of String, String)("13", DataBlock.GetDataEngine.FriendlyTableName("13")))
            moAllowedTables.Add(New KeyValuePair(Of String, String)("B0", DataBlock.GetDataEngine.FriendlyTableName("B0")))

        End If

        RecipientSource = MakeInt(txtRecipientSource.Text)
        ' The stored table is kept aside because field 9E806 is later overwritten with the current
        ' selection so that dependent lists follow it. Save writes this value back into 9E806
        ' before storing the new selection in txtRecipientTable.
        mstrOrigRecipientTable = txtRecipientTable.Text
        ' If the stored table is not in the allowed list, the setter changes nothing, and the next
        ' getter call falls back to the first entry.
        RecipientTable = txtRecipientTable.Text

        ' Only the combo box is selected here, from field 9E807. The Action property keeps its own
        ' backing value, which Save writes to txtAction.
        clListboxEntry(Of clCampaign.enCampaignAction).SelectItemWithValue(cboAction, DataBlock("9E807").ValueInteger)

        ' The upload XML is parsed into its parts. UpdateUploadFileSettingsXml performs the
        ' reverse and rebuilds the XML from these controls.
        Dim oUploadSettings = New clCampaign.clDateiuploadSettings(txtUploadSettingsXml.Text)
        txtUploadFileName.Text = oUploadSettings.Dateiname
        txtBetreff.Text = oUploadSettings.Betreff
        chkFileUploadCreateEvent.Checked = oUploadSettings.CreateDmsEvent
        cbDmsEventType.Data = oUploadSettings.DMSType
        txtDmsEventDescription.Text = oUploadSettings.DMSSubject
        UpdateArchiveCheckboxEnabledState()
        ' Forced archiving overrides the stored values. chkArchive was already checked and
        ' disabled by the call above, and the SMS archive box is also checked and locked.
        If Settings.DBProps.ForceArchiveReports.Value Then
            chkArchive.Checked = True
            chkArchiveSMS.Enabled = False
            chkArchiveSMS.Checked = True
        End If

        ' Load MiscSettings
        Dim oMiscSettings = New clCampaign.clMiscSettings(txtMiscSettings.Text)
        txtModulname.Text = oMiscSettings.ScriptModuleName
        txtScriptname.Text = oMiscSettings.ScriptMethod
        searchboxProcess.SelectedKey = oMiscSettings.ProcessID
        searchboxBearbeiter.SelectedKey = oMiscSettings.ProcessAssignedUser
        txtProcessAttributes.Text = oMiscSettings.ProcessAttributes
        chkAnlassanfrage.Checked = oMiscSettings.Anlassanfrage

        ' Suppress recursive update here
        Using oLockUpdatePrintSpooledDocsSettingsXml.Lock
            chkPrintSpooledDocsCombineDocuments.Checked = oMiscSettings.PrintSpoolerDocumentsCombineDocsByRecipient
            cboPrintSpoolerDocumentsPrinter.SelectedKey = oMiscSettings.PrintSpoolerDocumentsOutput
            cboPrintSpoolerDocumentsPreLetterReport.SelectedKey = oMiscSettings.PrintSpoolerDocumentsPreletterReport
            cboPrintSpoolerDocumentsLetterReason.SelectedKey = oMiscSettings.PrintSpoolerDocumentsLetterReason
        End Using

        ' Only the stored ID of the calculation profile is kept, so the displayed value is looked
        ' up as field 6F800 of the entry whose 6F000 equals that ID, and field 6I803 is found the
        ' same way for the calculation. MakeText turns a missing result into text.
        txtCalcRun.Data = MakeText(DataBlock.GetDomFirst("6F800", New String()() {New String() {"6F000", oMiscSettings.BerechnungsProfil}}))
        txtCalcRunItem.Data = MakeText(DataBlock.GetDomFirst("6I803", New String()() {New String() {"6I000", oMiscSettings.Berechnung}}))
        txtTransaction.Data = MakeText(oMiscSettings.Transaction)
        searchTransReport.Data = oMiscSettings.ChargeReport
        ' The stored value goes through MakeInt so that it matches the combo box's string keys;
        ' for example, a stored 1 selects key "1".
        cbSplitMasterFile.SelectedKey = MakeInt(oMiscSettings.SplitMasterFile).ToString()

        ' These controls are looked up by name in the layout loaded for
        ' Kampagne_CheckMLEinstellungen. A missing name or a different control type makes
        ' DirectCast throw.
        DirectCast(cfCheckMLData.GetControl("ChkAll"), ucCustomFormCheckBox).Data = oMiscSettings.TestAllPePs
        DirectCast(cfCheckMLData.GetControl("ChkSkipFalseNegatives"), ucCustomFormCheckBox).Data = oMiscSettings.SkipFalseNegatives
        DirectCast(cfCheckMLData.GetControl("ChkTestNoPepPersonallyNoticed"), ucCustomFormCheckBox).Data = oMiscSettings.TestNoPePPersonallyNoticed
        DirectCast(cfCheckMLData.GetControl("ChkStartProcessForMatches"), ucCustomFormCheckBox).Data = oMiscSettings.StartProcessForMatches
        DirectCast(cfCheckMLData.GetControl("RestrictionLists"), ucCustomFormMultiValueBox).Data = oMiscSettings.PepRestrictionLists
        DirectCast(cfCheckMLData.GetControl("ExcludeLists"), ucCustomFormMultiValueBox).Data = oMiscSettings.PepExcludeLists
        ' An empty stored process ID leaves the search box's current key unchanged instead of
        ' clearing it.
        If Not IsEmpty(oMiscSettings.PePProoveProcessID) Then
            DirectCast(cfCheckMLData.GetControl("sbCheckMLProcess"), ucSearchBox).SelectedKey = oMiscSettings.PePProoveProcessID
        End If

        sbCaseType.SelectedKey = oMiscSettings.CaseTypeID
        txtOnlinePublishDate.DateValue = oMiscSettings.OnlinePublishDate
        txtOnlinePublishDateTransactionPrint.DateValue = oMiscSettings.OnlinePublishDate
        ' A letter reason applies only when the printer key is exactly "Drucker: Sammeln". For any
        ' other printer, both letter reason combos are disabled and cleared.
        If "Drucker: Sammeln".Equals(cbPrinters.SelectedKey) Then
            cboLetterReason.Enabled = True
            cboLetterReason.SelectedKey = oMiscSettings.LetterReason
            cboLetterReasonTransactionPrint.Enabled = True
            cboLetterReasonTransactionPrint.SelectedKey = oMiscSettings.LetterReason
        Else
            cboLetterReason.Enabled = False
            cboLetterReason.SelectedKey = ""
            cboLetterReasonTransactionPrint.Enabled = False
            cboLetterReasonTransactionPrint.SelectedKey = ""
        End If

        ' Tag Zuordnung           
        DataBlock.SetFieldData("9E806", RecipientTable)
        DataBlock.FillControlList(cboTagType, FillBase)
        cboTagType.SelectedKey = oMiscSettings.TagType
        txtTagComent.Text = oMiscSettings.TagComment

        sbPropertyGroup.SelectedKey = oMiscSettings.PropertyGroup

        DataBlock.FillControlList(sbPropertyType, FillBase)
        sbPropertyType.SelectedKey = oMiscSettings.PropertyType
        mtcPropertyValue.Text = oMiscSettings.PropertyValue

        txtPropertyValidFrom.DateValue = oMiscSettings.PropertyValidFrom
        txtPropertyValidTo.DateValue = oMiscSettings.PropertyValidTo
        txtPropertyDescription.Text = oMiscSettings.PropertyDescription

        ' The preview is loaded last because it reads the radio buttons, the SQL text, the action,
        ' the spooler letter reason and the parameter cache, all set above. mbBlockUpdates is
        ' still True while it runs.
        LoadData()

        mbBlockUpdates = False
    End Sub

    ''' <summary>
    ''' Saving serializes the allowed tables back into slots Table0, Table1 and so on in list order,
    ''' writes the selected table and action to their hidden fields, and rebuilds the upload XML.
    ''' The misc settings XML is not rebuilt here; RaiseMiscSettingsChanged keeps it current as
    ''' controls change.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        Dim sb As New clXMLPropBag

        For iPos As Integer = 0 To moAllowedTables.Count - 1
            sb.SetXMLValue("Table" & iPos, "TableID", moAllowedTables.Item(iPos).Key, False)
            sb.SetXMLValue("Table" & iPos, "Desc", moAllowedTables.Item(iPos).Value, False)
        Next iPos
        txtAllowedTables.Text = sb.XML

        txtRecipientSource.Text = MakeInt(RecipientSource).ToString
        DataBlock.SetFieldData("9E806", mstrOrigRecipientTable)
        txtRecipientTable.Text = RecipientTable
        txtAction.Text = MakeInt(Action).ToString()

        UpdateUploadFileSettingsXml()
    End Sub

    ''' <summary>
    ''' Enforce updating the hidden xml field "txtUploadSettingsXml" with the content of the create event related controls
    ''' </summary>
    Public Sub UpdateUploadFileSettingsXml()
        ' The object starts from empty XML, so every value comes from the controls. The DMS type
        ' is set only when an item is selected, using the key of that row's identifier.
        Dim oUploadSettings = New clCampaign.clDateiuploadSettings("")
        oUploadSettings.Dateiname = txtUploadFileName.Text
        oUploadSettings.Betreff = txtBetreff.Text
        oUploadSettings.CreateDmsEvent = chkFileUploadCreateEvent.Checked
        If cbDmsEventType.SelectedItem IsNot Nothing Then
            oUploadSettings.DMSType = DirectCast(cbDmsEventType.SelectedItem, clRowData).Identifier.Key
        End If
        oUploadSettings.DMSSubject = txtDmsEventDescription.Text

        txtUploadSettingsXml.Text = oUploadSettings.GetXml()
    End Sub


    ''' <summary>
    ''' This is the shared change handler. It raises a change unless Fill is running. Once the form
    ''' is initialized, it enables the pre/post script box for six actions only. It refreshes the
    ''' transaction report info when that search box is the sender, and it rebuilds the misc
    ''' settings for senders whose values live in that XML.
    ''' </summary>
    Private Sub Changed(
    ByVal sender As Object,
    ByVal e As Object) _
    Handles _
    optTable5.CheckedChanged,
    optTable4.CheckedChanged,
    optTable3.CheckedChanged,
    optTable2.CheckedChanged,
    optTable1.CheckedChanged,
    optTable0.CheckedChanged,
    chkArchive.CheckStateChanged,
    cbReports1.Change,
    txtExportDir.TextChanged,
    cbReports3.Change,
    cbReports2.Change,
    cbReports5.Change,
    cbReports4.Change,
    txtSMS.TextChanged,
    radioPredefinedQuery.CheckedChanged,
    radioQuery.CheckedChanged,
    searchReports.Change,
    chkOpenFiles.CheckStateChanged,
    chkOpenMasterFile.CheckStateChanged,
    searchTransReport.Change,
    txtOnlinePublishDate.Changed,
    cboLetterReason.SelectedIndexChanged,
    cfCheckMLData.EA_Changed,
    cfEventData.EA_Changed

        If Not mbBlockUpdates Then
            RaiseChanged(sender, FillBase.TableID)
        End If

        If Initialized Then
            txtPrePostScript.Enabled = Action.IsAnyOf({clCampaign.enCampaignAction.enSendSMS, clCampaign.enCampaignAction.enAddPeopleToEvent, clCampaign.enCampaignAction.enPrintReport, clCampaign.enCampaignAction.enAddContractsToKiStAMQuery, clCampaign.enCampaignAction.enStartProcess, clCampaign.enCampaignAction.enFileUpload})
        End If

        If sender Is searchTransReport Then
            SetTransReportInfo()
        End If

        ' The CheckML settings, publish date and letter reason are stored in the misc settings
        ' XML, so changes to them must rebuild it.
        If sender Is cfCheckMLData OrElse sender Is txtOnlinePublishDate OrElse sender Is cboLetterReason Then
            RaiseMiscSettingsChanged()
        End If
    End Sub

    ''' <summary>
    ''' cbPrinters.Change passes only a sender, so it cannot share the two-argument handler above.
    ''' </summary>
    Private Sub Changed2(ByVal sender As Object) Handles cbPrinters.Change
        If Not mbBlockUpdates Then
            RaiseChanged(sender, FillBase.TableID)
        End If
    End Sub

    ''' <summary>
    ''' This keeps the two "open master file" boxes equal. The assignment is skipped only when both
    ''' are checked. Setting Checked to its current value raises no CheckedChanged event, so the two
    ''' handlers stop after one round. For example, checking this box while the main box is
    ''' unchecked sets the main box to True, and its handler then sees both checked and does nothing
    ''' further.
    ''' </summary>
    Private Sub chkOpenMasterFileTransactionPrint_Changed(sender As Object, e As Object) Handles chkOpenMasterFileTransactionPrint.CheckedChanged
        If Not chkOpenMasterFile.Checked OrElse Not chkOpenMasterFileTransactionPrint.Checked Then
            chkOpenMasterFile.Checked = chkOpenMasterFileTransactionPrint.Checked
        End If
    End Sub

    Private Sub chkOpenMasterFile_Changed(sender As Object, e As Object) Handles chkOpenMasterFile.CheckedChanged
        ' Splitting the master file is possible only while the master file is opened, and both
        ' split combos follow that state.
        cbSplitMasterFile.Enabled = chkOpenMasterFile.Checked
        cbSplitMasterFileTransactionPrint.Enabled = cbSplitMasterFile.Enabled
        If Not chkOpenMasterFile.Checked OrElse Not chkOpenMasterFileTransactionPrint.Checked Then
            chkOpenMasterFileTransactionPrint.Checked = chkOpenMasterFile.Checked
        End If
    End Sub

    Private Sub cbSplitMasterFileTransactionPrint_Change(sender As Object) Handles cbSplitMasterFileTransactionPrint.Change
        ' The equality check stops this handler and cbSplitMasterFile_Change from echoing each
        ' other endlessly.
        If Not cbSplitMasterFileTransactionPrint.SelectedKey.Equals(cbSplitMasterFile.SelectedKey) Then
            cbSplitMasterFile.SelectedKey = cbSplitMasterFileTransactionPrint.SelectedKey
        End If
    End Sub

    Private Sub cbSplitMasterFile_Change(sender As Object) Handles cbSplitMasterFile.Change
        If Not cbSplitMasterFile.SelectedKey.Equals(cbSplitMasterFileTransactionPrint.SelectedKey) Then
            cbSplitMasterFileTransactionPrint.SelectedKey = cbSplitMasterFile.SelectedKey
        End If
    End Sub

    Private Sub chkOpenFilesTransactionPrint_Changed(sender As Object, e As Object) Handles chkOpenFilesTransactionPrint.CheckedChanged
        ' The transaction-print controls copy one way into the main controls, which hold the saved
        ' values and raise the change notifications through their own handlers.
        chkOpenFiles.Checked = chkOpenFilesTransactionPrint.Checked
    End Sub

    Private Sub chkArchiveTransactionPrint_Changed(sender As Object, e As Object) Handles chkArchiveTransactionPrint.CheckedChanged
        chkArchive.Checked = chkArchiveTransactionPrint.Checked
    End Sub

    Private Sub txtExportDirTransactionPrint_Changed(sender As Object, e As Object) Handles txtExportDirTransactionPrint.TextChanged
        txtExportDir.Data = txtExportDirTransactionPrint.Data
    End Sub

    Private Sub txtOnlinePublishDateTransactionPrint_Changed(sender As Object, e As Object) Handles txtOnlinePublishDateTransactionPrint.TextChanged
        txtOnlinePublishDate.Data = txtOnlinePublishDateTransactionPrint.Data
    End Sub

    Private Sub cboLetterReasonTransactionPrint_SelectedIndexChanged(sender As Object, e As Object) Handles cboLetterReasonTransactionPrint.SelectedIndexChanged
        cboLetterReason.SelectedKey = cboLetterReasonTransactionPrint.SelectedKey
    End Sub

    Private Sub cboTransPrinter_Change(sender As Object) Handles cbTransPrinters.Change
        cbPrinters.SelectedId = cbTransPrinters.SelectedId
    End Sub

    Private Sub searchReports_Change(sender As Object, e As Object) Handles searchReports.Change
        ' The preview reloads only on a user pick, with the selector enabled and a non-empty key.
        ' The check on mbBlockUpdates skips this while Fill runs, because Fill reloads the preview
        ' itself at the end.
        If Not mbBlockUpdates AndAlso searchReports.Enabled AndAlso Not String.IsNullOrEmpty(searchReports.SelectedKey) Then
            LoadData()
        End If
    End Sub

    Private Sub btnReloadData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReloadData.Click
        LoadData()
    End Sub

    ''' <summary>
    ''' Returns True only for SQL carrying the V2 designer marker whose reparsed form, produced by
    ''' frmQueryDesigner, matches the original ignoring case. If the FROM parts have the same
    ''' length, it compares again after putting the original FROM into the reparsed query.
    ''' </summary>
    Private Shared Function IsAutogeneratedCode(oDataBlock As clDataBlock, strSQL As String) As Boolean
        If Not strSQL.Contains("--GeneratedBySqlDesignerV2") Then Return False
        Dim designer = New frmQueryDesigner(oDataBlock)
        Dim strReparsedSQL = designer.GetReparsedCode(strSQL, "SQL")
        Dim parts = New clSQLSplit(strSQL)
        Dim newParts = New clSQLSplit(strReparsedSQL)
        If parts.SQLOutputString.EqualsCI(newParts.SQLOutputString) Then Return True
        If parts.SQLFrom.Length = newParts.SQLFrom.Length Then
            'Frage, ob wir die alte From drinnen lassen wollen (weil im Where vielleicht irgendwo die alten Namen vorkommen).
            newParts.SQLFrom = parts.SQLFrom
            If parts.SQLOutputString.EqualsCI(newParts.SQLOutputString) Then Return True
        End If
        Return False
    End Function

    Private Sub cmdEditQuery_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditQuery.Click
        Using frmIndeterminatedProgress.ShowProgress(cmdEditQuery)
            Dim nResult As DialogResult
            Dim strSQL As String

            If ((String.IsNullOrEmpty(txtSQL.Text) AndAlso Settings.DBProps.UseNewQueryDesigner.Value) OrElse txtSQL.Text.Contains("--GeneratedBySqlDesignerV2")) AndAlso Not KeyIsDown(Keys.ShiftKey) Then
                ' The designer's XML follows the marker, so element 1 of the split is the part
                ' after the first marker.
                Dim xml As XDocument = If(
                    String.IsNullOrEmpty(txtSQL.Text),
                    Nothing,
                    XDocument.Parse(txtSQL.Text.Split("--GeneratedBySqlDesignerV2", StringSplitOptions.None)(1))
                )

                Dim sqlDesigner = New frmSqlDesigner(DataBlock, True, xml)

                nResult = sqlDesigner.ShowDialog()
                ' The designer's XML is stored after the marker on a new line, so the next edit
                ' finds the marker and reopens the designer from that XML.
                strSQL = sqlDesigner.SqlResult & vbCrLf & "--GeneratedBySqlDesignerV2" & sqlDesigner.XmlResult

            ElseIf String.IsNullOrEmpty(txtSQL.Text) OrElse txtSQL.Text.Contains("-- AutoGenerated") Then
                If Not KeyIsDown(Keys.ShiftKey) Then

                    Dim oForm As New frmQueryDesigner(DataBlock)
                    If String.IsNullOrEmpty(txtSQL.Text) Then
                        nResult = oForm.ShowDialog()
                        strSQL = oForm.GetCode()
                    Else
                        nResult = oForm.EditFile(GetMainForm()?.Form, txtSQL.Text, "SQL", "Abfrage editieren")
                        strSQL = oForm.GetCode()
                    End If
                Else
                    Dim oForm As New frmEditor(DataBlock)
                    nResult = oForm.EditFile(txtSQL.Text, "SQL", "Abfrage editieren")
                    strSQL = oForm.GetCode()
                End If

            Else
                Dim oForm As New frmEditor(DataBlock)
                nResult = oForm.EditFile(txtSQL.Text, "SQL", "Abfrage editieren")
                strSQL = oForm.GetCode()
            End If


            If nResult = DialogResult.OK Then
                txtSQL.Text = strSQL
                If FillBase IsNot Nothing Then
                    RaiseChanged(Me, FillBase.TableID)
                End If
                LoadData()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns the SQL text for the chosen source. For a predefined report, it queries fields 90003
    ''' and 90004 of the entry whose 90000 equals the selected key and returns the decoded result.
    ''' For a typed query it returns the SQL text. For CSV or when nothing is selected, it returns
    ''' Nothing.
    ''' </summary>
    Private Function GetSavedQuery() As String
        Dim strSQL As String

        If radioPredefinedQuery.Checked Then
            Dim oQuery = New clSQLQuery(DataBlock)
            oQuery.AddSimpleWhereClause(DataBlock.FieldMap("90000"), searchReports.SelectedKey, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            oQuery.AddField(DataBlock.FieldMap("90003"))
            oQuery.AddField(DataBlock.FieldMap("90004"))

            strSQL = Decode(DataBlock.DataEngine.GetStrFromQuery(oQuery, True, Nothing))

        ElseIf radioQuery.Checked Then
            strSQL = txtSQL.Text

        ElseIf radioCSV.Checked Then
            Return Nothing
        Else
            Return Nothing
        End If

        Return strSQL
    End Function

    ''' <summary>
    ''' Fills Me.Data from the selected source. mbLoadData is True while a load runs, and a call
    ''' made while it is set returns at once. Errors are shown rather than thrown, and Me.Data then
    ''' keeps its previous content.
    ''' </summary>
    Private Sub LoadData()
        Try
            If mbLoadData Then Exit Sub
            mbLoadData = True

            If radioPredefinedQuery.Checked Then
                mstrSQL = GetSavedQuery()
                If String.IsNullOrEmpty(mstrSQL) Then
                    Me.Data = Nothing
                    Exit Sub
                End If
                ' Report parameters are resolved through mReportParameterCache, so values already
                ' entered for this row are reused instead of asked again.
                mstrSQL = BuildReportQuery(DataBlock, mstrSQL, Nothing, mReportParameterCache, "", 0, False, -1, Nothing, False, Nothing)
                Me.Data = QueryData(mstrSQL)

            ElseIf radioQuery.Checked Then
                mstrSQL = GetSavedQuery()

                mstrSQL = ParseUserParameters(DataBlock, Nothing, mstrSQL, False, mReportParameterCache)

                ' For event document printing, the query is limited by field C5816 and the spooler
                ' letter reason. With no reason or "-", rows where C5816 is empty or null, or
                ' equal to the selected key, are kept. With any other reason, only rows equal to
                ' it are kept. For example, key "-" appends (C5816 empty or null OR C5816 = '-').
                If Action = clCampaign.enCampaignAction.enPrintEventDocuments Then
                    Dim oSqlSplit = New clSQLSplit(mstrSQL)
                    If IsEmpty(cboPrintSpoolerDocumentsLetterReason.SelectedKey) OrElse cboPrintSpoolerDocumentsLetterReason.SelectedKey = "-" Then
                        Dim filter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                        filter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("C5816"))
                        filter.Parts.Add(New clSQLQueryNew.clCondition("C5816", cboPrintSpoolerDocumentsLetterReason.SelectedKey))
                        oSqlSplit.AppendSQLWhere(filter.GetSQL)
                    ElseIf IsNotEmpty(cboPrintSpoolerDocumentsLetterReason.SelectedKey) Then
                        oSqlSplit.AppendSQLWhere(New clSQLQueryNew.clCondition("C5816", cboPrintSpoolerDocumentsLetterReason.SelectedKey).GetSQL)
                    End If
                    mstrSQL = oSqlSplit.SQLOutputString
                End If

                Me.Data = QueryData(mstrSQL)

            ElseIf radioCSV.Checked Then
                ' The pasted text is read as semicolon-separated values with a decimal comma,
                ' double quotes for quoting, and a header row naming the columns.
                Dim csv = New clCSVImport()
                csv.Delimiter = ";"
                csv.DecimalPoint = ","
                csv.Quote = """"
                csv.Data = txtData.Text
                csv.HasHeader = True
                csv.Parse(DataBlock)
                Me.Data = csv.Recordset
            End If
        Catch ex As Exception
            ShowError(ex, ex.Message, True)
        Finally
            mbLoadData = False
        End Try
    End Sub

    ''' <summary>
    ''' Empty SQL clears Me.Data and returns Nothing. Otherwise the query runs with the report query
    ''' timeout from the settings. On failure the error is shown and Nothing is returned.
    ''' </summary>
    Private Function QueryData(strSQL As String) As DataTable
        If String.IsNullOrEmpty(strSQL) Then
            Me.Data = Nothing
            Return Nothing
        End If

        Using frmIndeterminatedProgress.ShowProgress(Me)
            Try
                Using SetHourglass(Nothing)
                    Return DataBlock.GetDataEngine.GetDataTableFromQuery(strSQL, True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)
                End Using
            Catch ex As Exception
                ShowError(ex, Nothing, True)
            End Try
        End Using

        Return Nothing
    End Function

#End Region

#Region "Anhang 908 - DB_TYPE_REPORT_SETTINGS"
    ''' <summary>
    ''' After a file is chosen, the subject is set only when it is empty, and then to the file name
    ''' without its folder; for example, a path ending in Brief.pdf gives Brief.pdf.
    ''' </summary>
    Private Sub btnDateiauswahl_Click(sender As Object, e As EventArgs) Handles btnDateiauswahl.Click
        Dim ofd = New OpenFileDialog()
        If ofd.ShowDialog() = DialogResult.OK Then
            txtUploadFileName.Text = ofd.FileName
            If String.IsNullOrEmpty(txtBetreff.Text) Then
                txtBetreff.Text = Path.GetFileName(txtUploadFileName.Text)
            End If
            RaiseFileUploadSettingsChanged()
        End If
    End Sub

    Private Sub chkFileUploadCreateEvent_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkFileUploadCreateEvent.CheckedChanged
        ' The event details can be edited only while an event is to be created.
        groupCreateEvent.Enabled = chkFileUploadCreateEvent.Checked
        RaiseFileUploadSettingsChanged()
    End Sub

    Private Sub cbDmsEventType_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cbDmsEventType.SelectedIndexChanged
        RaiseFileUploadSettingsChanged()
    End Sub

    Private Sub txtDmsEventDescription_TextChanged(sender As Object, e As EventArgs) _
        Handles txtDmsEventDescription.TextChanged
        RaiseFileUploadSettingsChanged()
    End Sub

    ''' <summary>
    ''' The letter reason changes the C5816 filter that LoadData appends, so the preview is
    ''' reloaded. This is skipped while Fill runs.
    ''' </summary>
    Private Sub cboPrintSpoolerDocumentsLetterReason_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cboPrintSpoolerDocumentsLetterReason.SelectedIndexChanged
        If Not mbBlockUpdates Then
            RaiseMiscSettingsChanged()
            LoadData()
        End If
    End Sub


#End Region

#Region "Anhang 910 - DB_TYPE_SETTING_MISC"
    ''' <summary>
    ''' Rebuilds the upload XML and raises a change that carries field 9E822 with the new XML. This
    ''' path does not check mbBlockUpdates.
    ''' </summary>
    Private Sub RaiseFileUploadSettingsChanged()
        UpdateUploadFileSettingsXml()
        RaiseChanged(Me, New clRowData.clFieldData("9E822", txtUploadSettingsXml.Text))

    End Sub

    ''' <summary>
    ''' When archiving is forced, the box is checked and locked. Otherwise it is only re-enabled,
    ''' and its checked state is left as it was.
    ''' </summary>
    Private Sub UpdateArchiveCheckboxEnabledState()
        If Settings.DBProps.ForceArchiveReports.Value Then chkArchive.Checked = True
        chkArchive.Enabled = Not Settings.DBProps.ForceArchiveReports.Value
    End Sub


    ''' <summary>
    ''' Every control listed here feeds the misc settings XML. searchTransReport is also handled by
    ''' Changed, so one change to it runs both handlers.
    ''' </summary>
    Private Sub MiscActions_Changed(sender As Object, e As EventArgs) _
        Handles searchTransReport.Change,
                cbSplitMasterFile.SelectedIndexChanged,
                cboTagType.SelectedIndexChanged,
                txtTagComent.TextChanged,
                txtPropertyDescription.TextChanged,
                txtPropertyValidTo.Changed,
                txtPropertyValidFrom.Changed,
                mtcPropertyValue.TextChanged,
                searchboxBearbeiter.Change,
                searchboxProcess.Change,
                txtScriptname.TextChanged,
                txtModulname.TextChanged,
                txtProcessAttributes.TextChanged,
                sbCaseType.Change
        RaiseMiscSettingsChanged()
    End Sub

    ''' <summary>
    ''' A new property type or group needs field 9E806 set to the current table first. The value
    ''' control is then re-initialized for the selected property type.
    ''' </summary>
    Private Sub MiscActions_ChangedChanged(sender As Object, e As EventArgs) _
        Handles sbPropertyType.Change, sbPropertyGroup.Change
        DataBlock.SetFieldData("9E806", RecipientTable)
        RaiseMiscSettingsChanged()
        InitWert(sbPropertyType.SelectedKey)

    End Sub

    ''' <summary>
    ''' An empty key resets the value control to an empty field type. For any other key, unless the
    ''' recipient table is the dummy table, the row with that key is loaded. Field 7N801 supplies
    ''' the field type, and field 7N802 decides between a constant list and a list built from the
    ''' table for that key. For the dummy table the control is left unchanged.
    ''' </summary>
    Public Sub InitWert(strPCID As String)
        If String.IsNullOrEmpty(strPCID) Then
            mtcPropertyValue.Init(enFieldType.enEmpty, True)
        Else
            If RecipientTable <> DummyTable.TableID Then
                Dim oRow As clRowData
                Dim nType As enFieldType

                'aktuelles PC laden
                oRow = DataBlock.GetRow(New clRowIdentifier(strPCID, xtbl.PC.Table), True, False)
                'aktueller Feldtyp des PC
                nType = oRow.FieldData("7N801", Nothing).ValueInteger
                If oRow.FieldData("7N802", Nothing).ValueBoolean Then
                    'Konstante Auswahlliste
                    mtcPropertyValue.Init(nType, True)
                Else
                    mtcPropertyValue.InitWithPWTable(nType, strPCID, DataBlock)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Nothing happens while Fill runs. Otherwise the misc settings XML is rebuilt from the
    ''' controls before the change is raised, so listeners see the updated text.
    ''' </summary>
    Private Sub RaiseMiscSettingsChanged()
        If Not mbBlockUpdates Then
            UpdateMiscSettingsXml()
            RaiseChanged(Me, FillBase.TableID)
        End If
    End Sub
#End Region

#Region "Anhang 915 - DB_TYPE_SETTING_INITIALIZATION"


#End Region

End Class
