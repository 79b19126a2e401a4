' Lets the user create a full or differential backup of selected tables, or restore a full or
' incremental backup from a zip file, with the mode picked in a prompt when the form loads. OnLoad
' sets the mode and hides the create-only controls in the restore modes. The part list (built from
' the database, or read from a chosen backup file) is shown in GridBackupItems, where the user
' ticks tables, filters them and sees a size estimate. The execute button then dispatches on the
' stored mode to the matching backup or restore routine. Differential backups are tied to named
' target systems, whose last export dates are kept as settings rows.
Partial Public Class frmBackupDB
    Inherits frmManagedForm
    ''' <summary>
    ''' Used to decide which Mode to Run
    ''' </summary>
    Public Enum BackupMode
        ''' <summary>
        ''' Chosen by the 2000 answer of the load prompt and also the field's default, so restore is
        ''' assumed until OnLoad decides otherwise.
        ''' </summary>
        apply
        ''' <summary>
        ''' Chosen by the 1000 answer; the only mode that shows the target, type and contents-file
        ''' controls.
        ''' </summary>
        create
        ''' <summary>
        ''' Chosen by the 3000 answer, which is offered only outside a PRODUCTION environment.
        ''' </summary>
        applyPatch
    End Enum
    ''' <summary>
    ''' Set once in OnLoad and read by every execute handler and by FillTableList to pick its
    ''' behaviour.
    ''' </summary>
    Private moBackupMode As BackupMode = BackupMode.apply
    ''' <summary>
    ''' Filled when a backup file is read in a restore mode; it is closed in the Closing handler and
    ''' is Nothing in create mode.
    ''' </summary>
    Private moRestoreBackupInfo As clBackupRestore.clRestore = Nothing
    ''' <summary>
    ''' Holds the full, unfiltered part list; the grid may show a filtered copy, but both lists hold
    ''' the same part objects.
    ''' </summary>
    Private moBackupOrRestoreParts As clBindingListView(Of clBackupRestore.BackupPart)
    ''' <summary>
    ''' Gets the single shared form instance, passing the data engine on as the constructor
    ''' argument.
    ''' </summary>
    Public Shared Function GetInstance(ByVal oDataEngine As clDataEngine) As frmBackupDB
        Dim copyForm As frmBackupDB
        copyForm = GetSingletonFormInstance(GetType(frmBackupDB), New Object() {oDataEngine}, True)

        Return copyForm
    End Function

    Public Sub New()
        MyBase.New()
        'This call is required by the designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' Used with a data block; only this constructor marks the form as initialized.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock, True)
        'This call is required by the designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        Initialized = True
    End Sub

    ''' <summary>
    ''' Loads icons, asks for the mode and lays out the form for it; a cancelled or unknown answer
    ''' closes the form before any further setup.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        btCheckAll.Image = mimevel.res.Instances.Image("check_checked_16")
        btUnCheckAll.Image = mimevel.res.Instances.Image("check_unchecked_16")
        btCheckAllConfigTables.Image = mimevel.res.Instances.Image("check_checked_16")
        btUnCheckAllConfigTables.Image = mimevel.res.Instances.Image("check_unchecked_16")
        btCheckAllLogTables.Image = mimevel.res.Instances.Image("check_checked_16")
        btUnCheckAllLogTables.Image = mimevel.res.Instances.Image("check_unchecked_16")

        TranslateControl(Me)

        SetTitle(_T("Backup von einzelnen Tabellen", Nothing))

        chkCreateContentsFile.Checked = MakeBool(GetSetting("Backup_CreateContentsFile", False, ""))

        chkTypeEncrypted.Checked = True

        Dim BackupOptions As String()
        ' The ShowInfo answer is the code given to _Option, so 1000/2000/3000 select a mode and
        ' 9000 falls to the closing branch.
        If Settings.DBProps.Environment <> enEnvironmentType.PRODUCTION Then
            BackupOptions = {_Option("Backup erstellen", 1000), _Option("Backup importieren", 2000), _Option("Aktualisierung für Testsystem importieren", 3000), _Option("Abbrechen", 9000)}
        Else
            BackupOptions = {_Option("Backup erstellen", 1000), _Option("Backup importieren", 2000), _Option("Abbrechen", 9000)}
        End If
        Dim x As Integer = ShowInfo(_T("Backup erstellen oder anwenden?", Nothing), _T("Möchten Sie ein Backup erstellen oder importieren?", Nothing), Nothing, Nothing, BackupOptions)
        If x = 1000 Then
            moBackupMode = BackupMode.create
        ElseIf x = 2000 Then
            moBackupMode = BackupMode.apply
        ElseIf x = 3000 Then
            moBackupMode = BackupMode.applyPatch
        Else
            Me.Close()
            Return
        End If

        If moBackupMode <> BackupMode.create Then
            frmPartialBackup.Visible = False
            cboBackupTarget.Visible = False
            btnAddBackUpTarget.Visible = False
            btnDeleteBackUpTarget.Visible = False
            lblBackupTarget.Visible = False

            grpBackupType.Visible = False
            chkCreateContentsFile.Visible = False
            ' In restore modes the execute button moves into the space of the hidden type group,
            ' and the info label is placed 3 pixels below it.
            cmdBtnExecute.Location = grpBackupType.Location

            cmdBtnExecute1.Visible = False
            lblInfo.Location = New Point(lblInfo.Location.X, cmdBtnExecute.Location.Y + cmdBtnExecute.Size.Height + 3)
        End If

        If moBackupMode = BackupMode.create Then
            ' Only create mode passes on to the base OnLoad; in the apply mode the grid is filled
            ' from the chosen file by cmdLoadBackupInfoFromFileSystem.
            MyBase.OnLoad(e)
            cmdBtnExecute.Caption = _T("Backup erstellen", Nothing)
            btnAddBackUpTarget.Image = IconStore.GetImage("add", 16, clIconStore.enIconState.NormalIcon)
            btnDeleteBackUpTarget.Image = IconStore.GetImage("delete", 16, clIconStore.enIconState.NormalIcon)
            FillComboBackupTarget()
        Else
            If moBackupMode = BackupMode.apply Then
                cmdBtnExecute.Caption = _T("Backup einspielen", Nothing)
                cmdLoadBackupInfoFromFileSystem()
            Else
                cmdBtnExecute.Caption = _T("Inkrementelles Backup einspielen", Nothing)
            End If
        End If

        Me.DataBlock.FillControlList(cboConfigType, Nothing)
        ' Drops any config-type entry whose key converts to -1, so that entry cannot be selected
        ' for the config check buttons.
        cboConfigType.Items.RemoveAll(Function(oRow As clRowData) MakeInt(oRow.Key) = -1)
    End Sub

    ''' <summary>
    ''' Binds the part list to the grid and returns False when there is none, which makes the Load
    ''' handler close the form.
    ''' </summary>
    Private Function FillTableList() As Boolean
        If moBackupOrRestoreParts Is Nothing Then
            Return False
        End If

        ' Log tables start unticked, so they are left out unless the user ticks them.
        For Each part In moBackupOrRestoreParts
            If part.TableID.IsAnyOf(clBackupRestore.LogTableIDs) Then
                part.Checked = False
            End If
        Next

        GridBackupItems.DataSource = moBackupOrRestoreParts
        If moBackupMode = BackupMode.apply OrElse moBackupMode = BackupMode.applyPatch Then
            ' Restore lists have no row count to show; a missing Count column is ignored.
            Try
                GridBackupItems.Columns("Count").Visible = False
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' Anonymised wins when both boxes are ticked, and with neither ticked the result is still
    ''' anonymised.
    ''' </summary>
    Private Function GetBackupType() As clBackupRestore.enBackupType
        If chkTypeAnonymised.Checked Then
            Return clBackupRestore.enBackupType.enAnonymised
        End If

        If chkTypeEncrypted.Checked Then
            Return clBackupRestore.enBackupType.enEncrypted
        End If

        Return clBackupRestore.enBackupType.enAnonymised
    End Function
    ''' <summary>
    ''' Returns whatever the grid shows, which is the filtered list while a filter is active, so
    ''' check buttons and CreateBackup act only on the visible parts.
    ''' </summary>
    Private Function GetCurrentBackupList() As clBindingListView(Of clBackupRestore.BackupPart)
        Return GridBackupItems.DataSource
    End Function
    ''' <summary>
    ''' Builds the part list from the current database with a progress dialog sized to the number of
    ''' entries in TableMap.
    ''' </summary>
    Private Sub frmBackupDB_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load
        Using oProgress As New clProgressCallback(1)
            oProgress.ProgressMax = TableMap.Count
            oProgress.Start()
            oProgress.ShowDialog(Me)

            moBackupOrRestoreParts = clBackupRestore.CreateBackupList(DataBlock, oProgress, True)

            If FillTableList() = False Then
                Me.Close()
            End If
            RecalcSize()
        End Using
    End Sub

    ''' <summary>
    ''' Releases the restore info opened from a backup file when the form closes.
    ''' </summary>
    Private Sub frmBackupDB_Close(ByVal Sender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Closing
        If moRestoreBackupInfo IsNot Nothing Then
            moRestoreBackupInfo.Close()
        End If
    End Sub
    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBtnExecute.Click
        cmdBtnExecute.StartAsyncClick()
    End Sub

    ''' <summary>
    ''' Dispatches on the mode chosen at load: create backs up, applyPatch restores incrementally,
    ''' and the apply mode runs a full restore.
    ''' </summary>
    Private Sub cmdStart_AsyncClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBtnExecute.Click
        If moBackupMode = BackupMode.create Then
            Me.CreateBackup()
        Else
            If moBackupMode = BackupMode.applyPatch Then
                Me.ApplyBackupIncremental()
            Else
                ApplyBackup()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a differential backup for the selected target; the date sent decides between a
    ''' differential and an initial backup.
    ''' </summary>
    Private Sub cmdBtnExecute1_AsyncClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBtnExecute1.Click
        If moBackupMode = BackupMode.create Then
            If IsEmpty(cboBackupTarget.SelectedKey) Then
                ShowHint(_T("Es muss ein Ziel-System ausgewählt sein", Nothing))
                Exit Sub
            End If

            Dim value As Date? = Nothing
            ' A free timestamp needs an entered date; otherwise, with "last run" ticked, the
            ' stored date of the target is used even if it is empty, and with neither ticked the
            ' date stays Nothing, which leads to an initial backup.
            If chkFreeTimeStamp.Checked Then
                If txtBackUpDate.DateValue.HasValue = False Then
                    ShowHint(_T("Es muss ein Datum ausgewählt sein", Nothing))
                    Exit Sub
                End If
                value = txtBackUpDate.DateValue
            Else
                If chkLastRun.Checked Then
                    value = txtLastBackupDate.DateValue
                End If
            End If
            CreateDiffPatchBackup(value, cboBackupTarget.SelectedKey)
        End If
    End Sub

    ''' <summary>
    ''' Asks for password and file first, so cancelling either leaves without writing; any failure
    ''' in the run shows one generic error without the exception details.
    ''' </summary>
    Private Sub CreateBackup()

        Try
            Dim strPassword As String = String.Empty
            If Not AskPWD(strPassword) Then
                Exit Sub
            End If

            Dim strFiles As New List(Of String)

            Dim strFileName As String = AskBackupFileName()
            If IsEmpty(strFileName) Then
                Exit Sub
            End If

            Dim oBackupList As clBindingListView(Of clBackupRestore.BackupPart) = GetCurrentBackupList()
            ' Logs each ticked part as TableID_Owner, one per line, so the audit entry records
            ' exactly what went into the file.
            Dim checkedTables As String = String.Join(vbNewLine, oBackupList.Where(Function(x) x.Checked).Select(Function(x) x.TableID + "_" + x.Owner))
            LogAuditEvent("Create Backup", "Backup to " & strFileName & " BackupType " & Me.GetBackupType().ToString & " containing the following tables and owners:" & checkedTables)
            Using oProgress As New clProgressCallback(1)
                For Each part In oBackupList
                    If part.Checked Then
                        ' The progress range is the sum of row counts plus 5 per ticked part, e.g.
                        ' parts with 100 and 20 rows give 105 + 25 = 130.
                        oProgress.ProgressMax += (part.Count + 5)
                    End If
                Next
                oProgress.Start()
                oProgress.ShowDialog(Me)
                ' Progress events may come from another thread, so the handler uses Invoke to
                ' scroll to and redraw the finished part's row on the UI thread.
                AddHandler oProgress.ItemFinished, Sub(oObject As Object, strMessage As String, oError As Exception, oData As Object)
                                                       Invoke(Sub()
                                                                  Dim oPart As clBackupRestore.BackupPart = CType(oObject, clBackupRestore.BackupPart)
                                                                  Dim nRow As Integer = oBackupList.IndexOf(oPart)
                                                                  GridBackupItems.ScrollToRow(nRow)
                                                                  GridBackupItems.InvalidateRow(nRow)
                                                              End Sub)
                                                   End Sub
                clBackupRestore.Backup(Me.DataBlock, "Manual backup trough frmBackupDb", Me.GetBackupType(), strFileName, oBackupList, chkCreateContentsFile.Checked, strPassword, oProgress)
            End Using

            ShowInfo(_T("Backup erfolgreich", Nothing), _T("Das Backup wurde erfolgreich erzeugt.", Nothing), Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowError(_T("Das Backup der Tabellen konnte nicht erzeugt werden.", Nothing))
        End Try

    End Sub


    ''' <summary>
    ''' Without dSince an initial backup is written after a confirmation; with it, a diff since that
    ''' date; in both cases the target's stored time is then updated.
    ''' </summary>
    Private Sub CreateDiffPatchBackup(ByVal dSince As Date?, ByVal strTarget As String)
        Dim strPassword As String = String.Empty
        If Not AskPWD(strPassword) Then
            Exit Sub
        End If

        Dim strFileName As String = AskBackupFileName()
        If IsEmpty(strFileName) Then
            Exit Sub
        End If


        Dim cd As New clCommonDialog

        ' Progressdialog anzeigen
        Using oProgress As New clProgressCallback(1)
            oProgress.Start()
            oProgress.ShowDialog(Me)


            If dSince.HasValue Then
                Dim oCheckedDate = dSince.Value

                ' All config tables except three listed IDs are exported, and the anonymised flag
                ' is true only for the anonymised backup type.
                clBackupRestore.CreateDiffPatchForTestSystem(DataBlock, oProgress, "Differential backup for target " & strTarget & " since " & oCheckedDate, oCheckedDate, strFileName, GetBackupType().Equals(clBackupRestore.enBackupType.enAnonymised), strPassword, AllConfigTableIDs.Except({"B0", "50", "7Q"}).ToArray, Nothing)
                ' Stores the date the diff started from as the target's new time.
                clBackupRestore.SaveDiffPatchTime(strTarget, oCheckedDate)
            Else
                ' Taken before the confirmation and export, so the stored time is not later than
                ' any change made while the export runs.
                Dim backupDate = DateTime.Now
                ' 2000 is the second button, Cancel, which leaves without writing a file or a
                ' time.
                If ShowInfo(_T("Initiales Backup", Nothing), _T("Es wird ein Initiales Backup erstellt", Nothing), Nothing, Nothing, New String() {_T("Ok", Nothing), _T("Abbrechen", Nothing)}) = 2000 Then
                    Return
                End If
                clBackupRestore.CreateInitialBackupForTestSystem(DataBlock, oProgress, strTarget, strFileName, GetBackupType().Equals(clBackupRestore.enBackupType.enAnonymised), strPassword, AllConfigTableIDs.Except({"B0", "50", "7Q"}).ToArray())

                clBackupRestore.SaveDiffPatchTime(strTarget, backupDate)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Restores the ticked parts of the loaded file; a negative record count shows no success
    ''' message and keeps the ticks.
    ''' </summary>
    Private Sub ApplyBackup()
        ' Backup einspielen
        Try
            Dim oRestoreList As List(Of clBackupRestore.BackupPart) = moRestoreBackupInfo.Parts.BaseList

            ' Notes before the restore whether the part with table ID 93 is ticked, since
            ' restoring it calls for reloading the global settings afterwards.
            Dim bImportOpenEdubus = oRestoreList.Find(Function(oPart) oPart.TableID = "93" AndAlso oPart.Checked) IsNot Nothing

            Dim lRecords As Long = clBackupRestore.RestoreBackup(DataBlock.ExecLayer, Me, moRestoreBackupInfo, Nothing)
            If lRecords >= 0 Then
                ShowInfo(_T("Import von Daten", Nothing), _TF("Der Import von {0} Datensätzen war erfolgreich.", lRecords.ToString), Nothing, Nothing, Nothing)
                UncheckAll()
            End If

            If bImportOpenEdubus Then
                ' Replaces the DB properties and reloads global settings so later code sees the
                ' restored values before the settings form opens.
                Settings.DBProps = New clDBProperties
                Settings.LoadDBSettings(clSettings.enSettingType.enGlobalSetting)

                Dim frm As New frmDbRestoreSettings
                frm.ShowDialog(Me)
            End If

        Catch ex As Exception
            ShowError(ex, _T("Die Wiederherstellung der Daten ist fehlgeschlagen.", Nothing), True)
        End Try

    End Sub

    ''' <summary>
    ''' Picks a patch file, asks for a password only when needed and applies it as a diff to this
    ''' test system.
    ''' </summary>
    Private Sub ApplyBackupIncremental()
        Using oProgress As New clProgressCallback(1)
            oProgress.Start()
            oProgress.ShowDialog(Me)

            Dim zipFile As String = "backup.zip"
            ' The file dialog runs through Invoke on the UI thread; a cancelled or non-existent
            ' file ends the run.
            Invoke(Sub()
                       Dim cd As New clCommonDialog()
                       cd.VBGetOpenFileName(zipFile, "", True, False, False, False, "", 1, "", "", Nothing)
                   End Sub)

            If Not FileExist(zipFile) Then
                Return
            End If

            ' Replaces the form's restore info and part list with those of the chosen file.
            Me.moRestoreBackupInfo = clBackupRestore.GetBackupInfoFromFile(zipFile)
            Me.moBackupOrRestoreParts = Me.moRestoreBackupInfo.Parts

            Dim strPassword As String = String.Empty

            ' Each part is treated as a RestorePart; a password is asked for only if any part is
            ' encrypted, and cancelling ends the run.
            If moBackupOrRestoreParts.Where(Function(x) CType(x, clBackupRestore.RestorePart).Encrypted).Select(Function(x) x).Any Then

                ' Es wird ein Password benötigt.
                Dim PwdForm As New frmEnterPassword(_T("Bitte geben Sie das Passwort ein", Nothing))
                If PwdForm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    strPassword = PwdForm.GetPassword
                Else
                    Return
                End If

            End If

            clBackupRestore.ApplyDiffPatchForTestSystem(Me.DataBlock, oProgress, zipFile, strPassword)
        End Using
    End Sub

    ''' <summary>
    ''' Only the encrypted type needs a password; it is asked for until IsValidPassword accepts it,
    ''' while an empty entry or Cancel returns False and aborts the caller.
    ''' </summary>
    Private Function AskPWD(ByRef strPassword As String) As Boolean
        If GetBackupType() = clBackupRestore.enBackupType.enEncrypted Then
            While Not IsValidPassword(strPassword, 1, False, False, False)
                If PasswordInputBox(Me, _T("Passwort wählen", Nothing), _T("Bitte geben Sie ein Passwort ein.", Nothing), strPassword, Nothing, Nothing) = System.Windows.Forms.DialogResult.OK Then
                    If String.IsNullOrEmpty(strPassword) Then Return False
                Else
                    Return False
                End If
            End While
            Return True
        End If

        Return True
    End Function

    ''' <summary>
    ''' Proposes the default backup name, also saves the contents-file choice, and returns Nothing
    ''' when no name is given.
    ''' </summary>
    Private Function AskBackupFileName() As String
        Dim strFileName As String = clBackupRestore.GetBackupFileName()
        Invoke(Sub()
                   SetSetting("Backup_CreateContentsFile", Me.chkCreateContentsFile.Checked, "")
                   Dim cd As New clCommonDialog
                   cd.VBGetSaveFileName(strFileName, "", True, "All (*.*)| *.*", 1, "", "", "")
               End Sub)

        If String.IsNullOrEmpty(strFileName) Then
            Return Nothing
        End If

        ' Adds .zip unless the name already ends with it in any case: "data" becomes "data.zip",
        ' while "Backup.ZIP" is kept.
        If strFileName.ToLower.EndsWith(".zip") = False Then
            strFileName = strFileName & ".zip"
        End If

        ' An existing file of that name is deleted first, with TryKill given 3 as its count.
        If FileExist(strFileName) Then
            TryKill(strFileName, 3)
        End If

        Return strFileName
    End Function
    ''' <summary>
    ''' Used by OnLoad in apply mode: reads the chosen file's backup info and shows its parts; a
    ''' missing file leaves the grid empty and errors are shown to the user.
    ''' </summary>
    Private Sub cmdLoadBackupInfoFromFileSystem()
        Try

            Dim zipFile As String = "backup.zip"
            Invoke(Sub()
                       Dim cd As New clCommonDialog()
                       cd.VBGetOpenFileName(zipFile, "", True, False, False, False, "", 1, "", "", Nothing)
                   End Sub)

            If Not FileExist(zipFile) Then
                Return
            End If

            moRestoreBackupInfo = clBackupRestore.GetBackupInfoFromFile(zipFile)


            Me.moBackupOrRestoreParts = moRestoreBackupInfo.Parts
            Me.FillTableList()

        Catch ex As Exception
            ShowError(ex, _T("Laden des Backup Files fehlgeschlagen.", Nothing), True)
        End Try
    End Sub

    Private Sub btCheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCheckAll.Click
        Me.CheckAll()
    End Sub
    Private Sub btCheckAllConfigTables_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCheckAllConfigTables.Click
        Me.CheckConfigTables()
    End Sub
    Private Sub btCheckAllLogTablesl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCheckAllLogTables.Click
        Me.CheckLogTablesl()
    End Sub
    Private Sub btUnCheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUnCheckAll.Click
        Me.UncheckAll()
    End Sub
    Private Sub btUnCheckAllConfigTables_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUnCheckAllConfigTables.Click
        Me.UncheckConfigTables()
    End Sub
    Private Sub btUnCheckAllLogTables_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUnCheckAllLogTables.Click
        Me.UncheckLogTables()
    End Sub
    Private Sub CheckAll()
        For Each oPart In Me.GetCurrentBackupList()
            oPart.Checked = True
        Next
        GridBackupItems.Refresh()
        RecalcSize()
    End Sub
    ''' <summary>
    ''' Ticks the parts whose table belongs to the config type chosen in cboConfigType, within the
    ''' visible list.
    ''' </summary>
    Private Sub CheckConfigTables()
        For Each oPart In Me.GetCurrentBackupList()
            If oPart.TableID.IsAnyOf(mdConfigurationManagement.TableIDsForConfigType(MakeInt(cboConfigType.SelectedKey)).ToArray) Then
                oPart.Checked = True
            End If
        Next
        Me.RefreshAfterCheck()
    End Sub
    Private Sub CheckLogTablesl()

        For Each oPart In Me.GetCurrentBackupList()
            If oPart.TableID.IsAnyOf(clBackupRestore.LogTableIDs) Then
                oPart.Checked = True
            End If
        Next
        Me.RefreshAfterCheck()
    End Sub
    Private Sub UncheckAll()
        For Each oPart In Me.GetCurrentBackupList()
            oPart.Checked = False
        Next
        Me.RefreshAfterCheck()
    End Sub
    Private Sub UncheckConfigTables()
        For Each oPart In Me.GetCurrentBackupList()
            If oPart.TableID.IsAnyOf(mdConfigurationManagement.TableIDsForConfigType(MakeInt(cboConfigType.SelectedKey)).ToArray) Then
                oPart.Checked = False
            End If
        Next
        Me.RefreshAfterCheck()
    End Sub
    Private Sub UncheckLogTables()

        For Each oPart In Me.GetCurrentBackupList()
            If oPart.TableID.IsAnyOf(clBackupRestore.LogTableIDs) Then
                oPart.Checked = False
            End If
        Next
        Me.RefreshAfterCheck()

    End Sub

    ''' <summary>
    ''' Redraws the ticks and updates the size estimate after a bulk change.
    ''' </summary>
    Private Sub RefreshAfterCheck()
        GridBackupItems.Refresh()
        RecalcSize()
    End Sub
    Private Sub GridBackupItems_ItemCheckedChanged(ByVal sender As Object, ByVal item As Object) Handles GridBackupItems.ItemCheckedChanged
        RecalcSize()
    End Sub
    ''' <summary>
    ''' Sums DataSize of the ticked visible parts; the data figure is the sum divided by 1024 and
    ''' the file figure the sum divided by 8000, e.g. 16000 gives about 16 and 2.
    ''' </summary>
    Private Sub RecalcSize()
        ' Info Anzeigen.
        Dim dSize As Double = 0
        Dim oList = Me.GetCurrentBackupList()

        If oList Is Nothing Then
            Return
        End If
        For Each oPart In oList
            If oPart.Checked Then
                dSize += oPart.DataSize
            End If
        Next

        lblInfo.Text = "geschätzte Größen:" & vbNewLine & "Daten ca. " & (dSize / 1024).ToString("N0") & " MB" & vbNewLine & "Datei ca. " & (dSize / 8000).ToString("N0") & " MB"
    End Sub

    ''' <summary>
    ''' Splits the filter at commas and semicolons, e.g. "ab,cd;ef" gives three terms; empty text
    ''' shows the full list again.
    ''' </summary>
    Private Sub txtFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFilter.TextChanged
        Dim sTables As String() = Trim(txtFilter.Text).Split(New String() {",", ";"}, StringSplitOptions.RemoveEmptyEntries)

        If sTables.Length = 0 Then
            GridBackupItems.DataSource = moBackupOrRestoreParts
        Else
            GridBackupItems.DataSource = GetFilteredList(sTables)
        End If

        RecalcSize()
    End Sub
    ''' <summary>
    ''' A part matches a term by table ID, by the table's token in TableMap, or by an owner that
    ''' starts with the term, all case-insensitive.
    ''' </summary>
    Private Function GetFilteredList(ByVal strTables As String()) As clBindingListView(Of clBackupRestore.BackupPart)
        Dim oFilteredList As New clBindingListView(Of clBackupRestore.BackupPart)

        ' Terms are tried one after another, so a part that matches two terms is added once for
        ' each.
        For Each strTable As String In strTables
            For Each oPart In moBackupOrRestoreParts
                If (IsNotEmpty(oPart.TableID) AndAlso EqualsCI(oPart.TableID, strTable)) OrElse
                   (IsNotEmpty(oPart.TableID) AndAlso TableMap.ContainsKey(oPart.TableID) AndAlso EqualsCI(TableMap(oPart.TableID).Token, strTable)) OrElse
                   (oPart.Owner IsNot Nothing AndAlso StartsWithAnyOfCI(oPart.Owner, strTable)) Then
                    oFilteredList.Add(oPart)

                End If
            Next
        Next
        Return oFilteredList

    End Function

    ''' <summary>
    ''' A target exists as a global setting whose name is built from the entered text with an empty
    ''' value, so it shows in the combo without a last date.
    ''' </summary>
    Private Sub btnAddBackUpTarget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddBackUpTarget.Click
        Dim s As String = String.Empty
        If TextInputBox(Me, _T("Ziel-System", Nothing), _T("Neues Ziel-System hinzufügen", Nothing), s, Nothing, Nothing) = DialogResult.OK Then
            If IsNotEmpty(s) Then
                Settings.SaveDBSetting(clBackupRestore.MakeLastPatchExportDatePrefixParameterName(s), Nothing, False, True, clSettings.enSettingType.enGlobalSetting, "System")
                FillComboBackupTarget()
            End If
        End If

    End Sub
    Private Sub btnDeleteBackUpTarget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteBackUpTarget.Click
        If IsNotEmpty(cboBackupTarget.SelectedKey) Then
            ' 1000 is the first button, Yes; only then is the target's settings row looked up.
            If ShowInfo(_T("Ziel-System Löschen", Nothing), _TF("Soll das Ziel-System ""{0}"" wirklich gelöscht werden?", cboBackupTarget.SelectedKey), Nothing, Nothing, New String() {_T("Ja", Nothing), _T("Abbrechen", Nothing)}) = 1000 Then
                Dim oQuery = New clSQLQueryNew(xtbl.PM.Table, enSqlFlags.None) : oQuery.Where.AddSimplePart("93000", clBackupRestore.MakeLastPatchExportDatePrefixParameterName(cboBackupTarget.SelectedKey)) : oQuery.MaxRecords = 1

                ' A target that a batch job still uses as an export target is kept, and nothing is
                ' deleted.
                If clBatchJob.IsBackupExportTargetConfigured(Me.DataBlock, cboBackupTarget.SelectedKey) Then
                    ShowHint(_T("Das Ziel-System ist bei den Batchjobs aktuell als Export-Ziel hinterlegt und kann nicht gelöscht werden.", Nothing))
                    Return
                End If

                Dim oData = oQuery.GetFirstRowData(DataBlock)

                ' Only the first matching row is deleted, as the query is limited to one record.
                If oData IsNot Nothing Then
                    oData.Delete(DataBlock)
                    FillComboBackupTarget()
                End If
            End If
        Else
            ShowHint(_T("Es ist kein Ziel-System ausgewählt.", Nothing))
        End If
    End Sub

    ''' <summary>
    ''' Lists every target from the settings rows whose name starts with LastPatchExportDate_; the
    ''' brackets keep the underscore literal in the LIKE match.
    ''' </summary>
    Private Sub FillComboBackupTarget()
        Dim oQuery = New clSQLQueryNew(xtbl.PM.Table, enSqlFlags.None) : oQuery.Where.AddSimplePart("93000", "LastPatchExportDate[_]", enClause_Operator.Clause_StartsWith)

        Dim owners = New List(Of String)()

        For Each row In oQuery.GetRowDataList(DataBlock)
            ' The prefix is cut off, so "LastPatchExportDate_Test" appears as "Test".
            owners.Add(row.FieldData("93000", Nothing).ValueString.Substring("LastPatchExportDate_".Length))
        Next

        cboBackupTarget.LoadWithArray(owners.ToArray, False, Nothing)
    End Sub

    ''' <summary>
    ''' Shows the selected target's stored value as the last backup date, converted to a nullable
    ''' date.
    ''' </summary>
    Private Sub cboBackupTarget_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboBackupTarget.SelectedIndexChanged
        If IsNotEmpty(cboBackupTarget.SelectedKey) Then
            Dim oQuery = New clSQLQueryNew(xtbl.PM.Table, enSqlFlags.None) : oQuery.Fields.Add("93001") : oQuery.Where.AddSimplePart("93000", clBackupRestore.MakeLastPatchExportDatePrefixParameterName(cboBackupTarget.SelectedKey)) : oQuery.MaxRecords = 1
            txtLastBackupDate.DateValue = MakedateNullable(DataBlock.GetDataEngine.GetValueFromQuery(oQuery, False, Nothing, True), Nothing)
        End If
    End Sub
End Class
