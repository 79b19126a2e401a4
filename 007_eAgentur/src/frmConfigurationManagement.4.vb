' Event handlers of the configuration management form that link GitLab commit history, the per-tab
' grids of local configuration elements and the default data. Selecting commits loads their
' changed files from GitLab page by page into listCommitedFiles. Checking files of chosen commits
' marks the matching elements in one tab's grid, and clicking a commit file jumps to the tab and
' row picked by its path prefix. The compare and set-standard handlers rebuild a default row for
' fieldmap or lookup-list elements, then either show a diff or replace the local lookup list
' inside one database transaction. The tab-change handler resets and re-enables search panels and
' buttons per tab, and loads changes when the current grid is empty.
Imports mimevel
Imports mimevel.tasksHelper


Imports eAgentur.gitlab.commit

Partial Public Class frmConfigurationManagement
    Inherits frmManagedForm

    ''' <summary>
    ''' Marks the configuration elements whose file names match non-deleted files of the chosen
    ''' commits, then switches to the tab holding the first match.
    ''' </summary>
    Private Sub btCheckFilesCommit_Click(sender As Object, e As EventArgs) Handles btCheckFilesCommit.Click
        Dim aSelectedCommits As New List(Of clGitLabCommitElement)

        ' Commits ticked in listCommits take priority; the grid selection is used only when
        ' nothing is ticked.
        aSelectedCommits.AddRange(listCommits.Where(Function(oCommit) oCommit.Checked = True))

        If aSelectedCommits.Count = 0 AndAlso lvCommits.SelectedRows IsNot Nothing AndAlso lvCommits.SelectedRows.Count > 0 Then
            For Each oRow As DataGridViewRow In lvCommits.SelectedRows
                aSelectedCommits.Add(DirectCast(oRow.DataBoundItem, clGitLabCommitElement))
            Next
        End If


        If aSelectedCommits.Count > 0 Then
            ' Once a tab has produced a match, only that tab is searched for all later files. For
            ' example, if file A is found in the product tab and file B exists only in the system
            ' tab, B is not marked, because the search for B is limited to the product tab.
            Dim oFirstVisibleTab As TabPage = Nothing

            For Each oCommit In aSelectedCommits
                If oCommit.Files.Count > 0 Then
                    For Each oFile In oCommit.Files
                        ' Deleted files are skipped, so a commit made only of deletions marks
                        ' nothing and leads to the info message below.
                        If Not oFile.Deleted Then
                            Dim oTheElement As clConfigurationElement = Nothing
                            For Each oTab As TabPage In configTabs.TabPages
                                If oFirstVisibleTab Is Nothing OrElse oFirstVisibleTab Is oTab Then
                                    ' Im Regelfall checken, ob es schon in den Entities ist
                                    If oFirstVisibleTab Is Nothing OrElse oFirstVisibleTab Is oTab Then
                                        ' Continue For here continues the tab loop, so tabs
                                        ' without a ucDataGridView are passed over.
                                        If Not oTab.Controls.OfType(Of ucDataGridView)().Any Then
                                            Continue For
                                        Else
                                            ' The cast chain expects the grid's DataSource to be a
                                            ' clBindingListView(Of clConfigurationElement) whose
                                            ' BaseList is a List, and the search runs on that base
                                            ' list rather than on the displayed rows.
                                            Dim aListElements = DirectCast(DirectCast(oTab.Controls.OfType(Of ucDataGridView).First.DataSource, clBindingListView(Of clConfigurationElement)).BaseList, List(Of clConfigurationElement))
                                            ' Find compares file names with plain string equality
                                            ' and returns the first match or Nothing.
                                            oTheElement = aListElements.Find(Function(oElement) oElement.FileName = oFile.FileName)
                                        End If
                                    End If

                                    If oTheElement IsNot Nothing Then
                                        If oFirstVisibleTab Is Nothing Then
                                            oFirstVisibleTab = oTab
                                        End If
                                        ' Only the Checked flag changes here; the refresh at the
                                        ' end of the handler makes the marks visible.
                                        oTheElement.Checked = True
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' A match exists only if at least one non-deleted file was found in some grid.
            If oFirstVisibleTab IsNot Nothing Then
                configTabs.SelectedTab = oFirstVisibleTab
            Else
                ' Hier sind es wohl vorwiegend Löschvorgänge. Muss dann angepasst werden
                ShowInfo(_T("", Nothing), _T("Es konnten keine ge&#228nderten Dateien im System gefunden werden. Um das Dokument in das System zu übernehmen, m&uuml;ssen Sie dieses entweder manuell &uuml;bernehmen, oder wenn es sich um eine L&ouml;schung handelt, die lokale Datei manuell l&ouml;schen.", Nothing), Nothing, Nothing, Nothing)
            End If
        Else
            ' Reached when no commit is ticked and no commit row is selected.
            mdTools.ShowHint(_T("Es wurden keine Commits ausgwählt", Nothing))

        End If

        ' Redraws whichever grid is current after the tab switch, so the new check marks appear.
        CurrentGrid.Refresh()
    End Sub

    ''' <summary>
    ''' Builds the default counterpart of the selected element and shows it in a diff against the
    ''' local XML. Fieldmap paths and lookup-list paths are handled, and each has its own way of
    ''' building the default row.
    ''' </summary>
    Private Sub btnCompareStandard_Click(sender As Object, e As EventArgs) Handles btnCompareStandard.Click
        If CurrentGrid().SelectedRow IsNot Nothing Then
            Try
                Dim oElement As clConfigurationElement = DirectCast(CurrentGrid().SelectedRow.DataBoundItem, clConfigurationElement)

                Dim oConfigRow As clRowData = Nothing
                ' The local row's key is what both branches use to find the default entry.
                Dim oLocalRow As clRowData = oElement.GetLocalRow(Me.DataBlock)

                If oElement.FileName.StartsWith("ixberen/config/fieldmap/t") Then
                    ' Für Fieldmaps neu bestimmen
                    oConfigRow = DefaultFieldmapEntryRow(oLocalRow.Key)
                    ' An empty default row makes the field count as customer-specific. Holding
                    ' Shift offers to delete it, otherwise only a notice appears, and the handler
                    ' leaves without a diff in both cases.
                    If oConfigRow.Status = clRowData.enRowStatus.enEmpty Then
                        ' Element ist zwar als Default vorhanden, kann aber trotzdem speziell angelegt sein. Entsprechend eine Warnung anzeigen
                        ' mit der Möglichkeit, dass Element zu kopieren
                        If mdTools.KeyIsDown(System.Windows.Forms.Keys.ShiftKey) Then
                            ' Button texts carry their result code after the pipe, so choosing the
                            ' first button returns 1000.
                            If ShowInfo(_T("Speziallfeld l&ouml;schen", Nothing), _T("Das lokale Feld <b>{0}</b> ist ein speziell f&uuml;r diesen Kunden angelegtes Feld. Bei der Aktualisierung wird das Feld komplett entfernt, so dass im Falle, dass evtl. darin gespeicherte Daten verloren gehen, z.B. bei Kunden-, Stammdaten etc.", Nothing), Nothing, Nothing, New String() {_T("Wirklich aktualisieren|1000", Nothing), _T("Abbrechen|2000", Nothing)}) = 1000 Then
                                ' The alter-table transaction is opened on the table named by
                                ' field 00804 of the local row and is disposed in Finally even if
                                ' the deletion throws.
                                Dim oAlterTable As clDataEngine.clAlterTablesTransaction = Me.DataBlock.DataEngine.BeginAlterTable(oLocalRow.FieldData("00804", Nothing).ValueString, Nothing)
                                Try
                                    oAlterTable.DeleteFieldMapField(oLocalRow.Key)
                                    ' Dropping the element from listElements removes it from the
                                    ' list once its field is deleted.
                                    listElements.Remove(oElement)
                                Finally
                                    If oAlterTable IsNot Nothing Then
                                        DirectCast(oAlterTable, IDisposable).Dispose()
                                    End If
                                End Try
                            End If
                        Else
                            ShowInfo(_T("Speziallfeld", Nothing), _T("Das lokale Feld <b>{0}</b> ist ein speziell f&uuml;r diesen Kunden angelegtes Feld. Bei der Aktualisierung wird das Feld komplett entfernt, so dass im Falle, dass evtl. darin gespeicherte Daten verloren gehen, z.B. bei Kunden-, Stammdaten etc.", Nothing), Nothing, Nothing, Nothing)
                        End If

                        Exit Sub
                    End If

                    ' Modify Fields
                    If mdTools.KeyIsDown(System.Windows.Forms.Keys.ShiftKey) Then
                        ' With Shift held, 1000 applies the defaults and removes the element
                        ' without a diff, and 3000 cancels. Choosing 2000, or not holding Shift,
                        ' falls through to the diff.
                        Select Case ShowInfo(_T("", Nothing), _T("Fehlende Standardwerte anpassen<b/>&uuml;bernehmen Sie die eventuell ge&#228nderten Standardwerte.", Nothing), Nothing, Nothing, New String() {_T("Wirklich aktualisieren|1000", Nothing), _T("Datensatz anzeigen|2000", Nothing), _T("Abbrechen|3000", Nothing)})
                            Case 1000
                                ' Fieldmap einspielen
                                Dim oEntry = mdGlobals.FieldMap.Item(oConfigRow.Key)
                                oEntry.UpdateWithDefaults(Me.DataBlock.ExecLayer)
                                listElements.Remove(oElement)
                                Exit Sub
                            Case 3000
                                Exit Sub
                        End Select
                    End If
                ElseIf oElement.FileName.StartsWith(mdConfigurationManagement.LookupBasePath) Then
                    ' Für Lookuplisten neu beschaffen
                    Dim oKey = oLocalRow.Key

                    ' Scans each default set for a table "79" row whose field 79000 equals the
                    ' local key. The first hit ends the inner loop, and the check below then ends
                    ' the outer loop, so later sets are never read.
                    For Each oDefaults In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb, False)
                        For Each oDefaultRow In oDefaults.Rows
                            If oDefaultRow.TableID = "79" Then
                                If oDefaultRow.FieldData("79000", Nothing).ValueString = oKey Then
                                    ' Element gefunden
                                    oConfigRow = mdConfigurationManagement.ChangeOwnerInConfigurationRow(oDefaultRow, "configuration")
                                    Exit For
                                End If
                            End If
                        Next

                        If oConfigRow IsNot Nothing Then
                            Exit For
                        End If
                    Next
                    ' Without a default header row there is nothing to compare against, so the
                    ' user is told and no diff opens.
                    If oConfigRow Is Nothing Then
                        ShowInfo(_T("", Nothing), _T("Die Nachschlagsliste <b>{0}</b> existiert nicht in den Default-Daten. Bitte &uuml;berpr&uuml;fen Sie, ob diese Liste wirklich mit diesem Namen vorhanden ist oder ob das Element f&uuml;r Ihren Kunden erzeugt wurde.", Nothing), Nothing, Nothing, Nothing)
                        Exit Sub
                    End If

                    ' Remove all existing sublines
                    oConfigRow.SubRows.Clear()

                    ' Add missing bool fields
                    For Each oBoolField In oConfigRow.Table.Fields.Where(Function(oTestField) oTestField.FieldType = enFieldType.enBool)
                        ' Every bool field of the table that the row lacks is set to False, so the
                        ' default side lists bool fields explicitly instead of leaving them out.
                        If Not oConfigRow.ContainsField(oBoolField) Then
                            oConfigRow.SetFieldData(oBoolField, False)
                        End If
                    Next

                    ' Add all sublines
                    For Each oDefaults In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb, False)
                        ' The defaults are loaded again and every set is scanned with no early
                        ' exit. Each table "73" row whose field 73679 equals the key becomes a sub
                        ' row, in the order it is met.
                        For Each oDefaultRow In oDefaults.Rows
                            If oDefaultRow.TableID = "73" Then
                                If oDefaultRow.FieldData("73679", Nothing).ValueString = oKey Then
                                    ' Element gefunden
                                    ' Add missing bool fields
                                    For Each oBoolField In oDefaultRow.Table.Fields.Where(Function(oTestField) oTestField.FieldType = enFieldType.enBool)
                                        ' Bool fields of each sub row are filled with False in the
                                        ' same way as for the header row.
                                        If Not oDefaultRow.ContainsField(oBoolField) Then
                                            oDefaultRow.SetFieldData(oBoolField, False)
                                        End If
                                    Next

                                    oConfigRow.SubRows.Add(mdConfigurationManagement.ChangeOwnerInConfigurationRow(oDefaultRow, "configuration"))
                                End If
                            End If
                        Next
                    Next
                End If

                ' Any exception in this handler, including one from the diff, goes to
                ' SilentlyIgnoreException, so the user sees no error message.
                ShowDiffer(oElement.GetLocalXML(Nothing), oConfigRow.ToConfigXML, "xml", "Lokale Daten", "Default", False)

            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the local lookup list of the selected element with its default version. The default
    ''' row is looked up by table "79" and field 79000 whatever the element's path, and the
    ''' selection handler enables this button only for lookup-list paths.
    ''' </summary>
    Private Sub btnSetStandard_Click(sender As Object, e As EventArgs) Handles btnSetStandard.Click
        If CurrentGrid().SelectedRow IsNot Nothing Then
            Try
                Dim oElement As clConfigurationElement = DirectCast(CurrentGrid().SelectedRow.DataBoundItem, clConfigurationElement)
                Dim oConfigRow As clRowData = Nothing
                ' The original key is read before anything changes, and it drives the default
                ' search, the delete and the reload afterwards.
                Dim sOriginalKey = oElement.GetLocalRow(Me.DataBlock).Key

                ' Für Lookuplisten neu beschaffen
                For Each oDefaults In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb, False)
                    For Each oDefaultRow In oDefaults.Rows
                        If oDefaultRow.TableID = "79" Then
                            If oDefaultRow.FieldData("79000", Nothing).ValueString = sOriginalKey Then
                                ' Element gefunden
                                oConfigRow = mdConfigurationManagement.ChangeOwnerInConfigurationRow(oDefaultRow, "configuration")
                                Exit For
                            End If
                        End If
                    Next

                    If oConfigRow IsNot Nothing Then
                        Exit For
                    End If
                Next
                If oConfigRow Is Nothing Then
                    ShowInfo(_T("", Nothing), _T("Die Nachschlagsliste <b>{0}</b> existiert nicht in den Default-Daten. Bitte &uuml;berpr&uuml;fen Sie, ob diese Liste wirklich mit diesem Namen vorhanden ist oder ob das Element f&uuml;r Ihren Kunden erzeugt wurde.", Nothing), Nothing, Nothing, Nothing)
                    Exit Sub
                End If

                ' _TF puts the key into the confirmation text; only 1000 goes on to change data.
                Dim oResult As Integer = ShowInfo(_T("Standardwerte setzen", Nothing), _TF("Soll die Lookupliste {0} wirklich auf die Standardwerte gesetzt werden ?", sOriginalKey), _T("Sicherheitswarnung", Nothing), Nothing, New String() {_T("Ja, wirklich aktualisieren", Nothing) & "|1000", _T("Nein, Aktion abbrechen", Nothing) & "|2000"})

                If oResult = 1000 Then
                    ' CheckedElements runs through Invoke on the form's thread. The number of
                    ' checked file elements that have both a local file name and a git hash is
                    ' only the starting progress count, because ProgressMax is set again below.
                    Dim aElements = Invoke(Function() CheckedElements())
                    Using oCallBack As New clProgressCallback(aElements.Where(Function(oCheckedElement) oCheckedElement.IsFile AndAlso mdTools.IsNotEmpty(oCheckedElement.FileNameLocal) AndAlso mdTools.IsNotEmpty(oCheckedElement.HashGit)).Count)
                        oCallBack.ShowDialog(Me)
                        oCallBack.Message = _T("Sie aktualisieren die Daten der Nachschlagliste. Bitte warten Sie einen kurzen Moment", Nothing)
                        oCallBack.Start()
                        ' The maximum depends on the lookup list size; for example, a list with 5
                        ' entries gives 3 + 5 = 8.
                        oCallBack.ProgressMax = 3 + oConfigRow.SubRows.Count

                        ' The delete and all saves share one transaction. Any exception rolls it
                        ' back, so the old list is restored if a save fails, and the Catch shows
                        ' nothing to the user.
                        Try
                            ' Wir müssen die Identity Insert-Constraints vernachlässigen, da es sich um den selben Datensatz vorher handeln muss
                            Me.DataBlock.ExecLayer.TryBeginTrans()

                            ' Delete Local Table
                            Me.DataBlock.QueryRow(New clRowIdentifier(sOriginalKey, eAgentur.xtbl.LG.Table), False).Delete(Me.DataBlock)
                            oCallBack.Increment(1, _T("Standarddaten auf lokale Datenbank kopieren...", Nothing))

                            ' Hier das Feld Änderungen erkennen
                            oConfigRow.Status = clRowData.enRowStatus.enPreparedForAdding
                            ' Marking the row as prepared for adding makes Save insert it anew
                            ' under the LG table's default owner, while sub rows below use the LL
                            ' table's default owner.
                            clDefaultEntries.Save(Me.DataBlock, oConfigRow, xtbl.LG.Table.DefaultOwner())

                            ' Add all SubLines
                            Dim iCount = 1
                            For Each oSubRow In oConfigRow.SubRows
                                oCallBack.Increment(1, _TF("Aktualisiere Nachschlagslisteneintrag {0}/{1}", iCount, oConfigRow.SubRows.Count))
                                iCount += 1
                                ' Nothing entries are skipped but still advance the counter and
                                ' the progress.
                                If oSubRow IsNot Nothing Then
                                    oSubRow.Status = clRowData.enRowStatus.enPreparedForAdding
                                    clDefaultEntries.Save(Me.DataBlock, oSubRow, xtbl.LL.Table.DefaultOwner())
                                End If
                            Next

                            ' Hole die neue Config-Zeile aus der Datenbank. Könnte ein Trigger sie doch verändern
                            Dim oNewConfigSql As New clSQLQueryNew(xtbl.LG.Table, enSqlFlags.None)
                            ' The new state is read back from the database by joining LG with LL
                            ' and filtering field 79000 on the original key.
                            oNewConfigSql.From.AddTable(xtbl.LL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                            oNewConfigSql.Where.AddSimplePart("79000", sOriginalKey)

                            Dim oLocalRow As clRowData = Nothing

                            ' Only the first hierarchical row is used. If the query returns none,
                            ' the element's local row is set to Nothing.
                            Dim aLocalConfigRows = oNewConfigSql.GetHierarchicalRowDataList(Me.DataBlock)
                            If aLocalConfigRows.Count > 0 Then
                                oLocalRow = mdConfigurationManagement.ChangeOwnerInConfigurationRow(aLocalConfigRows(0), "configuration")
                            End If
                            oCallBack.Increment(1, _T("", Nothing))

                            oElement.SetLocalRow(oLocalRow)
                            oElement.HashLocal = Nothing

                            ' The grid refresh runs on the form's thread through Invoke and
                            ' happens before the commit.
                            Invoke(Sub()
                                       CurrentGrid.Refresh()
                                   End Sub)

                            Me.DataBlock.ExecLayer.CommitTrans()
                        Catch ex As Exception
                            Me.DataBlock.ExecLayer.RollbackTransIfTransRunning()
                        End Try
                    End Using
                End If

            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Wait blocks the UI thread until the remove task has finished.
    ''' </summary>
    Private Sub btnRemoveDefaultForms_Click(sender As Object, e As EventArgs) Handles btnRemoveDefaultForms.Click
        RemoveDefaultFormsAsync.Wait()
    End Sub


    Private Sub AllCommits_CheckedChanged(sender As Object, e As EventArgs) Handles AllCommits.CheckedChanged
        ' Toggling between all commits and a filtered view reloads the commit log by starting the
        ' log button's asynchronous click.
        btLog.StartAsyncClick()
    End Sub

    Private Sub btClearFilter_Click(sender As Object, e As EventArgs) Handles btClearFilter.Click
        ' Clears both date bounds of the commit filter without reloading the log.
        txtCommitFrom.DateValue = Nothing
        txtCommitTo.DateValue = Nothing
    End Sub

    ''' <summary>
    ''' Shared by the database and system grids. Comparing is enabled for fieldmap or lookup-list
    ''' paths, and setting the standard for lookup-list paths only. When the element has no local
    ''' file name, comparing is disabled and the set-standard button keeps its previous state.
    ''' </summary>
    Private Sub lvSystemChanges_SelectionChanged(sender As Object, e As EventArgs) Handles lvDataBaseChanges.SelectionChanged, lvSystemChanges.SelectionChanged
        If TypeOf sender Is ucDataGridView Then
            Dim oGrid As ucDataGridView = TryCast(sender, ucDataGridView)
            If oGrid.SelectedRow IsNot Nothing Then
                Try
                    Dim oElement As clConfigurationElement = DirectCast(oGrid.SelectedRow.DataBoundItem, clConfigurationElement)
                    If mdTools.IsEmpty(oElement.FileNameLocal) Then
                        btnCompareStandard.Enabled = False
                    Else
                        btnCompareStandard.Enabled = oElement.FileName.StartsWith("ixberen/config/fieldmap/t") OrElse oElement.FileName.StartsWith(mdConfigurationManagement.LookupBasePath)
                        btnSetStandard.Enabled = oElement.FileName.StartsWith(mdConfigurationManagement.LookupBasePath)
                    End If
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            End If
        End If
    End Sub


    Private Sub lvCommits_SelectionChanged(sender As Object, e As EventArgs) Handles lvCommits.SelectionChanged
        If lvCommits.SelectedRows IsNot Nothing Then
            Try
                ' bOnGetCommits stays True while listCommitedFiles is rebuilt, and the Finally
                ' resets it even when loading fails.
                bOnGetCommits = True
                listCommitedFiles.Clear()
                For Each oRow As DataGridViewRow In lvCommits.SelectedRows
                    Dim oItem As clGitLabCommitElement = DirectCast(oRow.DataBoundItem, clGitLabCommitElement)
                    ' With several rows selected, the comment box ends up showing the message of
                    ' the last row processed.
                    txtCommitComment.Data = oItem.RealMessage
                    ' Files are fetched once per commit and kept in oItem.Files, so selecting the
                    ' same commit again reuses them without calling GitLab.
                    If oItem.Files.Count = 0 Then
                        ' Diff lesen
                        Dim iCount = 1
                        Dim oDiffs As mimevel.apiclient.gitlab.commit.diff.Response()
                        Do
                            ' Diff pages are requested from page 1 upward until a page comes back
                            ' empty. For example, with pages of 20 entries a commit with 45
                            ' changed files returns 20, 20 and 5 entries, and page 4 is empty and
                            ' ends the loop.
                            oDiffs = oGit.GetDiff(oItem.Sha, iCount)

                            For Each diff In oDiffs
                                ' Each entry keeps the diff's new path together with its new-file
                                ' and deleted-file flags.
                                oItem.Files.Add(New clGitLabCommitedFile(diff.new_path, diff.new_file, diff.deleted_file))
                            Next
                            iCount += 1

                        Loop Until oDiffs.Length = 0
                    End If

                    ' Files of all selected commits are appended one after another, so a file
                    ' changed in two selected commits appears twice.
                    listCommitedFiles.AddRange(oItem.Files)
                Next

                lvCommitFiles.AutoFitColumns()
                bOnGetCommits = False
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            Finally
                bOnGetCommits = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Jumps from a clicked commit file to its configuration row. Nothing happens while
    ''' CommitFileSelectionEnabled is off, or for header cells, whose row or column index is -1.
    ''' </summary>
    Private Sub lvCommitFiles_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles lvCommitFiles.CellClick
        If CommitFileSelectionEnabled Then
            If lvCommitFiles.SelectedRow IsNot Nothing Then
                If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 Then

                    Dim oFile As clGitLabCommitedFile = DirectCast(lvCommitFiles.SelectedRow.DataBoundItem, clGitLabCommitedFile)
                    Dim oTab As TabPage = Nothing
                    Dim oGrid As ucDataGridView = Nothing

                    ' The order of these checks decides the tab. "/cms/" matches anywhere in the
                    ' path and is tested first, so a CMS path under a settings folder opens the
                    ' CMS tab, and any path matching no prefix goes to the system tab.
                    If oFile.FileName.Contains("/cms/") Then
                        oTab = tabCMSConfig
                        oGrid = lvCMSChanges
                    ElseIf oFile.FileName.StartsWith("ixberen/config/settings/") Then
                        oTab = tabSettingsConfig
                        oGrid = lvSettingChanges
                    ElseIf oFile.FileName.StartsWith("ixberen/product/") Then
                        oTab = tabProductConfig
                        oGrid = lvProductChanges
                    ElseIf oFile.FileName.StartsWith("ixberen/accounting/") Then
                        oTab = tabAccountingConfig
                        oGrid = lvAccountingChanges
                    ElseIf oFile.FileName.StartsWith("dalmeRia/") Then
                        oTab = tabDalmeRiaConfig
                        oGrid = lvDalmeRiaChanges
                    ElseIf oFile.FileName.StartsWith("ixberen/config/fieldmap/t") Then
                        oTab = tabDBConfig
                        oGrid = lvDataBaseChanges
                    ElseIf oFile.FileName.StartsWith("ixberen/language") Then
                        oTab = tabi18nConfig
                        oGrid = lvi18nChanges
                    Else
                        ' Der Rest
                        oTab = tabSystemConfig
                        oGrid = lvSystemChanges
                    End If

                    ' Im Regelfall checken, ob es schon in den Entities ist
                    If Not oFile.Deleted Then
                        If oTab IsNot Nothing AndAlso oGrid IsNot Nothing Then
                            configTabs.SelectTab(oTab)
                            For Each oRow As DataGridViewRow In oGrid.Rows
                                ' Unlike the marking handler above, this match ignores case.
                                If DirectCast(oRow.DataBoundItem, clConfigurationElement).FileName.EqualsCI(oFile.FileName) Then
                                    oGrid.SelectedRow = oRow
                                    oGrid.ScrollToSelection()
                                    Exit Sub
                                End If
                            Next
                        End If
                        ' Shown only for non-deleted files whose row was not found; clicking a
                        ' deleted file does nothing.
                        mdTools.ShowError(_T("Die zur Commitdatei gehörende Konfigurationsdatei konnte nicht gefunden werden. Die Zuordnung einer genauen Zeile ist nicht immer so ganz einfach und muss deshalb manuell überprüft und evtl. ausgeführt werden.", Nothing))
                    End If


                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' On close, any running progress is stopped, bClosed is set and the held lock action is
    ''' released.
    ''' </summary>
    Private Sub frmConfigurationManagement_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Me.ProgressBar.cmdStop.PerformClick()
        Me.bClosed = True
        Me.mLockAction.ReleaseAction()
    End Sub

    ''' <summary>
    ''' Every search panel and tab-specific button is first reset to its default, and then only the
    ''' controls of the selected tab are switched back on.
    ''' </summary>
    Private Sub configTabs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles configTabs.SelectedIndexChanged
        Me.SearchSystemItems.Visible = False
        Me.SearchProductItems.Visible = False
        Me.SearchAccountingItems.Visible = False
        Me.SearchDalmeRiaItems.Visible = False
        Me.SearchCMSItems.Visible = False
        Me.SearchDataBaseItems.Visible = False
        Me.SearchSettingItems.Visible = False
        Me.Searchi18nItems.Visible = False
        Me.btnRemoveDefaultForms.Enabled = False
        Me.btnRemoveDefaultForms.Visible = False
        btDiff.Enabled = True
        btGetChanges.Enabled = True
        btCheckAll.Enabled = True
        btUncheckAll.Enabled = True
        chkShowRenames.Visible = True
        AddOnWebserver.Visible = False
        btnCompareStandard.Visible = False

        If Me.configTabs.SelectedTab Is Me.tabSystemConfig Then
            Me.SearchSystemItems.Visible = True
            btnCompareStandard.Visible = True
            Me.btnRemoveDefaultForms.Enabled = True
            Me.btnRemoveDefaultForms.Visible = True
        ElseIf Me.configTabs.SelectedTab Is Me.tabProductConfig Then
            Me.SearchProductItems.Visible = True
            Me.AddOnWebserver.Visible = True
        ElseIf Me.configTabs.SelectedTab Is Me.tabAccountingConfig Then
            Me.SearchAccountingItems.Visible = True
        ElseIf Me.configTabs.SelectedTab Is Me.tabDalmeRiaConfig Then
            Me.SearchDalmeRiaItems.Visible = True
        ElseIf Me.configTabs.SelectedTab Is Me.tabCMSConfig Then
            Me.SearchCMSItems.Visible = True
        ElseIf Me.configTabs.SelectedTab Is Me.tabDBConfig Then
            Me.SearchDataBaseItems.Visible = True
            btnCompareStandard.Visible = True
        ElseIf Me.configTabs.SelectedTab Is Me.tabSettingsConfig Then
            Me.SearchSettingItems.Visible = True
        ElseIf Me.configTabs.SelectedTab Is Me.tabi18nConfig Then
            Me.Searchi18nItems.Visible = True
        ElseIf Me.configTabs.SelectedTab Is Me.tabManagement Then
            Me.groupCommit.Enabled = False
            Me.groupPull.Enabled = False
            Me.groupLocalChanges.Enabled = False
            Me.frmPowerFunctions.Enabled = False
            btDiff.Enabled = False
            btGetChanges.Enabled = False
            btCheckAll.Enabled = False
            btUncheckAll.Enabled = False
            chkShowRenames.Visible = False
            Exit Sub
        End If
        Me.groupCommit.Enabled = True
        Me.groupPull.Enabled = True
        Me.groupLocalChanges.Enabled = True
        Me.frmPowerFunctions.Enabled = True

        Me.CurrentGrid.Refresh()

        ' An empty grid on a configuration tab triggers loading of the changes, so the first visit
        ' to a tab fills it without a click.
        If Me.CurrentGrid.Rows.Count = 0 Then
            btnGetChanges_AsyncClick(sender)
        End If
    End Sub

End Class
