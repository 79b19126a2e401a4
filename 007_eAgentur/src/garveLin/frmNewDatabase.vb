' Dialog for setting up a new database, either from predefined default entries under an owner
' abbreviation or by restoring a backup file, chosen by the selected tab. A caller first runs
' ShowInputBox, which fills the owner box and the defaults grid and shows the dialog, and then
' SaveOwnerAndDefaults, which acts on whichever tab is selected. The moDefaultElements list links
' those two calls. Validation of the owner box decides whether OK is enabled, and switching tabs
' rewrites that box so validation matches the chosen path.
Imports eAgentur
Imports System.Windows.Forms

Namespace Global.garveLin
Public Class frmNewDatabase
    Inherits frmManagedForm

    ''' <summary>
    ''' Filled and bound to gridDefaults in ShowInputBox and later handed to
    ''' SaveOwnerAndPredefinedDefaults, so ShowInputBox must run before saving on the predefined
    ''' tab.
    ''' </summary>
    Private moDefaultElements As clBindingListView(Of clDefaultEntries.clDefaultElement)

    Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
    End Sub


    Protected Overloads Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        chkXmlEncodeDatabaseFields.Checked = False

        'Sprachabhängige Texte übersetzen
        TranslateControl(Me)

        ' Set after TranslateControl(Me), so a translation pass over the controls cannot replace
        ' the composed welcome text.
        lblWelcome.Text = _TF("Willkommen bei {0}", SoftwareName)


        SetTitle(_T("- Datenbank initialisieren", Nothing))


        Icon = SoftwareIcon
        pbSoftwareIcon.Image = IconStore.GetImage(SoftwareIconName, 48, clIconStore.enIconState.NormalIcon)
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        Dim oGr As Graphics = e.Graphics
        Dim bordercolor As New Pen(Color.LightGray)

        ' Height - 1 is the lowest visible pixel row, so this draws a one-pixel light gray rule
        ' along the panel's bottom edge.
        oGr.DrawLine(bordercolor, 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)

    End Sub

    Public Function ShowInputBox() As DialogResult
        ' An owner still equal to the setting's default value shows as empty, which makes
        ' validation demand an entry.
        txtOwner.Text = If(Settings.DBProps.UID.Value = Settings.DBProps.UID.GetDefaultValue(), "", Settings.DBProps.UID.Value)

        '24.02.2014 Standard-Werte laden und anzeigen
        moDefaultElements = clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb, True)
        ' Public data entries are appended after the owner-type defaults, and the combined list
        ' becomes the grid's source.
        moDefaultElements.AddRange(clDefaultEntries.GetPublicDataEntries().ToArray())
        gridDefaults.DataSource = moDefaultElements

        Return ShowDialogWithPos(CType(Nothing, Form))
    End Function

    Public Function SaveOwnerAndDefaults() As String()
        Dim sDBRoot() As String = {}

        Try
            ' Only the selected tab decides the action. With neither tab selected, nothing runs
            ' and the empty array is returned.
            If tcOptions.SelectedTab Is tpPredefined Then
                XmlEncodeDatabaseFields = chkXmlEncodeDatabaseFields.Checked
                Settings.SaveDBSetting("XmlEncodeDatabaseFields", If(XmlEncodeDatabaseFields, "True", "False"), False, True, clSettings.enSettingType.enGlobalSetting, "System")
                Settings.DBProps.mbXmlEncodeDatabaseFields.Value = XmlEncodeDatabaseFields

                If XmlEncodeDatabaseFields = False Then
                    ' Runs only when encoding is turned off, after the new setting has been saved
                    ' and mirrored into DBProps.
                    DataBlock.ExecLayer.Execute(clDataEngine.GetConvertFieldmapTableFromHtmlEncodedStatement(), True, -1, True)
                End If

                sDBRoot = clNewDatabase.SaveOwnerAndPredefinedDefaults(StartupProgress, DataBlock, txtOwner.Text, moDefaultElements)
            ElseIf tcOptions.SelectedTab Is tpBackup Then
                StartupProgress.SetProgress(57, _T("Stelle Datenbank aus Backup wieder her", Nothing))
                ' Restores with the drop-table delete style, replacing existing tables with the
                ' backup's contents.
                clBackupRestore.RestoreBackup(DataBlock.ExecLayer, Nothing, clBackupRestore.GetBackupInfoFromFile(txtBackupFile.Text), clExecLayer.clDBFunctions.enDeleteStyle.enDropTable)
                'Falls Migration gelaufen ist, muss die Datenbankverbindung zur neu zugewiesen werden
                Settings.DBProps = New clDBProperties
                ' DBProps is recreated before the reload, so settings are read over the connection
                ' as it is after the restore.
                Settings.LoadDBSettings(clSettings.enSettingType.enGlobalSetting)
                'Kontrollieren, ob passende Versionsnummer für das Backup gefunden wurde und entsprechend anpassen
                Dim oFrmSettings As New frmDbRestoreSettings
                oFrmSettings.ShowDialog(Me)
                UpdateCustomForms(DataBlock)
                ' The backup path ends by restarting and exiting, so its return value stays the
                ' empty array.
                RestartApp()
                ExitApplication()
            End If
        Catch ex As Exception
            ' Any failure is reported here, and the caller still receives whatever sDBRoot held,
            ' which is empty unless the predefined save finished.
            ShowError(ex, Nothing, True)
        End Try

        Return sDBRoot
    End Function

    Private Sub txtOwner_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtOwner.ValidateControlData
        If String.IsNullOrEmpty(txtOwner.Text) Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Bitte Kürzel eingeben.", Nothing)
        ElseIf txtOwner.Text <> clStrUtil.StripSpaces(clStrUtil.StripChar(txtOwner.Text, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_-.#\@", True)) Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Bitte verwenden Sie nur folgende Zeichen: Buchstaben (ohne Umlaute), Zahlen und ""_"" oder ""-""", Nothing)
        ElseIf IsOneOf(txtOwner.Text.ToLower(), "test", "demo", "garvelin", "mimevel") Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Bitte verwenden Sie eine sinnvolle Bezeichnung.", Nothing)
        ElseIf txtOwner.Text.Length > 9 Then
            result.Result = clControlValidatorResult.enValidationResult.enWarn
            result.Message = _T("Bitte verwenden Sie eine kürzere Bezeichnung.", Nothing)
        Else
            result.Result = clControlValidatorResult.enValidationResult.enOK
            result.Message = String.Empty
        End If
        ' Only enError disables OK, so a warning still allows confirming.
        cmdOK.Enabled = result.Result <> clControlValidatorResult.enValidationResult.enError
    End Sub

    Private Sub cmdPickFile_Click(sender As Object, e As EventArgs) Handles cmdPickFile.Click
        Dim lex As String = "backup.zip"
        Invoke(Sub()
                   Dim FD As New clCommonDialog
                   FD.VBGetOpenFileName(lex, "", True, False, False, False, "", 1, "", "", Nothing)
               End Sub)

        ' Whatever lex holds after the dialog call becomes the backup path, starting from
        ' "backup.zip".
        txtBackupFile.Text = lex
    End Sub

    Private Sub tcOptions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tcOptions.SelectedIndexChanged
        If tcOptions.SelectedIndex = 0 Then
            txtOwner.Text = ""
        ElseIf tcOptions.SelectedIndex = 1 Then
            ' A placeholder owner that passes validation with a warning only, so OK works on the
            ' backup tab without typing an owner.
            txtOwner.Text = "BACKUPFILE"
        End If
        txtOwner.Validate()
    End Sub

    Private Sub chkXmlEncodeDatabaseFields_CheckedChanged(sender As Object, e As EventArgs) Handles chkXmlEncodeDatabaseFields.CheckedChanged
        ' SaveOwnerAndDefaults rereads the checkbox as well, so both places agree with its final
        ' state.
        XmlEncodeDatabaseFields = chkXmlEncodeDatabaseFields.Checked
    End Sub
End Class
End Namespace
