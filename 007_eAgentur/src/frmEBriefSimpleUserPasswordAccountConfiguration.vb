''' <summary>
''' Zugangsdaten eines E-Brief-Anbieters: Benutzername (EBriefProviderAccount) und Passwort
''' (EBriefProviderPassword).
''' </summary>
Public Class frmEBriefSimpleUserPasswordAccountConfiguration

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
    End Sub

    Public Sub New()

        InitializeComponent()
        Icon = mimevel.res.Instances.Icon("ebrief")

        txtUsername.Text = Settings.DBProps.EBriefProviderAccount
        txtPassword.Text = Settings.DBProps.EBriefProviderPassword
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Both values are written straight into the database settings, with no Save call here; any
        ' other way of closing leaves both settings unchanged.
        Settings.DBProps.EBriefProviderAccount = txtUsername.Text
        Settings.DBProps.EBriefProviderPassword = txtPassword.Text
        Me.Close()
    End Sub
End Class
