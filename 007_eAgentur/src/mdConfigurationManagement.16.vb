' Applies one configuration change from the Git repository to the database by comparing the rows
' in the change's XML with the local rows already stored for that change. Server rows are parsed
' and flattened, each is marked as new or existing, and keys and referenced targets may be
' validated. Fieldmap rows go straight through alter-table transactions; all other rows are queued
' on the shared bulk save with their hash and path. Local rows missing from the XML are then
' queued for deletion, which may first ask the user. The caller's result object, target cache,
' file-sequence list and tristate delete decision collect state across calls.
Imports System.Diagnostics.CodeAnalysis
Imports mimevel.common
Imports mimevel.common.Exceptions

Partial Public Module mdConfigurationManagement

    <SuppressMessage("Style", "IDE0059:Unnecessary assignment of a value", Justification:="<Wird unnötigerweise als Fehlermeldung angezeigt.>")>
    Friend Async Function SaveConfigXMLToDataBaseAsync(oDataBlock As clDataBlock, oGit As clGitlabApi, strConfigXML As String, oBulkSave As clRowObjectsBulk, change As clConfigurationElement,
                                        bDeleteLocalDataDecision As mimevel.common.clTristateBoolean, oResult As clConfigurationManagementApplyResult,
                                        coli18nKeys As List(Of String),
                                        colCMSTargets As Dictionary(Of String, List(Of String)),
                                        colApplyFileSequences As List(Of String),
                                        oProgress As clProgressCallback) As Task(Of Boolean)

        'Der Ablauf:
        'Die Zeilen aus der Server XML in die RowsServer schreiben
        'Xml = Xml aus Gitlab
        'Wenn mehrere Row xml Zeilen beinhaltet = Die Row in die Liste in Reihenfolge aufnehmen
        'Sortierung aus Server - die Server rows sind in Server-Sortierung
        'Die Rows in der Server Sortierung (Reihenfolge aus dem ConfigurationXML) in die Bulk save rein übergeben
        'Bulk save läuft in der Reihenfolge

        Dim bResult As Boolean = False
        ' Cleared as soon as any row of table "00" is met in either branch. When that happens, no
        ' server row of this file reaches the bulk save, because those rows were already applied
        ' through alter-table transactions.
        Dim bSaveRows As Boolean = True
        ' Flattened, de-duplicated server rows in XML order. Both this list and rowsLocal are
        ' searched with Identifier.Compare, so matching depends on the identifier alone.
        Dim rowsServer As New List(Of clRowData)
        Dim rowsLocal As New List(Of clRowData)

        ' The change gives either one local root row or a set of local rows. When a single root
        ' exists, it takes precedence over the set.
        Dim rdLocal As clRowData = change.GetLocalRow(oDataBlock)
        Dim rdLocals As List(Of clRowData) = change.GetLocalRows(oDataBlock)

        If rdLocal IsNot Nothing Then
            ' The file name derived from the local row must equal FileNameLocal. Otherwise the
            ' comparison, and the deletion at the end, would run against rows of another file, so
            ' the method throws.
            If mdConfigurationManagement.GetFileName(rdLocal) <> change.FileNameLocal Then
                Throw New MimevelException("Falsche Konfigpfad in der Lokalen Row (" & rdLocal.WebFullID & ")" & change.FileNameLocal)
            End If
            rdLocal.GetSubRowsHierarchical.ForEach(Sub(rd) rowsLocal.Add(rd))
        ElseIf rdLocals.Count > 0 Then
            ' For a row set, the name is derived from the whole list, using the first row's owner
            ' and an empty identifier.
            If mdConfigurationManagement.GetFileName(rdLocals, rdLocals.First.Owner, New clRowIdentifier) <> change.FileNameLocal Then
                Throw New MimevelException("Falsche Konfigpfad in der Lokalen Row-Set (Erste Row:" & rdLocals.First.WebFullID & ")" & change.FileNameLocal)
            End If
            For Each rdLocalSub In rdLocals
                rdLocalSub.GetSubRowsHierarchical.ForEach(Sub(rd) rowsLocal.Add(rd))
            Next
        End If
        ' The mandator configuration file skips everything below. It is applied, the bulk save is
        ' flushed at once, and False is returned without the deletion pass.
        If change.FileName.EndsWith(MandatorConfigFileName) Then
            mdConfigurationManagement.ApplyMandatorConfiguration(oDataBlock, oBulkSave, oGit, change)
            oBulkSave.Save(oDataBlock, vbNullString, Nothing, True)

            Return bResult
        End If

        ' Runs before any comparison, because the identifiers used in the lookups include the
        ' owner.
        ReplaceConfigurationOwnerInRows(rowsLocal)

        ' With empty XML, no rows are parsed or saved and rowsServer stays empty. The deletion
        ' pass then treats every local row as absent from the server.
        If mdTools.IsNotEmpty(strConfigXML) Then

            Dim lstRows As List(Of clRowData) = GetRowsFromXML(strConfigXML, True)

            ' Server data is cleared before RowServer or RowsServer is reassigned, so nothing from
            ' an earlier apply lingers. An empty parse result makes lstRows.First throw.
            change.ClearServerData()
            ' Several root rows are merged into one flat list, and a sub-row is added only if its
            ' identifier is not yet present. For example, two roots that both contain sub-row A
            ' give A once.
            If lstRows.Count > 1 Then
                change.RowsServer = lstRows

                For Each rowServer In change.RowsServer
                    For Each rowServerSub In rowServer.GetSubRowsHierarchical
                        If rowsServer.Find(AddressOf rowServerSub.Identifier.Compare) Is Nothing Then
                            rowsServer.Add(rowServerSub)
                        End If
                    Next
                Next
            Else
                change.RowServer = lstRows.First
                rowsServer = change.RowServer.GetSubRowsHierarchical
            End If


            ' Once set, the loop stops at the start of the next row. After the loop the method
            ' returns False, before any save or deletion.
            Dim bInvalidKey As Boolean = False
            For Each rowServer As clRowData In rowsServer
                If bInvalidKey Then
                    Exit For
                End If
                ' A server row with no local counterpart starts as an addition. In the save phase
                ' its status is decided again against the database.
                If rowsLocal.Find(AddressOf rowServer.Identifier.Compare) Is Nothing Then
                    rowServer.Status = clRowData.enRowStatus.enPreparedForAdding
                    ' Key validation runs only when the ConfigurationCheckNewKeys setting is on.
                    ' Failing identifiers are grouped in oResult.InvalidRowIds under the file name
                    ' derived from the row with an empty string.
                    If mdGlobals.Settings.DBProps.ConfigurationCheckNewKeys.Value Then
                        If Not clCounter.ValidateKey(rowServer.Key, rowServer.TableID) Then
                            Dim strFileName As String = mdConfigurationManagement.GetFileName(rowServer, String.Empty)
                            If Not oResult.InvalidRowIds.ContainsKey(strFileName) Then
                                oResult.InvalidRowIds.Add(strFileName, New List(Of clRowIdentifier))
                            End If
                            oResult.InvalidRowIds(strFileName).Add(rowServer.Identifier)
                            bInvalidKey = True ' nicht gleich Exit For, der Nutzer braucht ja nicht rumzuraten, wieviele Keys falsch sind
                            Continue For
                        End If
                    End If
                    If rowServer.TableID = "21" Then
                        oResult.NewProductsForWebServer.Add(rowServer.Identifier)
                    ElseIf rowServer.TableID = "9S" Then
                        ' A "9S" row is checked only when both 9S805 and 9S803 are filled. 9S805
                        ' names a table in mdGlobals.TableMap and 9S803 is a key that must exist
                        ' in that table. A pair already recorded as unknown is rejected without
                        ' querying again.
                        If rowServer.ContainsField("9S805") AndAlso Not rowServer.FieldData("9S805").Empty Then
                            If rowServer.ContainsField("9S803") AndAlso Not rowServer.FieldData("9S803").Empty Then
                                If Not oResult.UnknownCMSTargets.ContainsKey(rowServer.FieldData("9S805").ValueString) Then
                                    oResult.UnknownCMSTargets.Add(rowServer.FieldData("9S805").ValueString, New List(Of String))
                                End If
                                If oResult.UnknownCMSTargets(rowServer.FieldData("9S805").ValueString).Contains(rowServer.FieldData("9S803").ValueString) Then
                                    bInvalidKey = True
                                    Continue For
                                Else
                                    ' The distinct keys of the referenced table are read once and
                                    ' cached in colCMSTargets. The lookup below uses the 9S805
                                    ' value, so it relies on the entry's TableID being equal to
                                    ' that value.
                                    If Not colCMSTargets.ContainsKey(rowServer.FieldData("9S805").ValueString) Then
                                        Dim thmWebServer As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(rowServer.FieldData("9S805").ValueString)
                                        Dim sqlWebServer As New clSQLQueryNew(thmWebServer, enSqlFlags.None)
                                        sqlWebServer.Fields.Add(thmWebServer.KeyField)
                                        sqlWebServer.Distinct = True
                                        Dim oListWebServer As New List(Of String)
                                        Dim tabWebServer = oDataBlock.GetDataEngine().GetListFromQuery(sqlWebServer)
                                        If tabWebServer IsNot Nothing Then
                                            For Each kRow As Object In tabWebServer
                                                oListWebServer.Add(mdTypes.MakeText(kRow))
                                            Next
                                        End If
                                        colCMSTargets.Add(thmWebServer.TableID, oListWebServer)
                                    End If
                                    ' A missing key rejects the row and records the pair once in
                                    ' oResult.UnknownCMSTargets. A later row with the same pair is
                                    ' then rejected early.
                                    If Not colCMSTargets(rowServer.FieldData("9S805").ValueString).Contains(rowServer.FieldData("9S803").ValueString) Then
                                        bInvalidKey = True
                                        If Not oResult.UnknownCMSTargets(rowServer.FieldData("9S805").ValueString).Contains(rowServer.FieldData("9S803").ValueString) Then
                                            oResult.UnknownCMSTargets(rowServer.FieldData("9S805").ValueString).Add(rowServer.FieldData("9S803").ValueString)
                                        End If
                                        Continue For
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' New fieldmap row: 00804 holds the SQL object name, and its existence is
                    ' checked first. If it is missing, only keys ending in "000" can go on. Other
                    ' keys are skipped, silently when they start with D, E or F and with an error
                    ' message otherwise.
                    If rowServer.TableID = "00" Then
                        bSaveRows = False
                        If Not oDataBlock.DataEngine.CheckSQLObjectExists(rowServer.FieldData("00804").ValueString) Then
                            'Tabelle noch nicht angelegt?
                            If Not rowServer.Key.EndsWith("000") Then
                                'Wenn es ein direkt vom Server kommendes Feld ist (Eine eigene Row aus dem Gitlab kann zum Beispiel noch nicht existierende Tabellen/Felder enthalten, die aber später da sein werden)
                                If rowServer.Key.Substring(0, 1).IsAnyOf({"D", "E", "F"}) Then
                                    Continue For
                                Else
                                    mdTools.ShowError(_TF("Für das Feld {0} der nicht vorhandenen Tabelle {1} ist kein ID Feld vorhanden und kann nicht angelegt werden.", rowServer.Key, rowServer.FieldData("00804").ValueString))
                                    Continue For
                                End If
                            Else
                                ' This opens an alter-table transaction on the missing object. The
                                ' table is registered in mdGlobals.TableMap under the 00800 value
                                ' if it is absent, so the field calls below can resolve it.
                                Using oatt As clDataEngine.clAlterTablesTransaction = oDataBlock.DataEngine.BeginAlterTable(rowServer.FieldData("00804").ValueString)
                                    If Not mdGlobals.TableMap.ContainsKey(rowServer.FieldData("00800").ValueString) Then
                                        mdGlobals.TableMap.Add(rowServer.FieldData("00800").ValueString, New mdFieldmap.TableMap.Entry(rowServer.FieldData("00800").ValueString, rowServer.FieldData("00804").ValueString, mdGlobals.FieldMap, mdFieldmap.enOwnerType.enUnknown))
                                    End If
                                End Using
                            End If
                        End If
                        ' Looks up the fieldmap row by key and owner. If none exists the field is
                        ' added, otherwise it is changed.
                        Dim sqlCheck As New clSQLQueryNew(mdGlobals.TableMap.Item("00"), enSqlFlags.None)
                        sqlCheck.Where.AddSimplePart("00000", rowServer.Key)
                        sqlCheck.Where.AddSimplePart("00999", rowServer.Owner)
                        If sqlCheck.GetFirstRowData(oDataBlock) Is Nothing Then
                            Using oatt As clDataEngine.clAlterTablesTransaction = oDataBlock.DataEngine.BeginAlterTable(rowServer.FieldData("00804").ValueString)
                                oatt.AddFieldmapField(rowServer.Key, rowServer.FieldData("00803").ValueString, rowServer.FieldData("00805").ValueString, rowServer.FieldData("00800").ValueString, rowServer.FieldData("00804").ValueString,
                                                 rowServer.FieldData("00801").ValueInteger, rowServer.FieldData("00802").ValueString, rowServer.FieldData("00806").ValueString, Nothing, True, Nothing, rowServer.FieldData("00807").ValueString)
                            End Using
                        Else
                            Using oatt As clDataEngine.clAlterTablesTransaction = oDataBlock.DataEngine.BeginAlterTable(rowServer.FieldData("00804").ValueString)
                                oatt.ChangeFieldmapField(rowServer.Key, rowServer.FieldData("00803").ValueString, rowServer.FieldData("00805").ValueString, rowServer.FieldData("00800").ValueString, rowServer.FieldData("00804").ValueString,
                                                 rowServer.FieldData("00801").ValueInteger, rowServer.FieldData("00802").ValueString, rowServer.FieldData("00807").ValueString,
                                                 rowServer.FieldData("00806").ValueString.Replace("'", "''"),
                                                 Nothing, True, Nothing, Nothing)
                                ' An empty 00802 on the server also clears a format still held in
                                ' the fieldmap. The update writes FL_Format = '' with FL_Changed =
                                ' 1 to Config_FL_Fieldmap, and the cached FieldMap entry is
                                ' cleared too, so database and cache agree.
                                If rowServer.FieldData("00802").Empty Then
                                    If mdTools.IsNotEmpty(mdGlobals.FieldMap.Item(rowServer.Key).FieldFormat) Then
                                        Dim strCommand = "UPDATE Config_FL_Fieldmap SET FL_Format = '', FL_Changed = 1 WHERE FL_FieldID = '" & rowServer.Key.Replace("'", "''") & "'"
                                        oDataBlock.ExecLayer.Execute(strCommand, True)
                                        mdGlobals.FieldMap.Item(rowServer.Key).FieldFormat = ""
                                    End If
                                End If
                            End Using

                        End If
                    End If

                Else
                    ' For an existing row, every table field the XML omits is set to Nothing,
                    ' except special, calculated and ExcludeFields fields. The save then clears
                    ' those values instead of keeping local ones.
                    rowServer.Status = clRowData.enRowStatus.enReady

                    For Each field In rowServer.Table.Fields.Except(rowServer.Fields).Where(Function(oTestField) Not oTestField.IsSpecialField AndAlso
                                                                                                                 Not oTestField.IsCalculatedField AndAlso
                                                                                                                 Not oTestField.FieldID.IsAnyOf(ExcludeFields))
                        rowServer.SetFieldData(New clRowData.clFieldData(field, Nothing))
                    Next
                    ' An existing fieldmap row is always changed, never added. Its 00806 value is
                    ' passed unescaped.
                    If rowServer.TableID = "00" Then
                        bSaveRows = False
                        Using oatt As clDataEngine.clAlterTablesTransaction = oDataBlock.DataEngine.BeginAlterTable(rowServer.FieldData("00804").ValueString)
                            oatt.ChangeFieldmapField(rowServer.Key, rowServer.FieldData("00803").ValueString, rowServer.FieldData("00805").ValueString, rowServer.FieldData("00800").ValueString, rowServer.FieldData("00804").ValueString,
                                                         rowServer.FieldData("00801").ValueInteger, rowServer.FieldData("00802").ValueString, rowServer.FieldData("00807").ValueString,
                                                         rowServer.FieldData("00806").ValueString,
                                                         Nothing, True, Nothing, Nothing)
                        End Using
                    End If
                End If
                ' For each "7Q" row, new or existing, rows of the FI table with the same 7Q813
                ' value, 7Q809 False and a different key get 7Q809 set to True. They are queued
                ' for saving and then removed through RemoveRow under ConfigurationOwner.
                If rowServer.TableID = "7Q" Then
                    Dim sqlFinds As New clSQLQueryNew(eAgentur.xtbl.FI.Table, eFlags:=enSqlFlags.None)
                    sqlFinds.Where.AddSimplePart(rowServer.FieldData("7Q813"))
                    sqlFinds.Where.AddSimplePart("7Q809", False)
                    sqlFinds.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clCondition("7Q000", rowServer.Key).GetSQL))
                    For Each rd As clRowData In sqlFinds.GetRowDataList(oDataBlock)
                        rd.SetFieldData(New clRowData.clFieldData("7Q809", True))
                        oBulkSave.AddSave({rd})
                        RemoveRow(New clRowIdentifier(rd.Key, mdConfigurationManagement.ConfigurationOwner, "7Q"))
                    Next
                    ' A filled 7Q801 puts the row's 7Q813 value into oResult.UnfoundFileSequences.
                    If Not rowServer.FieldData("7Q801").Empty Then
                        oResult.UnfoundFileSequences.Add(rowServer.FieldData("7Q813").ValueString)
                    End If
                End If
            Next
            If bInvalidKey Then
                Return bResult
            End If

            If bSaveRows Then

                ' With more than five rows, status is decided per table by one OR query over all
                ' identifiers, reading only key and owner without locks. For example, eight rows
                ' across two tables need two queries instead of eight. Five or fewer rows are
                ' checked one by one.
                If rowsServer.Count > 5 Then

                    For Each strTable In (From rd As clRowData In rowsServer Select rd.TableID).Distinct.ToArray
                        Dim colTableRowsNew = rowsServer.Where(Function(rdl) rdl.TableID = strTable).ToList
                        Dim sqlCheckRows As New clSQLQueryNew(colTableRowsNew.First.Table, enSqlFlags.None)
                        sqlCheckRows.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
                        sqlCheckRows.Fields.Add(sqlCheckRows.From.Table.KeyField)
                        sqlCheckRows.Fields.Add(sqlCheckRows.From.Table.OwnerField)
                        For Each rd In colTableRowsNew
                            sqlCheckRows.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(rd.Identifier))
                        Next
                        sqlCheckRows.SqlFlags = enSqlFlags.WithNoLock
                        Dim colCheckRows = sqlCheckRows.GetRowDataList(oDataBlock)
                        If colCheckRows.Count = 0 Then
                            For Each rowServer In colTableRowsNew
                                rowServer.Status = clRowData.enRowStatus.enPreparedForAdding
                            Next
                        Else
                            For Each rowServer In colTableRowsNew
                                If colCheckRows.Find(AddressOf rowServer.Identifier.Compare) IsNot Nothing Then
                                    rowServer.Status = clRowData.enRowStatus.enReady
                                Else
                                    rowServer.Status = clRowData.enRowStatus.enPreparedForAdding
                                End If
                            Next
                        End If
                        For Each rowServer As clRowData In colTableRowsNew
                            ' In the grouped path, "7Q" rows get no hash or path and no SaveBulk
                            ' call here. They are still included in the AddSave further down.
                            If rowServer.TableID <> "7Q" Then
                                If rowServer.Table.ContainsConfigHashColumn Then
                                    ' The hash is taken from a clone with its owner changed to
                                    ' ConfigurationOwner. The clone is serialized as config XML,
                                    ' CRLF is turned into LF, and the text is encoded as UTF-8, so
                                    ' line endings match the repository file.
                                    rowServer.SetFieldData(rowServer.Table.ConfigHashField, clGitlabApi.CalcBlobHash(Text.Encoding.UTF8.GetBytes(mdConfigurationManagement.ChangeOwnerInConfigurationRow(rowServer.Clone, mdConfigurationManagement.ConfigurationOwner).ToConfigXML.Replace(vbCrLf, vbLf))))
                                End If
                                ' ConfigHashField receives the Git hash of the change and
                                ' ConfigPathField the server file name, which links each row to
                                ' its repository file.
                                rowServer.SetFieldData(rowServer.Table.ConfigHashField, change.HashGit)
                                rowServer.SetFieldData(rowServer.Table.ConfigPathField, change.FileNameServer)
                                ' The version field is reset to Nothing on every row whose table
                                ' has one.
                                If rowServer.Table.ContainsVersionColumn Then
                                    rowServer.SetFieldData(rowServer.Table.VersionField, Nothing)
                                End If
                                rowServer.SaveBulk(oBulkSave)
                            End If
                        Next
                    Next

                Else
                    For Each rowServer In rowsServer
                        If rowServer.TableID = "46" Then
                            ' With no key list from the caller, the distinct keys of the IN table
                            ' are read once and reused for every later "46" row.
                            If coli18nKeys Is Nothing Then
                                coli18nKeys = New List(Of String)
                                Dim sql46Keys As New clSQLQueryNew(eAgentur.xtbl.IN.Table, enSqlFlags.None)
                                sql46Keys.Fields.Add(eAgentur.xtbl.IN.Table.KeyField)
                                sql46Keys.Distinct = True
                                Dim tabld46Keys = oDataBlock.GetDataEngine().GetListFromQuery(sql46Keys)
                                If tabld46Keys IsNot Nothing Then
                                    For Each kRow As Object In tabld46Keys
                                        coli18nKeys.Add(mdTypes.MakeText(kRow))
                                    Next
                                End If
                            End If
                            If coli18nKeys.Contains(rowServer.Key) Then
                                rowServer.Status = clRowData.enRowStatus.enReady
                            Else
                                rowServer.Status = clRowData.enRowStatus.enPreparedForAdding
                            End If
                        Else
                            ' When the identifier is not yet used, CheckUniqueID returns True and
                            ' the row becomes an addition. Otherwise it is saved as an existing
                            ' row.
                            If oDataBlock.GetDataEngine().CheckUniqueID(rowServer.Identifier) Then
                                rowServer.Status = clRowData.enRowStatus.enPreparedForAdding
                            Else
                                rowServer.Status = clRowData.enRowStatus.enReady
                            End If
                        End If
                        If rowServer.Table.ContainsConfigHashColumn Then
                            rowServer.SetFieldData(rowServer.Table.ConfigHashField, clGitlabApi.CalcBlobHash(Text.Encoding.UTF8.GetBytes(mdConfigurationManagement.ChangeOwnerInConfigurationRow(rowServer.Clone, mdConfigurationManagement.ConfigurationOwner).ToConfigXML.Replace(vbCrLf, vbLf))))
                        End If
                        rowServer.SetFieldData(rowServer.Table.ConfigHashField, change.HashGit)
                        rowServer.SetFieldData(rowServer.Table.ConfigPathField, change.FileNameServer)
                        If rowServer.Table.ContainsVersionColumn Then
                            rowServer.SetFieldData(rowServer.Table.VersionField, Nothing)
                        End If
                        If rowServer.TableID = "93" Then
                            bResult = True
                        End If
                    Next
                End If

                oBulkSave.AddSave(rowsServer)

                ' Wir steuern die Geschwindigkeit nur bei CMS-Kontent um Deadlock zu verhindern
                If change.FileName.Contains("/cms/") Then
                    ' Only for files under "/cms/", the 7Q813 values of this file's "7Q" rows are
                    ' appended for the caller, in row order.
                    colApplyFileSequences.AddRange((From rdServer In rowsServer Where rdServer.TableID = "7Q" Select rdServer.FieldData("7Q813").ValueString))
                End If

            End If

        End If

        ' Remove für Rows der Local-Row welche nicht wieder im ApplyXML vorkommen
        For Each rdLocalSub In rowsLocal
            ' Local rows that the XML still contains are kept.
            If rowsServer.Find(AddressOf rdLocalSub.Identifier.Compare) IsNot Nothing Then
                Continue For
            End If
            If rdLocalSub.TableID = "00" Then ' Imfall einer lokalen Tabelle muss noch die Tabelle gelöscht werden!
                DeleteFieldMapRow(oDataBlock, rdLocalSub, oProgress)
                Continue For
            End If
            If rdLocalSub.TableID = "7Q" Then
                ' Local "7Q" rows with 7Q809 set are kept rather than deleted.
                If rdLocalSub.FieldData("7Q809").ValueBoolean Then
                    Continue For
                End If
            End If

            ' The question is considered only when a single local root exists and this row is not
            ' that root. In addition, Environment must be 0, or the branch must be MASTER
            ' (case-insensitive) with the decision not True. In every other case the row is queued
            ' for deletion directly.
            If Not ((mdGlobals.Settings.DBProps.Environment <> 0 AndAlso (Not mdTypes.MakeText(oGit.Branch).EqualsCI("MASTER") OrElse bDeleteLocalDataDecision.Value = TriState.True)) OrElse (rdLocal Is Nothing OrElse rdLocalSub.Identifier.Equals(rdLocal))) Then
                Dim intDecision As Integer = -1
                ' Asks only while the decision is still open. Any dialog result other than OK
                ' aborts the whole apply with UserAbortedException.
                If bDeleteLocalDataDecision.Value = TriState.UseDefault Then
                    Dim oPart As New clUserInteraction.clPart(DELETE_DATA_IN_MASTER_QUESTION) With {
                        .PartType = clUserInteraction.clPart.enInteractionPartType.SelectOptionWithOutCancel,
                        .Title = _T(""),
                        .Details = rdLocalSub.ToConfigXML,
                        .Message = _T("")}
                    oPart.Options = New List(Of KeyValuePair(Of String, String)) From {
                        New KeyValuePair(Of String, String)("1000", _T("")),
                        New KeyValuePair(Of String, String)("2000", _T("")),
                        New KeyValuePair(Of String, String)("3000", _T("")),
                        New KeyValuePair(Of String, String)("4000", _T(""))}
                    Dim oInteraction As New clUserInteraction With {
                        .Parts = {oPart},
                        .Style = New clUserInteraction.clStyle With {.Icon = "info"}}
                    If Await oProgress.ShowUserActionAsync(oInteraction) <> DialogResult.OK Then
                        Throw New UserAbortedException()
                    End If
                    ' The chosen option key is read as a number: 1000, 2000, 3000 or 4000.
                    intDecision = mdTypes.MakeInt(oPart.Result)
                End If
                ' The tristate is shared across calls, so it is updated under a lock and checked
                ' again there. If another call has decided in the meantime, this block is skipped
                ' and the row is deleted.
                SyncLock bDeleteLocalDataDecision
                    If bDeleteLocalDataDecision.Value = TriState.UseDefault Then
                        ' 4000 remembers "keep" and 2000 remembers "delete" for later rows and
                        ' calls. 3000, or a remembered "keep", stops this file here and sets
                        ' RefreshLocalHash. 1000 deletes only this row, and deletions queued
                        ' before a return stay queued.
                        If intDecision = 4000 Then
                            bDeleteLocalDataDecision.Value = TriState.False
                        End If
                        If intDecision = 2000 Then
                            bDeleteLocalDataDecision.Value = TriState.True
                        End If
                        If intDecision = 3000 OrElse bDeleteLocalDataDecision.Value = TriState.False Then
                            oResult.RefreshLocalHash = True
                            Return bResult
                        End If
                    End If
                End SyncLock
            End If
            ' Only queues the deletion. The caller's bulk save performs it together with the saves
            ' queued above.
            oBulkSave.AddDelete(rdLocalSub)
        Next

        Return bResult

    End Function

End Module
