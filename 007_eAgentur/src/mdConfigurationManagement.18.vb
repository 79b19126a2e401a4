' Commits a list of changed configuration elements to one GitLab branch and records the result
' locally. The loop sorts each element into one of three collections: file contents to upload,
' renames mapping a new local name to an old server name, and server paths to delete. It may also
' remove local rows and update the bound UI list. After the loop it pushes contents and renames,
' then deletions, reads the new repository head, and rewrites the branch's element table rows with
' fresh blob hashes. Each yes/no question is asked at most once per run and reused for later
' elements, and a declined dialog raises UserAbortedException to the caller.
Imports System.IO
Imports eAgentur.Configuration
Imports eAgentur.Controls
Imports mimevel.common.Exceptions

Partial Public Module mdConfigurationManagement

#Region "Git CommitChanges"

    ''' <summary>
    ''' Pushes changes to the connected remote Gitlab
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="oGit"></param>
    ''' <param name="colConfigurationElements"></param>
    ''' <param name="strCommitMessage"></param>
    ''' <param name="oProgress"></param>
    ''' <returns>True if the user terminated the process</returns>
    ''' <remarks>The callback may raise a UserAbortedException if the user decides to terminate</remarks>
    Friend Async Function CommitChangesAsync(oDataBlock As clDataBlock, oGit As clGitlabApi, colConfigurationElements As List(Of clConfigurationElement),
                                     strCommitMessage As String, oProgress As clProgressCallback,
                                           Optional bDeleteOnServer As Boolean = False,
                                               Optional ctrCurrentList As ucDataGridView = Nothing,
                                                   Optional colCurrentList As clBindingListView(Of clConfigurationElement) = Nothing,
                                                       Optional bPushRenames As Boolean = False) As Task(Of Boolean)
        ' The commit message is checked before the progress bar starts or anything is collected,
        ' so an empty message changes no state.
        If mdTools.IsEmpty(strCommitMessage) Then
            Throw New MimevelException("mdConfigurationManagement:CommitChanges Empty Commit Message")
        End If
        If Not oProgress Is Nothing Then
            oProgress.Start()
            ' Four is added to the element count and subtracted again in the label below, so the
            ' label counts elements only: with 10 elements the maximum is 14 and the third step
            ' reads "Element 3/10".
            oProgress.ProgressMax = colConfigurationElements.Count() + 4
        End If
        ' Both TriStates mean "not yet asked" while they hold UseDefault. The first answer is then
        ' reused for every later element of the same kind, so the user is asked at most twice per
        ' run.
        Dim bSubmitPossibleNewDefaultFields As TriState = TriState.UseDefault
        Dim bDeleteObsoleteOnServer As TriState = TriState.UseDefault
        ' Entries are written through the indexer, so a second change with the same local file
        ' name replaces the earlier bytes.
        Dim dictFiles As New Dictionary(Of String, Byte())
        ' Keys are new local names and values are old server names. Every key added here also gets
        ' an entry in dictFiles, because both additions happen only in the non-file upload branch.
        ' Dictionary.Add throws on a duplicate local name.
        Dim oRawNames As New Dictionary(Of String, String)
        Dim strDeletedFilesOnServer As New List(Of String)

        For Each oChange In colConfigurationElements
            If Not oProgress Is Nothing Then
                ' Returning True here happens before either push and before the database update,
                ' so nothing collected so far reaches the server.
                If oProgress.UserTerminated Then
                    Return True
                End If
                oProgress.Increment(1, _TF("Element {0}/{1}", oProgress.Progress, oProgress.ProgressMax - 4))
            End If
            Dim clrLocal = oChange.GetLocalRow(oDataBlock)
            ' Only field map elements whose local row key may be a new default field need the
            ' extra confirmation.
            If oChange.FileName.StartsWith(FieldMapBasePath) AndAlso Not clrLocal Is Nothing AndAlso mdFieldmap.IsPossibleNewDefaultField(clrLocal.Key) Then
                ' The question is skipped in delete mode, in console mode and without a progress
                ' object. In delete mode the element goes on to deletion, and in the other two
                ' cases it is committed without asking.
                If Not bDeleteOnServer AndAlso Not mdGlobals.ConsoleOnly AndAlso Not oProgress Is Nothing Then
                    If bSubmitPossibleNewDefaultFields = TriState.UseDefault Then 'When deleting the entire field map we dont need to question every single line and want to delete them all 
                        Dim yesnoquestion = New clUserInteraction.clPart(SUBMIT_POSSIBLE_NEW_DEFAULT_FIELDS_QUESTION) With {.PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion, .Title = _T("", Nothing), .Message = _TF("Das Feld {0} könnte ein neues Standardfeld sein, das zur Konfiguration hinzugefügt wird. Soll dies und andere zur Konfiguration hinzugefügt werden?", clrLocal.Key)}
                        Dim notifyPart = yesnoquestion
                        Dim tmpUserAction = New clUserInteraction With {.Parts = {notifyPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}}
                        If Await oProgress.ShowUserActionAsync(tmpUserAction) <> DialogResult.OK Then
                            Throw New UserAbortedException
                        End If
                        bSubmitPossibleNewDefaultFields = yesnoquestion.BooleanResult

                    End If
                    ' A declined element is skipped before its HashGit is touched, so it still
                    ' shows as a difference next time.
                    If bSubmitPossibleNewDefaultFields = TriState.False Then
                        Continue For 'Nicht committen
                    End If
                End If
            End If
            ' When bDeleteOnServer is set, every element takes this branch. Otherwise only
            ' non-file elements whose local XML is empty are deleted.
            If (mdTools.IsEmpty(oChange.GetLocalXML(oDataBlock)) AndAlso Not oChange.IsFile) OrElse bDeleteOnServer Then
                ' Without a server name the element was never on the server, so nothing is queued
                ' and its hashes stay as they are.
                If Not mdTools.IsEmpty(oChange.FileNameServer) Then
                    'Delete file one server
                    strDeletedFilesOnServer.Add(oChange.FileNameServer)
                    oChange.HashGit = "" 'Doesn't exist ==> throw away hash
                    ' An empty local hash together with the now cleared server hash leaves no
                    ' difference, so the entry is dropped from the visible list.
                    If mdTools.IsEmpty(oChange.HashLocal) Then
                        'Create ==> remove from list of changes since no diff
                        If Not ctrCurrentList Is Nothing AndAlso Not colCurrentList Is Nothing Then
                            ' The bound list belongs to the grid control, so changes are
                            ' marshalled to its UI thread with Invoke.
                            ctrCurrentList.Invoke(New Action(Sub() colCurrentList.Remove(oChange))) 'Run in UI thread
                        End If
                    ElseIf oChange.ObsoleteOnServer Then 'Obsolete on server
                        If clrLocal IsNot Nothing Then
                            RemoveRow(clrLocal.Identifier)
                        End If
                        If Not ctrCurrentList Is Nothing AndAlso Not colCurrentList Is Nothing Then
                            ctrCurrentList.Invoke(New Action(Sub() colCurrentList.ResetItem(colCurrentList.IndexOf(oChange)))) 'Run in UI thread
                        End If
                    End If
                End If
            Else
                If oChange.ObsoleteOnServer Then
                    If bDeleteObsoleteOnServer = TriState.UseDefault AndAlso Not mdGlobals.ConsoleOnly AndAlso Not oProgress Is Nothing Then
                        ' The same yes/no pattern as above, but the answer decides whether this
                        ' and all later obsolete elements are deleted on the server.
                        Dim yesnoquestion = New clUserInteraction.clPart(SUBMIT_POSSIBLE_NEW_DEFAULT_FIELDS_QUESTION) With {.PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion, .Title = _T("", Nothing), .Message = _TF("Das Element {0} ist am Server obsolet (Veraltetes Dokument/Customform jetzt auf Standard etc.)." & vbCrLf & "Soll dies und alle anderen am Server gelöscht werden?", oChange.FileNameServer)}
                        Dim notifyPart = yesnoquestion
                        Dim tmpUserAction = New clUserInteraction With {.Parts = {notifyPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}}
                        If oProgress.ShowUserActionAsync(tmpUserAction).Result <> DialogResult.OK Then
                            Throw New UserAbortedException
                        End If
                        bDeleteObsoleteOnServer = yesnoquestion.BooleanResult
                    End If
                    ' If the answer is no, nothing is queued here, but the element still reaches
                    ' the HashGit assignment below.
                    If bDeleteObsoleteOnServer = TriState.True Then
                        strDeletedFilesOnServer.Add(oChange.FileNameServer)
                        RemoveRow(clrLocal.Identifier)
                        If Not ctrCurrentList Is Nothing AndAlso Not colCurrentList Is Nothing Then
                            ctrCurrentList.Invoke(New Action(Sub() colCurrentList.Remove(oChange)))
                        End If
                    End If
                ElseIf Not oChange.IsFile Then
                    ' CRLF is turned into LF before UTF-8 encoding, so "a" CRLF "b" is pushed as
                    ' "a" LF "b". The hash stored later is computed from these same bytes.
                    dictFiles(oChange.FileNameLocal) = System.Text.Encoding.UTF8.GetBytes(oChange.GetLocalXML(oDataBlock).Replace(vbCrLf, vbLf))
                    ' A server name that differs from the local name is treated as a rename. It is
                    ' recorded only for tables keyed by enAutoCounterXP, for table "9H", or for
                    ' elements backed by several local rows.
                    If mdTools.IsNotEmpty(oChange.FileNameServer) AndAlso Not oChange.FileNameServer.Equals(oChange.FileNameLocal) Then
                        If Not oChange.GetLocalRow(oDataBlock) Is Nothing Then
                            If oChange.GetLocalRow(oDataBlock).Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP OrElse oChange.GetLocalRow(oDataBlock).TableID = "9H" Then
                                oRawNames.Add(oChange.FileNameLocal, oChange.FileNameServer)
                            End If
                        ElseIf Not oChange.GetLocalRows(oDataBlock) Is Nothing Then
                            oRawNames.Add(oChange.FileNameLocal, oChange.FileNameServer)
                        End If

                    ElseIf Not oChange.GetLocalRow(oDataBlock) Is Nothing AndAlso (oChange.GetLocalRow(oDataBlock).Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP OrElse oChange.GetLocalRow(oDataBlock).TableID = "9H") AndAlso mdTools.IsEmpty(oChange.FileNameServer) Then
                        'Rename nach Neuanlage
                        'Find old name (a folder name changed for example)
                        Dim sqlNames As New clSQLQueryNew(xtbl.CE.Table, enSqlFlags.None)
                        sqlNames.Where.AddSimplePart("9V802", oGit.Branch)
                        sqlNames.Where.AddSimplePart("9V800", Path.GetDirectoryName(oChange.FileNameLocal).Replace("\", "/").TrimEnd("/"c) & "/" & oChange.GetLocalRow(oDataBlock).Key & "[_]%.xml", mdPublicEnums.enClause_Operator.Clause_Like)
                        sqlNames.Where.AddSimplePart("9V800", oChange.FileNameLocal, mdPublicEnums.enClause_Operator.Clause_NotEqual)
                        ' Only the first match is used. If one is found, the rename is recorded
                        ' and the entry leaves the visible list.
                        Dim s = sqlNames.GetFirstRowData(oDataBlock)
                        If Not s Is Nothing Then
                            If Not s.FieldData("9V800", Nothing).Empty Then
                                oRawNames.Add(oChange.FileNameLocal, s.FieldData("9V800", Nothing).ValueString)
                                If Not ctrCurrentList Is Nothing AndAlso Not colCurrentList Is Nothing Then
                                    ctrCurrentList.Invoke(New Action(Sub() colCurrentList.Remove(oChange)))
                                End If
                            End If
                        End If
                    End If
                    'Is file comparison with backend data
                Else
                    ' README.md is skipped entirely, including the hash update below.
                    If mdTypes.MakeText(oChange.FileNameServer).Equals("README.md") Then
                        Continue For
                    End If
                    'Files handled by filestorage
                    If mdTools.IsEmpty(oChange.FileNameLocal) Then
                        'Clear gitHead only
                        strDeletedFilesOnServer.Add(oChange.FileNameServer)
                        If Not ctrCurrentList Is Nothing AndAlso Not colCurrentList Is Nothing Then
                            ctrCurrentList.Invoke(New Action(Sub() colCurrentList.Remove(oChange)))
                        End If
                    Else
                        ' The newest archive entry is found through 7Q809 False and a matching
                        ' 7Q917. Its archive name in 7Q801 supplies the bytes that are pushed.
                        Dim sql As New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
                        sql.Where.AddSimplePart("7Q809", False)
                        sql.Where.AddSimplePart("7Q917", oChange.FileNameLocal)
                        sql.MaxRecords = 1
                        Dim c = sql.GetFirstRowData(oDataBlock)
                        Dim archiveName = c.FieldData("7Q801", Nothing).ValueString
                        dictFiles(oChange.FileNameLocal) = clArchiveStorage.ReadAllBytes(archiveName)
                        'Delete old files if renamed
                        Dim sqlOldFile As New clSQLQueryNew(xtbl.CE.Table, enSqlFlags.None)
                        sqlOldFile.Where.AddSimplePart("9V802", oGit.Branch)
                        sqlOldFile.Where.AddSimplePart("9V800", Path.GetDirectoryName(oChange.FileNameLocal).Replace("\", "/").TrimEnd("/"c) & "/" & c.FieldData("7Q813", Nothing).ValueString & "[_]%", mdPublicEnums.enClause_Operator.Clause_Like)
                        sqlOldFile.Where.AddSimplePart("9V800", ".xml", mdPublicEnums.enClause_Operator.Clause_EndsWith)
                        sqlOldFile.Where.AddSimplePart("9V800", oChange.FileNameLocal, mdPublicEnums.enClause_Operator.Clause_NotEqual)
                        For Each oMetaElement In sqlOldFile.GetRows(Of clConfigElement)(oDataBlock, Function(db, rd) New clConfigElement(db, rd))
                            'Delete metafile
                            strDeletedFilesOnServer.Add(oMetaElement.Element)
                        Next
                    End If
                End If
                ' Every element that reaches this line is marked as in sync with the server. That
                ' includes obsolete elements whose deletion was declined.
                oChange.HashGit = oChange.HashLocal
            End If
        Next
        If Not oProgress Is Nothing Then
            oProgress.Increment(1, _TF("Übermittle Änderungen"))
        End If
        ' Renames travel with the file contents in the same push. This works because each rename
        ' key also has an entry in dictFiles.
        If dictFiles.Count > 0 Then
            oGit.PushRepository(strCommitMessage, dictFiles, oRawNames)
        End If

        If Not oProgress Is Nothing Then
            oProgress.Increment(1, _TF("Übermittle Löschungen"))
        End If
        If strDeletedFilesOnServer.Count > 0 Then
            ' Distinct removes duplicates, for example the same metafile matched by two renamed
            ' files.
            oGit.PushRepositoryDelete(strCommitMessage, strDeletedFilesOnServer.Distinct().ToList())
        End If
        If Not oProgress Is Nothing Then
            oProgress.Increment(1, _TF("Ermittle Repository-Head"))
        End If
        ' The head is read only after both pushes, so it identifies the commit that holds all
        ' changes.
        Dim strHead As String = CType(oGit.GetRepositoryHead(), mimevel.apiclient.gitlab.commit.post.Response).id

        ' A failure while updating the element table is shown to the user, not rethrown, and the
        ' head is still written to the settings below.
        Try
            'Update element list in database
            Dim colOldEntries As New List(Of clConfigElement)
            Dim oSQLGetOldEntries As New clSQLQueryNew(xtbl.CE.Table, enSqlFlags.None)
            oSQLGetOldEntries.Where.AddSimplePart("9V802", oGit.Branch)
            colOldEntries.AddRange(oSQLGetOldEntries.GetRows(Of clConfigElement)(oDataBlock, Function(db, rd) New clConfigElement(db, rd)))
            ' Element rows are only maintained once a previous head is known for the branch.
            ' Otherwise only the new head is stored.
            If mdTools.IsNotEmpty(GetLastGitHead(oGit.Branch)) Then
                Dim oUpdateBulk As New clRowObjectsBulk
                For Each de As KeyValuePair(Of String, Byte()) In dictFiles
                    Dim oConfigElement As clConfigElement = Nothing
                    If colOldEntries.Count > 0 Then
                        oConfigElement = colOldEntries.Find(Function(oC) oC.Element.Equals(de.Key)) 'Search for identical entry
                    End If
                    ' For a rename, this second lookup replaces the identical-name match: the row
                    ' of the old server name is found and its element name is switched to the new
                    ' one.
                    If colOldEntries.Count > 0 AndAlso oRawNames.ContainsKey(de.Key) Then
                        'Search for renamed entry
                        oConfigElement = colOldEntries.Find(Function(oC) oC.Element.Equals(oRawNames(de.Key)))
                        oConfigElement.Element = de.Key
                    End If
                    ' Elements with no existing row get a new row from the autocounter on the
                    ' current branch.
                    If oConfigElement Is Nothing Then
                        oConfigElement = New clConfigElement(oDataBlock, oDataBlock.GetNewRowWithAutocounter(xtbl.CE.Table, Nothing))
                        oConfigElement.Branch = oGit.Branch
                        oConfigElement.Element = de.Key
                    End If
                    ' The stored hash is computed from exactly the bytes that were pushed, so
                    ' later comparisons with the server see no difference.
                    oConfigElement.Hash = clGitlabApi.CalcBlobHash(de.Value)
                    oConfigElement.SaveBulk(oUpdateBulk)
                Next
                For Each strFile In strDeletedFilesOnServer
                    Dim oConfigElement As clConfigElement = Nothing
                    If colOldEntries.Count > 0 Then
                        oConfigElement = colOldEntries.Find(Function(oC) oC.Element.Equals(strFile))
                    End If
                    If Not oConfigElement Is Nothing Then
                        ' Deleted paths without an existing row are ignored.
                        oConfigElement.DeleteBulk(oUpdateBulk)
                    End If
                Next
                ' All inserts, updates and deletes are written together in a single bulk save.
                oUpdateBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
            End If
            ' If the bulk save throws, this line is skipped, while the settings head at the next
            ' step is still updated.
            SetGitHead(oGit.Branch, strHead)
        Catch ex As Exception
            mdTools.ShowError(ex, ex.Message, True)
        End Try
        mdGlobals.Settings.DBProps.ConfigurationHead.Value = strHead
        If Not oProgress Is Nothing Then
            oProgress.Terminate()
            oProgress.Reset(1)
        End If
        ' False means the run completed without termination. A declined dialog leaves through
        ' UserAbortedException instead of a return value.
        Return False
    End Function


#End Region

End Module
