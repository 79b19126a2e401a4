Public Class DragAndDropManager
    Private shadowControl As ucMimevelPictureBox
    Private shadowSplitter As ucMimevelPictureBox
    Private parentPanel As Control
    Private destinyPanels As List(Of Panel)
    Private tempDestinyPanel As Panel
    Private isDragging As Boolean = False
    Private splitterSize As Size
    Private dragOffset As New Point(0, 0)
    Private splitterIsPlaced As Boolean
    Friend slideAtYOnly As Boolean = False


    Friend Sub New(parentPanel As Control)
        Me.New(parentPanel, Nothing)
    End Sub

    Friend Sub New(parentPanel As Control, destinyPanels() As Panel, Optional splitterSize As Size = Nothing)
        Me.parentPanel = parentPanel
        Me.destinyPanels = If(destinyPanels Is Nothing, New List(Of Panel), destinyPanels.ToList())
        ' Size = Nothing is Size.Empty, so an omitted size becomes 500 x 2.
        Me.splitterSize = If(splitterSize.IsEmpty, New Size(500, 2), splitterSize)
    End Sub


    Private Function GetPanelAtMouseLocation(globalMouseLoc As Point) As Panel

        For Each panel As Panel In destinyPanels
            Dim point As Point = panel.PointToClient(globalMouseLoc)
            ' Both edges are inclusive. If panels overlap, the first one in destinyPanels wins.
            If point.Y >= 0 AndAlso point.X >= 0 AndAlso point.Y <= panel.Height AndAlso point.X <= panel.Width Then

                Return panel

            End If

        Next

        Return Nothing

    End Function


    Private Function GetClosesedControlByPoint(point As Point, panel As Control) As Control

        ' A list of controls with allowed controls
        Dim controlList As List(Of Control) = panel.Controls.ToList().Where(Function(x) TypeOf x IsNot PictureBox).Select(Function(x) x).ToList()

        ' Sort the list by top position
        controlList.Sort(
           Function(c1, c2) As Integer
               Return c1.Location.Y.CompareTo(c2.Location.Y)
           End Function)

        Dim diff As Integer = -1
        Dim closestedControl As Control = Nothing

        ' loop the controls and choose the control with smallest difference
        For Each c As Control In controlList
            ' Distance is measured to the control's vertical centre. A control at Y 40 with height
            ' 20 has its centre at 50, so a point at Y 57 gives 7.
            Dim newDiff As Integer = Math.Abs(point.Y - c.Location.Y - CInt(c.Height / 2))

            If diff > newDiff OrElse diff < 0 Then
                diff = newDiff
                closestedControl = c
            Else
                ' The early exit relies on the list being sorted by Y. The distance falls and then
                ' rises, so the first non-improvement ends the search. On a tie the upper control
                ' is kept.
                Exit For
            End If

        Next

        Return closestedControl

    End Function

    Friend Sub StartDrag(control As Control, dragOffset As Point)
        ' The given offset will be used as the dragging Offset

        Me.dragOffset = dragOffset

        StartDrag(control)

    End Sub

    Friend Sub StartDrag(control As Control)
        ' The given control will be used to define height and width, bu not location.
        isDragging = True

        Dim shadowControlImage As New Bitmap(control.Width, control.Height)
        Dim shadowControlGraphics As Graphics = Graphics.FromImage(shadowControlImage)
        shadowControlGraphics.GetHdc()
        shadowControlGraphics.ReleaseHdc()
        shadowControlGraphics.FillRectangle(Brushes.CadetBlue, 0, 0, control.Width, control.Height)
        shadowControl = New ucMimevelPictureBox With {.Size = New Size(control.Width, control.Height), .ImageAutoDispose = shadowControlImage}

        Dim shadowSplitterImage As New Bitmap(splitterSize.Width, splitterSize.Height)
        Dim shadowSplitterGraphics As Graphics = Graphics.FromImage(shadowSplitterImage)
        shadowSplitterGraphics.GetHdc()
        shadowSplitterGraphics.ReleaseHdc()
        shadowSplitterGraphics.FillRectangle(Brushes.Black, 0, 0, splitterSize.Width, splitterSize.Height)
        shadowSplitter = New ucMimevelPictureBox With {.Size = New Size(splitterSize.Width, splitterSize.Height), .ImageAutoDispose = shadowSplitterImage}

        ' The shadow floats on parentPanel, while the splitter goes into the destination panel.
        parentPanel.Controls.Add(shadowControl)
        shadowControl.BringToFront()

    End Sub

    Friend Sub WhileDrag(pointToScreenMouseLoc As Point)

        ' StartDrag must run first. It sets isDragging and creates shadowControl and
        ' shadowSplitter, which are used here.
        If Not isDragging Then
            Exit Sub

        End If

        Dim resetSplitterWidth = Sub(width As Integer)
                                     shadowSplitter.Size = New Size(width, splitterSize.Height)
                                     Dim shadowSplitterImage As New Bitmap(width, splitterSize.Height)
                                     Dim shadowSplitterGraphics As Graphics = Graphics.FromImage(shadowSplitterImage)
                                     shadowSplitterGraphics.GetHdc()
                                     shadowSplitterGraphics.ReleaseHdc()
                                     shadowSplitterGraphics.FillRectangle(Brushes.Black, 0, 0, width, splitterSize.Height)
                                     shadowSplitter.ImageAutoDispose = shadowSplitterImage
                                 End Sub

        Dim placeSplitter = Sub()
                                ' The splitter is the panel width minus 6, and 20 less when the
                                ' vertical scrollbar is visible. A 300 wide panel with a scrollbar
                                ' gives 274.
                                resetSplitterWidth(tempDestinyPanel.Width - 6 + If(tempDestinyPanel.VerticalScroll.Visible, -20, 0))
                                tempDestinyPanel.Controls.Add(shadowSplitter)
                                shadowSplitter.BringToFront()
                                splitterIsPlaced = True
                            End Sub

        ' this Sub will place the splitter and the floating image control (shadowControl)

        ' To put the floating cotrol (shadowControl) we take the current mouse location (pointToScreenMouseLoc) and remove offsets to 
        ' emulate dragging movement. 
        ' The offset is determined by the difference of mouse location on the dragged control when dragging started and the "transparency" of the control.

        ' For the splitter location, we identify the position on the parentPanel (using PointToClient(pointToScreenMouseLoc)), check if 
        ' it is over a destinyPanel (using GetPanelAtMouseLocation(globalMouseLoc)) get the location relative to the container(panel) (using
        ' panel.PointToClient(pointToScreenMouseLoc)), get the closested control that we can get in the panel (using 
        ' GetClosesedControlByPoint(point, panel) and identify the position to set the splitter. If the mouse is above the middle of the 
        ' targeted control, the splitter is positioned above the targeted control, else it's positioned under the targeted control

        Dim parentPanelMouseLoc As Point = parentPanel.PointToClient(pointToScreenMouseLoc)
        Dim panel As Panel = GetPanelAtMouseLocation(pointToScreenMouseLoc)
        ' When the cursor moves to another panel, the splitter leaves the old one. Outside all
        ' panels, tempDestinyPanel becomes Nothing and no splitter is shown.
        If Not tempDestinyPanel Is panel Then
            If Not tempDestinyPanel Is Nothing Then
                tempDestinyPanel.Controls.Remove(shadowSplitter)
                splitterIsPlaced = False
            End If

            tempDestinyPanel = panel

            If Not tempDestinyPanel Is Nothing Then
                placeSplitter.Invoke()
            End If

        End If

        ' EndDrag clears splitterIsPlaced but keeps tempDestinyPanel. A new drag over the same
        ' panel therefore re-adds the splitter here.
        If Not splitterIsPlaced AndAlso Not tempDestinyPanel Is Nothing Then

            placeSplitter.Invoke()

        End If

        If Not tempDestinyPanel Is Nothing Then
            Dim sliderMouseLoc As Point = tempDestinyPanel.PointToClient(pointToScreenMouseLoc)
            Dim c As Control = GetClosesedControlByPoint(sliderMouseLoc, tempDestinyPanel)

            Dim top As Integer
            ' In an empty panel the splitter sits at 3. Otherwise it goes 3 px above the closest
            ' control when the cursor is above that control's centre, else directly under its
            ' bottom edge.
            If c Is Nothing Then
                top = 3
            Else
                Dim middle = c.Location.Y + CInt(c.Height / 2)

                If sliderMouseLoc.Y < middle Then
                    top = c.Location.Y - 3
                Else
                    top = c.Location.Y + c.Height
                End If
            End If

            shadowSplitter.Location = New Point(x:=3,
                                                y:=top)

        End If

        ' Subtracting the offset keeps the grab point under the cursor.
        Dim cursorRelativeLoc As Point = New Point(x:=parentPanelMouseLoc.X - dragOffset.X,
                                                   y:=parentPanelMouseLoc.Y - dragOffset.Y)

        ' to disable movement at X, update the cursorRelativeLoc.X with the value 3
        shadowControl.Location = If(slideAtYOnly, New Point(x:=3, y:=cursorRelativeLoc.Y), cursorRelativeLoc)

    End Sub

    Private Sub ResetDragOffset()
        dragOffset = New Point(0, 0)
    End Sub


    Friend Function EndDrag(globalMouseLoc As Point) As KeyValuePair(Of Control, Point)
        ' this sub returns the panel and the location for the splitter. The destination/Owner control can identify if it should 
        ' consider the splitter. 
        ' If it is already over the splitter, we should just reposition without adding the moved control.
        ' If the receiver control have no splitter placed, the control can be added there.

        If isDragging Then
            isDragging = False
            ResetDragOffset()

            parentPanel.Controls.Remove(shadowControl)

            Dim panel As Panel = GetPanelAtMouseLocation(globalMouseLoc)
            ' The location is read before the splitter is removed. When the mouse is over no
            ' panel, the key is Nothing and the point is the last splitter position.
            Dim splitterLocation As Point = shadowSplitter.Location

            If Not panel Is Nothing Then
                panel.Controls.Remove(shadowSplitter)
                splitterIsPlaced = False
            End If

            Return New KeyValuePair(Of Control, Point)(panel, splitterLocation)
        End If

        ' When not dragging, a default pair is returned, with Key Nothing and an empty point.
        Return Nothing

    End Function

End Class
