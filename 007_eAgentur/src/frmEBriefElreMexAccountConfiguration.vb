''' <summary>
''' ELREMEX-Zugang: Benutzername im Format vendor-CUSTOMER/D00000000 und Passwort.
''' </summary>
Friend Class frmEBriefElreMexAccountConfiguration
    Inherits frmEBriefSimpleUserPasswordAccountConfiguration

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.Text = _T("ELREMEX-Account (vendor-CUSTOMER/D00000000)", Nothing)
    End Sub

End Class
