''' <summary>
''' A button with a drop-down part: a click on its arrow at the right shows DropdownMenu, a click
''' elsewhere is an ordinary Click.
''' </summary>
Public Class ucSplitButtonWithContextMenu
    Inherits Button

    Private Const cnArrowWidth As Integer = 16

    Public Property DropdownMenu As ContextMenuStrip

    Protected Overrides Sub OnClick(e As EventArgs)
        Dim pt As Point = PointToClient(Cursor.Position)
        If DropdownMenu IsNot Nothing AndAlso pt.X >= Width - cnArrowWidth Then
            DropdownMenu.Show(Me, New Point(0, Height))
        Else
            MyBase.OnClick(e)
        End If
    End Sub

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        MyBase.OnPaint(pevent)
        If DropdownMenu Is Nothing Then Return
        Dim x As Integer = Width - cnArrowWidth
        pevent.Graphics.DrawLine(SystemPens.ControlDark, x, 4, x, Height - 4)
        Dim nMid As Integer = x + cnArrowWidth \ 2
        pevent.Graphics.FillPolygon(SystemBrushes.ControlText, {New Point(nMid - 4, Height \ 2 - 2), New Point(nMid + 4, Height \ 2 - 2), New Point(nMid, Height \ 2 + 2)})
    End Sub
End Class
