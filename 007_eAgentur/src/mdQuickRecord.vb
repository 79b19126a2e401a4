' Runs the quick-entry wizard that creates a contract or a person together with related rows.
' NewQuickRecord takes a session lock and offers only the entry kinds the user may save. It fills
' a scratch data block with default rows, plus rows imported by contract number when continuing a
' pre-entered contract, and then shows frmWizard. After the user confirms, it assigns counter
' keys, links dependent rows to the new person and saves the non-empty rows still marked for
' adding. FillPersonWizardDataBlock supplies the person rows, with the person under the
' placeholder key PersonTempKey.
Imports mimevel.common.csharp

Module mdQuickRecord
    ''' <summary>
    ''' A person row that still carries this key after the wizard gets a real counter key before
    ''' saving.
    ''' </summary>
    Public Const PersonTempKey As String = "NewPerson"
    ''' <summary>
    ''' Creates af new data set from a existing container with default data
    ''' </summary>
    ''' <param name="colRows"></param>
    ''' <remarks></remarks>
    Public Sub NewQuickRecord(oDataExplorerForm As frmDataExplorerForm, Optional colRows As List(Of clRowData) = Nothing, Optional bSelectNewRecord As Boolean = True)
        Dim oDataBlock As clDataBlock = oDataExplorerForm.DataBlock
        Dim strWizardMode As String = "Main_WizardQuickRecord"
        ' The lock key joins the wizard mode with a fresh GUID, so each call locks its own action.
        Dim oSessionAction = mdGlobals.SessionInfo.CreateLockAction(oDataBlock.DataEngine, clSessionInfo.enLockAction.enWizard, mdGlobals.SessionInfo.User.UserID, strWizardMode & "_" & Guid.NewGuid.ToString)

        ' Leaving here skips the Finally release, which is correct because the lock was not
        ' obtained.
        If Not oSessionAction.LockAction(8.0) Then
            oSessionAction.ShowWarnMessage()
            Exit Sub
        End If

        Try
            Dim oWizDB As clDataBlock = oDataBlock.GetDataEngine.GetNewDataBlock("frmMain:btnNewQuickRecord")
            ' Result codes: 10000 means "ask the user" and is also the cancel option, 1000 is
            ' manual contract entry, 2000 continues a pre-entered contract and 3000 is manual
            ' person entry.
            Dim lTriggerCustomData = 10000
            Dim lTriggerNewData = 1000
            Dim lResult = lTriggerCustomData
            Dim oOtherData As New Dictionary(Of String, Object)
            Dim oTable As TableMap.Entry = Nothing

            ' Passed-in rows preset manual contract entry and skip the menu. The rights check
            ' below still applies and can end the call.
            If Not colRows Is Nothing Then
                colRows.ForEach(Sub(oTempRow As clRowData) oWizDB.Rows.Add(oTempRow.Table, oTempRow))
                lResult = lTriggerNewData
            End If

            Dim oOptions As New List(Of String)
            If RightsManager.CheckRight("mnuFileSave", "20") AndAlso RightsManager.CheckRightSaveAllow("20") Then
                oOptions.Add(_Option("Vertragsdaten manuell erfassen", lTriggerNewData))
                oOptions.Add(_Option("Vorerfasste Vertragsdaten weiter bearbeiten", 2000))
            End If
            If RightsManager.CheckRight("mnuFileSave", "B0") AndAlso RightsManager.CheckRightSaveAllow("B0") Then
                oOptions.Add(_Option("Person manuell erfassen", 3000))
            End If
            If oOptions.Count > 0 Then
                oOptions.Add(_Option("Abbrechen", lTriggerCustomData))
            Else
                ' Exit Sub inside the Try still runs the Finally, which releases the lock.
                ShowHint(oDataExplorerForm, _T("Keine ausreichenden Rechte für die Erfassung."))
                Exit Sub
            End If

            ' The Select expects the number of the chosen option. Cancel carries 10000, which
            ' falls to Case Else and ends the call.
            If lResult = lTriggerCustomData Then lResult = ShowInfo(oDataExplorerForm, _T("Schnellerfassungsassistent"), _T("Was möchten Sie erfassen?"), , , oOptions.ToArray)

            Select Case lResult
                Case lTriggerNewData, 2000
                    oTable = xtbl.VT.Table
                    ' The row carries every field of the table, so the wizard and the import copy
                    ' can set any of them. It is marked for adding so the final save loop includes
                    ' it.
                    Dim oDefaultDataRow As New clRowData(oTable)
                    oDefaultDataRow.Fields.AddRange(oTable.Fields)
                    oDefaultDataRow.Status = clRowData.enRowStatus.enPreparedForAdding
                    oDefaultDataRow.SetFieldData("20622", "0.1 erfassung")
                    oDefaultDataRow.SetFieldData("20710", xtbl.KU.Table.DefaultOwner)
                    oDefaultDataRow.SetFieldData("20750", xtbl.BE.Table.DefaultOwner)
                    oWizDB.SetRow(oDefaultDataRow)

                    If lResult = 2000 Then
                        Dim oVBA = New clVBA(oDataBlock, "", New mdReport.ReportParameterCache())
                        Dim oParameter As New frmParameter(oDataBlock, oVBA, "Titel")

                        ' The search filter embeds today's date in the current culture's short
                        ' format and the FE table's default owner. Cancelling ends the call.
                        Dim strSQL = String.Format("@@vb.ParamSearchBox(5, ""Vertragsnummer"", ""list,C0000,C0000,C0806,C0802,C0803,C0804|filter,C0804,>{0}&C0999,{1}"", """")@@", Date.Now.ToString("d"), xtbl.FE.Table.DefaultOwner)
                        If oParameter.ShowAndProcessSQL(strSQL) = DialogResult.Cancel Then Exit Sub

                        ' The chosen number is read back from the parameter cache and turned into
                        ' a lookup key; for example, 4711 with owner 01 gives "C04711+01".
                        Dim strTempkey = String.Format("C0{0}+{1}", MakeText(oVBA.ReportParamCache.Item("ParamSearchBox:5:vertragsnummer")), xtbl.FE.Table.DefaultOwner)
                        Dim oTempData = frmNewData.FindData(oDataBlock, strTempkey)

                        If Not oTempData Is Nothing Then
                            ' Import is allowed, with both rights flags set, for these six tables
                            ' only.
                            Dim arrDataTables = New List(Of String) From {"10", "20", "B2", "B0", "50", "B3"}
                            Dim oImportRights = New Dictionary(Of TableMap.Entry, clImport.clImportRights)
                            For Each strTableID In arrDataTables
                                oImportRights.Add(mdGlobals.TableMap(strTableID), New clImport.clImportRights(True, True))
                            Next

                            Dim oTempDBData = frmNewData.GetData(oDataBlock, oImportRights, oTempData)
                            If oTempDBData Is Nothing OrElse oTempDBData.Rows.Count = 0 Then Exit Sub
                            Dim oFieldAssignment = New Dictionary(Of String, String)

                            '... vorher ist bereits schon mal ein AutoAssign voran gegangen
                            If oFieldAssignment.Count = 0 Then oFieldAssignment = clImport.AutoAssignColumns(oDataBlock, oTempDBData)

                            '----- aus der temporären DB eine Zeile herausholen/erzeugen und füllen, anschließend die Tabellen füllen
                            Dim oCurrentRow As DataRow = oTempDBData.Rows(0)
                            ' Only the first imported row is split into row objects per table.
                            Dim oRowIDs As New clImport.clImportRowContainer(oDataBlock, oImportRights, oFieldAssignment, Nothing, True, oCurrentRow)
                            ' Missing contract header data only raises a hint; the loop below
                            ' still processes whatever rows were found.
                            If oRowIDs Is Nothing Then
                                ShowHint(_T("Fehler beim Anlegen einer Datenzeile."))
                            ElseIf oRowIDs.ContainsKey(xtbl.VT.Table) = False Then
                                ShowHint(_T("Keine Kopfdaten der Vertrag."))
                            End If

                            For Each oRowID As KeyValuePair(Of TableMap.Entry, clRowData) In oRowIDs
                                Select Case oRowID.Key.TableID
                                    Case "20"
                                        ' Fields are copied one by one into the default row, so
                                        ' preset values survive unless the import supplies them.
                                        For Each oField In oRowID.Value.Fields
                                            oDefaultDataRow.SetFieldData(oField, oRowID.Value.FieldData(oField))
                                        Next

                                        ' If the contract has field 20999, the PR row keyed by the
                                        ' row's owner is loaded. If 20629 is present as well, the
                                        ' table 29 row keyed by both values is loaded too.
                                        If oDefaultDataRow.Fields.Contains(FieldMap.Item("20999")) Then
                                            oWizDB.GetRow(New clRowIdentifier(oDefaultDataRow.Owner, oDefaultDataRow.Owner, xtbl.PR.Table))
                                        End If

                                        If oDefaultDataRow.Fields.Contains(FieldMap.Item("20629")) AndAlso oDefaultDataRow.Fields.Contains(FieldMap.Item("20999")) Then
                                            oWizDB.GetRow(New clRowIdentifier(oDefaultDataRow.FieldData("20629").ValueString, oDefaultDataRow.FieldData("20999").ValueString, "29"))
                                        End If

                                    Case Else
                                        ' Rows of other tables are cloned, marked for adding and
                                        ' passed to the wizard through oOtherData, keyed by table
                                        ' ID.
                                        Dim oTempRow = oRowID.Value.Clone
                                        oTempRow.Status = clRowData.enRowStatus.enPreparedForAdding
                                        oOtherData.Add(oTempRow.TableID, oTempRow)
                                End Select
                            Next

                        End If
                    End If

                Case 3000
                    oTable = xtbl.AD.Table
                    strWizardMode = "Main_WizardQuickRecordPerson"
                    FillPersonWizardDataBlock(oWizDB)

                Case Else
                    Exit Sub
            End Select

            Using oWizard = New frmWizard(oWizDB, strWizardMode, oOtherData)
                If oWizard.ShowAndFill() = DialogResult.OK Then
                    Select Case oTable.TableID
                        Case "B0"
                            ' The person key must be final before the KV and LE rows copy it into
                            ' their link fields, so this step comes first.
                            If oWizDB.Rows(xtbl.AD.Table).Key.Equals(PersonTempKey) Then oWizDB.Rows(xtbl.AD.Table).SetAutoCounterKey(xtbl.AD.Table, oWizDB)
                            If oWizDB.Rows(xtbl.KV.Table).IsEmpty Then
                                ' A KV row gets a key and a link to the person only when B2802 or
                                ' B2805 holds a value; otherwise it is left unchanged.
                                If IsNotEmpty(oWizDB.Rows(xtbl.KV.Table).FieldData("B2802").ValueString) OrElse IsNotEmpty(oWizDB.Rows(xtbl.KV.Table).FieldData("B2805").ValueString) Then
                                    oWizDB.Rows(xtbl.KV.Table).SetAutoCounterKey(xtbl.KV.Table, oWizDB)
                                    oWizDB.Rows(xtbl.KV.Table).SetFieldData("B26B0", oWizDB.Rows(xtbl.AD.Table).Key)
                                End If
                            End If
                            ' The same rule applies to the LE row, driven by field B3800.
                            If oWizDB.Rows(xtbl.LE.Table).IsEmpty AndAlso IsNotEmpty(oWizDB.Rows(xtbl.LE.Table).FieldData("B3800").ValueString) Then
                                oWizDB.Rows(xtbl.LE.Table).SetAutoCounterKey(xtbl.LE.Table, oWizDB)
                                oWizDB.Rows(xtbl.LE.Table).SetFieldData("B36B0", oWizDB.Rows(xtbl.AD.Table).Key)
                            End If
                        Case "20"
                            If oWizDB.Rows(xtbl.ZK.Table).IsEmpty Then
                                ' For a contract, the ZK row gets a key only when field 19800 is
                                ' positive.
                                If oWizDB.Rows(xtbl.ZK.Table).FieldData("19800").ValueInteger > 0 Then
                                    oWizDB.Rows(xtbl.ZK.Table).SetAutoCounterKey(xtbl.ZK.Table, oWizDB)
                                End If
                            End If
                    End Select

                    ' Rows reporting IsEmpty, or rows not marked for adding, are not saved.
                    For Each oRow In oWizDB.Rows.Values
                        If Not oRow.IsEmpty AndAlso oRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                            oRow.Save(oWizDB)
                        End If
                    Next

                    ' The identifier comes from the wizard block's row of the chosen table.
                    If bSelectNewRecord Then oDataExplorerForm.DataExplorer.SelectItem(oWizDB.GetRow(oTable).Identifier)
                End If
            End Using

        Catch ex As Exception
            ShowError(ex, _T("Es ist ein Fehler aufgetreten."), True)
            LogException("frmMain => btnNewQuickRecord.", ex)
        Finally
            ' The lock is released only if it was obtained, covering normal exit, early exits and
            ' errors.
            If oSessionAction.Success Then oSessionAction.ReleaseAction()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a person address row under PersonTempKey, then KV and LE rows with their tables'
    ''' default owners marked for adding. Each row carries all fields of its table.
    ''' </summary>
    Public Sub FillPersonWizardDataBlock(oDataBlock As clDataBlock)
        Dim oNewDataRow As clRowData

        oNewDataRow = clAddress.GetNewAddressRow(oDataBlock, clAddress.enAddressArt.enPerson)
        oNewDataRow.Fields.AddRange(oNewDataRow.Table.Fields)
        oNewDataRow.Key = PersonTempKey
        oDataBlock.SetRow(oNewDataRow)

        oNewDataRow = New clRowData(xtbl.KV.Table)
        oNewDataRow.Fields.AddRange(xtbl.KV.Table.Fields)
        oNewDataRow.Owner = xtbl.KV.Table.DefaultOwner
        oNewDataRow.Status = clRowData.enRowStatus.enPreparedForAdding
        oDataBlock.SetRow(oNewDataRow)

        oNewDataRow = New clRowData(xtbl.LE.Table)
        oNewDataRow.Fields.AddRange(xtbl.LE.Table.Fields)
        oNewDataRow.Owner = xtbl.LE.Table.DefaultOwner
        oNewDataRow.Status = clRowData.enRowStatus.enPreparedForAdding
        oDataBlock.SetRow(oNewDataRow)
    End Sub

End Module
