' Paints and styles WinForms controls for one visual theme through the IWinformsThemeDrawer
' interface. It draws borders, fills and a two-row bottom underline for text boxes, date fields,
' multi-value boxes, combo boxes and search boxes, and it draws group box headers and tab strips.
' It also pushes colors and fonts into grids, buttons, checkboxes and a WPF-based ribbon.
' DoNcPaint picks a drawing method by control type, and GetNcAreaBorderSizes and GetControlStyles
' tell the caller how much border to reserve and which paint styles to set. The hover handlers and
' the draw methods work on the same BackColor value: handlers swap a neutral color for HoverColor
' and back, while draw methods reset only the disabled or read-only colors. Shared state includes
' the colors and pens, a cache of checkbox bitmaps and a map of button colors saved before hover.
Imports System.Windows.Forms.VisualStyles
Imports eAgentur.Components.Base
Imports eAgentur.Components.Strategies
Imports mimevel.res


Public Class clMimevel2023Theme
    Implements IWinformsThemeDrawer

    ''' <summary>
    ''' Shared initializers run once, when the type is first used and before any constructor. The
    ''' primary color is read from GetColorScheme at that point, and the Init call in New does not
    ''' refresh this field afterwards.
    ''' </summary>
    Public Shared PrimaryColor As Color = eAgentur.PrimaryColor.GetColorScheme()
    ''' <summary>
    ''' This has the same ARGB value as HoverColor. The hover handlers tell a hovered field from a
    ''' read-only one by checking ReadOnly, not by comparing colors.
    ''' </summary>
    Public Shared ReadOnlyColor As Color = Color.FromArgb(255, 245, 245, 245)
    ''' <summary>
    ''' Used as a fill by the draw methods and as a marker on BackColor. DrawTextbox and
    ''' DrawSearchBox turn a control whose BackColor equals this value back to SystemColors.Window
    ''' once it is enabled again.
    ''' </summary>
    Public Shared DisabledColor As Color = Color.FromArgb(255, 230, 230, 230)
    ''' <summary>
    ''' Every mouse-enter handler writes this value and every mouse-leave handler compares against
    ''' it, so changing it changes both the hover look and the test that restores the original
    ''' color.
    ''' </summary>
    Public Shared HoverColor As Color = Color.FromArgb(255, 245, 245, 245)

    Public Shared SelectionColor As Color = eAgentur.PrimaryColor.GetColorScheme()
    ''' <summary>
    ''' Cache flag and cached value for the PerformanceMode property. New clears the flag, so the
    ''' next read takes the setting again from clTheme.CurrentSettings.
    ''' </summary>
    Private Shared bPerfomanceModeSet As Boolean = False
    Private Shared bPerfomanceMode As Boolean = False

    ''' <summary>
    ''' The pen DrawFocus uses for the two underline rows of a focused field. It is built once from
    ''' PrimaryColor as that color stood when this instance was created.
    ''' </summary>
    Dim selectedPen As Pen = New Pen(New SolidBrush(PrimaryColor))
    Dim containerBackgroundColor As Color = Color.White

    Dim containerBackgroundBrush As Brush = New SolidBrush(containerBackgroundColor)
    Dim textboxBackgroundColor As Color = SystemColors.Window
    Dim textboxBackgroundBrush As Brush = New SolidBrush(textboxBackgroundColor)
    Dim textForegroundColor As Color = SystemColors.ControlText
    ''' <summary>
    ''' Pen for the divider that DrawGroupBox draws under the group box title.
    ''' </summary>
    Dim groupBoxTop As Pen = New Pen(New SolidBrush(ColorTranslator.FromHtml("#EAEAEA")), 1)
    Dim groupBoxTitleBrush As Brush = New SolidBrush(Color.Black)
    Dim tabCtlTitleBrush As Brush = New SolidBrush(Color.Black)
    ''' <summary>
    ''' The selected tab gets a 2-pixel underline in the primary color. Unselected tabs get the
    ''' 1-pixel light gray pen below.
    ''' </summary>
    Dim tabCtlBoxActiveTabMarker As Pen = New Pen(PrimaryColor, 2)
    Dim tabCtlBoxInactiveTabMarker As Pen = New Pen(Color.LightGray, 1)
    Dim tabCtlHeaderBackgroundBrush As Brush = New SolidBrush(Color.White)
    ''' <summary>
    ''' Bold and 10% larger than the default control font. It is used for the selected tab's caption
    ''' and is set as the font of styled tab controls.
    ''' </summary>
    Dim TitleFont As Font = New Font("Segoe UI", Control.DefaultFont.Size * 1.1F, FontStyle.Bold)
    Dim NormalFont As Font = Control.DefaultFont
    Dim GroupBoxHeaderFont As Font = New Font("Segoe UI", 9.075F, FontStyle.Bold)
    ''' <summary>
    ''' Same size as TitleFont but not bold. DrawTab draws unselected captions with it, and
    ''' DrawSingleTab measures with the matching font, so a caption changes width when its tab
    ''' becomes selected.
    ''' </summary>
    Dim tabCtlTitleFont As Font = New Font("Segoe UI", Control.DefaultFont.Size * 1.1F)
    Dim testPen As Pen = New Pen(SystemColors.Highlight, 1)
    Dim testPen2 As Pen = New Pen(PrimaryColor, 1)
    ''' <summary>
    ''' Outer 1-pixel frame for every field-like control here. DrawSplitter also fills with this
    ''' pen's color, so changing it recolors splitters too.
    ''' </summary>
    Public Shared TextboxBorderPen As Pen = New Pen(ColorTranslator.FromHtml("#D0D5DD"), 1)
    ''' <summary>
    ''' Gray pen for the two underline rows of an unfocused field. It is swapped for selectedPen
    ''' when the field has focus.
    ''' </summary>
    Public Shared textboxBottomPen As Pen = New Pen(ColorTranslator.FromHtml("#B6B6B6"), 1)

    ''' <summary>
    ''' Non-client border reserved for single-line text boxes and ucSftDate: 2 pixels on every side,
    ''' matching the frame plus underline that the draw methods paint.
    ''' </summary>
    Private Shared ReadOnly moTextBoxBorders As New Padding(2, 2, 2, 2)
    Friend Declare Auto Function GetScrollPos Lib "user32" (ByVal hWnd As System.Runtime.InteropServices.HandleRef, ByVal nBar As Integer) As Integer
    Const EM_POSFROMCHAR = &HD6
    Const EM_CHARFROMPOS = &HD7

    ''' <summary>
    ''' Shared across all instances and filled lazily by DrawCheckBox, with one bitmap per checkbox
    ''' state. Each bitmap keeps the size scaled at the moment it was first rendered.
    ''' </summary>
    Private Shared mdictCheckboxBitmaps As Dictionary(Of VisualStyles.CheckBoxState, Bitmap)
    ''' <summary>
    ''' Handles of checkboxes on which ControlCheckbox_Paint has already drawn the mark. Nothing in
    ''' this file removes entries, so the mark is drawn only on the first qualifying paint of each
    ''' handle.
    ''' </summary>
    Private drawnCheckHandles As List(Of IntPtr) = New List(Of IntPtr)

    ''' <summary>
    ''' Created on first use by GetDefaultFont and then shared by every tab page styled through this
    ''' instance.
    ''' </summary>
    Dim _defaultFont As Font = Nothing

    ''' <summary>
    ''' Pairs the BackColor a control had before theming with the last color SetBackColor applied to
    ''' it.
    ''' </summary>
    Public Class ThemedColorState
        Public originalColor As Color
        Public themedColor As Color
    End Class

    ''' <summary>
    ''' Verwaltet die Farbeigenschaften der Controls
    ''' </summary>
    Dim mCtlColorState As Dictionary(Of WeakReference(Of Control), ThemedColorState) = New Dictionary(Of WeakReference(Of Control), ThemedColorState)

    ''' <summary>
    ''' Primes the primary color scheme and clears the performance-mode cache, so each new theme
    ''' instance reads the setting again on first use.
    ''' </summary>
    Public Sub New()

        Call eAgentur.PrimaryColor.Init()
        bPerfomanceModeSet = False

    End Sub

    ''' <summary>
    ''' Reads the setting lazily on the first access and then returns the cached value until a new
    ''' instance resets the flag. StyleControl skips text box recoloring while this is True.
    ''' </summary>
    Public Shared ReadOnly Property PerformanceMode As Boolean
        Get
            If Not clMimevel2023Theme.bPerfomanceModeSet Then
                clMimevel2023Theme.bPerfomanceModeSet = True
                clMimevel2023Theme.bPerfomanceMode = clTheme.CurrentSettings.PerformanceMode
            End If
            Return clMimevel2023Theme.bPerfomanceMode
        End Get

    End Property

    ''' <summary>
    ''' Containers get a plain white fill. Grids also get a light gray frame, and every other
    ''' control gets the text box background.
    ''' </summary>
    Public Sub DrawBackground(gfx As Graphics, ctl As Control) Implements IWinformsThemeDrawer.DrawBackground

        If TypeOf ctl Is GroupBox OrElse TypeOf ctl Is Form OrElse TypeOf ctl Is Panel Then
            gfx.FillRectangle(containerBackgroundBrush, New Rectangle(Point.Empty, ctl.Size))

        ElseIf TypeOf ctl Is DataGridView Then
            gfx.FillRectangle(containerBackgroundBrush, New Rectangle(Point.Empty, ctl.Size))
            ' DrawRectangle covers width+1 by height+1 pixels. For a 100x50 grid the rectangle is
            ' 99x49, so the frame lands on x 0..99 and y 0..49, the last visible pixels.
            gfx.DrawRectangle(New Pen(Color.LightGray, 1), New Rectangle(Point.Empty, New Size(ctl.Size.Width - 1, ctl.Size.Height - 1)))

        Else
            gfx.FillRectangle(textboxBackgroundBrush, New Rectangle(Point.Empty, ctl.Size))

        End If

    End Sub

    ''' <summary>
    ''' Does nothing for borderless boxes, not even recoloring. Otherwise it settles BackColor,
    ''' draws the 1-pixel frame, and lets DrawFocus paint over the bottom two rows.
    ''' </summary>
    Public Sub DrawTextbox(gfx As Graphics, ctl As TextBox) Implements IWinformsThemeDrawer.DrawTextbox

        Dim rcClient = New Rectangle(0, 0, ctl.Width, ctl.Height)

        If ctl.BorderStyle = BorderStyle.None Then
            Exit Sub
        End If

        Dim oTextboxWithReference As ucCustomFormTextBox = TryCast(ctl, ucCustomFormTextBox)

        ' bHover is kept by ucCustomFormTextBox_MouseEnter and MouseLeave. A plain TextBox counts
        ' as never hovered.
        Dim mouseIsHovering As Boolean = If(oTextboxWithReference IsNot Nothing, oTextboxWithReference.bHover, False)

        ' Read-only wins over disabled. A disabled box is recolored only while it still has the
        ' default Window color, so a custom background is kept.
        If ctl.ReadOnly Then
            ctl.BackColor = ReadOnlyColor

        ElseIf Not ctl.Enabled AndAlso ctl.BackColor = SystemColors.Window Then
            ctl.BackColor = DisabledColor

        ElseIf ctl.Enabled AndAlso Not mouseIsHovering Then
            If ctl.BackColor = DisabledColor OrElse ctl.BackColor = ReadOnlyColor Then
                ctl.BackColor = SystemColors.Window
            End If
        End If

        If oTextboxWithReference IsNot Nothing Then
            ' Called after BackColor is settled, so the text box sees the final color for this
            ' paint.
            oTextboxWithReference.ChangeButtonColor(oTextboxWithReference)
        End If

        ' The frame is drawn first. DrawFocus then overwrites its bottom row and the row above
        ' with the underline.
        gfx.DrawRectangle(TextboxBorderPen, 0, 0, rcClient.Width - 1, rcClient.Height - 1)

        If ctl.Focused Then
            DrawFocus(gfx, rcClient, True)
        Else
            DrawFocus(gfx, rcClient, False)
        End If

    End Sub

    Public Sub DrawTextboxWithEscapeKey(ctl As ucFilterTree.ToolStripTextBoxWithEscapeKey, gfx As Graphics) Implements IWinformsThemeDrawer.DrawTextboxWithEscapeKey
        ' The height is fixed at 20 whatever the control's real height. BorderStyle and AutoSize
        ' are forced on every paint, so this painter owns the look of the box.
        Dim rcClient = New Rectangle(0, 0, ctl.Width, 20)

        ctl.BorderStyle = BorderStyle.None
        ctl.AutoSize = False
        ' The frame runs from y 0 to y 20, and DrawFocus, given a height of 20, draws the
        ' underline on rows 18 and 19.
        gfx.DrawRectangle(TextboxBorderPen, 0, 0, rcClient.Width - 1, 20)

        If ctl.Focused Then
            DrawFocus(gfx, rcClient, True)
        Else
            DrawFocus(gfx, rcClient, False)
        End If

    End Sub

    ''' <summary>
    ''' Speed-Version für xcDateField
    ''' </summary>
    ''' <param name="gfx"></param>
    ''' <param name="ctlSize"></param>
    ''' <param name="ctlBorderStyle"></param>
    ''' <param name="ctlReadOnly"></param>
    ''' <param name="ctlFocused"></param>
    ''' <param name="ctlEnabled"></param>
    Public Sub DrawDateField(gfx As Graphics, ctlSize As System.Drawing.Size, ctlBorderStyle As System.Windows.Forms.BorderStyle, ctlReadOnly As Boolean, ctlFocused As Boolean, ctlEnabled As Boolean) Implements IWinformsThemeDrawer.DrawDateField

        ' Takes plain values instead of the control, so DoNcPaint can hand over the date field's
        ' state directly. Nothing is drawn for BorderStyle.None. Read-only wins over disabled, and
        ' an enabled, editable field is filled white.
        Dim rcClient = New Rectangle(0, 0, ctlSize.Width, ctlSize.Height)
        Dim bgColor As Color

        If ctlBorderStyle <> System.Windows.Forms.BorderStyle.None Then

            If ctlReadOnly Then
                bgColor = ReadOnlyColor

            ElseIf Not ctlEnabled Then
                bgColor = DisabledColor

            ElseIf ctlEnabled Then
                bgColor = Color.White

            End If

            ' For an 80x22 field, the frame sits on x 0 and 79 and y 0 and 21. The fill covers x
            ' 1..78 and y 1..20, and DrawFocus then repaints rows 20 and 21.
            gfx.DrawRectangle(TextboxBorderPen, 0, 0, rcClient.Width - 1, rcClient.Height - 1)

            Using b = New SolidBrush(bgColor)
                gfx.FillRectangle(b, 1, 1, rcClient.Width - 2, rcClient.Height - 2)
            End Using

            If ctlFocused Then
                DrawFocus(gfx, rcClient, True)
            Else
                DrawFocus(gfx, rcClient, False)
            End If

        End If

    End Sub

    Public Sub DrawGroupBox(gfx As Graphics, ctl As GroupBox, rcClient As Rectangle, oStyle As GroupBoxState, oCheckbox As CheckBoxState?, bIsDesignMode As Boolean) Implements IWinformsThemeDrawer.DrawGroupBox

        ' The usable rectangle comes from clTheme.GetInflatedWithPadding and is then moved 2
        ' pixels left and 4 up, so the title starts close to the top-left corner.
        Dim rcUsableClient As Rectangle = clTheme.GetInflatedWithPadding(ctl, rcClient)
        Dim szText As SizeF = gfx.MeasureString(ctl.Text, GroupBoxHeaderFont)
        Dim strFormat = New StringFormat(StringFormatFlags.NoWrap)
        Dim iCbxOffset As Integer = 0

        rcUsableClient.X -= 2
        rcUsableClient.Y -= 4
        ' Excluding the client rectangle limits the fill to the frame area around it. Restoring
        ' the saved state right after lets the title and divider be drawn anywhere, including over
        ' the client area.
        Dim save As System.Drawing.Drawing2D.GraphicsState = gfx.Save()
        gfx.ExcludeClip(rcClient)

        Call gfx.FillRectangle(containerBackgroundBrush, rcUsableClient)
        gfx.Restore(save)

        strFormat.Alignment = StringAlignment.Near
        strFormat.LineAlignment = StringAlignment.Near

        ' Reserves 24 pixels left of the title for the checkbox that is drawn at (2,0) at the end.
        If oCheckbox.HasValue Then
            iCbxOffset += 24
        End If

        gfx.DrawString(ctl.Text, GroupBoxHeaderFont, groupBoxTitleBrush, rcUsableClient.Left + iCbxOffset, rcUsableClient.Top + 2, strFormat)

        Dim xBegin As Integer = iCbxOffset + 1
        ' For a 200-pixel client area with no checkbox and right padding and margin of 3, the
        ' width is 200-0-3-3+2 = 196, so the divider runs from x 1 to x 197, two pixels below the
        ' measured title height.
        Dim width As Integer = rcClient.Width - iCbxOffset - ctl.Padding.Right - ctl.Margin.Right + 2
        gfx.DrawLine(groupBoxTop, xBegin, rcUsableClient.Top + szText.Height + 2, xBegin + width, rcUsableClient.Top + szText.Height + 2)


        If oCheckbox.HasValue Then
            DrawCheckBox(gfx, New Point(2, 0), oCheckbox.Value)
        End If

        ' The dark green outline only marks the bounds while designing. DoNcPaint always passes
        ' False.
        If bIsDesignMode Then
            Dim rc As New Rectangle(0, 0, rcClient.Width - 1, rcClient.Height - 1)
            Call gfx.DrawRectangle(Pens.DarkGreen, rc)
        End If

    End Sub

    ''' <summary>
    ''' Follows the same steps as DrawTextbox, but hover is handled here through MouseHovering, and
    ''' a disabled box is recolored whatever its current BackColor.
    ''' </summary>
    Public Sub DrawSearchBox(gfx As Graphics, ctl As ucSearchBox) Implements IWinformsThemeDrawer.DrawSearchBox


        Dim rc As Rectangle = New Rectangle(New Point(0, 0), ctl.Size)

        rc.Y += 2
        rc.Height -= 3

        Dim rcClient = New Rectangle(0, 0, ctl.Width, ctl.Height)

        If ctl.BorderStyle = BorderStyle.None Then
            Exit Sub
        End If

        ' The order is read-only, then disabled, then hovering, and otherwise a reset to Window if
        ' the box still has the disabled or read-only color.
        If ctl.ReadOnly Then
            ctl.BackColor = ReadOnlyColor

        ElseIf Not ctl.Enabled Then
            ctl.BackColor = DisabledColor

        ElseIf ctl.MouseHovering Then
            ctl.BackColor = HoverColor

        Else
            If ctl.BackColor = DisabledColor OrElse ctl.BackColor = ReadOnlyColor Then
                ctl.BackColor = SystemColors.Window
            End If
        End If

        gfx.DrawRectangle(TextboxBorderPen, 0, 0, rcClient.Width - 1, rcClient.Height - 1)

        If ctl.Focused Then
            DrawFocus(gfx, rcClient, True)
        Else
            DrawFocus(gfx, rcClient, False)
        End If

    End Sub

    ''' <summary>
    ''' Paints a search icon right-aligned and vertically centered in a grid cell and returns the
    ''' part of the cell left over for text. For a cell at left 10, top 5, 100x22 with a 16x16 icon:
    ''' the icon sits at x 94, y 5+(22-16)\2 = 8, and the returned width is 94-10-1 = 83.
    ''' </summary>
    Public Function DrawSearchBoxDataGrid(gfx As Graphics, rc As Rectangle, bfocused As Boolean, cellStyle As DataGridViewCellStyle) As Rectangle Implements IWinformsThemeDrawer.DrawSearchBoxDataGrid
        Dim imgSearch As Bitmap = mimevel.res.Instances.Bitmap("search_16", False)
        ' If the icon is taller than the cell, Math.Min makes the offset 0, so the icon is
        ' top-aligned and overflows downward instead of starting above the cell.
        Dim yImg As Integer = Math.Min(imgSearch.Height, rc.Height)

        yImg = rc.Top + (rc.Height - yImg) \ 2

        Dim rcImg As Rectangle = New Rectangle(rc.Right - imgSearch.Width, yImg, imgSearch.Width, imgSearch.Height)
        Dim rcClient As Rectangle = rc

        ' Clears the icon column, plus one extra pixel, with the cell's own background before
        ' drawing, so text or earlier painting does not show behind the icon.
        gfx.FillRectangle(New SolidBrush(cellStyle.BackColor), New Rectangle(rcImg.Left, rc.Top, rcImg.Width + 1, rc.Height))
        gfx.DrawImage(imgSearch, rcImg.Left, rcImg.Top)

        rcClient.Width = rcImg.Left - rc.Left
        rcClient.Width -= 1

        Return rcClient
    End Function

    Public Sub DrawMultiValueBox(gfx As Graphics, ctl As ucMultiValueBox) Implements IWinformsThemeDrawer.DrawMultiValueBox

        ' The rectangle is already one pixel smaller than the control, so the frame reaches the
        ' last pixel. DrawFocus receives this reduced height, which for a 30-pixel control puts
        ' the underline on rows 27 and 28.
        Dim rcClient As Rectangle = New Rectangle(0, 0, ctl.Width - 1, ctl.Height - 1)

        Dim bgColor As Color
        If ctl.Enabled Then
            bgColor = Color.White
        Else
            bgColor = DisabledColor
        End If

        gfx.DrawRectangle(TextboxBorderPen, rcClient)

        Using b = New SolidBrush(bgColor)
            gfx.FillRectangle(b, 1, 1, rcClient.Width - 2, rcClient.Height - 2)
        End Using

        If ctl.Focused Then
            DrawFocus(gfx, rcClient, True)
        Else
            DrawFocus(gfx, rcClient, False)
        End If

    End Sub

    ''' <summary>
    ''' Zeichnet eine der vier Checkbox-Varianten, wie sie in der Klasse ucCustomFormCheckBox verwendet werden
    ''' </summary>
    ''' <param name="gfx"></param>
    ''' <param name="oPoint"></param>
    ''' <param name="oStyleBox"></param>
    Public Sub DrawCheckBox(gfx As Graphics, oPoint As Point, oStyleBox As VisualStyles.CheckBoxState) Implements IWinformsThemeDrawer.DrawCheckBox
        ' On the first request for a state, an off-screen CheckBox is styled as a child checkbox
        ' and rendered into a bitmap 11 pixels square (scaled). Later requests only draw the
        ' cached bitmap. Only CheckedNormal produces a checked bitmap, and every other state
        ' renders unchecked.
        If mdictCheckboxBitmaps Is Nothing Then
            mdictCheckboxBitmaps = New Dictionary(Of VisualStyles.CheckBoxState, Bitmap)
        End If
        If Not mdictCheckboxBitmaps.ContainsKey(oStyleBox) Then
            Dim oChk As CheckBox = New CheckBox
            Dim oBitmap As Bitmap = New Bitmap(mdTools.GetAutoScaledX(11), mdTools.GetAutoScaledX(11))
            oChk.Location = oPoint

            oChk.Checked = oStyleBox = VisualStyles.CheckBoxState.CheckedNormal
            oChk.Size = New Size(mdTools.GetAutoScaledX(11), mdTools.GetAutoScaledX(11))
            StyleCustomCheckbox(oChk, True)
            oChk.DrawToBitmap(oBitmap, New Rectangle(0, 0, mdTools.GetAutoScaledX(11), mdTools.GetAutoScaledX(11)))
            mdictCheckboxBitmaps.Add(oStyleBox, oBitmap)
        End If

        gfx.DrawImage(mdictCheckboxBitmaps(oStyleBox), oPoint)
    End Sub

    Public Sub StyleTabControl(oTabCtl As ucStylableTabControl, bClosable As Boolean, bDesignMode As Boolean) Implements IWinformsThemeDrawer.StyleTabControl
        ' Outside the designer, existing pages get the default font and any page added later gets
        ' it through the ControlAdded handler. That handler casts every added control to TabPage,
        ' so only tab pages may be added to the control.
        If bDesignMode = False Then

            For Each page As TabPage In oTabCtl.TabPages
                StyleTabPage(page)
            Next

            oTabCtl.Font = TitleFont

            AddHandler oTabCtl.ControlAdded, Sub(sender As Object, e As ControlEventArgs)
                                                 StyleTabPage(CType(e.Control, TabPage))
                                             End Sub

        End If

        ' With FillToRight, the tab size is fixed at 60x21 scaled, plus the close icon's width and
        ' 10 when closable. A 16-pixel icon at 100% gives an 86x21 tab.
        If oTabCtl.SizeMode = TabSizeMode.FillToRight Then
            Dim pgSize As Size = New Size(mdTools.GetAutoScaledX(60), mdTools.GetAutoScaledY(21))
            If bClosable Then
                pgSize.Width += mdTools.GetAutoScaledX(mimevel.res.Icons.tabclose_active_16.Width + 10)
            End If
            oTabCtl.ItemSize = pgSize
        End If
    End Sub

    Public Sub StyleTabPage(oTabPage As TabPage) Implements IWinformsThemeDrawer.StyleTabPage
        ' All pages share the single Font instance from GetDefaultFont.
        oTabPage.Font = GetDefaultFont()
    End Sub


    Public Sub DrawTabHeader(gfx As Graphics, tabCtl As TabControl, activeForm As Form, Optional bClosable As Boolean = False) Implements IWinformsThemeDrawer.DrawTabHeader
        Dim rcTabs As Rectangle = tabCtl.DisplayRectangle
        Dim rcClient As Rectangle = tabCtl.ClientRectangle

        Dim rc As New Rectangle(rcClient.Location, rcClient.Size)
        Select Case tabCtl.Alignment
            Case TabAlignment.Top
                rc.Height = Math.Max(0, rcTabs.Top - rc.Top - 1)
            Case TabAlignment.Bottom
                rc.Height = Math.Max(0, rc.Bottom - rcTabs.Bottom - 1)
                rc.Y = rcClient.Bottom - rc.Height
            Case TabAlignment.Right
                rc.Width = Math.Max(0, rc.Right - rcTabs.Right - 1)
                rc.X = rcClient.Right - rc.Right
            Case Else
                rc.Width = Math.Max(0, rcTabs.Left - rc.Left - 1)
        End Select

        Dim backColorBrush As Brush = containerBackgroundBrush
        ' The whole client area, not just the tab strip, is cleared with the container background
        ' before any tab is drawn.
        Call gfx.FillRectangle(backColorBrush, rcClient)

        ' Unselected tabs are drawn first and the selected tab last, so its background and 2-pixel
        ' marker end up on top. A SelectedIndex of -1 skips that last step.
        For idx As Integer = 0 To tabCtl.TabCount - 1
            If idx <> tabCtl.SelectedIndex Then
                DrawTab(gfx, tabCtl, idx, tabCtl.TabPages(idx), False, activeForm, bClosable)
            End If
        Next
        If tabCtl.SelectedIndex >= 0 Then
            DrawTab(gfx, tabCtl, tabCtl.SelectedIndex, tabCtl.SelectedTab, True, activeForm, bClosable)
        End If
    End Sub

    ''' <summary>
    ''' Zeichnet Titel, Marker, Close-Button für alle Arten des Controls
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="tabCtl"></param>
    ''' <param name="index"></param>
    ''' <param name="page"></param>
    ''' <param name="selected"></param>
    ''' <param name="activeForm"></param>
    ''' <param name="bClosable"></param>
    Friend Sub DrawTab(g As Graphics, tabCtl As TabControl, index As Integer, page As TabPage, selected As Boolean, activeForm As Form, bClosable As Boolean)
        ' Get Area
        Dim bounds As Rectangle = tabCtl.GetTabRect(index)

        ' With exactly one page, DrawSingleTab leaves out the vertical separator. Background and
        ' marker are drawn first, and then the close icon, page icon and caption are painted over
        ' them.
        Dim bSingleTab As Boolean = False

        ' First tab painted?
        If tabCtl.TabPages.Count = 1 Then
            bSingleTab = True
        Else
            bSingleTab = False
        End If

        ' Draw Single Tab
        DrawSingleTab(g, bounds, selected, page, activeForm, tabCtl, bSingleTab)

        Dim rctab As Rectangle
        Dim drawformat As StringFormat

        Dim iCloseHeight As Integer = bounds.Y
        ' Scaled icon size. The close box uses its width for both sides, so it stays square.
        Dim szIconSize As Size = mdTools.GetAutoScaled(New Size(16, 16))

        If bClosable Then
            ' The close box sits in the top-right corner of the tab. The active image is chosen by
            ' comparing the mouse position, converted to tab-control coordinates, at paint time,
            ' so it changes only when the tab control repaints.
            Dim rcClose = New Rectangle(bounds.Right - 1 - szIconSize.Width, iCloseHeight, szIconSize.Width + 0, szIconSize.Width)
            If (rcClose.Contains(tabCtl.PointToClient(Control.MousePosition))) Then
                g.DrawImage(mimevel.res.Icons.tabclose_active_16, rcClose)
            Else
                g.DrawImage(mimevel.res.Icons.tabclose_16, rcClose)
            End If
        End If

        If Not String.IsNullOrEmpty(page.ImageKey) Then
            ' The page icon comes from the global icon store at 16 pixels in its normal state and
            ' is drawn 4 scaled pixels from the tab's left edge. A missing image is skipped.
            Dim sImage As Image = mdGlobals.IconStore.GetImage(page.ImageKey, 16, clIconStore.enIconState.NormalIcon)
            If Not sImage Is Nothing Then
                g.DrawImage(sImage, bounds.X + mdTools.GetAutoScaledX(4), iCloseHeight, szIconSize.Width, szIconSize.Height)
            End If
        End If

        ' Draw String
        drawformat = New StringFormat()
        rctab = bounds 'bounds of the tab
        'set up the stringformat for the tab headers
        drawformat.Alignment = StringAlignment.Center
        drawformat.FormatFlags = StringFormatFlags.NoWrap
        drawformat.LineAlignment = StringAlignment.Near

        ' Closable tabs and tabs with an icon switch to left-aligned captions. With an icon, the
        ' caption starts after the icon width plus 5 scaled pixels.
        If bClosable Then drawformat.Alignment = StringAlignment.Near

        If Not String.IsNullOrEmpty(page.ImageKey) Then
            rctab.X += szIconSize.Width + mdTools.GetAutoScaledX(5)
            drawformat.Alignment = StringAlignment.Near
        End If

        ' The selected tab uses the bold TitleFont. This matches the font DrawSingleTab measures
        ' with for the same tab.
        If selected Then
            'Draw the Tab Header Text
            g.DrawString(page.Text, TitleFont, tabCtlTitleBrush, rctab, drawformat) 'drawing the text for the current tab

        Else
            'Draw the Tab Header Text
            g.DrawString(page.Text, tabCtlTitleFont, tabCtlTitleBrush, rctab, drawformat) 'Drawing the tabtexts

        End If


    End Sub

    ''' <summary>
    ''' Zeichnet den Hintergrund und die unterstreichende Linie
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="bounds"></param>
    ''' <param name="selected"></param>
    ''' <param name="page"></param>
    ''' <param name="activeForm"></param>
    ''' <param name="tabCtl"></param>
    ''' <param name="bSingleTab"></param>
    Friend Sub DrawSingleTab(g As Graphics, bounds As Rectangle, selected As Boolean, page As TabPage, activeForm As Form, tabCtl As TabControl, bSingleTab As Boolean)

        ' Builds a six-point outline relative to the tab's origin and then moves it to the tab's
        ' location. With every padding at 0 and a tab of 80x24 at (10,0), the points are (10,22),
        ' (10,3), (11,0), (88,0), (88,3) and (88,22): a white block with a bevelled top-right
        ' corner.
        Dim textWidth As Integer = 0
        Dim nPadding As Integer = 4
        Dim bkgWdh As Integer = activeForm.Width

        Dim points(5) As Point                 'Points defining the tab shape


        Dim iMaxXInTabPage As Integer = 0


        ' Add small offsets to make sure the tabs dont overlap
        Dim tabPaddingHor As Integer = 0
        Dim tabPaddingLeft As Integer = 0
        Dim tabPaddingHighlight As Integer = 0

        points(0) = New Point(0 + tabPaddingLeft, bounds.Height - 2 - tabPaddingHor)
        points(1) = New Point(0 + tabPaddingLeft, 0 + 2 + tabPaddingHor + 1)
        points(2) = New Point(0 + (tabPaddingHor + 1) * 1, 0 + tabPaddingHor - tabPaddingHighlight)
        points(3) = New Point(bounds.Width - 1 - (tabPaddingHor + 1) * 1, 0 + tabPaddingHor - tabPaddingHighlight)
        points(4) = New Point(bounds.Width - 1 - 1, 0 + 1 + tabPaddingHor + 2 - tabPaddingHighlight)
        points(5) = New Point(bounds.Width - 1 - 1, bounds.Height - 2)

        Dim points2(5) As Point

        points2(0) = New Point(1, bounds.Height - 2)
        points2(1) = New Point(1, 0 + 2 + 1)
        points2(2) = New Point(0 + (tabPaddingHor + 1), 0 + 1 + 0)
        points2(3) = New Point(bounds.Width - 1 - (tabPaddingHor + 1), 0 + 1 + 0)
        points2(4) = New Point(bounds.Width - 1 - 1, 0 + 1 + tabPaddingHor + 2 - tabPaddingHighlight)
        points2(5) = New Point(bounds.Width - 1 - 1, bounds.Height - 2)

        Dim i As Integer = 0

        While i <= 5
            points(i).Offset(bounds.Location)
            points2(i).Offset(bounds.Location)
            i += 1
        End While

        If selected Then
            textWidth = MeasureDisplayStringWidth(g, page.Text, TitleFont)
        Else
            textWidth = MeasureDisplayStringWidth(g, page.Text, tabCtlTitleFont)
        End If

        If textWidth > bounds.Width Then textWidth = bounds.Width

        Dim rFocusBorder As Rectangle
        rFocusBorder = New Rectangle(bounds.Left + textWidth + nPadding, bounds.Top, bounds.Right, bounds.Bottom)

        If tabCtl.Name = "CredentialsTab" Then
            Dim maxX As Integer

            For Each oControl As Control In page.Controls

                If oControl.Right > maxX Then

                    maxX = oControl.Right

                End If

            Next oControl
            iMaxXInTabPage = maxX


        End If


        ' The white fill is painted before the separator and marker, so both stay visible on top
        ' of it.
        g.FillPolygon(tabCtlHeaderBackgroundBrush, points) 'fill background polygon

        ' A short gray separator on the tab's right edge. At height 24: iLinHeight = 24*2/5 = 9.6,
        ' stored as 10, and the line runs from y CInt(4.8)=5 to CInt(14.8)=15.
        If Not bSingleTab Then
            Dim iLinHeight As Integer = bounds.Height * 2 / 5
            g.DrawLine(Pens.Gray, bounds.Right - 1, CInt(bounds.Top + bounds.Height * 0.2), bounds.Right - 1, CInt(bounds.Top + bounds.Height * 0.2 + iLinHeight))
        End If

        ' The selected tab gets the 2-pixel primary-color marker. Unselected tabs get the thin
        ' light gray one.
        If selected Then
            DrawTabMarker(g, tabCtlBoxActiveTabMarker, bounds)
            DrawTabMarker(g, tabCtlBoxActiveTabMarker, bounds)
        Else
            If Not activeForm Is Nothing Then
                DrawTabMarker(g, tabCtlBoxInactiveTabMarker, bounds)
            End If

        End If

    End Sub


    Private Sub DrawTabMarker(g As Graphics, oPen As Pen, bounds As Rectangle)
        ' The line lies two pixels above the tab's bottom. For a tab from y 0 with height 24 it is
        ' drawn at y 22, and a 2-pixel pen centered there covers about rows 21 to 22.
        g.DrawLine(oPen, bounds.Left, bounds.Bottom - 2, bounds.Right, bounds.Bottom - 2)
    End Sub

    Public Sub DrawFilterTree(gfx As Graphics, ft As ucFilterTree) Implements IWinformsThemeDrawer.DrawFilterTree
        ' Only the two inner panels are recolored. The Graphics argument is not drawn on.
        ft.pnlMain.BackColor = SystemColors.Window
        ft.pnlTop.BackColor = SystemColors.Window
    End Sub

    Public Sub DrawComboBox(gfx As Graphics, ctl As ComboBox, bFocused As Boolean) Implements IWinformsThemeDrawer.DrawComboBox

        ' A zero or negative size is skipped, so no rectangle with a negative width or height is
        ' built below.
        If ctl.Width <= 0 OrElse ctl.Height <= 0 Then Return

        Dim rcClient = New Rectangle(0, 0, ctl.Width, ctl.Height)
        Dim bgColor As Color

        If ctl.Enabled Then
            bgColor = Color.White

        Else
            bgColor = DisabledColor
        End If

        gfx.DrawRectangle(TextboxBorderPen, 0, 0, rcClient.Width - 1, rcClient.Height - 1)

        Using b = New SolidBrush(bgColor)
            gfx.FillRectangle(b, 1, 1, rcClient.Width - 2, rcClient.Height - 2)
        End Using

        If bFocused Then
            DrawFocus(gfx, rcClient, True)
        Else
            DrawFocus(gfx, rcClient, False)
        End If

        ' The dropdown button must come last: DrawComboBoxDropdownButton removes the rest of the
        ' field from gfx's clip, and that clip stays in effect for the caller.
        DrawComboBoxDropdownButton(gfx, ctl, ctl.DroppedDown, bFocused)

    End Sub

    Public Sub DrawComboBoxDropdownButton(gfx As Graphics, ctl As Control, bIsDroppedDown As Boolean, bFocused As Boolean) Implements IWinformsThemeDrawer.DrawComboBoxDropdownButton
        Dim rcClient = New Rectangle(0, 0, ctl.ClientRectangle.Width, ctl.ClientRectangle.Height)

        ' The button is as wide as a horizontal scrollbar arrow at the control's own DPI. For a
        ' 120-pixel combo with a 17-pixel arrow, the button covers x 103..119.
        Dim _buttonWidth As Integer = SystemInformation.GetHorizontalScrollBarArrowWidthForDpi(ctl.DeviceDpi)
        rcClient.Width -= _buttonWidth
        ' After this, only the button column can be painted on gfx, so the renderer cannot draw
        ' over the field's frame or text area.
        gfx.ExcludeClip(rcClient)

        Dim buttonBounds = New Rectangle(ctl.Width - _buttonWidth, 0, _buttonWidth, ctl.Height)
        DrawDropDownButton(gfx, buttonBounds, If(bIsDroppedDown, ComboBoxState.Pressed, ComboBoxState.Normal))

    End Sub

    Private Sub DrawDropDownButton(gfx As Graphics, rectButton As Rectangle, oButtonState As VisualStyles.ComboBoxState) Implements IWinformsThemeDrawer.DrawDropDownButton
        ' Leaves the button look to the system visual-style renderer instead of the theme colors.
        ComboBoxRenderer.DrawDropDownButton(gfx, rectButton, oButtonState)
    End Sub

    ''' <summary>
    ''' Draws a two-row underline on the bottom rows, H-1 and H-2, from x 0 to W-1, using only the
    ''' rectangle's size and ignoring its X and Y. For a 24-pixel-high field that is rows 22 and 23,
    ''' in the primary color when focused and gray otherwise.
    ''' </summary>
    Public Sub DrawFocus(gfx As Graphics, rc As Rectangle, bfocused As Boolean) Implements IWinformsThemeDrawer.DrawFocus
        If bfocused Then
            gfx.DrawLine(selectedPen, 0, rc.Height - 1, rc.Width - 1, rc.Height - 1)
            gfx.DrawLine(selectedPen, 0, rc.Height - 2, rc.Width - 1, rc.Height - 2)

        Else
            gfx.DrawLine(textboxBottomPen, 0, rc.Height - 2, rc.Width - 1, rc.Height - 2)
            gfx.DrawLine(textboxBottomPen, 0, rc.Height - 1, rc.Width - 1, rc.Height - 1)

        End If
    End Sub

    Public Sub StyleControl(ctl As Control) Implements IWinformsThemeDrawer.StyleControl
        ' Only text boxes are touched, and only when performance mode is off. Colors are replaced
        ' only while they are still the system defaults, so explicitly set colors survive.
        If TypeOf ctl Is TextBox AndAlso Not clMimevel2023Theme.PerformanceMode Then
            Dim t As TextBox = CType(ctl, TextBox)
            If t.ForeColor = SystemColors.WindowText Then t.ForeColor = textForegroundColor
            If t.BackColor = SystemColors.Window Then t.BackColor = textboxBackgroundColor
        End If
    End Sub


    ''' <summary>
    ''' The interface member forwards to the shared version, so the ribbon can also be styled
    ''' without a theme instance.
    ''' </summary>
    Private Sub IWinformsThemeDrawer_StyleRibbon(oribbon As ucRibbon) Implements IWinformsThemeDrawer.StyleRibbon
        Call clMimevel2023Theme.StyleRibbon(oribbon)
    End Sub
    Public Shared Sub StyleRibbon(oribbon As ucRibbon)

        ' The ribbon takes WPF brushes, so the System.Drawing color is copied channel by channel
        ' into a System.Windows.Media color. The theme's primary color is used unless the system
        ' theme is active, in which case the system highlight color is used.
        Dim oHighlightColor As Color = SystemColors.Highlight
        Dim mediaColor As System.Windows.Media.Color
        If Not clTheme.IsSystemTheme Then
            mediaColor = System.Windows.Media.Color.FromArgb(PrimaryColor.A, PrimaryColor.R, PrimaryColor.G, PrimaryColor.B)
        Else
            mediaColor = System.Windows.Media.Color.FromArgb(oHighlightColor.A, oHighlightColor.R, oHighlightColor.G, oHighlightColor.B)

        End If
        ' The resource keys are the only link to the ribbon's own styles. Renaming a key here
        ' stops that resource being set under its old name.
        oribbon.Resources("BackgroundBrush") = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
        oribbon.Resources("BorderBrush") = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightGray)

        oribbon.Resources("HoverForegroundBrush") = New System.Windows.Media.SolidColorBrush(mediaColor)
        oribbon.Resources("SelectedBackgroundBrush") = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
        oribbon.Resources("SelectedBorderBrush") = New System.Windows.Media.SolidColorBrush(mediaColor)
        oribbon.Resources("SelectedForegroundBrush") = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black)

    End Sub


    Public Sub StyleCustomCheckbox(oCheckbox As System.Windows.Forms.CheckBox, Optional bChild As Boolean = False) Implements IWinformsThemeDrawer.StyleCustomCheckbox
        ' Only child checkboxes are styled; for any other checkbox the call does nothing. The
        ' transparent mouse-over and mouse-down colors keep the flat button look from flashing,
        ' and the 12-pixel left padding leaves room for the box that ControlCheckbox_Paint draws.
        If bChild Then 'Child Checkbox

            oCheckbox.FlatStyle = FlatStyle.Flat
            oCheckbox.BackColor = SystemColors.Window
            oCheckbox.Appearance = Appearance.Button
            oCheckbox.FlatAppearance.BorderSize = 0
            oCheckbox.AutoSize = False
            oCheckbox.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            oCheckbox.FlatAppearance.MouseOverBackColor = Color.Transparent
            oCheckbox.FlatAppearance.MouseDownBackColor = Color.Transparent
            oCheckbox.Margin = New Padding(0, 0, 0, 0)
            oCheckbox.Padding = New Padding(12, 0, 0, 0)

            ' AddHandler does not check for an existing subscription, so styling the same checkbox
            ' twice runs ControlCheckbox_Paint twice per paint.
            AddHandler oCheckbox.Paint, AddressOf ControlCheckbox_Paint
        End If

    End Sub

    Public Sub StyleButton(obutton As Button) Implements IWinformsThemeDrawer.StyleButton
        Dim bParentIsTextBox As Boolean = False

        obutton.FlatStyle = FlatStyle.Flat

        ' These two named buttons lose their border and take their parent's BackColor, then skip
        ' everything below. They must already have a parent at this point.
        If obutton.Name = "btnRemove" OrElse obutton.Name = "btnDropDown" Then
            obutton.FlatAppearance.BorderSize = 0
            obutton.BackColor = obutton.Parent.BackColor
            Return
        End If

        obutton.FlatAppearance.BorderSize = 1
        obutton.FlatAppearance.BorderColor = SystemColors.ActiveBorder

        If obutton.Parent IsNot Nothing AndAlso TypeOf obutton.Parent Is ucCustomFormTextBox Then
            bParentIsTextBox = True
        End If

        ' Picture buttons, and buttons inside a ucCustomFormTextBox, lose the border and get the
        ' hover background only when they have no caption.
        If TypeOf obutton Is ucCustomFormPictureButton OrElse bParentIsTextBox Then
            If obutton.Text = "" Then
                obutton.FlatAppearance.BorderSize = 0
                obutton.FlatAppearance.MouseOverBackColor = HoverColor
            End If
        End If

        If obutton.Tag IsNot "TextBoxButton" Then
            obutton.FlatAppearance.MouseDownBackColor = SystemColors.Window
        Else
            obutton.FlatAppearance.MouseDownBackColor = HoverColor
        End If
    End Sub

    Public Sub StyleDataGridView(dgv As DataGridView) Implements IWinformsThemeDrawer.StyleDataGridView
        ' Enabled grids get light gray rows (249) alternating with white, white headers, and the
        ' selection colors from the current settings. Header selection colors are set to white, so
        ' selected headers look the same as unselected ones.
        If dgv.Enabled Then
            dgv.EnableHeadersVisualStyles = False
            dgv.RowHeadersDefaultCellStyle.SelectionBackColor = Color.White
            dgv.RowHeadersDefaultCellStyle.SelectionForeColor = Color.White
            dgv.RowsDefaultCellStyle.BackColor = Color.FromArgb(255, 249, 249, 249)
            dgv.RowsDefaultCellStyle.ForeColor = Color.Black
            dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.White
            dgv.AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
            dgv.ColumnHeadersDefaultCellStyle.ForeColor = SystemColors.WindowText
            dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.White
            ' FromHtml needs the settings value to be an HTML color string such as "#RRGGBB" or a
            ' named color, or it throws.
            dgv.DefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.SelectionColor)
            dgv.DefaultCellStyle.SelectionForeColor = eAgentur.PrimaryColor.GetTextSelectionColor()
            ' This overrides the white set for row-header selection above, so selected row headers
            ' use the settings color.
            dgv.RowHeadersDefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.SelectionColor)
            dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.White
            dgv.ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.White
            ' A new regular Font is created from the grid's font on every call.
            dgv.ColumnHeadersDefaultCellStyle.Font = New Font(dgv.Font, FontStyle.Regular)
            dgv.ColumnHeadersDefaultCellStyle.ForeColor = SystemColors.WindowText
            dgv.RowHeadersVisible = True
            dgv.GridColor = Color.LightGray
            dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
            dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical
            dgv.BorderStyle = BorderStyle.None
        Else
            ' The enabled branch does not set BackgroundColor or DefaultCellStyle.BackColor. The
            ' gray values set here stay when the grid is enabled again and styled once more.
            dgv.DefaultCellStyle.BackColor = SystemColors.Control
            dgv.DefaultCellStyle.SelectionBackColor = SystemColors.ControlLight
            dgv.DefaultCellStyle.SelectionForeColor = SystemColors.GrayText
            dgv.ColumnHeadersDefaultCellStyle.BackColor = SystemColors.Control
            dgv.ColumnHeadersDefaultCellStyle.ForeColor = SystemColors.GrayText
            dgv.BackgroundColor = SystemColors.Control
            dgv.EnableHeadersVisualStyles = False
        End If
    End Sub

    Public Sub StyleFlyGrid(oFlyGrid As ucFlyGrid) Implements IWinformsThemeDrawer.StyleFlyGrid
        ' Same scheme as StyleDataGridView, but every row is white and the enabled branch leaves
        ' the header visual-style setting as it is.
        If oFlyGrid.Enabled Then
            oFlyGrid.RowsDefaultCellStyle.BackColor = Color.White
            oFlyGrid.ColumnHeadersDefaultCellStyle.ForeColor = SystemColors.WindowText
            oFlyGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.White
            oFlyGrid.DefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.SelectionColor)
            oFlyGrid.DefaultCellStyle.SelectionForeColor = eAgentur.PrimaryColor.GetTextSelectionColor()
            oFlyGrid.RowHeadersDefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.SelectionColor)
            oFlyGrid.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.White
            oFlyGrid.ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.White
            oFlyGrid.ColumnHeadersDefaultCellStyle.ForeColor = SystemColors.WindowText
            oFlyGrid.BorderStyle = BorderStyle.None
        Else
            oFlyGrid.DefaultCellStyle.BackColor = SystemColors.Control
            oFlyGrid.DefaultCellStyle.SelectionBackColor = SystemColors.ControlLight
            oFlyGrid.DefaultCellStyle.SelectionForeColor = SystemColors.GrayText
            oFlyGrid.ColumnHeadersDefaultCellStyle.BackColor = SystemColors.Control
            oFlyGrid.ColumnHeadersDefaultCellStyle.ForeColor = SystemColors.GrayText
            oFlyGrid.BackgroundColor = SystemColors.Control
            oFlyGrid.EnableHeadersVisualStyles = False
        End If
    End Sub

    Public Function GetNcAreaBorderSizes(ctl As Control) As Padding Implements IWinformsThemeDrawer.GetNcAreaBorderSizes
        Dim oBorders As Padding

        ' The TypeOf checks run in order: a ucGroupBox reserves one top row, text boxes and
        ' ucSftDate reserve the 2-pixel frame, and everything else reserves nothing.
        If TypeOf ctl Is ucGroupBox Then
            oBorders = New Padding(0, 1, 0, 0)
        ElseIf TypeOf ctl Is TextBox OrElse TypeOf ctl Is ucSftDate Then
            ' A multiline ucCustomFormTextBox reserves less on the top and right (2,1,1,2). This
            ' is checked only inside the TextBox branch.
            If TypeOf ctl Is ucCustomFormTextBox AndAlso CType(ctl, ucCustomFormTextBox).Multiline Then
                oBorders = New Padding(2, 1, 1, 2)
            Else
                oBorders = moTextBoxBorders
            End If
        Else
            oBorders = Padding.Empty
        End If

        Return oBorders
    End Function

    Public Function DoNcPaint(gfxNC As Graphics, ctl As Control, Optional bFocused As Boolean = False) As Boolean Implements IWinformsThemeDrawer.DoNcPaint
        ' The first TypeOf that matches decides which method draws. A return value of False tells
        ' the caller nothing was drawn here, so it can fall back to its own painting.
        If TypeOf ctl Is ucSftDate Then
            Dim oDateField As ucSftDate = CType(ctl, ucSftDate)
            ' The date field takes its focus from ctl.Focused. Only the combo box branch uses the
            ' bFocused argument.
            DrawDateField(gfxNC, ctl.Size, oDateField.BorderStyle, oDateField.ReadOnly, ctl.Focused, ctl.Enabled)

        ElseIf TypeOf ctl Is ucMultiValueBox Then
            DrawMultiValueBox(gfxNC, CType(ctl, ucMultiValueBox))

        ElseIf TypeOf ctl Is ucGroupBox Then
            Dim oCheckbox As CheckBoxState? = Nothing
            Dim oStyle As GroupBoxState
            Dim oGroupBox As ucGroupBox = CType(ctl, ucGroupBox)

            ' The checkbox state follows Enabled: checked when enabled and unchecked when
            ' disabled. Without ShowCheckbox the value stays Nothing, so DrawGroupBox draws no
            ' checkbox and adds no title offset.
            If ctl.Enabled Then
                oStyle = GroupBoxState.Normal
                If oGroupBox.ShowCheckbox Then
                    oCheckbox = CheckBoxState.CheckedNormal
                End If
            Else
                oStyle = GroupBoxState.Disabled
                If oGroupBox.ShowCheckbox Then
                    oCheckbox = CheckBoxState.UncheckedNormal
                End If
            End If

            DrawGroupBox(gfxNC, oGroupBox, ctl.ClientRectangle, oStyle, oCheckbox, False)

        ElseIf TypeOf ctl Is ComboBox Then
            DrawComboBox(gfxNC, CType(ctl, ComboBox), bFocused)

        ElseIf TypeOf ctl Is ucSearchBox Then
            DrawSearchBox(gfxNC, CType(ctl, ucSearchBox))

        Else
            Return False
        End If

        Return True
    End Function

    Public Function GetControlStyles(ctl As Control) As ControlStyles Implements IWinformsThemeDrawer.GetControlStyles
        Dim oStyles As ControlStyles

        ' Text boxes and the custom buttons get no styles, so they keep native painting. Combo
        ' boxes, radio buttons, checkboxes and all other controls get user painting with double
        ' buffering.
        If TypeOf ctl Is TextBoxBase Then
            oStyles = CType(0, ControlStyles)
        ElseIf TypeOf ctl Is ComboBox Then
            oStyles = ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer
        ElseIf TypeOf ctl Is RadioButton OrElse TypeOf ctl Is CheckBox Then
            oStyles = ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer
        ElseIf TypeOf ctl Is ucCustomFormPictureButton OrElse TypeOf ctl Is ucCustomFormButton Then
            oStyles = CType(0, ControlStyles)
        Else
            oStyles = ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer
        End If

        Return oStyles
    End Function

    Public Shared Function MeasureDisplayStringWidth(oGraphics As Graphics, sText As String, oFont As Font) As Integer
        ' Both "" and Nothing give 0, because VB string comparison treats Nothing as empty.
        If sText = "" Then
            Return 0
        End If

        ' Measures the whole text as one character range, counting trailing spaces, inside a
        ' 1000x1000 layout box, and returns the right edge of that range rounded by CInt. Text
        ' wider than the box wraps, so the result does not go beyond it.
        Dim oFormat As New StringFormat(StringFormat.GenericDefault)
        Dim rcMeasure As New RectangleF(0, 0, 1000, 1000)
        Dim aRanges As CharacterRange() = {New CharacterRange(0, sText.Length)}
        Dim aRegions As Region() = New Region(0) {}

        oFormat.SetMeasurableCharacterRanges(aRanges)
        oFormat.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

        aRegions = oGraphics.MeasureCharacterRanges(sText, oFont, rcMeasure, oFormat)
        rcMeasure = aRegions(0).GetBounds(oGraphics)

        Return CInt(rcMeasure.Right)
    End Function

    Public Sub ResizeColumns(colDgv As DataGridViewColumn(), nWidth As Integer) Implements IWinformsThemeDrawer.ResizeColumns
        Dim nRest As Integer = 0

        ' Reversing works on a new local array, so the caller's array keeps its order, and the
        ' last column processed is the caller's first.
        colDgv = Enumerable.Reverse(colDgv).ToArray()

        For Each oColumn As DataGridViewColumn In colDgv
            ' Each column starts with an equal share plus the surplus passed on by the previous
            ' column. Worked example, 300 pixels and columns with preferred widths 60, 200 and 50
            ' in processing order: the first gets 100, shrinks to 60 and passes on 40.
            oColumn.Width = mdTypes.MakeInt(nWidth / colDgv.Length) + nRest

            Dim nPreferredWidth As Integer = oColumn.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)

            ' The second column from that example gets 100+40 = 140, which is not above its
            ' preferred 200, so it keeps 140 and the surplus is reset to 0.
            If oColumn.Width > nPreferredWidth AndAlso Not oColumn.Equals(colDgv.Last()) Then
                nRest = oColumn.Width - nPreferredWidth
                oColumn.Width = nPreferredWidth

            ElseIf oColumn.Equals(colDgv.Last()) Then
                ' The last column takes whatever is left: 300-(60+140) = 100. Because 100 is more
                ' than its preferred 50, it shrinks to 50 and floor(50/3) = 16 is added to every
                ' column, giving 76, 156 and 66.
                oColumn.Width = nWidth - Enumerable.Range(0, colDgv.Length - 1).Sum(Function(i) colDgv(i).Width)

                If oColumn.Width > nPreferredWidth Then
                    nRest = oColumn.Width - nPreferredWidth
                    oColumn.Width = nPreferredWidth

                    For Each oOther As DataGridViewColumn In colDgv
                        oOther.Width += mdTypes.MakeInt(Math.Floor(nRest / colDgv.Length))
                    Next
                End If

            Else
                nRest = 0
            End If
        Next
    End Sub

    Public Sub AddEventHandlers(ctl As Control) Implements IWinformsThemeDrawer.AddEventHandlers
        ' Enter and leave handlers are paired by type, and the first matching branch wins. Calling
        ' this twice for one control attaches each handler twice.
        If TypeOf ctl Is ucCustomFormButton OrElse TypeOf ctl Is MimevelControlsButton OrElse TypeOf ctl Is ucCustomFormPictureButton Then
            AddHandler ctl.MouseEnter, AddressOf Button_MouseEnter
            AddHandler ctl.MouseLeave, AddressOf Button_MouseLeave

        ElseIf TypeOf ctl Is ucCustomFormTextBox Then
            AddHandler ctl.MouseEnter, AddressOf ucCustomFormTextBox_MouseEnter
            AddHandler ctl.MouseLeave, AddressOf ucCustomFormTextBox_MouseLeave

        ElseIf TypeOf ctl Is ucSftDate OrElse TypeOf ctl Is ucCustomFormDateField Then
            AddHandler ctl.MouseEnter, AddressOf ucCustomFormDateField_MouseEnter
            AddHandler ctl.MouseLeave, AddressOf ucCustomFormDateField_MouseLeave

        ElseIf TypeOf ctl Is ucSearchBox Then
            AddHandler ctl.MouseEnter, AddressOf ucSearchBox_MouseEnter
            AddHandler ctl.MouseLeave, AddressOf ucSearchBox_MouseLeave

        ElseIf TypeOf ctl Is ComboBox Then
            AddHandler ctl.MouseEnter, AddressOf ComboBox_MouseEnter
            AddHandler ctl.MouseLeave, AddressOf ComboBox_MouseLeave
        End If
    End Sub

    ''' <summary>
    ''' Shared across instances. It holds each button's BackColor from its first hover and is used
    ''' by Button_MouseLeave to restore that color.
    ''' </summary>
    Private Shared originalBackColors As New Dictionary(Of Button, Color)

    Friend Shared Sub Button_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)

        Dim btn As Button = CType(sender, Button)

        ' Only buttons that show a neutral background (Window, Transparent or the default control
        ' color) get the hover effect. Buttons with a custom color are left alone.
        If btn.BackColor = SystemColors.Window OrElse btn.BackColor = Color.Transparent OrElse btn.BackColor = Control.DefaultBackColor Then

            ' The original color is stored once, on the first hover, so later hovers cannot
            ' overwrite it with HoverColor.
            If Not originalBackColors.ContainsKey(btn) Then

                originalBackColors(btn) = btn.BackColor

            End If

            If btn.BackColor = originalBackColors(btn) OrElse btn.BackColor = Color.Transparent Then

                btn.BackColor = HoverColor

                SetButtonBorder(btn, True)


            End If

        End If

    End Sub


    Friend Shared Sub Button_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)

        Dim btn As Button = CType(sender, Button)
        ' Restores the color only if the button still shows HoverColor, so a color changed by
        ' other code during hover is kept.
        If btn.BackColor = HoverColor AndAlso originalBackColors.ContainsKey(btn) Then

            btn.BackColor = originalBackColors(btn)

            SetButtonBorder(btn, False)

        End If

    End Sub


    Private Shared Sub SetButtonBorder(obutton As Button, entering As Boolean)
        ' btnDropDown keeps a 1-pixel border both ways, and btnExpand shows a primary-color border
        ' only while hovered. Every other button is set borderless on both enter and leave, which
        ' removes the border StyleButton gave it.
        Select Case obutton.Name
            Case "btnDropDown"

                obutton.FlatAppearance.BorderSize = 1
                obutton.FlatAppearance.BorderColor = SystemColors.ActiveBorder


            Case "btnExpand"
                obutton.FlatAppearance.BorderSize = If(entering, 1, 0)
                obutton.FlatAppearance.BorderColor = If(entering, eAgentur.PrimaryColor.GetColorScheme(), SystemColors.Window)


            Case Else
                obutton.FlatAppearance.BorderSize = 0

        End Select
    End Sub

    Public Shared Sub ucCustomFormTextBox_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)

        Dim oTextbox As ucCustomFormTextBox = CType(sender, ucCustomFormTextBox)
        ' bHover is set even when the color does not change. DrawTextbox reads it to avoid
        ' resetting the hover color.
        oTextbox.bHover = True

        ' Only an enabled, editable box that still shows Window changes color. IconColor follows
        ' the same value before the text box's buttons are updated.
        If oTextbox.Enabled AndAlso Not oTextbox.ReadOnly AndAlso oTextbox.BackColor = SystemColors.Window Then

            oTextbox.BackColor = HoverColor
            oTextbox.IconColor = HoverColor
            oTextbox.ChangeButtonColor(oTextbox)

        End If

    End Sub

    Public Shared Sub ucCustomFormTextBox_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)

        Dim oTextbox As ucCustomFormTextBox = CType(sender, ucCustomFormTextBox)
        oTextbox.bHover = False

        ' Leaving restores Window only if the hover color is still in place, and clears bHover in
        ' every case.
        If oTextbox.Enabled AndAlso Not oTextbox.ReadOnly AndAlso oTextbox.BackColor = HoverColor Then

            oTextbox.BackColor = SystemColors.Window
            oTextbox.IconColor = SystemColors.Window
            oTextbox.ChangeButtonColor(oTextbox)

        End If

    End Sub

    Friend Shared Sub ucCustomFormDateField_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)

        ' Both date field types are handled through a ucSftDate variable. They follow the same
        ' rules as the text box, but no hover flag is kept.
        Dim oDateField As ucSftDate
        If TypeOf sender Is ucSftDate Then
            oDateField = CType(sender, ucSftDate)
        Else
            oDateField = CType(sender, ucCustomFormDateField)

        End If

        If oDateField.Enabled AndAlso Not oDateField.ReadOnly AndAlso oDateField.BackColor = SystemColors.Window Then

            oDateField.BackColor = HoverColor

        End If

    End Sub

    Friend Shared Sub ucCustomFormDateField_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)

        Dim oDateField As ucSftDate
        If TypeOf sender Is ucSftDate Then
            oDateField = CType(sender, ucSftDate)
        Else
            oDateField = CType(sender, ucCustomFormDateField)
        End If
        If oDateField.Enabled AndAlso Not oDateField.ReadOnly AndAlso oDateField.BackColor = HoverColor Then

            oDateField.BackColor = SystemColors.Window

        End If

    End Sub

    Friend Shared Sub ucSearchBox_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)

        Dim oTextbox As ucSearchBox = CType(sender, ucSearchBox)


        ' MouseHovering is set only together with the hover color, so DrawSearchBox treats the box
        ' as hovered only when the color was actually applied.
        If oTextbox.Enabled AndAlso Not oTextbox.ReadOnly AndAlso oTextbox.BackColor = SystemColors.Window Then

            oTextbox.BackColor = HoverColor
            oTextbox.MouseHovering = True

        End If

    End Sub

    Friend Shared Sub ucSearchBox_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)

        Dim oTextbox As ucSearchBox = CType(sender, ucSearchBox)

        If oTextbox.Enabled AndAlso Not oTextbox.ReadOnly AndAlso oTextbox.BackColor = HoverColor Then

            oTextbox.BackColor = SystemColors.Window
            oTextbox.MouseHovering = False

        End If

    End Sub

    Friend Shared Sub ComboBox_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim oCombo As ComboBox = CType(sender, ComboBox)

        ' Combo boxes follow the same rule: only an enabled box that still shows Window changes
        ' color, and only the hover color is changed back.
        If oCombo.Enabled AndAlso oCombo.BackColor = SystemColors.Window Then
            oCombo.BackColor = HoverColor
        End If
    End Sub

    Friend Shared Sub ComboBox_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)

        Dim oCombo As ComboBox = CType(sender, ComboBox)
        If oCombo.Enabled AndAlso oCombo.BackColor = HoverColor Then

            oCombo.BackColor = SystemColors.Window
        End If

    End Sub

    Public Sub PaintCheckBox(oCheckBox As Control, e As System.Windows.Forms.PaintEventArgs) Implements IWinformsThemeDrawer.PaintCheckBox
        ' Paints the whole checkbox itself: a 10x10 box at (2,4) scaled, or (2,3) for the control
        ' named chkCombinedView, with the caption to its right. At 100%, the caption starts at x =
        ' 10+4 = 14 and y = 3.
        Dim checkBoxSize As Size = mdTools.GetAutoScaled(New Size(10, 10))
        Dim checkBoxPosition As Point = mdTools.GetAutoScaled(New Point(2, +4))
        Dim objectCheckBox As CheckBox = CType(oCheckBox, CheckBox)
        Dim oEnableState As Boolean = objectCheckBox.Enabled

        ' The client area is cleared with the window color first, so nothing painted earlier shows
        ' through.
        e.Graphics.FillRectangle(SystemBrushes.Window, oCheckBox.ClientRectangle)

        If objectCheckBox.Name = "chkCombinedView" Then

            checkBoxPosition = mdTools.GetAutoScaled(New Point(2, +3))

        End If

        Dim checkBoxRectangle As Rectangle = New Rectangle(checkBoxPosition, checkBoxSize)

        ' Draw Checkbox
        If oEnableState Then
            e.Graphics.DrawString(objectCheckBox.Text, System.Windows.Forms.Control.DefaultFont, SystemBrushes.ControlText, New Point(checkBoxRectangle.Width + mdTools.GetAutoScaledX(4), mdTools.GetAutoScaledY(+3)))

        Else
            ' A disabled checkbox gets a gray caption and a box filled with DisabledColor before
            ' the mark and frame are drawn.
            e.Graphics.DrawString(objectCheckBox.Text, System.Windows.Forms.Control.DefaultFont, SystemBrushes.GrayText, New Point(checkBoxRectangle.Width + mdTools.GetAutoScaledX(4), mdTools.GetAutoScaledY(+3)))
            e.Graphics.FillRectangle(New SolidBrush(DisabledColor), checkBoxRectangle)

        End If

        ' The checked-state glyph is drawn in the Wingdings font inside the box rectangle.
        If objectCheckBox.Checked AndAlso oCheckBox.Enabled Then
            Using f As Font = New Font("Wingdings", 9, FontStyle.Regular)
                e.Graphics.DrawString("ü", f, System.Drawing.Brushes.Black, checkBoxRectangle)
            End Using

        ElseIf objectCheckBox.Checked AndAlso Not oCheckBox.Enabled Then

            Using f As Font = New Font("Wingdings", 9, FontStyle.Regular)
                e.Graphics.DrawString("ü", f, System.Drawing.Brushes.Black, checkBoxRectangle)
            End Using

        End If
        ' The frame is drawn last, so it stays visible over the fill and the mark.
        e.Graphics.DrawRectangle(New Pen(SystemColors.ActiveBorder), checkBoxRectangle)

    End Sub


    Private Sub ControlCheckbox_Paint(sender As Object, e As PaintEventArgs)
        Dim oCheckbox As CheckBox = CType(sender, CheckBox)
        ' The frame and the disabled fill are drawn into an off-screen bitmap the size of the
        ' control. A new bitmap starts fully transparent, so when it is blitted at the end only
        ' those strokes cover what is already on screen.
        Using bmp As Bitmap = New Bitmap(oCheckbox.Width, oCheckbox.Height)
            Dim r As Rectangle = New Rectangle(0, 0, bmp.Width - 1, bmp.Height - 1)
            ' Reading Handle creates the control's window handle if it does not exist yet. The
            ' handle is the key for the once-only mark check.
            Dim handle As IntPtr = oCheckbox.Handle
            Dim iCheckmarkDrawnAlready As Boolean = drawnCheckHandles.Contains(handle)

            Using g As Graphics = Graphics.FromImage(bmp)

                ' The mark goes straight onto the paint surface, black when enabled and in the
                ' border color when disabled, and only on the first qualifying paint for this
                ' handle.
                If oCheckbox.Checked AndAlso oCheckbox.Enabled AndAlso Not iCheckmarkDrawnAlready Then

                    Using f As Font = New Font("Wingdings", 9, FontStyle.Regular)
                        e.Graphics.DrawString("ü", f, System.Drawing.Brushes.Black, r)
                    End Using

                    drawnCheckHandles.Add(handle)

                ElseIf oCheckbox.Checked AndAlso Not oCheckbox.Enabled AndAlso Not iCheckmarkDrawnAlready Then

                    Using f As Font = New Font("Wingdings", 9, FontStyle.Regular)
                        e.Graphics.DrawString("ü", f, System.Drawing.SystemBrushes.ActiveBorder, r)
                    End Using

                    drawnCheckHandles.Add(handle)

                End If

                If Not oCheckbox.Enabled Then
                    g.FillRectangle(New SolidBrush(DisabledColor), r)
                End If

                ' The frame rectangle is one pixel smaller than the bitmap, so its right and
                ' bottom edges stay inside it.
                g.DrawRectangle(New Pen(SystemColors.ActiveBorder), r)
            End Using

            e.Graphics.DrawImage(bmp, 0, 0)
        End Using
    End Sub

    Public Sub PaintRadioButton(oRadio As Control, e As System.Windows.Forms.PaintEventArgs) Implements IWinformsThemeDrawer.PaintRadioButton

        Dim radio As RadioButton = CType(oRadio, RadioButton)
        ' An 11x11 circle at (2,4) scaled, with the caption to its right as in PaintCheckBox.
        ' Anti-aliasing keeps the circle smooth.
        Dim radioSize As Size = mdTools.GetAutoScaled(New Size(11, 11))
        Dim radioPosition As Point = mdTools.GetAutoScaled(New Point(2, +4))
        Dim radioRectangle As Rectangle = New Rectangle(radioPosition, radioSize)
        Dim oEnableState As Boolean = radio.Enabled

        e.Graphics.FillRectangle(SystemBrushes.Window, radio.ClientRectangle)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        If oEnableState Then

            e.Graphics.DrawString(oRadio.Text, System.Windows.Forms.Control.DefaultFont, SystemBrushes.ControlText, New Point(radioRectangle.Width + mdTools.GetAutoScaledX(4), mdTools.GetAutoScaledY(+3)))

        Else

            e.Graphics.FillEllipse(New SolidBrush(DisabledColor), radioRectangle)
            e.Graphics.DrawString(oRadio.Text, System.Windows.Forms.Control.DefaultFont, SystemBrushes.GrayText, New Point(radioRectangle.Width + mdTools.GetAutoScaledX(4), mdTools.GetAutoScaledY(+3)))

        End If

        If radio.Checked AndAlso oRadio.Enabled Then

            Dim dotSize As Integer = 5
            ' The 5-pixel dot is centered in the circle: (11-5)\2 = 3, so at 100% it sits at
            ' (5,7).
            Dim rectanglePoint As Rectangle = New Rectangle(radioRectangle.X + (radioRectangle.Width - dotSize) \ 2, radioRectangle.Y + (radioRectangle.Height - dotSize) \ 2, dotSize, dotSize)
            e.Graphics.FillEllipse(Brushes.Black, rectanglePoint)
            ' SmoothingMode goes back to Default only in the checked branches. An unchecked radio
            ' button keeps anti-aliasing for the outline below.
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.Default

        ElseIf radio.Checked AndAlso Not oRadio.Enabled Then

            Dim dotSize As Integer = 5
            Dim rectanglePoint As Rectangle = New Rectangle(radioRectangle.X + (radioRectangle.Width - dotSize) \ 2, radioRectangle.Y + (radioRectangle.Height - dotSize) \ 2, dotSize, dotSize)
            e.Graphics.FillEllipse(New SolidBrush(SystemColors.WindowText), rectanglePoint)
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.Default

        End If

        ' The outline is drawn last, over the disabled fill and the dot.
        e.Graphics.DrawEllipse(New Pen(SystemColors.ActiveBorder, 1), radioRectangle)

    End Sub

    Public Function GetDefaultFont() As Font Implements IWinformsThemeDrawer.GetDefaultFont
        ' Built on the first call from the default control font's point size and reused
        ' afterwards, so later changes to that size have no effect.
        If _defaultFont Is Nothing Then
            _defaultFont = New Font("Segoe UI", Control.DefaultFont.SizeInPoints, FontStyle.Regular, GraphicsUnit.Point)
        End If
        Return _defaultFont
    End Function

    Private Sub SetBackColor(ctl As Control, oColor As Color) Implements IWinformsThemeDrawer.SetBackColor
        Dim oColorState As ThemedColorState = Nothing
        Dim ctlRef As WeakReference(Of Control) = New WeakReference(Of Control)(ctl)
        ' The control's original color is recorded only when no entry is found. The themed color
        ' is updated and applied on every call.
        If Not mCtlColorState.TryGetValue(ctlRef, oColorState) Then
            oColorState = New ThemedColorState With {.originalColor = ctl.BackColor}
            mCtlColorState.AddOrSet(ctlRef, oColorState)
        End If
        oColorState.themedColor = oColor
        ctl.BackColor = oColor
    End Sub

    Public Sub OnMouseEnter(ctl As Control) Implements IWinformsThemeDrawer.OnMouseEnter
        ' Disabled controls are skipped. After the color change the control is invalidated, so the
        ' next paint uses the new color.
        If ctl.Enabled Then
            SetBackColor(ctl, clMimevel2023Theme.HoverColor)
            ctl.Invalidate()
        End If
    End Sub
    Public Sub OnMouseLeave(ctl As Control) Implements IWinformsThemeDrawer.OnMouseLeave
        If ctl.Enabled Then
            ' Leaving always sets Window, not the color saved by SetBackColor.
            SetBackColor(ctl, SystemColors.Window)
            ctl.Invalidate()
        End If
    End Sub

    Public Sub DrawSplitter(pe As System.Windows.Forms.PaintEventArgs, oSplitterCtl As System.Windows.Forms.Panel, clientRectangle As System.Drawing.Rectangle, oOrientation As System.Windows.Forms.Orientation) Implements IWinformsThemeDrawer.DrawSplitter
        ' Splitters are filled with the field frame color.
        Using borderBrush As SolidBrush = New SolidBrush(clMimevel2023Theme.TextboxBorderPen.Color)

            Select Case oOrientation
                Case Orientation.Vertical
                    ' The fill leaves out the last column of a vertical splitter or the last row
                    ' of a horizontal one. A 5x200 vertical splitter is filled on x 0..3.
                    pe.Graphics.FillRectangle(borderBrush, 0, 0, clientRectangle.Width - 1, clientRectangle.Height)
                Case Orientation.Horizontal
                    pe.Graphics.FillRectangle(borderBrush, 0, 0, clientRectangle.Width, clientRectangle.Height - 1)
            End Select

        End Using
    End Sub

End Class
