''' <summary>
''' BZSt access for the church-tax attribute queries and the other ELMA procedures (CRS, FATCA,
''' FSAK, DAC6): account, approval, way of submission and the SFTP key. Issuer-specific accounts
''' stored in the setting are kept.
''' </summary>
Public Class frmKistamKonfigurationDialog

    ''' <summary>
    ''' Configuration loaded once in the constructor and changed by the PEM selection and by OK;
    ''' nothing reaches the stored setting until OK writes it back.
    ''' </summary>
    Private ReadOnly moConfig As clKiStAMManager.clElmaAccountConfiguration

    Public Sub New()
        InitializeComponent()
        Text = _T("Zugangsdaten BZSt")
        moConfig = clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(Nothing)
        cboZugangsart.DataSource = [Enum].GetValues(GetType(clKiStAMManager.enSubmitType))
        cboZugangsart.SelectedItem = moConfig.Zugangsart
        txtAccountID.Text = moConfig.KiStAvDL_AccountID
        txtBZStNr.Text = moConfig.KiStAvDL_BZStNr
        txtZulassungsnummer.Text = moConfig.KiStAvDL_Zulassungsnummer
        txtZulassungsname.Text = moConfig.KiStAvDL_Zulassungsname
        ' The PEM contents are never shown; the placeholder only marks stored bytes, which stay in
        ' moConfig unless another file is chosen.
        If moConfig.KiStAvDL_CertPemFileBytes IsNot Nothing Then txtPemFile.Text = _T("(gespeichert)")
        ' The password is decrypted for display only when one is stored; otherwise the box starts
        ' empty.
        txtPemPasswort.Text = If(moConfig.KiStAvDL_PemFilePassword Is Nothing, "", moConfig.GetDecryptedPemFilePassword())
        chkUseTestSystem.Checked = moConfig.KiStAvDL_UseTestSystem
        chkUseElsterLogin.Checked = moConfig.KiStAvDL_Elma5UseElsterLogin
        chkSeparateRequest.Checked = moConfig.SeparateRequestForEachCompany
    End Sub

    Private Sub btnSelectPemFile_Click(sender As Object, e As EventArgs) Handles btnSelectPemFile.Click
        Using dlg As New OpenFileDialog With {.Filter = "PEM File (PEM)|*.pem|Alle Dateien (*.*)|*.*", .CheckFileExists = True}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' The file's bytes are read at once, so later moving or deleting the file does not
                ' matter; closing the dialog without OK discards them.
                moConfig.KiStAvDL_CertPemFileBytes = IO.File.ReadAllBytes(dlg.FileName)
                txtPemFile.Text = dlg.FileName
            End If
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        moConfig.KiStAvDL_AccountID = txtAccountID.Text
        moConfig.KiStAvDL_BZStNr = txtBZStNr.Text
        moConfig.KiStAvDL_Zulassungsnummer = txtZulassungsnummer.Text
        moConfig.KiStAvDL_Zulassungsname = txtZulassungsname.Text
        ' The combo's data source holds the enum values, so SelectedItem converts straight back to
        ' enSubmitType.
        moConfig.Zugangsart = CType(cboZugangsart.SelectedItem, clKiStAMManager.enSubmitType)
        ' The entered text goes through SetPemFilePassword every time, also when empty.
        moConfig.SetPemFilePassword(txtPemPasswort.Text)
        moConfig.KiStAvDL_UseTestSystem = chkUseTestSystem.Checked
        moConfig.KiStAvDL_Elma5UseElsterLogin = chkUseElsterLogin.Checked
        moConfig.SeparateRequestForEachCompany = chkSeparateRequest.Checked
        ' The whole configuration, including the kept accounts and the PEM bytes, is written as
        ' one XML string into a single database setting.
        Settings.DBProps.KiStAMAccountConfiguration.StringValue = moConfig.ToXML()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
