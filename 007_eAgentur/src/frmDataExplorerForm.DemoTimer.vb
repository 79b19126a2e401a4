Partial Public Class frmDataExplorerForm
    ''' <summary>The two-minute trial of an unlicensed module is over: the module window closes.</summary>
    Private Sub DemoTimerElapsed(sender As Object, e As EventArgs)
        moTimer.Enabled = False
        ShowInfo(_T("Lizenz nicht gültig", Nothing), _T("Die Testzeit für dieses Modul ist abgelaufen. Das Modul wird beendet.", Nothing))
        Close()
    End Sub
End Class
