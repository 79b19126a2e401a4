''' <summary>
''' Tile of the field lists of ucSqlDesigner (table field, all fields, extended field, custom where).
''' A double click selects it; dragged onto the select or where panel it is selected there.
''' </summary>
Public MustInherit Class ucSqlFieldBase
    Inherits UserControl

    Friend Event UpdateSelectPanel()
    Friend Event UpdateWherePanel()
    ''' <summary>Raised at the end of a drag: the panel it was dropped on (Nothing outside) and the place.</summary>
    Friend Event DroppedOn(sender As ucSqlFieldBase, panel As Control, atLocation As Point)

    Protected moDragDropManager As DragAndDropManager
    Protected WithEvents FieldLable As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
    Private mbDragging As Boolean

    Public Sub New(ByVal DragDropManager As DragAndDropManager)
        moDragDropManager = DragDropManager
        Height = 22
        Margin = New Padding(1)
        BackColor = Color.White
        Controls.Add(FieldLable)
    End Sub

    Protected Sub Init()
        UpdateDisplayedName()
    End Sub

    Friend MustOverride Sub SelectMeSelectPanel(atLocation As Point)
    Friend MustOverride Sub DeselectMeSelectPanel()
    Friend MustOverride Sub UpdateDisplayedName()
    Friend MustOverride Sub SelectMeWherePanel(atLocation As Point)
    Friend MustOverride Sub DeselectMeWherePanel()

    Protected Sub RaiseUpdateSelectPanel()
        RaiseEvent UpdateSelectPanel()
    End Sub

    Protected Sub RaiseUpdateWherePanel()
        RaiseEvent UpdateWherePanel()
    End Sub

    Private Sub FieldLable_DoubleClick(sender As Object, e As EventArgs) Handles FieldLable.DoubleClick
        SelectMeSelectPanel(Point.Empty)
    End Sub

    Private Sub FieldLable_MouseDown(sender As Object, e As MouseEventArgs) Handles FieldLable.MouseDown
        If e.Button = MouseButtons.Left AndAlso moDragDropManager IsNot Nothing Then
            mbDragging = True
            moDragDropManager.StartDrag(Me, e.Location)
        End If
    End Sub

    Private Sub FieldLable_MouseMove(sender As Object, e As MouseEventArgs) Handles FieldLable.MouseMove
        If mbDragging Then moDragDropManager.WhileDrag(FieldLable.PointToScreen(e.Location))
    End Sub

    Private Sub FieldLable_MouseUp(sender As Object, e As MouseEventArgs) Handles FieldLable.MouseUp
        If Not mbDragging Then Return
        mbDragging = False
        Dim kvpDrop As KeyValuePair(Of Control, Point) = moDragDropManager.EndDrag(FieldLable.PointToScreen(e.Location))
        If kvpDrop.Key IsNot Nothing Then RaiseEvent DroppedOn(Me, kvpDrop.Key, kvpDrop.Value)
    End Sub
End Class
