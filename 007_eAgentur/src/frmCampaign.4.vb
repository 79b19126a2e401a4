' Event handlers for a campaign editing form. They copy control values into a settings XML string
' kept in txtMiscSettings, open report or case editors, edit the list of allowed tables, delete
' recipient rows and choose export folders. The settings are round-tripped: the current XML is
' parsed into clMiscSettings, only the properties a handler sets are overwritten, and the result
' is serialized back, so the other properties keep their values. Most handlers end with
' RaiseChanged or RaiseMiscSettingsChanged to mark the form as changed.
Imports eAgentur.clCampaign

Partial Public Class frmCampaign
    Inherits frmDataPaneForm

    ''' <summary>
    ''' Rewrites the general settings from the controls. It leaves the three print-spooler
    ''' properties alone, because UpdatePrintSpooledDocsSettingsXml sets those in the same XML.
    ''' </summary>
    Private Sub UpdateMiscSettingsXml()

        Dim oMiscSettings As New clMiscSettings(txtMiscSettings.Text)

        oMiscSettings.ScriptModuleName = txtModulname.Text
        oMiscSettings.ScriptMethod = txtScriptname.Text
        oMiscSettings.ProcessID = searchboxProcess.SelectedKey
        oMiscSettings.ProcessAssignedUser = searchboxBearbeiter.SelectedKey
        oMiscSettings.ProcessAttributes = txtProcessAttributes.Text
        oMiscSettings.Anlassanfrage = chkAnlassanfrage.Checked
        oMiscSettings.ChargeReport = searchTransReport.SelectedKey
        ' The combo key is expected to hold the enum's integer value as text, for example "1".
        ' CInt converts it before the cast to enSplitMasterfile.
        oMiscSettings.SplitMasterFile = CType(CInt(cbSplitMasterFile.SelectedKey), clPrintReportMassActionRunner.enSplitMasterfile)
        ' The money-laundering check options sit in the custom form cfCheckMLData and are fetched
        ' by control name. These strings must match the control names in that form exactly.
        oMiscSettings.TestAllPePs = MakeBool(CType(cfCheckMLData.GetControl("ChkAll"), ucCustomFormCheckBox).Data)
        oMiscSettings.SkipFalseNegatives = MakeBool(CType(cfCheckMLData.GetControl("ChkSkipFalseNegatives"), ucCustomFormCheckBox).Data)
        oMiscSettings.TestNoPePPersonallyNoticed = MakeBool(CType(cfCheckMLData.GetControl("ChkTestNoPepPersonallyNoticed"), ucCustomFormCheckBox).Data)
        oMiscSettings.StartProcessForMatches = MakeBool(CType(cfCheckMLData.GetControl("ChkStartProcessForMatches"), ucCustomFormCheckBox).Data)
        oMiscSettings.PePProoveProcessID = MakeText(CType(cfCheckMLData.GetControl("sbCheckMLProcess"), ucSearchBox).SelectedKey)
        oMiscSettings.PepRestrictionLists = MakeText(CType(cfCheckMLData.GetControl("RestrictionLists"), ucMultiValueBox).SelectedValues)
        oMiscSettings.PepExcludeLists = MakeText(CType(cfCheckMLData.GetControl("ExcludeLists"), ucMultiValueBox).SelectedValues)
        oMiscSettings.CaseTypeID = MakeText(sbCaseType.SelectedKey)
        oMiscSettings.OnlinePublishDate = txtOnlinePublishDate.DateValue
        oMiscSettings.LetterReason = cboLetterReason.SelectedKey
        oMiscSettings.PrintSpoolerDocumentsLetterReason = cboPrintSpoolerDocumentsLetterReason.SelectedKey

        oMiscSettings.TagType = MakeText(cboTagType.SelectedKey)
        oMiscSettings.TagComment = txtTagComent.Text
        oMiscSettings.PropertyGroup = MakeText(sbPropertyGroup.SelectedKey)
        oMiscSettings.PropertyType = MakeText(sbPropertyType.SelectedKey)
        oMiscSettings.PropertyValue = mtcPropertyValue.Text
        oMiscSettings.PropertyValidFrom = txtPropertyValidFrom.DateValue
        oMiscSettings.PropertyValidTo = txtPropertyValidTo.DateValue
        oMiscSettings.PropertyDescription = txtPropertyDescription.Text

        ' The whole XML text is replaced, so properties read from the old text but not set above
        ' are written back unchanged.
        txtMiscSettings.Text = oMiscSettings.GetXml()

    End Sub

    Private Sub comboGesellschaft_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseMiscSettingsChanged()
    End Sub

    Private Sub chkAnlassanfrage_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkAnlassanfrage.CheckedChanged
        RaiseMiscSettingsChanged()
    End Sub

    ''' <summary>
    ''' Builds a two-column table from moAllowedTables, with the pair's Value as the description and
    ''' its Key as the table ID. The table is edited in a grid dialog and then read back into the
    ''' list.
    ''' </summary>
    Private Sub btnEditAllowedTables_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditAllowedTables.Click

        Dim tabAllowedTables = New DataTable()
        tabAllowedTables.Columns.Add("Bezeichnung")
        tabAllowedTables.Columns.Add("Tabellen-ID")
        For Each tblAllowedTable In moAllowedTables
            tabAllowedTables.Rows.Add(tblAllowedTable.Value, tblAllowedTable.Key)
        Next

        Dim frm = New frmSimpleDataGridForm(tabAllowedTables, "Verfügbare Tabellen", 6)

        If frm.ShowDialog() = DialogResult.OK Then

            ' The dialog edits the same DataTable instance, so its rows now hold the user's edits.
            ' Column 1 becomes the Key and column 0 the Value, reversing the build order: a pair
            ' with Key "90" is shown as row {description, "90"} and comes back as Key "90". On
            ' Cancel, moAllowedTables stays unchanged.
            Dim tables = New List(Of KeyValuePair(Of String, String))

            For Each row As DataRow In tabAllowedTables.Rows
                tables.Add(New KeyValuePair(Of String, String)(row(1).ToString, row(0).ToString))
            Next
            moAllowedTables = tables

            RaiseChanged(Me, FillBase.TableID)

            SetAllowedTablesLabels()

        End If

    End Sub

    ''' <summary>
    ''' One handler serves seven buttons. The sender's identity picks the control whose selected row
    ''' is edited. If that control has no selection, oRowData stays Nothing and moduleEditReport
    ''' does nothing.
    ''' </summary>
    Private Sub cmdEditReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditReport1.Click, cmdEditReport5.Click, cmdEditReport4.Click, _
    cmdEditReport3.Click, cmdEditReport2.Click, cmdEditChargeReport.Click, cmdEditCaseType.Click

        Dim oRowData As clRowData = Nothing

        If sender Is cmdEditReport1 Then oRowData = cbReports1.SelectedRow
        If sender Is cmdEditReport2 Then oRowData = cbReports2.SelectedRow
        If sender Is cmdEditReport3 Then oRowData = cbReports3.SelectedRow
        If sender Is cmdEditReport4 Then oRowData = cbReports4.SelectedRow
        If sender Is cmdEditReport5 Then oRowData = cbReports5.SelectedRow
        If sender Is cmdEditChargeReport Then oRowData = searchTransReport.SelectedRow
        If sender Is cmdEditCaseType Then oRowData = sbCaseType.SelectedRow

        moduleEditReport(Me.DataBlock, oRowData)

    End Sub

    ''' <summary>
    ''' Shared, so it can be called without a form instance. Table ID "90" opens the report designer
    ''' frame and "7S" opens the case frame.
    ''' </summary>
    Public Shared Sub moduleEditReport(oDataBlock As clDataBlock, oID As clRowData)

        If oID IsNot Nothing Then

            Dim instance As frmDataExplorerForm = Nothing
            If oID.TableID = "90" Then
                instance = frmFrameBerichtsdesigner.GetInstance(oDataBlock)
            ElseIf oID.TableID = "7S" Then
                instance = frmFrameCase.GetInstance(oDataBlock)
            End If

            ' GetInstance returns a reused window. It is shown if hidden, otherwise brought to the
            ' front, and then the item is selected by its Identifier.
            If Not instance.Visible Then
                instance.ShowWithPos()
            Else
                instance.BringToFront()
            End If
            instance.mctrDataExplorer.SelectItem(oID.Identifier, False)

        End If

    End Sub

    Private Sub btnRecipientDataDeleteSelectedRows_Click(sender As Object, e As EventArgs) Handles btnRecipientDataDeleteSelectedRows.Click

        Try

            ' Checked recipients are collected first, and the rows are removed in a later loop
            ' rather than while the grid is being enumerated.
            Dim oRowsToDelete As New List(Of clPossibleObjectsList.clRecipient)
            For Each oRow As DataGridViewRow In gridRecipients.Rows
                Dim oRecipient = CType(oRow.DataBoundItem, clPossibleObjectsList.clRecipient)
                If oRecipient.Checked = True Then
                    oRowsToDelete.Add(oRecipient)
                End If
            Next

            Dim tab As DataTable = moDataTable

            Dim oTableMap = mdGlobals.TableMap(RecipientTable)

            Dim column As DataColumn
            Dim iKeyIndex As Integer = -1
            Dim iOwnerIndex As Integer = -1
            Dim iindex = -1
            For Each column In tab.Columns
                iindex += 1
                ' Only the text before the line break of a column caption is compared with the
                ' real field names of the recipient table's key and owner fields.
                Dim colName = column.ColumnName.Split(vbCrLf)(0)
                If colName.Equals(oTableMap.KeyField.RealFieldName, StringComparison.CurrentCultureIgnoreCase) Then iKeyIndex = iindex
                If colName.Equals(oTableMap.OwnerField.RealFieldName, StringComparison.CurrentCultureIgnoreCase) Then iOwnerIndex = iindex
            Next
            ' A row can be matched only when both the key column and the owner column were found;
            ' otherwise an error message is shown and nothing is removed.
            If iKeyIndex > -1 AndAlso iOwnerIndex > -1 Then

                For Each oRD In oRowsToDelete
                    ' A row matches when both its key and its owner, compared as strings, equal
                    ' the recipient's values. ToArray takes the matches before any row is removed.
                    ' A recipient leaves moRecipientList only inside this loop, so only when at
                    ' least one matching row exists.
                    For Each oDataRow As DataRow In tab.FindAll(Function(oRow) oRow(iKeyIndex).ToString() = oRD.Key AndAlso oRow(iOwnerIndex).ToString() = oRD.Owner).ToArray()
                        If oDataRow IsNot Nothing Then
                            tab.Rows.Remove(oDataRow)
                        End If
                        moRecipientList.Remove(oRD)
                    Next
                Next

                ' The recipient data text is regenerated from the reduced table before the change
                ' is raised.
                txtData.Text = GetRecipientDataFromDataTable(moDataTable)
                RaiseChanged(Me, "9E825")

            Else

                ShowError(_T("Spalten für Empfänger-Tabelle '{0}' nicht gefunden. Bitte prüfen Sie die Tabellen-Relationen oder kontaktieren Sie den Support.", Nothing))

            End If

        Catch ex As Exception
            ShowError(ex, _T("Fehler bei der Selektion der vorhandenen Datenzeile. Bitte überprüfen Sie, ob für alle relevanten Tabellen Relationen hinterlegt sind, so dass durch diese die Daten, welche Sie entfernen wollen, ermittelt werden können.", Nothing), True)
        End Try

    End Sub

    Private Sub chkPrintSpooledDocsCombineDocuments_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPrintSpooledDocsCombineDocuments.CheckedChanged
        HandleSpollerDocumentChanged()
    End Sub

    Private Sub cboPrintSpoolerDocumentsPrinter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboPrintSpoolerDocumentsPrinter.SelectedIndexChanged
        HandleSpollerDocumentChanged()
    End Sub

    Private Sub cboPrintSpoolerDocumentsPreLetterReport_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboPrintSpoolerDocumentsPreLetterReport.Change
        HandleSpollerDocumentChanged()
    End Sub

    ''' <summary>
    ''' While oLockUpdatePrintSpooledDocsSettingsXml is locked, the XML is not rewritten, but the
    ''' change is still raised.
    ''' </summary>
    Private Sub HandleSpollerDocumentChanged()
        If Not oLockUpdatePrintSpooledDocsSettingsXml.IsLocked Then
            UpdatePrintSpooledDocsSettingsXml()
        End If
        RaiseChanged(Me, "9E")
    End Sub

    ''' <summary>
    ''' Sets only the three print-spooler properties. Everything else in the settings XML passes
    ''' through unchanged.
    ''' </summary>
    Private Sub UpdatePrintSpooledDocsSettingsXml()

        Dim oMiscSettings As New clMiscSettings(txtMiscSettings.Text)

        oMiscSettings.PrintSpoolerDocumentsCombineDocsByRecipient = chkPrintSpooledDocsCombineDocuments.Checked
        oMiscSettings.PrintSpoolerDocumentsOutput = cboPrintSpoolerDocumentsPrinter.SelectedKey
        oMiscSettings.PrintSpoolerDocumentsPreletterReport = cboPrintSpoolerDocumentsPreLetterReport.SelectedKey

        txtMiscSettings.Text = oMiscSettings.GetXml()

    End Sub

    Private Sub cboAction_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboAction.SelectedIndexChanged
        ' The combo items are clListboxEntry(Of enCampaignAction) entries; the selected entry's
        ' Value becomes the form's Action.
        Me.Action = CType(cboAction.SelectedItem, clListboxEntry(Of enCampaignAction)).Value
        RaiseChanged(Me, "9E")
    End Sub

    Private Sub btnChangesParameters_Click(sender As Object, e As EventArgs) Handles btnChangesParameters.Click
        ' A fresh ReportParameterCache drops the cached parameters, so LoadData reads them again.
        mReportParameterCache = New ReportParameterCache()
        LoadData()
    End Sub

    Private Sub cmdSelectExportDir_Click(sender As Object, e As EventArgs) Handles cmdSelectExportDir.Click
        ' The same text box is passed as both start folder and target, so the chosen path replaces
        ' txtExportDir.
        If cmdSelectExportDirTransactionPrintEvent(txtExportDir, txtExportDir, mbBlockUpdates) Then
            RaiseChanged(sender, FillBase.TableID)
        End If
    End Sub

    Private Sub cmdSelectExportDirTransactionPrint_Click(sender As Object, e As EventArgs) Handles cmdSelectExportDirTransactionPrint.Click
        ' The dialog starts at the general export folder, but the chosen path goes into the
        ' transaction-print folder box.
        If cmdSelectExportDirTransactionPrintEvent(txtExportDir, txtExportDirTransactionPrint, mbBlockUpdates) Then
            RaiseChanged(sender, FillBase.TableID)
        End If
    End Sub

    ''' <summary>
    ''' Opens a folder dialog starting at the path in oTxtExportDir and, on OK, writes the chosen
    ''' path into oTxtExportDirTransactionPrint. It returns True only when the dialog was confirmed
    ''' and bBlockUpdates is False. If updates are blocked, the text box is still set, but the
    ''' caller raises no change.
    ''' </summary>
    Public Shared Function cmdSelectExportDirTransactionPrintEvent(
                           oTxtExportDir As ucCustomFormTextBox,
                           oTxtExportDirTransactionPrint As ucCustomFormTextBox,
                           bBlockUpdates As Boolean
                           ) As Boolean

        cmdSelectExportDirTransactionPrintEvent = False

        Dim fbd As New FolderBrowserDialog()
        fbd.ShowNewFolderButton = True
        fbd.SelectedPath = oTxtExportDir.Text
        If fbd.ShowDialog() = DialogResult.OK Then
            oTxtExportDirTransactionPrint.Text = fbd.SelectedPath
            If Not bBlockUpdates Then
                cmdSelectExportDirTransactionPrintEvent = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Labels the selected transaction report. A BelegTyp greater than zero shows the document-type
    ''' caption, and zero or less shows the report-type caption. With no selection, a placeholder is
    ''' shown.
    ''' </summary>
    Private Sub SetTransReportInfo()
        If searchTransReport.SelectedRow IsNot Nothing Then
            Dim oReportData As New clReportData(Me.DataBlock, searchTransReport.SelectedRow.Identifier)
            If oReportData.BelegTyp > 0 Then
                lblTransReportInfo.Text = _T("Belegtyp: {0}", Nothing)
            Else
                lblTransReportInfo.Text = _T("Berichtstyp: {0}", Nothing)
            End If
        Else
            lblTransReportInfo.Text = _T("Bericht: ---", Nothing)
        End If
    End Sub

End Class
