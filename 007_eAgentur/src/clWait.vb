''' <summary>
''' Keeps the wait state of a long loop on the UI thread visible: the wait cursor stays on and the
''' active form repaints what the loop has changed so far.
''' </summary>
Public Class clWait

    Public Shared Sub Update()
        Cursor.Current = Cursors.WaitCursor
        Form.ActiveForm?.Update()
    End Sub

End Class
