''' <summary>
''' Shows the wait cursor on a control for the time of a Using block.
''' </summary>
Public Class clHourglass
    Implements IDisposable

    Private ReadOnly moControl As Control
    Private ReadOnly mbUseWaitCursor As Boolean

    Public Sub New(oControl As Control)
        moControl = oControl
        If moControl Is Nothing Then Return
        mbUseWaitCursor = moControl.UseWaitCursor
        moControl.UseWaitCursor = True
        Cursor.Current = Cursors.WaitCursor
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If moControl Is Nothing OrElse moControl.IsDisposed Then Return
        moControl.UseWaitCursor = mbUseWaitCursor
        Cursor.Current = Cursors.Default
    End Sub
End Class
