' Runs the configuration management dialog, which compares local configuration data with a Git
' repository branch and moves changes in either direction. OnLoad sets up icons, tooltips, the
' branch combo and the list bindings, and connects the repository client oGit, creating and
' unprotecting the branch when its head is not found. Each Click handler forwards to
' StartAsyncClick, so the work happens in the AsyncClick handlers, which reach controls through
' Invoke. Fetching changes is guarded by the shared counter nCurrentGetChanges, and commit,
' repair, apply and local-delete actions end by reloading the changes and the commit log. The diff
' button loads the local content and the Git blob, then shows a differ or a merge loop that saves
' merged XML back into the database.
Imports eAgentur.Net.Tools
Imports eAgentur.Meldewesen
Imports System.Text
Imports mimevel.apiclient
Imports mimevel.apiclient.gitlab

Partial Public Class frmConfigurationManagement
    Inherits frmManagedForm

    ''' <summary>
    ''' Prepares the form after the base load: images, tooltips, branch list, grid bindings and the
    ''' repository connection, in that order, because the client is built from the branch combo's
    ''' selected key.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' Button images are looked up by resource name from the shared image instances.
        btCheckAll.Image = mimevel.res.Instances.Image("check_checked_16")
        btUncheckAll.Image = mimevel.res.Instances.Image("check_unchecked_16")
        btGetChanges.Image = mimevel.res.Instances.Image("refresh_16")
        btCheckAll.Image = mimevel.res.Instances.Image("check_checked_16")
        btCheckAllCommits.Image = mimevel.res.Instances.Image("check_checked_16")
        btUncheckAllCommits.Image = mimevel.res.Instances.Image("check_unchecked_16")
        btClearFilter.Image = mimevel.res.Instances.Image("delete_16")
        btDiff.Image = mimevel.res.Instances.Image("aufbauaktualisieren_16")
        btLog.Image = mimevel.res.Instances.Image("logg_16")

        ' The two repository repair buttons are visible only when their debug flags are set, so
        ' regular users never reach HandleSubmitToRepository.
        btRemoveEmptyFieldsFromRepository.Visible = mdTools.IsDebugFlagTrue("CONFIG_MGMT_REMOVE_EMPTY_FIELDS_FROM_REPOSITORY_VISIBLE")
        btnFixWrongXMLInRepository.Visible = mdTools.IsDebugFlagTrue("CONFIG_MGMT_FIX_WRONG_XML_IN_REPOSITORY_VISIBLE")

        Icon = IconStore.GetImageAsIcon("versioncontrol", 48)

        ToolTip.SetToolTip(btCheckAll, _T("alle Elemente übernehmen"))
        ToolTip.SetToolTip(btUncheckAll, _T("alle Elemente entfernen"))
        ToolTip.SetToolTip(btDiff, _T("Anzeige der Änderungen"))
        ToolTip.SetToolTip(btGetChanges, _T("die Liste der Änderungen neu aufbauen"))
        ToolTip.SetToolTip(btLog, _T("die Liste der Versionen neu aufbauen"))
        ToolTip.SetToolTip(btCheckAllCommits, _T("alle Versionen übernehmen"))
        ToolTip.SetToolTip(btUncheckAllCommits, _T("alle Versionen entfernen"))
        ToolTip.SetToolTip(btClearFilter, _T("Filter entfernen"))

        TranslateControl(Me)

        SetTitle(_T("Konfigurationsdaten verwalten"))

        ' The configured type list may be separated by commas, spaces or semicolons, and empty
        ' parts are dropped. For example, "main, test;dev" gives three branches.
        Dim aBranches As String() = Settings.DBProps.ConfigurationType.Value.Split(New Char() {","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        If aBranches.Length > 0 Then
            ' One row per branch and four columns. Columns 0 to 2 all hold the branch name, and
            ' column 3 stays Nothing. With three branches the array is 3 by 4.
            Dim aColumns As String(,) = New String(aBranches.Length - 1, 3) {}
            Dim n = 0
            For Each sBranch As String In aBranches
                aColumns(n, 0) = sBranch
                aColumns(n, 1) = sBranch
                aColumns(n, 2) = sBranch
                n += 1
            Next
            comboBranch.LoadWithArray(aColumns)
            ' The combo is disabled while loading, and btnGetChanges_AsyncClick enables it again
            ' in its Finally block.
            comboBranch.Enabled = False
        End If

        ' Shows the stored repository head as the last known commit.
        txtLastCommit.Text = Settings.DBProps.ConfigurationHead.Value

        ' Each change grid is paired with its search box and bound to its element list. Later
        ' handlers remove items from these lists or rebind lvCommits.
        lvSystemChanges.SearchTextBoxControl = SearchSystemItems
        lvSystemChanges.SetDataSource(listElements, True)
        lvProductChanges.SearchTextBoxControl = SearchProductItems
        lvProductChanges.SetDataSource(listProductElements, True)
        lvAccountingChanges.SearchTextBoxControl = SearchAccountingItems
        lvAccountingChanges.SetDataSource(listAccountingElemments, True)
        lvCommits.SearchTextBoxControl = SearchCommitItems
        lvCommits.SetDataSource(listCommits, True)
        lvDalmeRiaChanges.SearchTextBoxControl = SearchDalmeRiaItems
        lvDalmeRiaChanges.SetDataSource(listDalmeRiaElements, True)
        lvCMSChanges.SearchTextBoxControl = SearchCMSItems
        lvCMSChanges.SetDataSource(listCMSElements, True)
        lvDataBaseChanges.SearchTextBoxControl = SearchDataBaseItems
        lvDataBaseChanges.SetDataSource(listDataBaseElements, True)
        lvSettingChanges.SearchTextBoxControl = SearchSettingItems
        lvSettingChanges.SetDataSource(listSettingElements, True)
        lvi18nChanges.SearchTextBoxControl = Searchi18nItems
        lvi18nChanges.SetDataSource(listi18nElements, True)
        ' The committed-files grid is bound without a search box.
        lvCommitFiles.SetDataSource(listCommitedFiles, True)

        txtConfigManagementVersion.Text = Settings.DBProps.PatchVersionConfigManagement.Value
        ' Without the script check API the compile option is both hidden and unchecked, so it
        ' cannot stay set invisibly.
        If Not MwHasScriptCheckApi Then
            chkCompileJavaScripts.Visible = False : chkCompileJavaScripts.Checked = False
        End If

        Dim oLicense = GetLicenseData()
        ' The repository owner falls back to Settings.UID when no owner is configured. The branch
        ' is whatever key the combo holds at this point.
        oGit = New clGitlabApi(oLicense.ConfigurationApiUrl, oLicense.ConfigurationApiKey,
                               If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value),
                                  Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), comboBranch.SelectedKey, "customer")

        ' Probes the branch head. Only an API error with status 404 creates and unprotects the
        ' branch. Other API errors are swallowed, while non-API exceptions leave OnLoad.
        Try
            oGit.GetRepositoryHead()
        Catch ex As APIClientException
            If ex.StatusCode.HasValue Then
                If ex.StatusCode.Value = 404 Then
                    oGit.CreateBranch()
                    oGit.UnprotectBranch()
                End If
            End If
        End Try

        ' The DalmeRia tab exists only for the DalmeRia software variant.
        If Software <> enSoftware.enDalmeRia Then
            configTabs.TabPages.Remove(tabDalmeRiaConfig)
        End If

        ' The progress run button stays disabled until a fetch starts.
        ProgressBar.cmdRun.Enabled = False

        ' The deprecated-fields frame is shown when either of the two field IDs is present in
        ' FieldMap.
        If FieldMap.ContainsKey("50812") OrElse FieldMap.ContainsKey("50804") Then
            frmDeprecatedFields.Visible = True
        Else
            frmDeprecatedFields.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Commit file selection is allowed only while no change fetch is counted and the commit log is
    ''' not loading.
    ''' </summary>
    Private ReadOnly Property CommitFileSelectionEnabled As Boolean
        Get
            Return nCurrentGetChanges = 0 AndAlso Not bOnGetCommits
        End Get
    End Property

    Public WriteOnly Property LockAction() As clSessionInfo.clLockAction
        Set(value As clSessionInfo.clLockAction)
            mLockAction = value
        End Set
    End Property

    ''' <summary>
    ''' Runs off the UI thread, so every control access goes through Invoke.
    ''' </summary>
    Private Sub btnGetChanges_AsyncClick(sender As Object) Handles btGetChanges.AsyncClick
        Try
            Try
                Invoke(Sub() comboBranch.Enabled = False)

                ' Re-entry guard: a second fetch while one is counted returns at once. The Finally
                ' block still runs and enables the combo.
                If nCurrentGetChanges > 0 Then
                    Exit Sub
                End If

                ' Holding Ctrl while clicking fetches every config type except enNone. The
                ' selected type is filled on this thread and each other type in its own thread.
                ' The counter is decremented without waiting for those threads.
                Dim bAllTabs = KeyIsDown(Keys.ControlKey)
                Dim selectedType = Invoke(Function() SelectedConfigType())
                nCurrentGetChanges += 1
                ProgressBar.Invoke(Sub() ProgressBar.cmdRun.Enabled = True)
                FillData(selectedType)
                If bAllTabs Then
                    For Each configType In System.Enum.GetValues(GetType(enConfigType)).Cast(Of enConfigType)()
                        If selectedType <> configType AndAlso configType <> enConfigType.enNone Then
                            StartInThread(Sub() FillData(configType))
                        End If
                    Next
                End If
                nCurrentGetChanges -= 1
            Catch ex As InvalidOperationException
                nCurrentGetChanges = 0
            Catch ex As Exception
                nCurrentGetChanges = 0
                ShowError(ex, _T("Fehler beim Holen der Änderungen"))
            Finally
                ' The progress bar is reset only when no fetch is counted and the form is still
                ' open.
                If nCurrentGetChanges <= 0 AndAlso Not bClosed Then
                    ProgressBar.Invoke(
                        Sub()
                            ProgressBar.Progress.Reset(1)
                            ProgressBar.cmdRun.Enabled = False
                            ProgressBar.lblStatus.Text = ""
                        End Sub)
                End If
                Invoke(Sub() comboBranch.Enabled = True)
            End Try
        Catch ex As InvalidOperationException
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only clicks on the checkbox column 0 of a data row count. A file element copies its checked
    ''' state to its parent, and a non-file element copies it to all of its RealFileElements.
    ''' </summary>
    Public Sub lvCMSChanges_ClickHandler(sender As Object, e As DataGridViewCellEventArgs) Handles lvCMSChanges.CellClick
        If e.RowIndex > -1 AndAlso e.ColumnIndex = 0 Then
            Dim oElement = DirectCast(lvCMSChanges.Rows(e.RowIndex).DataBoundItem, clConfigurationElement)
            If oElement.IsFile Then
                If oElement.ParentElement IsNot Nothing Then
                    oElement.ParentElement.Checked = oElement.Checked
                End If
            Else
                If oElement.RealFileElements IsNot Nothing AndAlso oElement.RealFileElements.Count > 0 Then
                    For Each element In oElement.RealFileElements
                        element.Checked = oElement.Checked
                    Next
                End If
            End If
            lvCMSChanges.Refresh()
        End If
    End Sub

    Private Sub btSubmitChanges_Click(sender As Object) Handles btSubmitChanges.AsyncClick
        ' A commit message is required, and the commit is refused when it is empty.
        If String.IsNullOrEmpty(txtCommitMessage.Text) Then
            ShowInfo(_T("Commit"), _T("Commit nicht möglich!"), _T("Eine Beschreibung ist zwingend notwendig."))
            Exit Sub
        Else
            ' Counts database configuration elements whose Status is not "OK". If any exist, the
            ' commit goes on only when the user picks the button with result 1000.
            If MakeInt(Invoke(Function() listDataBaseElements.Where(Function(oElement) oElement.Status <> "OK").Count())) > 0 Then
                If ShowInfo(_T("Commit"),
                            _T("Es befinden sich nicht abgeglichene Daten in der Datenbank-Konfiguration. Diese werden dabei gefährdet! Fortfahren?"), ,,
                            {_T("&Ich bin mir bewusst, was ich tue.") & "|1000", _T("Commit abbrechen") & "|2000"}) <> 1000 Then
                    Exit Sub
                End If
            End If
        End If

        Try
            ' Blocks this background thread on the commit task. When the task returns True, the
            ' change list is fetched again.
            If CommitChangesAsync(DataBlock, oGit, Invoke(Function() CheckedElements()), txtCommitMessage.Text, ProgressBar.Progress, chkDeleteServer.Checked, Invoke(Function() CurrentGrid()), Invoke(Function() CurrentList()), chkPushRenames.Checked).Result Then
                btGetChanges.StartAsyncClick()
            End If
            txtLastCommit.Text = Settings.DBProps.ConfigurationHead.Value
        Catch ex As Exception
            ShowError(ex, _T("Fehler beim Commit der Änderungen"))
            btGetChanges.StartAsyncClick()
        Finally
            ' The delete-on-server option is cleared after each commit attempt, so it does not
            ' carry over to the next commit.
            If chkDeleteServer.Checked Then
                Invoke(Sub() chkDeleteServer.Checked = False)
            End If
            ' Clears the grid filter and reloads the commit log, whether or not the commit
            ' succeeded.
            Invoke(Sub()
                       CurrentGrid().Refresh()
                       CurrentGrid().Filter = ""
                   End Sub)
            btLog.StartAsyncClick()
            ProgressBar.cmdRun.Enabled = False
        End Try

    End Sub

    ''' <summary>
    ''' Both debug repair buttons run the same routine.
    ''' </summary>
    Private Sub btRemoveEmptyFieldsFromRepository_Click(sender As Object) Handles btRemoveEmptyFieldsFromRepository.AsyncClick
        HandleSubmitToRepository()
    End Sub

    Private Sub btFixWrongXMLInRepository_Click(sender As Object) Handles btnFixWrongXMLInRepository.AsyncClick
        HandleSubmitToRepository()
    End Sub

    ''' <summary>
    ''' Downloads the checked elements' files and pushes corrected configuration XML with the given
    ''' message. Like a commit, it needs a message, and afterwards it always fetches the changes and
    ''' the commit log again.
    ''' </summary>
    Private Sub HandleSubmitToRepository()

        If String.IsNullOrEmpty(txtCommitMessage.Text) Then
            ShowInfo(_T("Commit"), _T("Commit nicht möglich!"), _T("Eine Beschreibung ist zwingend notwendig."))
            Exit Sub
        End If

        Try
            DownloadFilesAndPushCorrectConfigXML(DataBlock, oGit, Invoke(Function() CheckedElements()), txtCommitMessage.Text)
            txtLastCommit.Text = Settings.DBProps.ConfigurationHead.Value
        Catch ex As Exception
            ShowError(ex, _T("Fehler beim Commit der Änderungen"))
        Finally
            If chkDeleteServer.Checked Then
                Invoke(Sub() chkDeleteServer.Checked = False)
            End If
            btGetChanges.StartAsyncClick()
            btLog.StartAsyncClick()
            ProgressBar.cmdRun.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Only elements without a Git hash, which exist only locally, can be ignored. The element also
    ''' needs a local row whose table has the ignore column.
    ''' </summary>
    Private Sub btnIgnoreElement_Click(sender As Object, e As EventArgs) Handles btnIgnoreElement.Click
        Dim oItem = CurrentGrid().SelectedRow?.DataBoundItem
        If oItem IsNot Nothing Then
            Dim oElement = DirectCast(oItem, clConfigurationElement)
            If IsEmpty(oElement.HashGit) Then
                Dim oRow = oElement.GetLocalRow(DataBlock)
                If oRow IsNot Nothing Then
                    If oRow.Table.ContainsConfigIgnoreColumn Then
                        If ShowInfo(_T("Element ignorieren"), _TF("Soll das Element {0} für die Systemkonfiguration ignoriert werden?", oElement.FileName), Nothing, Nothing, {_T("Ja") & "|1000", _T("Nein")}) = 1000 Then
                            ' For system, multi-system and enOwnerMimevel tables the clone gets
                            ' the table's default owner. The row re-queried with that clone is the
                            ' one that is flagged and saved, so the original row is left as it is.
                            Dim oModifiedRow = oRow.Clone()
                            If oRow.Table.OwnerType = enOwnerType.enOwnerMultiSystem OrElse oRow.Table.OwnerType = enOwnerType.enOwnerSystem OrElse oRow.Table.OwnerType = enOwnerType.enOwnerMimevel Then
                                ChangeOwnerInConfigurationRow(oModifiedRow, oModifiedRow.Table.DefaultOwner)
                            End If
                            oModifiedRow = DataBlock.QueryRow(oModifiedRow)
                            oModifiedRow.SetFieldData(oModifiedRow.Table.ConfigIgnoreField, True)
                            oModifiedRow.Save(DataBlock)
                            ' The element leaves the current list and its grid row is removed,
                            ' without a new fetch.
                            CurrentList.Remove(oElement)
                            RemoveRow(oModifiedRow.Identifier)
                        End If
                    Else
                        ShowInfo(_T("Element ignorieren"), _T("Element ignorieren nicht möglich!"), _TF("Die entsprechende Spalte dazu fehlt in der Tabelle {0}", oRow.Table.FriendlyName))
                    End If
                Else
                    ShowInfo(_T("Element ignorieren"), _T("Element ignorieren nicht möglich!"))
                End If
            Else
                ShowInfo(_T("Element ignorieren"), _T("Element ignorieren nicht möglich - Element ist ein im eAgentur angelegter Standard!"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Click handlers like this one only start the async handler, which does the work.
    ''' </summary>
    Private Sub btCheckRealFileHashes_Click(sender As Object, e As EventArgs) Handles btCheckRealFileHashes.Click
        btCheckRealFileHashes.StartAsyncClick()
    End Sub

    Private Sub btRecalcFileHashes_Click(sender As Object, e As EventArgs) Handles btRecalcFileHashes.Click
        btRecalcFileHashes.StartAsyncClick()
    End Sub

    ''' <summary>
    ''' Waits on the apply task so the async click ends only after the changes have been applied.
    ''' </summary>
    Private Sub btApplyChanges_AsyncClick(sender As Object) Handles btApplyChanges.AsyncClick
        ApplyChangesAsync().Wait()
    End Sub

    ''' <summary>
    ''' Skipped when the user has terminated the progress. The row is found by the element in cell 0
    ''' and invalidated on the UI thread from a separate thread, so the caller does not wait.
    ''' </summary>
    Private Sub UpdateConfigElementGridRow(ctrCurrentList As ucDataGridView, change As clConfigurationElement)
        If ctrCurrentList IsNot Nothing AndAlso Not Me.ProgressBar.Progress.UserTerminated Then
            StartInThread(Sub()
                              Invoke(Sub()
                                         ctrCurrentList.InvalidateRow(ctrCurrentList.GetRowIndexByCellValue(0, change))
                                     End Sub)
                          End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the checked elements locally. On error the changes are fetched again, and in every
    ''' case the grid filter is cleared.
    ''' </summary>
    Private Sub btDeleteLokals_AsyncClick(sender As Object) Handles btDeleteLokal.AsyncClick
        Try
            DeleteLocal(DataBlock, Invoke(Function() CheckedElements()), Me, Invoke(Function() CurrentList()), Invoke(Function() CurrentGrid()))
        Catch ex As Exception
            ShowError(ex)
            btGetChanges.StartAsyncClick()
        Finally
            Invoke(Sub()
                       CurrentGrid().Refresh()
                       CurrentGrid().Filter = ""
                   End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Loads commits page by page, starting at 1. Without AllCommits checked, only the first page
    ''' is read. With it checked, reading stops at the first empty page, so three full pages mean
    ''' four requests. Missing dates widen the range to Date.MinValue or Date.MaxValue.
    ''' </summary>
    Private Sub btLog_AsyncClick(sender As Object) Handles btLog.AsyncClick
        Try
            bOnGetCommits = True
            Dim commitElements As New List(Of clGitLabCommitElement)
            Dim dateFrom As Date = If(txtCommitFrom.DateValue.HasValue, txtCommitFrom.DateValue.Value, Date.MinValue)
            Dim dateTo As Date = If(txtCommitTo.DateValue.HasValue, txtCommitTo.DateValue.Value, Date.MaxValue)
            Dim commits As mimevel.apiclient.gitlab.commit.post.Response()
            Dim page As Integer = 1
            Do
                commits = oGit.GetCommits(comboBranch.SelectedKey, page)
                For Each commit As mimevel.apiclient.gitlab.commit.post.Response In commits
                    If Between(commit.committed_date, dateFrom, dateTo) Then
                        commitElements.Add(New clGitLabCommitElement(commit))
                    End If
                Next
                page += 1
            Loop While commits.Length > 0 AndAlso AllCommits.Checked
            ' The grid is bound only if the form has not been closed in the meantime.
            If Not bClosed Then
                Invoke(Sub() lvCommits.SetDataSource(commitElements))
                If listCommits.Count > 0 Then
                    Invoke(Sub() lvCommits.SelectFirstRow(False))
                End If
            End If

            bOnGetCommits = False
        Catch ex As Exception
            ' Errors are swallowed. Only the loading flag is reset, so the log stays as it was.
            bOnGetCommits = False
        End Try
    End Sub

    Private Sub btCheckRealFileHashes_AsyncClick(sender As Object) Handles btCheckRealFileHashes.AsyncClick
        CheckRealFileHashes()
    End Sub

    Private Sub btRecalcFileHashes_AsyncClick(sender As Object) Handles btRecalcFileHashes.AsyncClick
        RecalcFileHashes()
    End Sub

    Private Sub btCheckConfig_AsyncClick(sender As Object) Handles btCheckConfig.AsyncClick
        CheckConfig()
    End Sub

    Private Sub btCheckAll_Click(sender As Object, e As EventArgs) Handles btCheckAll.Click
        CurrentGrid().CheckAll(True)
    End Sub

    Private Sub btUncheckAll_Click(sender As Object, e As EventArgs) Handles btUncheckAll.Click
        CurrentGrid().CheckAll(False)
    End Sub
    Private Sub btCheckAllCommits_Click(sender As Object, e As EventArgs) Handles btCheckAllCommits.Click
        lvCommits.CheckAll(True)
    End Sub

    Private Sub btUncheckAlCommitsl_Click(sender As Object, e As EventArgs) Handles btUncheckAllCommits.Click
        lvCommits.CheckAll(False)
    End Sub

    ''' <summary>
    ''' CheckData decides mbDataOkay. Only then is the database configuration filled synchronously,
    ''' the async fetch and the log load started, and branch switching allowed. Otherwise the user
    ''' is told the database needs an upgrade.
    ''' </summary>
    Private Sub frmConfigurationManagement_LoadCompleted(sender As Object, e As EventArgs) Handles Me.LoadCompleted
        CheckData()
        If mbDataOkay Then
            ProgressBar.cmdRun.Enabled = True
            FillData(enConfigType.enDataBaseConfig)
            btGetChanges.StartAsyncClick()
            btLog.StartAsyncClick()

            bSwitchBranchAllowed = True
        Else
            ShowInfo(_T("Information"),
                     _T("Die Datenbank muss vor dem Verwalten der Konfiguration auf das aktuelle Version upgedatet werden"))
        End If
    End Sub

    Private Sub btSubmitChanges_Click(sender As Object, e As EventArgs) Handles btSubmitChanges.Click
        btSubmitChanges.StartAsyncClick()
    End Sub

    Private Sub btRemoveEmptyFieldsFromRepository_Click(sender As Object, e As EventArgs) Handles btRemoveEmptyFieldsFromRepository.Click
        btRemoveEmptyFieldsFromRepository.StartAsyncClick()
    End Sub

    Private Sub btnFixWrongXMLInRepository_Click(sender As Object, e As EventArgs) Handles btnFixWrongXMLInRepository.Click
        btnFixWrongXMLInRepository.StartAsyncClick()
    End Sub

    Private Sub btApplyChanges_Click(sender As Object, e As EventArgs) Handles btApplyChanges.Click
        btApplyChanges.StartAsyncClick()
    End Sub

    Private Sub btGetChanges_Click(sender As Object, e As EventArgs) Handles btGetChanges.Click
        btGetChanges.StartAsyncClick()
    End Sub
    Private Sub btLog_Click(sender As Object, e As EventArgs) Handles btLog.Click
        btLog.StartAsyncClick()
    End Sub

    Private Sub btCheckConfig_Click(sender As Object, e As EventArgs) Handles btCheckConfig.Click
        btCheckConfig.StartAsyncClick()
    End Sub

    ''' <summary>
    ''' The diff applies only to change tabs, not to the management tab, and needs a selected row.
    ''' </summary>
    Private Sub btnDiff_Click(sender As Object, e As EventArgs) Handles btDiff.Click
        If configTabs.SelectedTab IsNot tabManagement Then
            If CurrentGrid().SelectedRow Is Nothing Then
                ShowHint(_T("Bitte ein Element selektieren"))
                Exit Sub
            End If

            Dim oElement As clConfigurationElement = DirectCast(CurrentGrid().SelectedRow.DataBoundItem, clConfigurationElement)
            Dim sLocalContent As String = String.Empty
            ' For file elements, the local content is read from archive storage, using the path
            ' returned by a one-record query on the FI table by local file name. If this fails,
            ' the error is shown and the local side stays empty.
            If oElement.IsFile Then
                If IsNotEmpty(oElement.FileNameLocal) Then
                    Try
                        Dim oQuery As New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
                        oQuery.Fields.Add("7Q801")
                        oQuery.Where.AddSimplePart("7Q917", oElement.FileNameLocal)
                        oQuery.Where.AddSimplePart("7Q809", False)
                        oQuery.MaxRecords = 1
                        sLocalContent = Encoding.UTF8.GetString(clArchiveStorage.ReadAllBytes(DataBlock.GetDataEngine().GetStrFromQuery(oQuery)))
                    Catch ex As Exception
                        ShowError(ex)
                        'no local file named like in the Git repository is present
                    End Try
                End If
            Else
                ' replace placeholder with Field IDs
                sLocalContent = oElement.GetLocalXML(DataBlock)
            End If

            Dim sGitContent As String = String.Empty
            ' The Git side is loaded only when the element has a Git hash, otherwise it stays
            ' empty.
            If Not String.IsNullOrEmpty(oElement.HashGit) Then
                sGitContent = Encoding.UTF8.GetString(oGit.GetFile(oElement.HashGit))
            End If

            Dim sLocalTitle = _T("lokal")
            Dim sGitTitle = _T("Git")
            ' A plain differ is shown for files or when one side is empty. Its extension comes
            ' from the local file name, then from the server name, and XML is used for non-file
            ' elements. The Ctrl state is passed on.
            If IsEmpty(sLocalContent) OrElse IsEmpty(sGitContent) OrElse oElement.IsFile Then
                'A new files exists either locally or in the Git repository.
                ShowDiffer(sLocalContent, sGitContent, If(oElement.IsFile, If(IsEmpty(oElement.FileNameLocal), New clFileName(oElement.FileNameServer).Extension, New clFileName(oElement.FileNameLocal).Extension), "xml"), sLocalTitle, sGitTitle, KeyIsDown(Keys.ControlKey))
            Else
                'a change of XMLs can be resolved here
                Dim sMergeResult As String = String.Empty
                ' The merge loop repeats until the result equals the local content, the result is
                ' empty, or saving succeeds. After a failed save, the last merge result is passed
                ' back into the next merge.
                Do
                    Try
                        'show differ or mergetool
                        'Changes in the local content are updated with the result of the merger.
                        sMergeResult = ShowDifferOrMerger(sLocalContent, sGitContent, sLocalTitle, sGitTitle, sMergeResult).Trim()
                        If sLocalContent.Equals(sMergeResult) Then Exit Do 'no change or merged content is file content of local storage -> no update of local storage 
                        If IsEmpty(sMergeResult) Then Exit Do

                        'remember old values and clear files
                        Dim sHashGitSaved As String = ""
                        Dim sGitFileNameSaved As String = ""
                        Dim sGitHash As String = ""
                        ' The Git hash and file name are remembered only if a server file name
                        ' exists. Otherwise empty strings are restored in the Finally block.
                        If IsNotEmpty(oElement.FileNameServer) Then
                            sHashGitSaved = oElement.HashGit 'Remember Git Hash
                            sGitFileNameSaved = oElement.FileNameServer 'Remember Git FileName 
                        End If

                        Try
                            'determine filename and hash from modified content
                            Dim oBulk As New clRowObjectsBulk()
                            ' The server file name is derived from the merged rows: from the
                            ' single row, or from all rows with the first row's owner.
                            Dim rows As List(Of clRowData) = GetRowsFromXML(sMergeResult, True)
                            If rows.Count = 1 Then
                                oElement.FileNameServer = GetFileName(rows.First)
                            Else
                                oElement.FileNameServer = GetFileName(rows, rows.First.Owner)
                            End If

                            ' The hash is computed after converting CRLF to LF, so "a" CRLF "b" is
                            ' hashed as "a" LF "b".
                            sGitHash = clGitlabApi.CalcBlobHash(Encoding.UTF8.GetBytes(sMergeResult.Replace(vbCrLf, vbLf)))
                            oElement.HashGit = sGitHash

                            ' The save task runs with its own one-step progress callback and is
                            ' waited on. The collected bulk is saved afterwards.
                            Using oProgress As New clProgressCallback(1)
                                Dim oSaveTask As Task(Of Boolean) = SaveConfigXMLToDataBaseAsync(DataBlock, oGit, sMergeResult, oBulk, oElement, oProgress)
                                oSaveTask.WaitWithEvents()
                            End Using
                            oBulk.Save(DataBlock)

                            'use merge result
                            oElement.HashLocal = sGitHash
                            oElement.FileNameLocal = oElement.FileNameServer
                            Exit Do
                        Catch ex As Exception
                            ShowError(ex, ex.Message)
                        Finally
                            'restore old values after validating file name and hash from modified content
                            oElement.HashGit = sHashGitSaved
                            oElement.FileNameServer = sGitFileNameSaved
                            Invoke(Sub()
                                       CurrentGrid().Refresh()
                                   End Sub)
                        End Try
                    Catch ex As Exception
                        ShowError(ex, ex.Message)
                    End Try
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes local data only after the warning dialog returns 1000. Any other result cancels the
    ''' delete.
    ''' </summary>
    Private Sub btDeleteLokal_Click(sender As Object, e As EventArgs) Handles btDeleteLokal.Click
        If ShowInfo(_T("Lokale Datenbank hinzufügen"),
                    _T("Achtung: Die Änderungen, die hier vorgenommen werden, gehen verloren!"),
                    Nothing, Nothing, {_T("Weiter"), _T("Abbrechen")}) = 1000 Then
            btDeleteLokal.StartAsyncClick()
        End If
    End Sub

End Class
