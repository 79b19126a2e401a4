' Adds drag-to-pan and Ctrl+wheel zoom to a control hosted in a scrolling Panel, and the owning
' control forwards its mouse events here. Pressing the first extra mouse button records the start
' point and scroll offsets and captures the mouse. Moves then scroll the parent panel, and a
' release or a move without that button ends the drag. The parent must be a Panel.
Imports System.Drawing
Imports System.Windows.Forms
Imports garveLin.Net.Tools.Interfaces

Friend Class ZoomPanPanelHelper(Of T As Control)
    Implements IDirectMouseWheelRecipient
    Private owner As T

    Public Sub New(owner As T)
        Me.owner = owner
    End Sub

    Friend Sub OnMouseDown(e As MouseEventArgs)
        If e.Button = MouseButtons.XButton1 Then
            ' Screen coordinates are used because the owner moves as the panel scrolls, so its
            ' client coordinates would shift under the pointer during the drag.
            ptMouseStart = owner.PointToScreen(e.Location)
            Dim pnl As Panel = owner.Parent
            ptScrollStart = New Point(pnl.HorizontalScroll.Value,
                                      pnl.VerticalScroll.Value)
            owner.Capture = True
            owner.Cursor = Cursors.Hand
        End If
    End Sub

    Private ptMouseStart As Point
    Private ptScrollStart As Point

    Friend Sub OnMouseMove(e As MouseEventArgs)
        If owner.Capture Then
            If e.Button <> MouseButtons.XButton1 Then
                OnMouseUp(e)
                Exit Sub
            End If

            Dim ptMouseDelta As Point = owner.PointToScreen(e.Location)
            Dim deltaX As Integer = ptMouseDelta.X - ptMouseStart.X
            Dim deltaY As Integer = ptMouseDelta.Y - ptMouseStart.Y

            Dim pnl As Panel = owner.Parent
            ' Dragging 30 px right from a scroll value of 100 gives 70, and the result is clamped
            ' to 0..Maximum.
            pnl.HorizontalScroll.Value = Math.Min(Math.Max(ptScrollStart.X - deltaX, 0), pnl.HorizontalScroll.Maximum)
            pnl.VerticalScroll.Value = Math.Min(Math.Max(ptScrollStart.Y - deltaY, 0), pnl.VerticalScroll.Maximum)
        End If
    End Sub

    Friend Sub OnMouseUp(e As MouseEventArgs)
        owner.Cursor = Cursors.Arrow
        owner.Capture = False
    End Sub

    ''' <summary>
    ''' Erzeugen einer Ereignisses zum Zoomfaktor anzupassen
    ''' </summary>
    ''' <returns>True, wenn das Mausradereignis behandelt wurde, sonst False</returns>
    Friend Function OnMouseWheel(e As MouseEventArgs) As Boolean
        ' Only Ctrl alone passes this equality, not Ctrl with Shift or Alt. Otherwise the function
        ' returns its default False and the owner falls back to its normal wheel handling.
        If Control.ModifierKeys = Keys.Control Then
            RaiseEvent Zoom(Me, e)
            OnMouseWheel = True
        End If
    End Function

    Public Event Zoom As MouseEventHandler Implements IDirectMouseWheelRecipient.Zoom
End Class
