''' <summary>
''' A menu item subclass and a professional renderer that paints that item's background solid red
''' while it is selected; every other item keeps the base rendering.
''' </summary>
Public Class ucToolstripMenuItem
    Inherits ToolStripMenuItem

    Public Sub New()
        MyBase.New()
    End Sub

End Class

Public Class CustomRenderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        MyBase.New()

    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        ' The type test restricts the red highlight to ucToolstripMenuItem, so ordinary menu items
        ' keep the default selected look.
        If TypeOf e.Item Is ucToolstripMenuItem AndAlso e.Item.Selected Then
            e.Graphics.FillRectangle(Brushes.Red, e.Item.Bounds)
        Else
            MyBase.OnRenderMenuItemBackground(e)
        End If
    End Sub
End Class
