''' <summary>
''' Edits the SFTP print settings held in the SFTPDruckConfig instance. The constructor copies that
''' instance into the text boxes and the checkbox. OK writes the inputs back, saves them and closes
''' the form. Test writes the inputs into the same object without saving, then checks the
''' credentials.
''' </summary>
Public Class frmEBriefDatevPrintAccountConfiguration


    ''' <summary>
    ''' Set by LoadConfig and stays Nothing when no instance is available, which SaveConfig reports
    ''' as an error.
    ''' </summary>
    Dim config As clEBriefSftpMitWeisszeileCommonBase.SFTPDruckConfig

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
        Me.Text = _T("DATEV-Print-Account", Nothing)

    End Sub

    Public Sub New()

        InitializeComponent()
        Icon = mimevel.res.Instances.Icon("ebrief")

        ' Runs in the constructor, so the fields are filled before OnLoad translates the form.
        LoadConfig()
    End Sub

    Private Sub btnSelectFile_Click(sender As Object, e As EventArgs) Handles btnSelectFile.Click
        Dim cr As New OpenFileDialog()
        cr.Filter = "PEM File (PEM;PPK)|*.pem;*.ppk|Alle Dateien (*.*)|*.*"
        cr.CheckFileExists = True
        cr.Title = _T("Spezifizieren Sie den Pfad zur Datei.", Nothing)

        If cr.ShowDialog(Me) = DialogResult.OK Then
            txtPemFile.Text = cr.FileName
        End If

    End Sub


    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        SaveConfig()
        Me.Close()
    End Sub

    Private Sub LoadConfig()

        config = clEBriefSftpMitWeisszeileCommonBase.SFTPDruckConfig.Instance
        ' Without an instance the controls stay empty.
        If config Is Nothing Then
            Exit Sub
        End If

        txtServer.Text = config.SFTPServer
        txtUsername.Text = config.SFTPUsername
        txtPassword.Text = config.SFTPPassword
        txtPemFile.Text = config.SFTPPrivateKeyFile
        txtPemFilePassword.Text = config.SFTPPrivateKeyPassword
        txtWeisszeile.Text = config.WeisszeileTemplate
        chkUseTestBox.Checked = config.TestBox

    End Sub

    Private Sub SaveConfig()

        If config Is Nothing Then
            ShowError(_T("Konfiguration-Objekt ist NULL", Nothing))
            Exit Sub
        End If

        SetInputsToConfig()

        config.Save()

    End Sub

    ''' <summary>
    ''' Copies every input into config; they are only persisted when Save runs afterwards.
    ''' </summary>
    Public Sub SetInputsToConfig()
        config.SFTPServer = txtServer.Text
        config.SFTPUsername = txtUsername.Text
        config.SFTPPassword = txtPassword.Text
        config.SFTPPrivateKeyFile = txtPemFile.Text
        config.SFTPPrivateKeyPassword = txtPemFilePassword.Text
        config.TestBox = chkUseTestBox.Checked
        config.WeisszeileTemplate = txtWeisszeile.Text
    End Sub


    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click

        SetInputsToConfig()

        ' Any failure during the credential check is shown to the user instead of propagating.
        Try
            clEBriefSftpMitWeisszeileCommonBase.CheckCredentials(config)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub
End Class
