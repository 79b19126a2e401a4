''' <summary>
''' Small window shown while a long action waits (e.g. a sign-in in the web browser): it shows
''' what is awaited, and Abbrechen, or closing the window, cancels the action through its token.
''' </summary>
Public Class frmCancelActionForm

    Private ReadOnly moCancellation As Threading.CancellationTokenSource

    Public Sub New(strCaption As String, strMessage As String, oCancellation As Threading.CancellationTokenSource)
        InitializeComponent()
        Text = strCaption
        lblMessage.Text = strMessage
        btnCancel.Text = _T("Abbrechen", Nothing)
        moCancellation = oCancellation
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub frmCancelActionForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing AndAlso Not moCancellation.IsCancellationRequested Then moCancellation.Cancel()
    End Sub

End Class
