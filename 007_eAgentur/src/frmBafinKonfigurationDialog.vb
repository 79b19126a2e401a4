''' <summary>
''' Access data of the BaFin portal (AIFMD reports). Issuer-specific accounts stored in the
''' setting are kept.
''' </summary>
Public Class frmBafinKonfigurationDialog

    ''' <summary>
    ''' Loaded once in New and written back whole in btnOK_Click, so values this dialog does not
    ''' show are stored again as they were read.
    ''' </summary>
    Private ReadOnly moConfig As clBafinAPI.clBafinAccountConfiguration

    Public Sub New(eType As clFileTransmission.enTransmissionType)
        InitializeComponent()
        Text = _TF("Zugangsdaten BaFin ({0})", GetDescription(eType))
        moConfig = clBafinAPI.clBafinAccountConfiguration.GetConfiguration(eType, Nothing)
        txtAccountID.Text = moConfig.Bafin_AccountID
        txtPasswort.Text = moConfig.Bafin_Passwort
        txtHaftungsgeberId.Text = moConfig.Bafin_HaftungsgeberId
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        moConfig.Bafin_AccountID = txtAccountID.Text
        moConfig.Bafin_Passwort = txtPasswort.Text
        moConfig.Bafin_HaftungsgeberId = txtHaftungsgeberId.Text
        ' The whole configuration goes into one database setting as XML and replaces its previous
        ' content.
        Settings.DBProps.BafinAccountConfiguration.StringValue = moConfig.ToXML()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
