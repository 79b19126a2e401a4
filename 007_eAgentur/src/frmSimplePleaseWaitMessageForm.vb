''' <summary>
''' Kleines Fenster ohne Rahmen mit einer Meldung, solange das Programm beschäftigt ist (z. B. beim
''' Neustart); der Aufrufer zeigt es mit Show und schließt es selbst.
''' </summary>
Public Class frmSimplePleaseWaitMessageForm
    Inherits Form

    Private ReadOnly lblMessage As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New(strMessage As String)
        FormBorderStyle = FormBorderStyle.FixedSingle
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ClientSize = New Size(360, 80)
        Text = SoftwareName
        lblMessage.Text = _T(strMessage, Nothing)
        Controls.Add(lblMessage)
    End Sub

End Class
