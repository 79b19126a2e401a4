' The constructor parses the stored SMTPSettings value, copies the default setting into the text
' boxes and binds the individual settings to the grid through a BindingList. ReadDefault writes
' the text boxes back into the same default object. Both Test and OK call it first. OK stores the
' serialized settings, and if that fails the dialog stays open.
Imports System.ComponentModel

''' <summary>
''' Einstellungen für den Mailversand (Datenbankeinstellung SMTPSettings): der Standardserver und
''' abweichende Server je Absender oder Absenderdomain. OK speichert die Einstellung.
''' </summary>
Public Class frmSMTPSettingsKonfigurationDialog
    Inherits frmManagedForm

    Private ReadOnly moSettings As clSettings.clSMTPSettings
    Private ReadOnly moDefault As clSettings.clSMTPSetting
    Private ReadOnly moIndividual As BindingList(Of clSettings.clSMTPSetting)

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        InitializeComponent()
        moSettings = New clSettings.clSMTPSettings(Settings.DBProps.SMTPSettings.StringValue)
        moDefault = moSettings.GetDefaultSetting()
        txtServer.Text = moDefault.Server
        txtUsername.Text = moDefault.Username
        txtPassword.Text = moDefault.Password
        txtFrom.Text = moDefault.From
        txtName.Text = moDefault.Name
        txtErrorsAddress.Text = moDefault.ErrorsAddress
        ' The grid edits this list. Its entries reach moSettings only when OK calls
        ' SetIndividualSettings.
        moIndividual = New BindingList(Of clSettings.clSMTPSetting)(moSettings.GetIndividualSettings().ToList())
        grdIndividual.DataSource = moIndividual
        TranslateControl(Me)
    End Sub

    Private Sub ReadDefault()
        moDefault.Server = txtServer.Text
        moDefault.Username = txtUsername.Text
        moDefault.Password = txtPassword.Text
        moDefault.From = txtFrom.Text
        moDefault.Name = txtName.Text
        moDefault.ErrorsAddress = txtErrorsAddress.Text
    End Sub

    Private Sub cmdTest_Click(sender As Object, e As EventArgs) Handles cmdTest.Click
        ReadDefault()
        ' Tests the values currently typed in; moDefault is updated in memory, but nothing is
        ' stored until OK.
        moDefault.TestConfig()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Try
            ReadDefault()
            ' Commits a cell still being edited, so its value is in moIndividual before the list
            ' is copied.
            grdIndividual.EndEdit()
            moSettings.SetIndividualSettings(moIndividual.ToArray())
            Settings.DBProps.SMTPSettings.StringValue = moSettings.ToXML()
        Catch ex As Exception
            ShowError(ex)
            ' Resetting DialogResult keeps the form from closing with OK after an error.
            DialogResult = DialogResult.None
        End Try
    End Sub
End Class
