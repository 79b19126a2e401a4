' Manages transfer of configuration elements between the local system and a branch of a remote
' configuration repository. Switching the branch rebuilds the oGit client, clears all eight
' per-category element lists and reloads changes and log. FillData fills one category's bound list
' and can rewrite stored file paths for elements that fail to load. Helper functions map the
' selected tab to its list, config type and checked elements. Further actions compare local file
' hashes with repository hashes, recompute hashes, run a system configuration check and look for
' content records with more than one matching file row.
Imports eAgentur
Imports System.Net
Imports OutputPro
Imports garveLin.Fi
Imports mimevel
Imports mimevel.apiclient

Namespace Global.eAgentur
Partial Public Class frmConfigurationManagement
    Inherits frmManagedForm


    ''' <summary>
    ''' Does something only when switching is allowed and the selected key differs from the current
    ''' client's branch, so reselecting the same branch neither rebuilds the client nor reloads.
    ''' </summary>
    Private Sub comboBranch_SelectionChanged(sender As Object, e As EventArgs) Handles comboBranch.SelectedValueChanged

        If bSwitchBranchAllowed Then
            Dim oLicenseData = GetLicenseData()
            If oGit.Branch <> comboBranch.SelectedKey Then
                ' The repository owner comes from the database property, falling back to
                ' Settings.UID when that property is null or empty.
                oGit = New clGitlabApi(oLicenseData.ConfigurationApiUrl, oLicenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), comboBranch.SelectedKey, "customer")
                Try
                    ' The head request acts as an existence probe. A NotFound status makes the
                    ' branch get created and unprotected. Any other APIClientException is
                    ' swallowed and loading continues against the new client; other exception
                    ' types propagate.
                    oGit.GetRepositoryHead()
                Catch ex As APIClientException

                    If ex.StatusCode.HasValue Then
                        If ex.StatusCode.Value = HttpStatusCode.NotFound Then
                            oGit.CreateBranch()
                            oGit.UnprotectBranch()
                        End If
                    End If
                End Try

                ' All lists are cleared, not just the visible one, because every list was filled
                ' from the previous branch. The two async clicks then reload changes and log for
                ' the new branch.
                listElements.Clear()
                listProductElements.Clear()
                listAccountingElemments.Clear()
                listDalmeRiaElements.Clear()
                listDataBaseElements.Clear()
                listSettingElements.Clear()
                listCMSElements.Clear()
                listi18nElements.Clear()
                btGetChanges.StartAsyncClick()
                btLog.StartAsyncClick()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads one category's elements into its bound list. GetElements collects elements it cannot
    ''' handle into oElementList. The list update is marshaled through Invoke, so the call can come
    ''' from a worker thread.
    ''' </summary>
    Private Sub FillData(oConfigType As mdConfigurationManagement.enConfigType)

        Dim oElementList As clMassError(Of clConfigurationElement) = New clMassError(Of clConfigurationElement)

        Try

            ' The counter goes up for each load in progress and comes down on both the success and
            ' the failure path, so it returns to its earlier value whenever the Try block is left.
            nCurrentGetChanges += 1

            Dim colElements = mdConfigurationManagement.GetElements(DataBlock, Me, oConfigType, oElementList, oGit, ProgressBar.Progress, chkShowRenames.Checked)

            ' Skipped once the form is closed, so the form is not invoked after disposal; an
            ' ObjectDisposedException that still occurs is filtered out in the Catch.
            If Not bClosed Then Invoke(
                Sub()
                    ' The list is replaced as a whole, so a reload drops check marks set on
                    ' earlier entries.
                    With ElementList(oConfigType)
                        .Clear()
                        .AddRange(colElements)
                    End With

                End Sub)

            nCurrentGetChanges -= 1
        Catch ex As Exception
            ' Other failures are shown with the transfer-failed message; execution still continues
            ' into the error-element handling below.
            If Not TypeOf ex Is ObjectDisposedException Then ShowError(ex, _T("Die Übertragung ist fehlgeschlagen."), True)
            nCurrentGetChanges -= 1
        End Try

        If oElementList.HasErrors Then
            Try

                ' 05.05.2025: Durch einen Bug in den Rechnungsausgang-Scripten befinden sich in Einstellungen falsche Pfadangaben in den Datenfeldern
                ' Diese Funktion soll beim Systemupdate diese Feldeinstellungen automatisch korrigieren

                Dim colErrorElemets As New List(Of clRowData)

                For Each oElementErrored In oElementList.ErrorObjects
                    Dim colAllFileRows As New List(Of clRowData)
                    ' Each failed element's local row tree is flattened into the file rows it
                    ' contains, so a single element can yield several rows to correct.
                    GetAllFilesRowsOfRow(colAllFileRows, oElementErrored.GetLocalRow(DataBlock))

                    For Each oFileRow In colAllFileRows
                        ' The stored value of field "7Q801" is passed through four path helpers.
                        ' The row changes only when the result differs ignoring case; a value the
                        ' helpers leave unchanged yields equal strings and the row is skipped.
                        Dim strNewPath As String = MakeArchivePath(MakeExportPath(MakeReceiptPath(MakeCMSPath(oFileRow.FieldData("7Q801").ValueString))))
                        If Not strNewPath.EqualsCI(oFileRow.FieldData("7Q801").ValueString) Then
                            ' Der alte Pfad ist nicht gleich dem korrigierten Pfad, daher muss das Datenfeld geändert werden
                            oFileRow.SetFieldData("7Q801", strNewPath, False)
                            ' A corrected row also gets the table's default owner before it is
                            ' collected.
                            ChangeOwnerInConfigurationRow(oFileRow, xtbl.FI.Table.DefaultOwner())
                            ' These rows are clones made by GetAllFilesRowsOfRow, so the
                            ' corrections stay in memory until the bulk save below.
                            colErrorElemets.Add(oFileRow)
                        End If
                    Next
                Next

                If colErrorElemets.Count > 0 Then
                    Dim strCollectedPaths As String = ""

                    For Each oFileRow In colErrorElemets
                        ' The dialog lists the corrected paths after FixPath, one per line, with
                        ' the trailing line break trimmed next.
                        strCollectedPaths &= FixPath(oFileRow.FieldData("7Q801").ValueString) & vbNewLine
                    Next
                    strCollectedPaths = strCollectedPaths.TrimEnd()
                    Dim xUpdateBasePaths = ShowInfo(_T("Dateien mit festem Pfad hinterlegt"),
                                                    _T("Im Content-System sind Dateien ohne Pfad-Prefix hinterlegt. Sollen die Prefixe vom System gesetzt werden?"),
                                                    _T("Folgende Dateien sind betroffen:"),
                                                    strCollectedPaths,
                                                    {_T("Ja"), _T("Nein")})

                    ' Only a return value of 1000 saves. Any other value leaves the corrected
                    ' clones unsaved and falls through to the error dialog.
                    If xUpdateBasePaths = 1000 Then

                        Dim oRowBulk As New clRowObjectsBulk
                        For Each oFileRow In colErrorElemets
                            oFileRow.SaveBulk(oRowBulk)
                        Next
                        oRowBulk.Save(DataBlock)
                        ' After saving, FillData calls itself to reload the category. Exit Sub
                        ' skips this pass's error dialog, because the reload shows its own if
                        ' errors remain.
                        FillData(oConfigType)
                        Exit Sub
                    End If

                End If
            Catch ex As Exception
                ShowError(ex)
            End Try


            ' Reached when no path needed correcting, when the answer was not 1000, or when
            ' correcting threw.
            oElementList.ShowDialog(Me, "Folgende Elemente können nicht über das Konfigurationsmanagement übertragen werden.")

        End If

    End Sub


    ''' <summary>
    ''' Depth-first walk that collects every row with TableID "7Q", including the starting row. The
    ''' clone's SubRows are cleared so the collected entry holds no children, while the recursion
    ''' goes on over the original row's SubRows.
    ''' </summary>
    Private Sub GetAllFilesRowsOfRow(ByRef colCurrentFiles As List(Of clRowData), oRow As clRowData)

        If oRow.TableID = "7Q" Then
            Dim oCloneRow As clRowData = oRow.Clone
            oCloneRow.SubRows.Clear()
            colCurrentFiles.Add(oCloneRow)

        End If

        For Each oSubrow In oRow.SubRows
            GetAllFilesRowsOfRow(colCurrentFiles, oSubrow)
        Next

    End Sub

    Private Function CurrentGrid() As ucDataGridView

        ' The management tab gets a fresh empty grid so callers always receive an object. Other
        ' tabs return their first ucDataGridView, and First throws if a tab has none.
        If configTabs.SelectedTab Is tabManagement Then Return New ucDataGridView Else Return configTabs.SelectedTab.Controls.OfType(Of ucDataGridView).First

    End Function

    Private Function CurrentList() As clBindingListView(Of clConfigurationElement)

        ' Uses the same tab-to-list mapping as CheckedElements, and as ElementList by config type.
        ' A new tab must be added to all of them, or its data falls into the empty fallback list.
        If configTabs.SelectedTab Is tabSystemConfig Then
            Return listElements
        ElseIf configTabs.SelectedTab Is tabProductConfig Then
            Return listProductElements
        ElseIf configTabs.SelectedTab Is tabAccountingConfig Then
            Return listAccountingElemments
        ElseIf configTabs.SelectedTab Is tabDalmeRiaConfig Then
            Return listDalmeRiaElements
        ElseIf configTabs.SelectedTab Is tabDBConfig Then
            Return listDataBaseElements
        ElseIf configTabs.SelectedTab Is tabSettingsConfig Then
            Return listSettingElements
        ElseIf configTabs.SelectedTab Is tabCMSConfig Then
            Return listCMSElements
        ElseIf configTabs.SelectedTab Is tabi18nConfig Then
            Return listi18nElements
        Else
            ' An unknown tab gets a fresh list, so additions to it are not kept anywhere.
            Return New clBindingListView(Of clConfigurationElement)
        End If

    End Function

    Private Function ElementList(oConfigType As mdConfigurationManagement.enConfigType) As clBindingListView(Of clConfigurationElement)

        Select Case oConfigType
            Case mdConfigurationManagement.enConfigType.enSystemConfig
                Return listElements
            Case mdConfigurationManagement.enConfigType.enProductConfig
                Return listProductElements
            Case mdConfigurationManagement.enConfigType.enAccountingConfig
                Return listAccountingElemments
            Case mdConfigurationManagement.enConfigType.enAifConfig
                ' The DalmeRia list belongs to enAifConfig, the same pairing SelectedConfigType
                ' uses for tabDalmeRiaConfig.
                Return listDalmeRiaElements
            Case mdConfigurationManagement.enConfigType.enDataBaseConfig
                Return listDataBaseElements
            Case mdConfigurationManagement.enConfigType.enSettingsConfig
                Return listSettingElements
            Case mdConfigurationManagement.enConfigType.enCMSConfig
                Return listCMSElements
            Case mdConfigurationManagement.enConfigType.eni18nConfig
                Return listi18nElements
            Case Else
                Return New clBindingListView(Of clConfigurationElement)
        End Select


    End Function

    ''' <summary>
    ''' The management tab maps to enNone; any tab not listed maps to enWholeConfig.
    ''' </summary>
    Private Function SelectedConfigType() As mdConfigurationManagement.enConfigType

        If configTabs.SelectedTab Is tabSystemConfig Then
            Return mdConfigurationManagement.enConfigType.enSystemConfig
        ElseIf configTabs.SelectedTab Is tabProductConfig Then
            Return mdConfigurationManagement.enConfigType.enProductConfig
        ElseIf configTabs.SelectedTab Is tabAccountingConfig Then
            Return mdConfigurationManagement.enConfigType.enAccountingConfig
        ElseIf configTabs.SelectedTab Is tabDalmeRiaConfig Then
            Return mdConfigurationManagement.enConfigType.enAifConfig
        ElseIf configTabs.SelectedTab Is tabDBConfig Then
            Return mdConfigurationManagement.enConfigType.enDataBaseConfig
        ElseIf configTabs.SelectedTab Is tabSettingsConfig Then
            Return mdConfigurationManagement.enConfigType.enSettingsConfig
        ElseIf configTabs.SelectedTab Is tabCMSConfig Then
            Return mdConfigurationManagement.enConfigType.enCMSConfig
        ElseIf configTabs.SelectedTab Is tabi18nConfig Then
            Return mdConfigurationManagement.enConfigType.eni18nConfig
        ElseIf configTabs.SelectedTab Is tabManagement Then
            Return mdConfigurationManagement.enConfigType.enNone
        Else
            Return mdConfigurationManagement.enConfigType.enWholeConfig
        End If

    End Function

    ''' <summary>
    ''' Returns a new list of the Checked entries of the current tab's list, so callers can iterate
    ''' it while the bound list changes.
    ''' </summary>
    Private Function CheckedElements() As List(Of clConfigurationElement)

        If configTabs.SelectedTab Is tabSystemConfig Then
            Return listElements.Where(Function(oElement) oElement.Checked).ToList
        ElseIf configTabs.SelectedTab Is tabProductConfig Then
            Return listProductElements.Where(Function(oElement) oElement.Checked).ToList
        ElseIf configTabs.SelectedTab Is tabAccountingConfig Then
            Return listAccountingElemments.Where(Function(oElement) oElement.Checked).ToList
        ElseIf configTabs.SelectedTab Is tabDalmeRiaConfig Then
            Return listDalmeRiaElements.Where(Function(oElement) oElement.Checked).ToList
        ElseIf configTabs.SelectedTab Is tabDBConfig Then
            Return listDataBaseElements.Where(Function(oElement) oElement.Checked).ToList
        ElseIf configTabs.SelectedTab Is tabSettingsConfig Then
            Return listSettingElements.Where(Function(oElement) oElement.Checked).ToList
        ElseIf configTabs.SelectedTab Is tabCMSConfig Then
            Return listCMSElements.Where(Function(oElement) oElement.Checked).ToList
        ElseIf configTabs.SelectedTab Is tabi18nConfig Then
            Return listi18nElements.Where(Function(oElement) oElement.Checked).ToList
        Else
            Return New List(Of clConfigurationElement)
        End If

    End Function

    ''' <summary>
    ''' Checks each checked file element against the repository hash. It sorts problems into changed
    ''' files, missing archive files and missing file rows, and reports each group separately.
    ''' </summary>
    Private Sub CheckRealFileHashes()

        Dim colChangedFiles As New List(Of clConfigurationElement)
        Dim colFileDataNotFound As New List(Of clConfigurationElement)
        Dim colFileNotExists As New List(Of clConfigurationElement)

        ' The progress maximum counts checked elements that are files with both a local file name
        ' and a repository hash; the loop below applies the same filter. CheckedElements is read
        ' through Invoke because it reads the tab control.
        Using oProgress As New clProgressCallback(Invoke(Function() CheckedElements).Where(Function(oElement) oElement.IsFile AndAlso IsNotEmpty(oElement.FileNameLocal) AndAlso IsNotEmpty(oElement.HashGit)).Count)
            oProgress.ShowDialog(Me)
            oProgress.Message = _T("Überprüfe Dateien")
            oProgress.Start()
            Dim nCount As Integer = 0

            For Each oElement In Invoke(Function() CheckedElements).Where(Function(oCheckedElement) oCheckedElement.IsFile AndAlso IsNotEmpty(oCheckedElement.FileNameLocal) AndAlso IsNotEmpty(oCheckedElement.HashGit))
                If oProgress.UserTerminated Then Exit For
                nCount += 1
                oProgress.Message = _TF("Überprüfe Dateien {0}/{1}", nCount, oProgress.ProgressMax)

                ' 04.06.2025: Wenn IsFile noch im oElemnt drinnen war, aber sonst alle Dateidaten gelöscht waren, wurde nix gefunden
                ' Es wird überprüft, ob es die Datei gibt, und wenn ja, wird der Mismatch ausgegeben, andernfalls gibt es eine Fehlermeldung am Schluss

                Dim oFileRow = oElement.GetLocalRow(DataBlock)

                ' An element without a local row, or whose row is not in table "7Q", goes to the
                ' file-data-not-found group.
                If oFileRow IsNot Nothing AndAlso oFileRow.TableID = "7Q" Then
                    ' Datenfeldmäßiger Datei-Name
                    Dim strFilePath As String = FixPath(oFileRow.FieldData("7Q801").ValueString)

                    If Not clArchiveStorage.Exists(strFilePath) Then
                        colFileNotExists.Add(oElement)
                    Else
                        ' The computed hash is stored in HashLocal, so the element keeps it after
                        ' the check; a mismatch with HashGit marks the file as changed.
                        oElement.HashLocal = clGitlabApi.CalcBlobHash(clArchiveStorage.ReadAllBytes(strFilePath))
                        If oElement.HashGit <> oElement.HashLocal Then
                            colChangedFiles.Add(oElement)
                        End If
                    End If
                Else
                    colFileDataNotFound.Add(oElement)
                End If
                oProgress.Increment(1)
                ' Checking again after the increment lets a cancellation take effect before the
                ' next file is read.
                If oProgress.UserTerminated Then Exit For
            Next

        End Using

        If colChangedFiles.Count > 0 Then
            ShowInfo(_T("Abweichende Elemente gefunden"),
                    _T("Es wurden abweichende Elemente gefunden"),
                    _TF("Elemente:" & vbNewLine & "{0}", String.Join(vbNewLine, colChangedFiles.Select(Function(oDifferentElement) oDifferentElement.FileName).ToArray)))
        End If

        If colFileNotExists.Count > 0 Then
            ShowInfo(_T("Nicht existierende Dateien"),
                    _T("Es wurden Elemente gefunden, bei denen die Lokale Datei nicht existiert"),
                    _TF("Elemente:" & vbNewLine & "{0}", String.Join(vbNewLine, colFileNotExists.Select(Function(oNotExistingElement) oNotExistingElement.FileName).ToArray)))
        End If

        If colFileDataNotFound.Count > 0 Then
            ShowInfo(_T("Abweichende Elemente gefunden"),
                    _T("Es wurden Elemente gefunden, bei denen der Dateidatensatz nicht gefunden wurde"),
                    _TF("Elemente:" & vbNewLine & "{0}", String.Join(vbNewLine, colFileDataNotFound.Select(Function(oUnfoundFileData) oUnfoundFileData.FileName).ToArray)))
        End If

        ' The all-clear message appears only when all three groups are empty. After a cancellation
        ' it covers only the files checked so far.
        If colChangedFiles.Count = 0 AndAlso colFileNotExists.Count = 0 AndAlso colFileDataNotFound.Count = 0 Then
            ShowInfo(_T("Kein Element gefunden"), _T("Alle überprüften Dateien sind auf dem Konfigurationsstand vom Server."))
        End If

    End Sub

    Private Sub RecalcFileHashes()
        ' The progress maximum counts checked elements that are not files but have a local file
        ' name. After the records are updated, changes are reloaded by calling the click handler
        ' directly with Nothing.
        Using oProgress As New clProgressCallback(Invoke(Function() CheckedElements).Where(Function(oElement) Not oElement.IsFile AndAlso IsNotEmpty(oElement.FileNameLocal)).Count)
            oProgress.ShowDialog(Me)
            oProgress.Message = _T("Berechne FileHash")
            oProgress.Start()

            mdConfigurationManagement.UpdateConfigElementRecords(DataBlock, oProgress)
            btnGetChanges_AsyncClick(Nothing)
        End Using
    End Sub

    Private Sub CheckConfig()
        Dim strErrorMessages As String = String.Empty

        Using oProgress As New clProgressCallback(1)
            ' The error grid is cleared first, so a passing check leaves no stale errors on
            ' screen.
            dgvConfigErrors.DataSource = Nothing
            oProgress.ShowDialog(Me)
            oProgress.Message = _T("Überprüfe Systemkonfiguration")
            oProgress.Start()

            Dim oConfigCheck As New mdConfigurationManagement.clConfigCheck()
            ' Both compile flags must be set on the check object before CheckSystemConfiguration
            ' reads them.
            oConfigCheck.CompileNetScripts = chkCompileNetScripts.Value
            oConfigCheck.CompileJavaScripts = chkCompileJavaScripts.Value

            If mdConfigurationManagement.CheckSystemConfiguration(DataBlock, oConfigCheck, oProgress) Then
                ShowInfo(_T("Konfigurationscheck"), _T("Es wurden keine Inkonsistenzen festgestellt."))
            Else
                ShowInfo(_T("Konfigurationscheck"), _T("Es wurden Inkonsistenzen festgestellt. Nähere Details sind der Übersicht im Fenster."))
                ' On failure the collected errors are bound to the grid through a new binding
                ' list.
                Dim oListConfigErrors As New clBindingListView(Of mdConfigurationManagement.clConfigError)
                oListConfigErrors.AddRange(oConfigCheck.Errors)
                dgvConfigErrors.DataSource = oListConfigErrors

                strErrorMessages = String.Join(vbNewLine, oListConfigErrors.Select(Function(oConfigError) oConfigError.ErrorMessage).ToArray())
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Runs one data-consistency query, reports the offending records and then sets mbDataChecked
    ''' and mbDataOkay.
    ''' </summary>
    Private Sub CheckData()
        Dim bFehler As Boolean = False
        Dim strErrorMessages As String = ""

        ' Subquery that counts "7Q000" over file rows where "7Q809" is false and "7Q813" equals
        ' the outer query's "9S67Q". The comparison is built from real field names so that it ties
        ' to the outer row.
        Dim oCondition As clSQLQueryNew = New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
        oCondition.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7Q000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
        oCondition.Where.AddSimplePart("7Q809", False)
        oCondition.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap("7Q813").RealFieldName & " = " & FieldMap("9S67Q").RealFieldName))

        Dim oQuery As New clSQLQueryNew(xtbl.CS.Table, enSqlFlags.None)

        oQuery.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap("9S000"), "CS_ID"))
        oQuery.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap("9S67Q"), "CS_FileSequence"))
        oQuery.Fields.Add(New clSQLQueryNew.clSubQueryField(oCondition.GetSQL, "FileCount"))

        ' Only content records with a non-empty "9S67Q" are considered.
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9S67Q"))

        ' The outer SELECT is needed because SQL cannot filter on the FileCount alias in the WHERE
        ' of the same SELECT. A record with two matching file rows has FileCount 2 and is listed;
        ' with one it is not.
        Dim strQuery As String = "SELECT CS_ID, CS_FileSequence FROM (" & oQuery.GetSQL & ")temp WHERE FileCount > 1"

        Dim oDataTable As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(strQuery)
        bFehler = bFehler OrElse oDataTable.Rows.Count > 0

        If oDataTable.Rows.Count > 0 Then
            strErrorMessages &= _T("Es gibt zu Datensätzen vom Content-System Dateidatensätze mit zwei gültigen Dateien:") & vbNewLine
            For Each oRow As DataRow In oDataTable.Rows
                strErrorMessages &= _TF("CS_ID: {0}, Sequenz: {1}", oRow("CS_ID"), oRow("CS_FileSequence")) & vbNewLine
            Next
        End If

        If IsNotEmpty(strErrorMessages) Then
            ShowInfo(_T("Fehlerhafte Daten"), strErrorMessages)
        End If

        ' mbDataOkay is true exactly when the query returned no rows.
        mbDataChecked = True
        mbDataOkay = Not bFehler
    End Sub

End Class
End Namespace
