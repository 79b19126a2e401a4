' Extends the WinForms tab control with optional owner-drawn headers and a close button on each
' tab. OnPaint calls DrawControl, which paints the pane, then each tab through DrawTab. DrawTab
' calls DrawTabRotated, which renders the tab body into an upright bitmap and rotates it to match
' Alignment. Mouse handling uses GetHoveredTab and LeftClickedX to locate a click on a tab's 16x16
' close area, suppress the page switch and call CloseTab. CloseTab raises TabPageClosing with a
' TabPageClosingEventArgs before removing the page.
Imports eAgentur.Tools
Imports System.Windows.Forms.VisualStyles
Public Class ucTabControl
    Inherits TabControl

    ''' <summary>
    ''' Backing field for Closable. It is read directly by the Selecting and MouseDown handlers.
    ''' </summary>
    Private _bCanbeClosed As Boolean = False

    ''' <summary>
    ''' Raised by CloseTab before a page is removed. The page is removed afterwards unless the args'
    ''' Cancel is True.
    ''' </summary>
    Event TabPageClosing(ByVal sender As Object, ByVal e As TabPageClosingEventArgs)

    Public Sub New()

        ' With a non-system theme the control always paints itself, so OnPaint and DrawControl
        ' run. With the system theme, UserPaint is left to the Closable setter.
        If Not clTheme.IsSystemTheme() Then
            SetStyle(ControlStyles.UserPaint, True)
        End If

        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)

    End Sub

    ''' <summary>
    ''' Under the system theme, turning this on also switches on UserPaint, because the close icons
    ''' exist only in the custom drawing. Turning it off hands painting back to the native control.
    ''' Under other themes it only toggles the close behaviour.
    ''' </summary>
    <ComponentModel.DefaultValue(False)>
    Public Property Closable As Boolean
        Get
            Return _bCanbeClosed
        End Get
        Set(value As Boolean)

            If clTheme.IsSystemTheme() Then
                SetStyle(ControlStyles.UserPaint, value)
            End If
            _bCanbeClosed = value
        End Set
    End Property

    <ComponentModel.DefaultValue(True)>
    Public Property ShowHeader As Boolean
        Get
            ' Derived from Appearance rather than stored, so any code that sets Appearance to
            ' FlatButtons also makes this read False.
            Return Appearance <> TabAppearance.FlatButtons
        End Get
        Set(value As Boolean)
            If value Then
                Appearance = TabAppearance.Normal
                ItemSize = New Size(0, 0)
                SizeMode = TabSizeMode.Normal
            Else
                ' Flat buttons in fixed mode with a 1-pixel item height shrink the header strip to
                ' almost nothing, hiding the tabs while the pages stay usable.
                Appearance = TabAppearance.FlatButtons
                ItemSize = New Size(0, 1)
                SizeMode = TabSizeMode.Fixed
            End If
        End Set
    End Property

    Protected Overrides Sub ScaleControl(ByVal factor As System.Drawing.SizeF, ByVal specified As System.Windows.Forms.BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
    End Sub

    Protected Overrides Sub ScaleCore(ByVal dx As Single, ByVal dy As Single)
        MyBase.ScaleCore(dx, dy)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' With the header hidden, only the base painting runs, so neither the custom tabs nor
        ' PaintSubItems are drawn.
        If ShowHeader Then   'Custom Code here to avoid draw tabheader on custominvoice controls
            DrawControl(e.Graphics)
            ucCustomFormWindowlessControlBase.PaintSubItems(Me, e)
        End If

    End Sub

    ''' <summary>
    ''' Hit-tests each tab rectangle in order and returns the first index that contains the point.
    ''' It returns -1 when the point is outside every tab, and callers check for that before
    ''' indexing.
    ''' </summary>
    Private Function GetHoveredTab(ByVal location As Point) As Integer
        For i As Integer = 0 To Me.TabCount - 1
            If Me.GetTabRect(i).Contains(location) Then Return i
        Next
        Return -1 'notfound
    End Function

    ''' <summary>
    ''' True only while the left button is down and the point lies in the 16x16 close area at the
    ''' tab's right edge. For a tab rect at X=100, Y=2, 80 wide and 20 high, the area starts at
    ''' (163, 5), since 180-17=163 and 2+((20-16)&gt;&gt;1)+1=5. DrawTab places the close icon with
    ''' the same formula.
    ''' </summary>
    Private Function LeftClickedX(ByVal location As Point, ByVal nTab As Integer) As Boolean
        If Control.MouseButtons = MouseButtons.Left Then
            Dim Rect As Rectangle = Me.GetTabRect(nTab)
            Return Use(New Rectangle(Rect.Right - 17, Rect.Y + ((Rect.Height - 16) >> 1) + 1, 16, 16)).Contains(location)
        End If
        Return False
    End Function

    Private Sub ucTabControl_Selecting(ByVal sender As Object, ByVal e As TabControlCancelEventArgs) Handles Me.Selecting
        ' Selecting carries no mouse position, so the current cursor position is fetched and
        ' converted to client coordinates.
        Dim location As Point = Me.PointToClient(Control.MousePosition)
        Dim nTab As Integer = GetHoveredTab(location)
        If (nTab >= 0) Then
            If (LeftClickedX(location, nTab)) Then
                If _bCanbeClosed Then
                    ' Keeps the control from switching to a page whose close button was pressed.
                    ' The MouseDown handler closes that page.
                    e.Cancel = True 'Cancel Changing to this page when the X ist clicked
                End If
            End If
        End If
    End Sub

    Private Sub ucTabControl_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        Dim nTab As Integer = GetHoveredTab(e.Location)
        If nTab >= 0 Then
            ' A middle click closes the tab even when Closable is False.
            If e.Button = MouseButtons.Middle Then
                CloseTab(nTab)
                Exit Sub
            End If
            If _bCanbeClosed Then
                If LeftClickedX(e.Location, nTab) Then
                    CloseTab(nTab)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes a page index, which must be valid for TabPages. The event handler sees the page while
    ''' it is still in the collection.
    ''' </summary>
    Public Sub CloseTab(ByVal nclicked As Integer)
        Dim Page As TabPage = Me.TabPages(nclicked)
        Dim args As New TabPageClosingEventArgs(Page)
        RaiseEvent TabPageClosing(Me, args)
        If (Not args.Cancel) Then
            Me.TabPages.Remove(Page)
        End If
    End Sub

    Public Sub DrawControl(ByVal g As Graphics)
        If Me.Visible Then 'visual control
            ' useVisualStyles stays False unless all three required theme elements exist. It is
            ' then passed to every DrawTab call, so all tabs in one paint use the same style.
            Dim displayRect As Rectangle = Me.DisplayRectangle, useVisualStyles As Boolean = False

            If Application.RenderWithVisualStyles AndAlso _
                VisualStyles.VisualStyleRenderer.IsElementDefined(VisualStyleElement.Tab.Pane.Normal) AndAlso _
                VisualStyles.VisualStyleRenderer.IsElementDefined(VisualStyleElement.Tab.TabItem.Normal) AndAlso _
                VisualStyles.VisualStyleRenderer.IsElementDefined(VisualStyleElement.Tab.TabItem.Pressed) Then
                useVisualStyles = True
                Dim renderer As New VisualStyleRenderer(VisualStyleElement.Tab.Pane.Normal)
                ' The themed pane is drawn slightly larger than DisplayRectangle: 2 px wider, 1 px
                ' taller, then grown by the 3D border width on every side. This makes its border
                ' surround the page area.
                displayRect.Width += 2
                displayRect.Height += 1
                Dim d As Integer = SystemInformation.Border3DSize.Width
                displayRect.Inflate(d, d)
                renderer.DrawBackground(g, displayRect)
            Else
                Dim tabstripRect, tabRect As Rectangle
                tabstripRect = Me.ClientRectangle
                tabRect = New Rectangle(tabstripRect.Location, tabstripRect.Size)

                ' Works out the band between the client edge and the display rectangle on the side
                ' where the tabs sit. It is clamped at 0 so a tiny control never gets a negative
                ' size.
                Select Case Me.Alignment
                    Case TabAlignment.Top
                        tabRect.Height = Math.Max(0, displayRect.Top - tabRect.Top - 1)
                    Case TabAlignment.Bottom
                        tabRect.Height = Math.Max(0, tabRect.Bottom - displayRect.Bottom - 1)
                        tabRect.Y = tabstripRect.Bottom - tabRect.Height
                    Case TabAlignment.Right
                        tabRect.Width = Math.Max(0, tabRect.Right - displayRect.Right - 1)
                        tabRect.X = tabstripRect.Right - tabRect.Right
                    Case Else
                        tabRect.Width = Math.Max(0, displayRect.Left - tabRect.Left - 1)
                End Select

                Dim b As Brush = New SolidBrush(Me.BackColor)
                g.FillRectangle(b, tabstripRect)
                b.Dispose()
                ControlPaint.DrawBorder3D(g, tabRect, Border3DStyle.Sunken, Border3DSide.All)
            End If

            ' Unselected tabs are painted first and the selected tab last, so its larger bounds
            ' overlap its neighbours.
            For i As Integer = 0 To Me.TabCount - 1
                If i <> Me.SelectedIndex Then
                    DrawTab(g, i, Me.TabPages(i), False, useVisualStyles)
                End If
            Next

            If Me.SelectedIndex >= 0 Then
                DrawTab(g, Me.SelectedIndex, Me.TabPages(Me.SelectedIndex), True, useVisualStyles)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each tab is drawn upright into its own bitmap and then rotated, so DrawSingleTab and
    ''' DrawSingleTabVS only ever handle the top-aligned shape. Any exception during drawing is
    ''' caught here and passed to SilentlyIgnoreException, so it does not escape the paint.
    ''' </summary>
    <DebuggerStepThrough()> Friend Sub DrawTabRotated(ByVal g As Graphics, ByVal pagebounds As Rectangle, ByVal selected As Boolean, ByVal hot As Boolean, ByVal useVisualStyles As Boolean)

        Try

            Dim tabbounds As Rectangle = GetSelectedBounds(pagebounds, selected)
            Dim sz As Size = GetRotatedSize(tabbounds)
            Dim tabImage As New Bitmap(sz.Width, sz.Height)

            Using tg As Graphics = Graphics.FromImage(tabImage)
                If useVisualStyles Then
                    DrawSingleTabVS(tg, sz, selected, hot)
                Else
                    DrawSingleTab(tg, sz, selected)
                End If
            End Using

            Select Case Me.Alignment
                Case System.Windows.Forms.TabAlignment.Right
                    ' Right turns 90 degrees, Bottom 180 and Left 270. Top needs no rotation.
                    tabImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
                Case System.Windows.Forms.TabAlignment.Bottom
                    tabImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
                Case System.Windows.Forms.TabAlignment.Left
                    tabImage.RotateFlip(RotateFlipType.Rotate270FlipNone)
            End Select

            g.DrawImage(tabImage, tabbounds.Location)

        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Chooses the theme part by priority: Pressed for the selected tab, then Hot under the cursor,
    ''' then Normal. It fills the whole bitmap from the origin.
    ''' </summary>
    Friend Sub DrawSingleTabVS(ByVal g As Graphics, ByVal size As Size, ByVal selected As Boolean, ByVal hot As Boolean)
        Dim bounds As Rectangle = New Rectangle(0, 0, size.Width, size.Height)

        'we use vs renderer
        Dim renderer As VisualStyleRenderer
        If selected Then
            renderer = New VisualStyleRenderer(VisualStyleElement.Tab.TabItem.Pressed)
        ElseIf hot Then
            renderer = New VisualStyleRenderer(VisualStyleElement.Tab.TabItem.Hot)
        Else
            renderer = New VisualStyleRenderer(VisualStyleElement.Tab.TabItem.Normal)
        End If
        renderer.DrawBackground(g, bounds)
        renderer.DrawEdge(g, bounds, Edges.Diagonal, EdgeStyle.Sunken, EdgeEffects.Soft)

    End Sub

    ''' <summary>
    ''' The outer polygon traces the tab outline with 3-pixel diagonal corners and an open bottom.
    ''' The second polygon is the same outline inset by one pixel, used for the inner bevel lines.
    ''' </summary>
    Friend Sub DrawSingleTab(ByVal g As Graphics, ByVal size As Size, ByVal selected As Boolean)

        Dim polygon() As Point = New Point(5) {}
        Dim polygon2() As Point = New Point(5) {}

        polygon(0) = New Point(0, size.Height - 2)
        polygon(1) = New Point(0, 3)
        polygon(2) = New Point(3, 0)
        polygon(3) = New Point(size.Width - 1 - 3, 0)
        polygon(4) = New Point(size.Width - 1, 3)
        polygon(5) = New Point(size.Width - 1, size.Height - 2)
        polygon2(0) = New Point(1, size.Height - 2)
        polygon2(1) = New Point(1, 3)
        polygon2(2) = New Point(3, 1)
        polygon2(3) = New Point(size.Width - 1 - 3, 1)
        polygon2(4) = New Point(size.Width - 1 - 1, 3)
        polygon2(5) = New Point(size.Width - 1 - 1, size.Height - 2)

        Dim b As Brush = New SolidBrush(SystemColors.Window)
        g.FillPolygon(b, polygon)

        If selected Then
            ' For the selected tab the fill runs 4 px past the bottom of the bitmap area, so no
            ' border line separates the tab from the page.
            g.FillRectangle(b, New Rectangle(0, size.Height - 2, size.Width - 1, 4))
        End If

        b.Dispose()

        Dim darkDark As New Pen(SystemColors.ControlDarkDark)
        Dim dark As New Pen(SystemColors.ControlDark)
        Dim light As New Pen(SystemColors.ControlLight)
        Dim lightLight As New Pen(SystemColors.ControlLightLight)

        ' The light and dark pens differ per alignment because the bitmap is rotated afterwards.
        ' The edge colours are chosen for the final orientation rather than the upright one.
        Select Case Alignment

            Case TabAlignment.Top
                g.DrawLine(lightLight, polygon(0), polygon(1))
                g.DrawLine(lightLight, polygon(1), polygon(2))
                g.DrawLine(lightLight, polygon(2), polygon(3))
                g.DrawLine(darkDark, polygon(4), polygon(5))
                g.DrawLine(light, polygon2(0), polygon2(1))
                g.DrawLine(light, polygon2(1), polygon2(2))
                g.DrawLine(light, polygon2(2), New Point(polygon2(3).X + 1, polygon2(3).Y))
                g.DrawLine(dark, New Point(polygon2(4).X, polygon2(4).Y - 1), polygon2(5))
                Exit Select
            Case TabAlignment.Bottom
                g.DrawLine(darkDark, polygon(0), polygon(1))
                g.DrawLine(darkDark, polygon(1), polygon(2))
                g.DrawLine(darkDark, polygon(2), polygon(3))
                g.DrawLine(lightLight, polygon(4), polygon(5))
                g.DrawLine(dark, polygon2(0), polygon2(1))
                g.DrawLine(dark, polygon2(1), polygon2(2))
                g.DrawLine(dark, polygon2(2), New Point(polygon2(3).X + 1, polygon2(3).Y))
                g.DrawLine(light, New Point(polygon2(4).X, polygon2(4).Y - 1), polygon2(5))
                Exit Select

            Case TabAlignment.Right
                g.DrawLine(lightLight, polygon(0), polygon(1))
                g.DrawLine(darkDark, polygon(2), polygon(3))
                g.DrawLine(darkDark, polygon(3), polygon(4))
                g.DrawLine(darkDark, polygon(4), polygon(5))
                g.DrawLine(light, polygon2(0), New Point(polygon2(1).X, polygon2(1).Y - 1))
                g.DrawLine(dark, New Point(polygon2(2).X - 1, polygon2(2).Y), polygon2(3))
                g.DrawLine(dark, polygon2(3), polygon2(4))
                g.DrawLine(dark, polygon2(4), polygon2(5))

            Case Else
                g.DrawLine(darkDark, polygon(0), polygon(1))
                g.DrawLine(lightLight, polygon(2), polygon(3))
                g.DrawLine(lightLight, polygon(3), polygon(4))
                g.DrawLine(lightLight, polygon(4), polygon(5))
                g.DrawLine(dark, polygon2(0), New Point(polygon2(1).X, polygon2(1).Y - 1))
                g.DrawLine(light, New Point(polygon2(2).X - 1, polygon2(2).Y), polygon2(3))
                g.DrawLine(light, polygon2(3), polygon2(4))
                g.DrawLine(light, polygon2(4), polygon2(5))

        End Select

    End Sub

    ''' <summary>
    ''' Selected tabs keep their full size and are shifted 1 to 2 px. Unselected tabs lose 3 px on
    ''' the side facing away from the page. For Top with (10,2,80,20), selected gives (12,3,80,20)
    ''' and unselected gives (12,5,80,17).
    ''' </summary>
    Friend Function GetSelectedBounds(ByVal tabbounds As Rectangle, ByVal selected As Boolean) As Rectangle
        If selected Then
            Select Case Me.Alignment
                Case TabAlignment.Top
                    Return New Rectangle(tabbounds.X + 2, tabbounds.Y + 1, tabbounds.Width, tabbounds.Height)
                Case TabAlignment.Bottom
                    Return New Rectangle(tabbounds.X + 2, tabbounds.Y - 1, tabbounds.Width, tabbounds.Height)
                Case TabAlignment.Right
                    Return New Rectangle(tabbounds.X - 1, tabbounds.Y + 2, tabbounds.Width, tabbounds.Height)
                Case Else
                    Return New Rectangle(tabbounds.X + 1, tabbounds.Y + 2, tabbounds.Width, tabbounds.Height)
            End Select
        Else
            Select Case Me.Alignment
                Case TabAlignment.Top
                    Return New Rectangle(tabbounds.X + 2, tabbounds.Y + 3, tabbounds.Width, tabbounds.Height - 3)
                Case TabAlignment.Bottom
                    Return New Rectangle(tabbounds.X + 2, tabbounds.Y, tabbounds.Width, tabbounds.Height - 3)
                Case TabAlignment.Right
                    Return New Rectangle(tabbounds.X, tabbounds.Y + 2, tabbounds.Width - 3, tabbounds.Height)
                Case Else
                    Return New Rectangle(tabbounds.X + 3, tabbounds.Y + 2, tabbounds.Width - 3, tabbounds.Height)
            End Select
        End If
    End Function

    ''' <summary>
    ''' For Left and Right the width and height are swapped. A 20x80 side tab is drawn as an 80x20
    ''' bitmap, which the rotation turns back into 20x80.
    ''' </summary>
    Friend Function GetRotatedSize(ByVal tabbounds As Rectangle) As Size
        Select Case Me.Alignment
            Case TabAlignment.Top, TabAlignment.Bottom
                Return New Size(tabbounds.Width, tabbounds.Height)
            Case Else
                Return New Size(tabbounds.Height, tabbounds.Width)
        End Select
    End Function

    Friend Sub DrawTab(ByVal g As Graphics, ByVal index As Integer, ByVal page As TabPage, ByVal selected As Boolean, ByVal useVisualStyles As Boolean)

        Dim tabbounds As Rectangle = MyBase.GetTabRect(index)
        ' Marks the tab as hot when the cursor is inside its unadjusted rectangle. The hot state
        ' only changes when the control is repainted.
        Dim hot As Boolean = tabbounds.Contains(Me.PointToClient(Control.MousePosition))

        DrawTabRotated(g, tabbounds, selected, hot, useVisualStyles)
        ' The graphics state is saved so the rotation and translation applied for the caption can
        ' be undone by Restore, leaving later tabs unaffected.
        Dim state As Drawing2D.GraphicsState = g.Save()
        If (Me.Alignment = System.Windows.Forms.TabAlignment.Left OrElse Me.Alignment = System.Windows.Forms.TabAlignment.Right) Then
            g.RotateTransform(-90.0!, Drawing2D.MatrixOrder.Append)
        End If
        ' Vertically centres a 16 px image in the tab and adds 1 px. Both the close icon and the
        ' page icon use this value.
        Dim ImgY As Integer = tabbounds.Y + ((tabbounds.Height - 16) >> 1) + 1
        If Closable Then
            Dim r As New Rectangle(tabbounds.Right - 17, ImgY, 16, 16)
            ' The close icon is drawn in its active form while the cursor is over the same
            ' rectangle that LeftClickedX uses for hit-testing.
            If r.Contains(Me.PointToClient(Control.MousePosition)) Then
                g.DrawImage(mimevel.res.Icons.tabclose_active_16, r)
            Else
                g.DrawImage(mimevel.res.Icons.tabclose_16, r)
            End If
        End If
        If Not String.IsNullOrEmpty(page.ImageKey) Then
            Dim Icon As Image = IconStore.GetImage(page.ImageKey, 16, clIconStore.enIconState.NormalIcon)
            If Not Icon Is Nothing Then
                g.DrawImage(Icon, CInt(tabbounds.X) + 4, ImgY, 16, 16)
            End If
            ' With a page icon the caption starts 20 px in, leaving room for the 16 px image at
            ' offset 4. Without one it starts 6 px in. In both cases it is centred on the tab's
            ' vertical middle.
            g.TranslateTransform(CSng(tabbounds.X + 20), CSng(tabbounds.Y + (tabbounds.Height >> 1) + 1), Drawing2D.MatrixOrder.Append)
        Else
            g.TranslateTransform(CSng(tabbounds.X + 6), CSng(tabbounds.Y + (tabbounds.Height >> 1) + 1), Drawing2D.MatrixOrder.Append)
        End If
        Dim stringFormat As New StringFormat()
        stringFormat.Alignment = StringAlignment.Near
        stringFormat.LineAlignment = StringAlignment.Center

        Dim foreBrush As Brush = New SolidBrush(page.ForeColor)
        ' The text is drawn at the origin of the transformed space, so the translation alone
        ' decides where the caption appears.
        g.DrawString(page.Text, Me.Font, foreBrush, New PointF(0, 0), stringFormat)
        g.Restore(state)
        foreBrush.Dispose()
    End Sub

    Private Sub ucTabControl_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        ' Under a non-system theme, every mouse move repaints the whole control so the hot tab and
        ' close icon states follow the cursor.
        If Not clTheme.IsSystemTheme Then
            Invalidate() 'To force a redraw on a newly hovered tab
        End If
    End Sub

End Class

''' <summary>
''' Carries the page being closed to TabPageClosing handlers, along with a Cancel flag that starts
''' False and is read by CloseTab.
''' </summary>
Public Class TabPageClosingEventArgs
    Inherits EventArgs

    Private _TabPage As TabPage
    Private _Cancel As Boolean = False

    Public ReadOnly Property TabPage() As TabPage
        Get
            Return _TabPage
        End Get
    End Property

    ''' <summary>
    ''' Read-only. Its value comes from _Cancel, which starts False.
    ''' </summary>
    Public ReadOnly Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get

    End Property

    Public Sub New(ByVal oTabPage As TabPage)
        _TabPage = oTabPage
    End Sub

End Class
