''' <summary>
''' ELSTER access: the certificate file (its bytes are stored, not the path) and its PIN.
''' Issuer-specific accounts stored in the setting are kept.
''' </summary>
Public Class frmElsterKonfigurationDialog

    Private ReadOnly moConfig As clElsterAccountConfiguration

    Public Sub New()
        InitializeComponent()
        Text = _T("Zugangsdaten ELSTER")
        moConfig = clElsterAccountConfiguration.GetConfiguration(Nothing)
        If moConfig.CertFileBytes IsNot Nothing Then txtCertFile.Text = _T("(gespeichert)")
        txtPin.Text = moConfig.DecryptedElsterPin
    End Sub

    Private Sub btnSelectCertFile_Click(sender As Object, e As EventArgs) Handles btnSelectCertFile.Click
        Using dlg As New OpenFileDialog With {.Filter = "ELSTER-Zertifikat (*.pfx)|*.pfx|Alle Dateien (*.*)|*.*", .CheckFileExists = True}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                moConfig.CertFileBytes = IO.File.ReadAllBytes(dlg.FileName)
                txtCertFile.Text = dlg.FileName
            End If
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        moConfig.DecryptedElsterPin = txtPin.Text
        Settings.DBProps.ElsterAccountConfiguration.StringValue = moConfig.ToXML()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
