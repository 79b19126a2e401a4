' Keeps the element rows stored in the database for each branch in step with a Git repository
' reached through clGitlabApi. It also runs one-time migrations that rewrite, rename or remove
' configuration files in that repository. ImportGitHash reads the last synced head with
' GetLastGitHead, then either rebuilds every path's hash from the full tree or walks the commits
' made since that head, and finally stores the new head with SetGitHead. The migrations share one
' pattern: query rows by a path pattern, fetch and change each file per branch, and push one
' commit per branch. Each then records that commit's head, saves all row changes in one
' clRowObjectsBulk and calls UpdateConfigElementRecords.
Imports System.Configuration
Imports System.Text
Imports System.Net.Http
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Xml.Linq
Imports System.Xml
Imports System.Security.Cryptography
Imports eAgentur.TransporationManagement
Imports System.ServiceModel

Partial Module mdConfigurationManagement


#Region "git"

    ''' <summary>
    ''' Syncs the stored hash of every file path on oGit.Branch. It loads all rows of the branch
    ''' into memory first, so every lookup by path during the import runs against that list. Passing
    ''' bForce clears the stored head, which sends the run down the full-tree branch below.
    ''' </summary>
    Public Sub ImportGitHash(oDataBlock As clDataBlock, oProgress As clProgressCallback, oGit As clGitlabApi, Optional bForce As Boolean = False)
        'first load all config_element
        Dim elements = New List(Of clConfigElement)
        Dim sql = New clSQLQueryNew(xtbl.CE.Table)
        sql.Where.AddSimplePart(xtbl.CE.Branch, oGit.Branch)

        elements.AddRange(sql.GetRows(Of clConfigElement)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clConfigElement(db, rd)))

        ' The head saved by the previous run is the point where the commit walk stops; an empty
        ' value means no earlier sync.
        Dim sLastHead = GetLastGitHead(oGit.Branch)

        If bForce Then sLastHead = String.Empty

        Dim sCurrentHead As String = ""
        ' A 404 means the branch has no head yet, so sCurrentHead stays empty; any other API error
        ' aborts the import before anything is written.
        Try
            sCurrentHead = CType(oGit.GetRepositoryHead(), mimevel.apiclient.gitlab.commit.post.Response).id
        Catch ex As mimevel.apiclient.APIClientException
            If Not ex.StatusCode Is Nothing AndAlso ex.StatusCode = 404 Then
                'branch does not exist yet
            Else
                Throw
            End If
        End Try


        ' Counts the stored rows of the branch so that a branch with a head setting but no rows
        ' also gets a full reload.
        Dim sql2 = New clSQLQueryNew(xtbl.CE.Table)
        sql2.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.CE.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
        sql2.Where.AddSimplePart(xtbl.CE.Branch, oGit.Branch)

        Dim lFound As New List(Of String)
        Dim lDuplicate As New List(Of String)

        ' Full reload: every path in the repository tree is matched against the loaded rows, and
        ' rows whose path is no longer in the tree are deleted afterwards.
        If IsEmpty(sLastHead) OrElse oDataBlock.GetDataEngine().GetIntFromQuery(sql2) = 0 Then

            'no head yet or no config_element, load complete tree

            'just save everything
            Dim objbulk = New clRowObjectsBulk()

            For Each blob In oGit.GetRepositoryShas(oProgress)
                Dim sPath As String = blob.Key

                ' Paths are compared case-insensitively here: a second path differing only in
                ' case, such as Config/A.xml after config/a.xml, is put in lDuplicate and skipped.
                If lFound.Contains(sPath.ToLower()) Then
                    lDuplicate.Add(sPath)
                    Continue For
                Else
                    lFound.Add(sPath.ToLower())
                End If

                Dim oElem As clConfigElement = Nothing
                If elements.Count > 0 Then
                    ' The row lookup itself is case-sensitive, so a path whose case changed gets a
                    ' new row, and the old row is removed by the delete loop below.
                    oElem = elements.Find(Function(ob As clConfigElement) ob.Element.Equals(sPath))
                End If
                If oElem Is Nothing Then
                    oElem = New clConfigElement(oDataBlock, oDataBlock.GetNewRowWithAutocounter(xtbl.CE.Table))
                    oElem.Branch = oGit.Branch
                    oElem.Element = sPath
                    oElem.SaveBulk(objbulk)

                End If

                ' FoundOnGit marks the rows seen in the tree; the hash is only written when it
                ' differs from the stored one.
                oElem.FoundOnGit = True
                If Not blob.Value.Equals(oElem.Hash) Then
                    oElem.Hash = blob.Value
                    oElem.SaveBulk(objbulk)
                End If

            Next

            ' Only rows that were loaded at the start and never matched a tree path reach this
            ' loop, so newly created rows are never deleted here.
            For Each oelem In elements.Where(Function(ob As clConfigElement) Not ob.FoundOnGit)
                oelem.DeleteBulk(objbulk)

            Next

            ' Inserts, updates and deletes are written together in one bulk save before the head
            ' setting changes, so a failure during the tree walk leaves both untouched.
            objbulk.Save(oDataBlock)

            'Update the head
            sCurrentHead = CType(oGit.GetRepositoryHead(), mimevel.apiclient.gitlab.commit.post.Response).id
            ' The head is read again after saving, so the stored value is the head at the end of
            ' the run, not at its start.
            SetGitHead(oGit.Branch, sCurrentHead)

        ElseIf Not sCurrentHead.Equals(sLastHead) Then

            ' Incremental sync: commit pages are read until the commit equal to the last synced
            ' head is reached, and every path touched in between gets its current blob hash.
            Dim objbulk = New clRowObjectsBulk()

            Dim iSearch As Integer = 1
            Dim commits() As mimevel.apiclient.gitlab.commit.post.Response
            Dim diffs() As mimevel.apiclient.gitlab.commit.diff.Response

            ' Estimates extra progress steps from the row count: 1200 rows give 1200 \ 300 = 4
            ' steps.
            Dim iMaxReqs As Integer = elements.Count \ 300
            oProgress.ProgressMax += iMaxReqs
            Dim bGitOkay As Boolean = False
            Dim lFoundOnGit As New List(Of String)
            Do
                commits = oGit.GetCommits(oGit.Branch, iSearch)
                ' Once pages exceed half the estimate, two steps are added per page. With an
                ' estimate of 4, page 3 (3 * 2 = 6 > 4) and every later page add 2.
                If iSearch * 2 > iMaxReqs Then
                    oProgress.ProgressMax += 2
                End If

                ' A user cancel returns before the bulk save and the head update, so a cancelled
                ' run leaves the database and the stored head unchanged.
                If oProgress.UserTerminated Then
                    Exit Sub
                End If
                oProgress.Increment(1, _T("Aktualisiere Git Hashes aus den letzten Commits"))

                ' lDeleted is reset for each page of commits, so it only remembers deletions seen
                ' within the current page.
                Dim lDeleted As New List(Of String)
                oProgress.ProgressMax += commits.Length \ 10

                Dim iCounter As Integer = 0

                For Each commit In commits
                    ' Reaching the last synced head ends both the commit loop and the outer page
                    ' loop, because bGitOkay stops the outer Do.
                    If commit.id.Equals(sLastHead) Then
                        bGitOkay = True
                        Exit For
                    End If

                    Dim iSearchDiff As Integer = 1

                    iCounter += 1
                    If iCounter Mod 10 = 0 Then
                        ' The shown number treats each earlier page as 100 commits: the 30th
                        ' commit on page 2 shows (2 - 1) * 100 + 30 = 130.
                        oProgress.Increment(1, _TF("Aktualisiere Git Hashes aus den letzten Commits ({0})", (iSearch - 1) * 100 + iCounter))
                    End If

                    ' Diffs of one commit are paged too; the loop asks for the next page until an
                    ' empty page comes back.
                    Do
                        If oProgress.UserTerminated Then
                            Exit Sub
                        End If
                        diffs = oGit.GetDiff(commit.id, iSearchDiff)

                        For Each diff In diffs
                            Dim oElem As clConfigElement = Nothing
                            ' For a rename, the row is found by its old path or, if already
                            ' renamed, by its new path; its Element is set to the new path and
                            ' saved below once the hash is fetched.
                            If diff.renamed_file Then
                                If elements.Count > 0 Then
                                    oElem = elements.Find(Function(ob As clConfigElement) ob.Element.Equals(diff.old_path))
                                End If
                                If oElem Is Nothing Then
                                    oElem = elements.Find(Function(ob As clConfigElement) ob.Element.Equals(diff.new_path))
                                End If
                                If Not oElem Is Nothing Then
                                    oElem.Element = diff.new_path
                                End If
                            ElseIf diff.deleted_file Then
                                If elements.Count > 0 Then
                                    oElem = elements.Find(Function(ob As clConfigElement) ob.Element.Equals(diff.new_path))
                                End If
                                ' Remembering the deleted path keeps a later modify or add diff
                                ' for the same path in this page from creating a row again.
                                lDeleted.Add(diff.old_path)
                                If Not oElem Is Nothing Then
                                    oElem.DeleteBulk(objbulk)
                                End If
                                Continue For

                            Else
                                If elements.Count > 0 Then
                                    oElem = elements.Find(Function(ob As clConfigElement) ob.Element.Equals(diff.new_path))
                                End If

                                ' A changed path without a row is skipped if it was deleted
                                ' earlier in this page; otherwise a new row is created and added
                                ' to elements so later diffs find it.
                                If lDeleted.Contains(diff.new_path) AndAlso oElem Is Nothing Then
                                    Continue For
                                ElseIf oElem Is Nothing Then
                                    oElem = New clConfigElement(oDataBlock, oDataBlock.GetNewRowWithAutocounter(xtbl.CE.Table))
                                    oElem.Branch = oGit.Branch
                                    oElem.Element = diff.new_path
                                    elements.Add(oElem)
                                End If

                            End If

                            If Not oElem Is Nothing AndAlso Not lDeleted.Contains(diff.new_path) Then

                                ' lFoundOnGit holds each path whose hash was already fetched in
                                ' this run, so a path touched by many commits is queried only
                                ' once.
                                Try
                                    'avoid duplicates
                                    If lFoundOnGit.Contains(oElem.Element) Then
                                        Continue For
                                    End If

                                    Dim dict As Dictionary(Of String, String)
                                    ' The hash comes from the file's current state on the branch
                                    ' via its metadata, not from the commit diff, so every touched
                                    ' path ends with the hash of the branch tip.
                                    dict = oGit.GetFileMetaInfoByFilePath(oElem.Element)
                                    ' A path differing only in case from one already handled is
                                    ' reported as a duplicate and not saved. Saving it would give
                                    ' two rows that stand for one case-insensitive path.
                                    If dict.ContainsKey("X-Gitlab-Blob-Id") Then
                                        oElem.Hash = dict("X-Gitlab-Blob-Id")

                                        'ignore Case changes. That would break GIT and DB...
                                        If lFound.Contains(oElem.Element.ToLower()) AndAlso Not lFoundOnGit.Contains(oElem.Element) Then
                                            lDuplicate.Add(oElem.Element)
                                        Else
                                            If Not lFoundOnGit.Contains(oElem.Element) Then lFoundOnGit.Add(oElem.Element)
                                            If Not lFound.Contains(oElem.Element.ToLower()) Then lFound.Add(oElem.Element.ToLower())
                                            oElem.SaveBulk(objbulk)
                                        End If

                                    End If
                                Catch ex As mimevel.apiclient.APIClientException
                                    'ignore problems by determining the sha, since it is not that important
                                    mdLogger.LogException("mdConfigurationManagement.ImportGitHash", ex)
                                End Try

                            End If

                        Next
                        iSearchDiff += 1

                    Loop While diffs.Length > 0
                Next

                oProgress.Increment(1, _T("Aktualisiere Git Hashes aus den letzten Commits."))

                ' The next commit page is requested; an empty page ends the loop even when the
                ' last synced head was never found.
                iSearch += 1
            Loop While Not bGitOkay AndAlso commits.Length > 0

            oProgress.Message = _TF("Speichere importierte Git Hashes.")


            ' Passing oProgress lets the bulk save report its own progress and show a status line,
            ' as this save can be large.
            objbulk.Save(oDataBlock, Nothing, oProgress)


            'Update the head
            sCurrentHead = CType(oGit.GetRepositoryHead(), mimevel.apiclient.gitlab.commit.post.Response).id
            SetGitHead(oGit.Branch, sCurrentHead)

            ' Case-only duplicates are shown as a hint in interactive use and logged as a warning
            ' in every case.
            If lDuplicate.Any() Then
                If Not ConsoleOnly Then
                    ShowHint(Nothing, _T($"Es sind Einträge im Konfigurationsmanagement hinterlegt, die sich nur in Ihrer Groß-/Kleinschreibung unterscheiden:{vbNewLine}{vbNewLine}" + String.Join(", ", lDuplicate.ToArray())))
                End If
                mdLogger.LogWarning("mdConfigurationManagement:ImportGitHash", "DuplicateCaseInsensitiveElements", String.Join(", ", lDuplicate.ToArray()))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads the last synced head of a branch from a global database setting keyed by
    ''' Git_Head_Prefix plus the branch name.
    ''' </summary>
    Friend Function GetLastGitHead(strBranch As String) As String

        Return Settings.LoadDBSetting(Git_Head_Prefix & strBranch, Nothing, True, clSettings.enSettingType.enGlobalSetting)

    End Function

    ''' <summary>
    ''' Writes the head under the same key GetLastGitHead reads, so the next ImportGitHash run
    ''' starts its commit walk there.
    ''' </summary>
    Friend Sub SetGitHead(strBranch As String, strHead As String)

        Settings.SaveDBSetting(Git_Head_Prefix & strBranch, strHead, False, True, clSettings.enSettingType.enGlobalSetting, "Interner Status")

    End Sub

#End Region

    ''' <summary>
    ''' Renames each stored entity file to the name GetFileName derives from the file's content,
    ''' then pushes the renamed files per branch.
    ''' </summary>
    Friend Sub AddDescToGlobalCMSFileNames(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)
        Dim sql = New clSQLQueryNew(xtbl.CE.Table)
        sql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.CE.Element))
        sql.Where.AddSimplePart(xtbl.CE.Element, $"ixberen/{xtbl.CS.Table.Entity}/%.xml", enClause_Operator.Clause_Like)
        ' The file named after this installation's own UID is left out of the rename.
        sql.Where.AddSimplePart(xtbl.CE.Element, $"ixberen/{xtbl.CS.Table.Entity}/{Settings.UID}.xml", enClause_Operator.Clause_NotEqual)
        sql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.CE.Branch))

        Dim ld As LicenseDataClient = GetLicenseData()
        Dim dict As New Dictionary(Of String, Dictionary(Of String, String))
        Dim dictgit As New Dictionary(Of String, Dictionary(Of String, Byte()))

        Dim objbulk = New clRowObjectsBulk
        Dim lrowcms = sql.GetRowDataList(oDataBlock)
        ' Three steps are added on top of one per row for the closing work.
        If Not oProgress Is Nothing Then oProgress.ProgressMax = lrowcms.Count + 3
        Dim iCount As Integer = 1
        ' Without a configuration API URL, no file is fetched or pushed, but
        ' UpdateConfigElementRecords still runs at the end.
        If IsNotEmpty(GetLicenseData().ConfigurationApiUrl) Then
            For Each rowcms In lrowcms
                Dim strName As String = rowcms.FieldData(xtbl.CE.Element).ValueString
                If Not oProgress Is Nothing Then
                    oProgress.Increment(1, _TF("Umbenennung {0} ({1}/{2})", strName, iCount, lrowcms.Count))
                End If

                ' On a DEV environment, rows of the master branch are skipped.
                Dim strBranch As String = rowcms.FieldData(xtbl.CE.Branch).ValueString
                ' fix for latest release 3.33 - move of plugins
                If strBranch.Equals("master") AndAlso Settings.DBProps.Environment = enEnvironmentType.DEV Then
                    Continue For
                End If

                If Not dict.ContainsKey(strBranch) Then
                    dict.Add(strBranch, New Dictionary(Of String, String))
                    dictgit.Add(strBranch, New Dictionary(Of String, Byte()))
                End If
                ' A new API client is built per row for that row's branch. The repository owner
                ' setting is used when set, otherwise Settings.UID.
                Dim git = New clGitlabApi(ld.ConfigurationApiUrl, ld.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), strBranch, "customer")
                Dim rowfile As Byte() = git.GetFileByFilePath(strName)

                Dim newRowFile = New clRowData
                newRowFile.FromValidXML(Encoding.UTF8.GetString(rowfile))
                ' oversteer the filename with the contained desc
                Dim strDesc As String = String.Empty
                Dim strNewName As String = String.Empty

                Try
                    ' If deriving the name throws, the error is shown and strNewName stays empty,
                    ' so this row is neither changed nor pushed.
                    strNewName = GetFileName(newRowFile, strDesc)
                Catch ex As Exception
                    mdTools.ShowError(ex, ex.Message, True)
                End Try

                If Not mdTools.IsEmpty(strNewName) Then

                    rowcms.SetFieldData(xtbl.CE.Element, strNewName, False)
                    rowcms.SaveBulk(objbulk)

                    ' Only changed names are queued. Both maps are keyed by the new name: one
                    ' holds the old name, the other the file content. Dictionary.Add throws if two
                    ' rows of a branch derive the same new name.
                    If Not strName.Equals(strNewName) Then

                        dict(strBranch).Add(strNewName, strName)
                        dictgit(strBranch).Add(strNewName, rowfile)

                    End If

                    ' Cancelling here exits before any push or bulk save, so neither the
                    ' repository nor the database is changed.
                    If Not oProgress Is Nothing AndAlso oProgress.UserTerminated Then

                        Exit Sub

                    End If

                    iCount += 1

                End If
            Next

            If Not oProgress Is Nothing AndAlso oProgress.UserTerminated Then

                Exit Sub

            End If

            For Each slot In dict

                Dim git = New clGitlabApi(ld.ConfigurationApiUrl, ld.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), slot.Key, "customer")
                ' One commit per branch carries all renames of that branch; the new head is stored
                ' right away so the next ImportGitHash does not replay this commit.
                If dictgit(slot.Key).Count > 0 AndAlso slot.Value.Count > 0 Then
                    git.PushRepository("adding desc to global cms data files", dictgit(slot.Key), slot.Value)
                    SetGitHead(git.Branch, CType(git.GetRepositoryHead(), mimevel.apiclient.gitlab.commit.post.Response).id)
                End If

            Next

            ' Row changes are saved only after all branches were pushed.
            objbulk.Save(oDataBlock)
        End If

        ' A single-step progress object is used when the caller passed none, since
        ' UpdateConfigElementRecords expects a non-null progress.
        UpdateConfigElementRecords(oDataBlock, If(oProgress, New clProgressCallback(1)), enConfigType.enCMSConfig)
    End Sub

    ''' <summary>
    ''' For every stored valuetype file under a product path, removes the sub-rows matching the
    ''' filter below and pushes the rewritten file under the same path.
    ''' </summary>
    Friend Sub RemoveTransferRulesFromFondsValueTypes(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)
        Dim sql = New clSQLQueryNew(xtbl.CE.Table)
        sql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.CE.Element))
        sql.Where.AddSimplePart(xtbl.CE.Element, $"ixberen/product/%/valuetype.xml", enClause_Operator.Clause_Like)
        sql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.CE.Branch))

        Dim ld As LicenseDataClient = GetLicenseData()
        Dim dict As New Dictionary(Of String, Dictionary(Of String, Byte()))

        Dim objbulk = New clRowObjectsBulk
        Dim lrowval = sql.GetRowDataList(oDataBlock)
        If Not oProgress Is Nothing Then oProgress.ProgressMax = lrowval.Count + 3
        Dim iCount As Integer = 1
        If IsNotEmpty(GetLicenseData().ConfigurationApiUrl) Then
            For Each rowval In lrowval
                Dim strName As String = rowval.FieldData(xtbl.CE.Element).ValueString
                If Not oProgress Is Nothing Then
                    oProgress.Increment(1, _TF("Übertragungsregeln von den Wertarten {0} entfernen ({1}/{2})", strName, iCount, lrowval.Count))
                End If

                Dim strBranch As String = rowval.FieldData(xtbl.CE.Branch).ValueString
                ' fix for latest release 3.33 - move of fds in 3.34
                If strBranch.Equals("master") AndAlso Settings.DBProps.Environment = enEnvironmentType.DEV Then
                    Continue For
                End If

                Dim git = New clGitlabApi(ld.ConfigurationApiUrl, ld.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), strBranch, "customer")
                Dim rowfile As Byte() = git.GetFileByFilePath(strName)

                ' The file holds a list of rows; each row's sub-rows are filtered in place in this
                ' list, which is written back below.
                Dim lValTypes = clRowData.RowListFromValidXML(Encoding.UTF8.GetString(rowfile), True).ToList
                For Each rowValType In lValTypes
                    If Not rowValType.SubRows Is Nothing AndAlso rowValType.SubRows.Count > 0 Then
                        ' Removes only sub-rows whose TableID is "G2" and that hold a non-empty
                        ' "G266U" field; other sub-rows stay.
                        rowValType.SubRows.RemoveAll(Function(rdVV As clRowData) rdVV.TableID = "G2" AndAlso rdVV.ContainsField("G266U") AndAlso Not rdVV.FieldData("G266U").Empty)
                    End If

                Next

                If Not dict.ContainsKey(strBranch) Then

                    dict.Add(strBranch, New Dictionary(Of String, Byte()))

                End If

                ' Line breaks are turned from CR LF into LF before encoding, so the pushed bytes
                ' use LF line endings.
                Dim rowFileByte As Byte() = System.Text.Encoding.UTF8.GetBytes(clRowData.RowListToConfigXML(lValTypes).Replace(vbNewLine, vbLf))

                dict(strBranch).Add(strName, rowFileByte)

                ' The row's hash is set from the exact bytes being pushed, so the database already
                ' matches the new file after the push.
                rowval.SetFieldData(xtbl.CE.Hash, clGitlabApi.CalcBlobHash(rowFileByte), False)

                rowval.SaveBulk(objbulk)

                If Not oProgress Is Nothing AndAlso oProgress.UserTerminated Then
                    Exit Sub
                End If

                iCount += 1

            Next

            If Not oProgress Is Nothing AndAlso oProgress.UserTerminated Then
                Exit Sub
            End If

            For Each slot In dict

                Dim git = New clGitlabApi(ld.ConfigurationApiUrl, ld.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), slot.Key, "customer")
                If dict(slot.Key).Count > 0 Then

                    ' Each file is pushed under its old path, so the rename map is empty; files
                    ' where nothing was removed are pushed as well.
                    git.PushRepository("remove transferrules from valuetypes", slot.Value, New Dictionary(Of String, String))
                    SetGitHead(git.Branch, CType(git.GetRepositoryHead(), mimevel.apiclient.gitlab.commit.post.Response).id)

                End If

            Next

            objbulk.Save(oDataBlock)
        End If

        UpdateConfigElementRecords(oDataBlock, If(oProgress, New clProgressCallback(1)), enConfigType.enProductConfig)
    End Sub

    ''' <summary>
    ''' Both settings removals delegate to RemoveElement with the file path and the commit message.
    ''' </summary>
    Friend Sub RemoveSettingForceNewAppStyle(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)
        RemoveElement(oDataBlock, "ixberen/config/settings/ForceNewAppStyle.xml", "remove setting ForceNewAppStyle", oProgress)
    End Sub

    Friend Sub RemoveSettingUseNewAppStyle(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)
        RemoveElement(oDataBlock, "ixberen/config/settings/UseNewAppStyle.xml", "remove setting UseNewAppStyle", oProgress)
    End Sub

    ''' <summary>
    ''' Skipped when the database UID is "test"; otherwise the cms file named after this
    ''' installation's UID is removed.
    ''' </summary>
    Friend Sub RemoveMandatorCarer(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)
        If Not Settings.DBProps.UID.Value = "test" Then
            RemoveElement(oDataBlock, $"ixberen/cms/{Settings.UID}.xml", "remove default carer for mimevelOnline", oProgress)
        End If
    End Sub

    ''' <summary>
    ''' Renames translation files from processstate_ to processstep_ and rewrites the key prefix
    ''' inside each file to match.
    ''' </summary>
    Friend Sub ChangeProcessstepTranslationkey(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)
        Dim sql = New clSQLQueryNew(xtbl.CE.Table)
        sql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.CE.Element))
        ' In the LIKE pattern, [_] matches a literal underscore, so only names with
        ' "processstate_" match, not other characters in that place.
        sql.Where.AddSimplePart(xtbl.CE.Element, $"ixberen/language/%/processstate[_]%.xml", enClause_Operator.Clause_Like)
        sql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.CE.Branch))

        Dim ld As LicenseDataClient = GetLicenseData()
        Dim dict As New Dictionary(Of String, Dictionary(Of String, String))
        Dim dictgit As New Dictionary(Of String, Dictionary(Of String, Byte()))

        Dim objbulk = New clRowObjectsBulk
        Dim lrowcms = sql.GetRowDataList(oDataBlock)
        If Not oProgress Is Nothing Then oProgress.ProgressMax = lrowcms.Count + 3
        Dim iCount As Integer = 1
        If IsNotEmpty(GetLicenseData().ConfigurationApiUrl) Then
            For Each rowcms In lrowcms
                Dim strName As String = rowcms.FieldData(xtbl.CE.Element).ValueString
                If Not oProgress Is Nothing Then
                    oProgress.Increment(1, _TF("Umbenennung der Übersetzung {0} ({1}/{2})", strName, iCount, lrowcms.Count))
                End If

                Dim strBranch As String = rowcms.FieldData(xtbl.CE.Branch).ValueString
                ' fix for latest release 3.33 - move of plugins
                If strBranch.Equals("master") AndAlso Settings.DBProps.Environment = enEnvironmentType.DEV Then
                    Continue For
                End If

                If Not dict.ContainsKey(strBranch) Then
                    dict.Add(strBranch, New Dictionary(Of String, String))
                    dictgit.Add(strBranch, New Dictionary(Of String, Byte()))
                End If
                Dim git = New clGitlabApi(ld.ConfigurationApiUrl, ld.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), strBranch, "customer")
                Dim rowfile As Byte() = git.GetFileByFilePath(strName)

                Dim newRowFile = New clRowData
                newRowFile.FromValidXML(Encoding.UTF8.GetString(rowfile))

                ' Only the prefix "processstate|" in field "46000" is replaced; the rest of the
                ' value stays as it was.
                newRowFile.SetFieldData("46000", newRowFile.FieldData("46000").ValueString.Replace("processstate|", "processstep|"), False)

                rowfile = System.Text.Encoding.UTF8.GetBytes(newRowFile.ToConfigXML.Replace(vbNewLine, vbLf))

                ' Replacing "/processstate_" turns ixberen/language/de/processstate_open.xml into
                ' ixberen/language/de/processstep_open.xml; the leading slash keeps other parts of
                ' the path unchanged.
                Dim strNewName As String = rowcms.FieldData(xtbl.CE.Element).ValueString.Replace("/processstate_", "/processstep_")
                rowcms.SetFieldData(xtbl.CE.Element, strNewName, False)
                rowcms.SaveBulk(objbulk)

                ' The row is saved to the bulk even when the name is unchanged, but only changed
                ' names are queued for the push.
                If Not strName.Equals(strNewName) Then

                    dict(strBranch).Add(strNewName, strName)
                    dictgit(strBranch).Add(strNewName, rowfile)

                End If

                If Not oProgress Is Nothing AndAlso oProgress.UserTerminated Then
                    Exit Sub
                End If

                iCount += 1

            Next

            If Not oProgress Is Nothing AndAlso oProgress.UserTerminated Then
                Exit Sub
            End If

            For Each slot In dict

                Dim git = New clGitlabApi(ld.ConfigurationApiUrl, ld.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), slot.Key, "customer")
                If dictgit(slot.Key).Count > 0 AndAlso slot.Value.Count > 0 Then
                    ' The renamed files, with their rewritten content, go into one commit per
                    ' branch, and that commit's head is stored as the last synced head.
                    git.PushRepository("updating wrong translation context from processstate to processstep", dictgit(slot.Key), slot.Value)
                    SetGitHead(git.Branch, CType(git.GetRepositoryHead(), mimevel.apiclient.gitlab.commit.post.Response).id)
                End If

            Next

            objbulk.Save(oDataBlock)
        End If

        ' The final update is for translation configuration and runs even without a configuration
        ' API URL.
        UpdateConfigElementRecords(oDataBlock, If(oProgress, New clProgressCallback(1)), enConfigType.eni18nConfig)
    End Sub

End Module
