''' <summary>
''' E-POST-Zugang: EKP-Nummer, Passwort und Secret (clEBriefEPost.EPostConfig).
''' </summary>
Public Class frmEBriefEPostAccountConfiguration

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
    End Sub

    Public Sub New()

        InitializeComponent()
        Icon = mimevel.res.Instances.Icon("ebrief")

        ' The fields start from the shared configuration instance, and btnOK writes back into that
        ' same instance.
        Dim config = clEBriefEPost.EPostConfig.Instance
        txtEKP.Text = config.ekp
        txtPassword.Text = config.password
        txtSecret.Text = config.secret
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        Try
            ' The test builds a separate configuration from the text boxes, so credentials are
            ' checked without changing the shared instance; any failure arrives as the caught
            ' exception.
            clEPostApiMultiUseWrapper.CheckCredentials(New clEBriefEPost.EPostConfig With {.ekp = txtEKP.Text, .password = txtPassword.Text, .secret = txtSecret.Text})
            ShowInfo(_T("Die Anmeldung bei E-POST war erfolgreich.", Nothing))
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim config = clEBriefEPost.EPostConfig.Instance
        config.ekp = txtEKP.Text
        config.password = txtPassword.Text
        config.secret = txtSecret.Text
        ' Only OK saves; the text boxes are not bound, so other ways of closing leave the instance
        ' as it was.
        config.Save()
        Me.Close()
    End Sub
End Class
