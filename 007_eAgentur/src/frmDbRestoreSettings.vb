''' <summary>
''' Nach dem Einspielen der globalen Einstellungen aus einem Backup: zeigt die Programmversion,
''' die in der Datenbank steht, neben der laufenden und übernimmt auf Wunsch die laufende; die
''' übrigen eingespielten Einstellungen lassen sich hier prüfen und anpassen.
''' </summary>
Public Class frmDbRestoreSettings

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Text = SoftwareName & " - " & _T("Einstellungen nach der Wiederherstellung", Nothing)
        pgSettings.SelectedObject = Settings.DBProps
        ShowVersions()
    End Sub

    Private Sub ShowVersions()
        Dim strDBVersion As String = Settings.DBProps.FrontEndVersionNET.Value
        lblVersion.Text = _TF("Version in der Datenbank: {0}", If(IsEmpty(strDBVersion), _T("keine", Nothing), strDBVersion)) & vbNewLine &
                          _TF("Version dieses Programms: {0}", GetMyVersion(True))
        Select Case CType(CheckFrontendVersion(), enAutoUpdateCheckFrontendVersionResult)
            Case enAutoUpdateCheckFrontendVersionResult.FrontendNewerThanBackend
                lblVersion.Text &= vbNewLine & _T("Das Backup stammt von einer neueren Programmversion.", Nothing)
            Case enAutoUpdateCheckFrontendVersionResult.BackendNewerThanFrontend
                lblVersion.Text &= vbNewLine & _T("Für das Backup wurde keine passende Versionsnummer gefunden.", Nothing)
        End Select
        btnTakeVersion.Enabled = CheckFrontendVersion() <> enAutoUpdateCheckFrontendVersionResult.SameVersion
    End Sub

    Private Sub btnTakeVersion_Click(sender As Object, e As EventArgs) Handles btnTakeVersion.Click
        SaveCurrentFrontendVersion()
        ShowVersions()
    End Sub

End Class
