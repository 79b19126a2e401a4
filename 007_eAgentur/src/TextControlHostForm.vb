Partial Public Class ucWinWord

    ''' <summary>
    ''' A window that is never seen (off screen, no taskbar button, no frame): it holds the shared
    ''' text control of the main window, so the control stays created while no document shows it.
    ''' </summary>
    Public Class TextControlHostForm
        Inherits Form

        Public Sub New()
            ShowInTaskbar = False
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            Location = New Point(-32000, -32000)
        End Sub
    End Class

End Class
