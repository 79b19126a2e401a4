''' <summary>
''' Access data of the Bundesbank portal for one transmission type (InvV, AWS, AWZEL, AUSWI),
''' stored in the setting of that type. Issuer-specific accounts stored there are kept.
''' </summary>
Public Class frmBbkKonfigurationDialog

    ''' <summary>
    ''' Used both for reading the configuration in New and for choosing the setting in GetSetting,
    ''' so reading and writing always refer to the same transmission type.
    ''' </summary>
    Private ReadOnly meType As clFileTransmission.enTransmissionType
    Private ReadOnly moConfig As clBbkAccountConfiguration

    Public Sub New(eType As clFileTransmission.enTransmissionType)
        InitializeComponent()
        meType = eType
        Text = _TF("Zugangsdaten Bundesbank ({0})", GetDescription(eType))
        moConfig = clBbkAccountConfiguration.GetConfiguration(eType, Nothing)
        txtAccountID.Text = moConfig.Bbk_AccountID
        txtPasswort.Text = moConfig.Bbk_Passwort
    End Sub

    ''' <summary>
    ''' Maps the transmission type to its setting. InvV, AWS and AWZEL each have their own setting,
    ''' and every other type, not only AUSWI, is written to the AUSWI setting.
    ''' </summary>
    Private Function GetSetting() As clDBProperties.clDBPropertyString
        Select Case meType
            Case clFileTransmission.enTransmissionType.enBbkInvv
                Return Settings.DBProps.BbkInvVAccountConfiguration
            Case clFileTransmission.enTransmissionType.enBbKAWS
                Return Settings.DBProps.BbkAWSAccountConfiguration
            Case clFileTransmission.enTransmissionType.enBbkAWZEL
                Return Settings.DBProps.BbkAWZELAccountConfiguration
            Case Else
                Return Settings.DBProps.BbkAUSWIAccountConfiguration
        End Select
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        moConfig.Bbk_AccountID = txtAccountID.Text
        moConfig.Bbk_Passwort = txtPasswort.Text
        ' Serialises the whole configuration object read in New, so entries this dialog does not
        ' show are stored again unchanged.
        GetSetting().StringValue = moConfig.ToXML()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
