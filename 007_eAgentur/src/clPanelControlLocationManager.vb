''' <summary>
''' Stacks the visible controls of one panel top to bottom with a fixed top margin, optionally
''' stretching each to the panel width or aligning it to the right edge. The list overload of
''' UpdateControlLocations rebuilds the panel's control collection from a caller-supplied order,
''' either fully or from a given index onward. It keeps the scroll position and the focused table
''' across that rebuild. When a watermark text was given and the panel ends up with no controls, a
''' pre-rendered bitmap of that text is shown as the background.
''' </summary>
Friend Class clPanelControlLocationManager


    Private ReadOnly panel As Panel
    Private ReadOnly adjustWidth As Boolean
    Private ReadOnly controlHight As Integer
    Private ReadOnly marginTop As Integer = 3
    Private ReadOnly marginLeft As Integer = 3
    Private ReadOnly alignRight As Boolean
    Private ReadOnly watermark As Image


    Public Sub New(panel As Panel, controlHight As Integer, adjustWidth As Boolean, Optional alignRight As Boolean = False, Optional watermarkText As String = Nothing)

        Me.panel = panel
        ' With layout None, the watermark bitmap is painted once at the top-left at its natural
        ' size instead of being tiled or stretched.
        panel.BackgroundImageLayout = Windows.Forms.ImageLayout.None
        Me.adjustWidth = adjustWidth
        Me.alignRight = alignRight
        Me.controlHight = controlHight

        If Not String.IsNullOrEmpty(watermarkText) Then
            ' The bitmap takes the panel's size at construction, so later resizing of the panel
            ' does not resize the watermark.
            watermark = New Bitmap(panel.Width, panel.Height)
            Dim g As Graphics = Graphics.FromImage(watermark)
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.DrawString(watermarkText, New Font(Control.DefaultFont.Name, Control.DefaultFont.Height, FontStyle.Regular), SystemBrushes.ActiveBorder, 0, 0)
        End If

    End Sub

    Public Sub New(panel As Panel, adjustWidth As Boolean, Optional alignRight As Boolean = False, Optional watermarkText As String = Nothing)
        Me.New(panel, -1, adjustWidth, alignRight, watermarkText)
    End Sub


    Friend Sub ClearPanel()
        panel.Controls.ToList().ForEach(
        Sub(c)
            ' Scroll bars are kept, so only content controls are removed.
            If Not TypeOf c Is VScrollBar Then
                panel.Controls.Remove(c)
            End If

        End Sub)
    End Sub


    Private Function GetControlsLowerOrHigherThanPoint(location As Point, lowerThanPoint As Boolean) As List(Of Control)

        If lowerThanPoint Then
            ' "Lower" means further down the screen, which is a larger Y; the comparison is
            ' strict, so a control at exactly location.Y is in neither list.
            Return panel.Controls.ToList().Where(Function(x) x.Location.Y > location.Y).Select(Function(x) x).ToList()

        End If

        Return panel.Controls.ToList().Where(Function(x) x.Location.Y < location.Y).Select(Function(x) x).ToList()

    End Function



    ''' <summary>
    ''' Returns the nearest control strictly below the point: ascending sort by Y, then the first
    ''' entry. With tops at 3, 40 and 80 and location.Y = 40, this returns the control at 80.
    ''' </summary>
    Friend Function GetNextControlUnderLocation(location As Point) As Control
        Dim controlList As List(Of Control) = GetControlsLowerOrHigherThanPoint(location, True)

        If controlList.Count = 0 Then
            Return Nothing
        End If

        controlList.Sort(
            Function(c1, c2) As Integer
                Return c1.Location.Y.CompareTo(c2.Location.Y)
            End Function)

        Return controlList.First()

    End Function


    ''' <summary>
    ''' Mirror of the method above: controls strictly above, sorted ascending, so Last is the
    ''' nearest one. With the same tops and location.Y = 40, this returns the control at 3.
    ''' </summary>
    Friend Function GetNextControlOverLocation(location As Point) As Control
        Dim controlList As List(Of Control) = GetControlsLowerOrHigherThanPoint(location, False)

        If controlList.Count = 0 Then
            Return Nothing
        End If

        controlList.Sort(
            Function(c1, c2) As Integer
                Return c1.Location.Y.CompareTo(c2.Location.Y)
            End Function)

        Return controlList.Last()

    End Function


    Friend Sub UpdateControlLocations()

        Dim top As Integer = 0
        Dim height As Integer = 0

        For Each c As Control In panel.Controls
            If CType(c, Control).Visible Then

                Dim left As Integer = If(alignRight = True, (panel.Width - c.Width) - c.Margin.Right - c.Margin.Left, marginLeft)
                ' Each top is the previous top plus that control's height plus the margin. Heights
                ' 30 and 50 give tops 3 and 36.
                top += marginTop + height
                c.Location = New Point(left, top)

                If adjustWidth = True Then
                    c.Width = (panel.Width - c.Margin.Left) - c.Margin.Right
                End If
                height = c.Height
            End If
        Next

    End Sub


    Friend Sub UpdateControlLocations(controlList As List(Of Control), resetToOldScrollPosition As Boolean, Optional redrawFromIndex As Integer = 0)

        ' Read before any control is removed, so it holds the position that was on screen before
        ' the rebuild.
        Dim oldScrollPos As Integer = panel.VerticalScroll.Value

        ' Painting stays off until the matching call near the end, so the panel is not redrawn
        ' while it is half rebuilt.
        mdTools.SetRedrawEnabled(panel, False)

        Dim tableFocus As ucSqltable = Nothing

        ' The focused table is remembered here so that focus can be given back to it after the
        ' controls are added again.
        For Each c In controlList
            If TypeOf c Is ucSqltable AndAlso CType(c, ucSqltable).IsFocused Then
                tableFocus = CType(c, ucSqltable)
                Exit For
            End If
        Next


        If redrawFromIndex > 0 Then
            ' Removes controls from the end down to redrawFromIndex, so the indices still to be
            ' removed stay valid; lower panel controls remain in place.
            For i As Integer = panel.Controls.Count - 1 To redrawFromIndex Step -1
                panel.Controls.RemoveAt(i)
            Next

        Else
            panel.Controls.Clear()

        End If

        Dim controlsListToAdd As New List(Of Control)
        Dim countControl As Integer = 0
        Dim height As Integer = 0
        Dim top As Integer = 0

        For Each c In controlList
            ' countControl counts only visible entries of the list, so redrawFromIndex is compared
            ' against visible positions.
            If c.Visible AndAlso countControl >= redrawFromIndex AndAlso Not TypeOf c Is VScrollBar Then
                If adjustWidth = True Then
                    c.Width = (panel.Width - c.Margin.Left) - c.Margin.Right
                End If

                Dim left As Integer = If(alignRight = True, (panel.Width - c.Width) - c.Margin.Right - c.Margin.Left + marginLeft, marginLeft)
                top += marginTop + height
                c.Location = New Point(left, top)

                controlsListToAdd.Add(c)

                height = c.Height

            End If

            ' Visible controls that are skipped still update top and height from where they
            ' already sit. The first placed control therefore follows the last kept one: a kept
            ' control at 36 with height 50 puts the next at 89.
            If c.Visible Then
                countControl += 1
                height = c.Height
                top = c.Location.Y
            End If

        Next

        panel.Controls.AddRange(controlsListToAdd.ToArray())


        If Not watermark Is Nothing AndAlso panel.Controls.Count = 0 Then
            panel.BackgroundImage = watermark
        Else
            panel.BackgroundImage = Nothing
        End If

        If resetToOldScrollPosition Then
            ' The new content can be shorter than before, so the old value is capped at the new
            ' Maximum.
            panel.VerticalScroll.Value = If(oldScrollPos > panel.VerticalScroll.Maximum, panel.VerticalScroll.Maximum, oldScrollPos)
            panel.PerformLayout()
        End If

        mdTools.SetRedrawEnabled(panel, True)
        panel.Refresh()

        If Not tableFocus Is Nothing Then
            tableFocus.FocusAsTable()
            tableFocus.btnTableSelect.SetFocus()
        End If


    End Sub

End Class
