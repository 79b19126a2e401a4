''' <summary>
''' Owner-draws a WinForms button whenever a non-system theme is active, and uses the standard
''' button painting under the system theme. The constructor registers the theme's event handlers,
''' and CreateHandle applies theme styling before the native window exists. MouseEnter and
''' MouseLeave only toggle a hover flag and invalidate. OnPaint reads that flag, plus the hover
''' state of a ucCustomFormTextBox parent, to choose background and border colors, and then draws
''' the image and text itself.
''' </summary>
Public Class MimevelControlsButton
    Inherits Button

    ''' <summary>
    ''' Set only by the mouse handlers while a custom theme is active. OnPaint uses it for both the
    ''' hover background and the scheme-colored border.
    ''' </summary>
    Private isMouseOver As Boolean = False

    Public Sub New()
        If clTheme.IsSystemTheme = False Then
            clTheme.Current.AddEventHandlers(Me)
        End If
    End Sub
   
    'manage mouse input 
    Private Sub CustomButton_MouseEnter(sender As Object, e As EventArgs) Handles MyBase.MouseEnter
        If clTheme.IsSystemTheme = False Then
            isMouseOver = True
            ' Invalidate forces OnPaint, so the hover colors appear without waiting for another
            ' repaint.
            Invalidate()
        End If

    End Sub
    Private Sub CustomButton_MouseLeave(sender As Object, e As EventArgs) Handles MyBase.MouseLeave
        If clTheme.IsSystemTheme = False Then
            isMouseOver = False
            Invalidate()
        End If

    End Sub
    ''' <summary>
    ''' Styling runs before MyBase.CreateHandle so the theme's settings are in place when the native
    ''' window is created.
    ''' </summary>
    Protected Overrides Sub CreateHandle()
        If clTheme.IsSystemTheme = False Then
            clTheme.Current.StyleButton(Me)
        End If
        MyBase.CreateHandle()

    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)

        If clTheme.IsSystemTheme = False Then
            ' Decides whether BackColor may be replaced: only a system color is ever swapped for
            ' the hover color.
            Dim isSystemColor = clTheme.IsSystemColor(Me.BackColor)
            '
            'Paint Background 
            Dim g As Graphics = e.Graphics
            '
            'create button background 
            Dim ButtonBackgroundRectangle As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            '
            'Check Button Enabled for Color
            'Button Enabled => BackColor (if SystemColor) else SystemColors.Window 
            'Button Disabled => BackColor (i: no changes) 
            Dim bbEnabled As Boolean = Me.Enabled
            Dim bbBackColor As Color = Me.BackColor
            Dim bButtonHasImage As Boolean = (Me.Image IsNot Nothing)

            Dim colButtonBackground As Color

            ' When the button sits inside a ucCustomFormTextBox, hovering over the text box
            ' highlights the button too. Any other parent counts as not hovered.
            Dim dtc As ucCustomFormTextBox = TryCast(Me.Parent, ucCustomFormTextBox)
            Dim bParentHover As Boolean = If(dtc IsNot Nothing, dtc.bHover, False)

            ' Priority: hover (own or parent) on an enabled button with a system BackColor gives
            ' HoverColor. Otherwise a custom, non-transparent BackColor is kept. Everything else
            ' falls back to SystemColors.Window. Example: a Transparent button that is not hovered
            ' paints Window.
            If (Me.isMouseOver OrElse bParentHover) AndAlso bbEnabled AndAlso isSystemColor Then
                colButtonBackground = clMimevel2023Theme.HoverColor
            ElseIf clTheme.IsSystemColor(Me.BackColor) = False AndAlso Me.BackColor <> Color.Transparent Then
                colButtonBackground = Me.BackColor
            Else
                colButtonBackground = SystemColors.Window
            End If

            Using b As New SolidBrush(colButtonBackground)
                ' An image-only button fills the full client area. Otherwise the one-pixel-smaller
                ' rectangle that the border is drawn on is filled.
                If bButtonHasImage = True AndAlso String.IsNullOrEmpty(Me.Text) Then
                    Dim r As New Rectangle(0, 0, Me.Width, Me.Height)
                    g.FillRectangle(b, r)
                Else
                    g.FillRectangle(b, ButtonBackgroundRectangle)
                End If
            End Using
            '
            Dim intImageWidth As Integer = If(Me.Image IsNot Nothing, Me.Image.Width, 0)
            Dim rc As New Rectangle(0, 0, Me.Width, Me.Height)
            Dim iRightBorder As Integer = 2

            Dim sz As Size = TextRenderer.MeasureText(g, Me.Text, Me.Font, rc.Size, TextFormatFlags.WordBreak)

            ' Centered start for the text, never left of 0. Example: Width 100, measured text 40
            ' and border 2 give (100 - 40 - 2) / 2 = 29. CInt rounds halves to even, so 28.5
            ' becomes 28.
            Dim iTextX As Integer = Math.Max(rc.X, CInt((Me.Width - sz.Width - iRightBorder) / 2))

            Dim bIsTextSpaceAvailable As Boolean = False

            If Me.Image IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Text) Then
                'ButtonText has to fit without too much trunctaion
                rc = New Rectangle(intImageWidth, 0, Me.Width - intImageWidth - 4 - iRightBorder, Me.Height)
            End If

            ' With an image but no text, the border below is drawn in the Window color instead of
            ' ActiveBorder.
            If String.IsNullOrEmpty(Me.Text) AndAlso Me.Image IsNot Nothing Then
                bIsTextSpaceAvailable = True
            End If

            'we draw the border
            If isMouseOver = True Then
                ' The hover border uses the primary color scheme and follows only the button's own
                ' hover flag, not the parent's.
                Using p As New Pen(PrimaryColor.GetColorScheme(), 1)
                    g.DrawRectangle(p, ButtonBackgroundRectangle)
                End Using
            ElseIf bIsTextSpaceAvailable Then
                Using p As New Pen(SystemColors.Window, 1)
                    g.DrawRectangle(p, ButtonBackgroundRectangle)
                End Using
            Else
                Using p As New Pen(SystemColors.ActiveBorder, 1)
                    g.DrawRectangle(p, ButtonBackgroundRectangle)
                End Using
            End If


            ' With both image and text, the image sits 4 pixels from the left edge and is
            ' vertically centered.
            If Me.Image IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Text) Then
                'we draw the icon
                Dim rci As New Rectangle(4, (Me.Height - Me.Image.Height) \ 2, Me.Image.Width, Me.Image.Height)
                g.DrawImage(Me.Image, rci)
                ' Text starts at least 3 pixels right of the image. Example: a 16-pixel image ends
                ' at 20, so the text begins at the larger of 23 and the centered X.
                iTextX = Math.Max(rci.Right + 3, iTextX)
            ElseIf Me.Image IsNot Nothing Then
                'or draw it in center
                Dim rci As New Rectangle((Me.Width - Me.Image.Width) \ 2, (Me.Height - Me.Image.Height) \ 2, Me.Image.Width, Me.Image.Height)
                g.DrawImage(Me.Image, rci)
            End If

            Dim sf As New StringFormat
            sf.LineAlignment = StringAlignment.Center
            ' With UseMnemonic, an ampersand in Text underlines the next character instead of
            ' being drawn.
            sf.HotkeyPrefix = If(Me.UseMnemonic, Drawing.Text.HotkeyPrefix.Show, Drawing.Text.HotkeyPrefix.None)
            sf.Alignment = If(Me.Image IsNot Nothing, StringAlignment.Near, StringAlignment.Center)
            ' Without an image, the X offset is dropped and StringAlignment.Center centers the
            ' text in the width minus the right border.
            If Me.Image Is Nothing Then
                iTextX = 0
            End If

            Dim rcText As New Rectangle(iTextX, 0, Me.Width - iRightBorder - iTextX, Me.Height)

            ' A disabled button draws its text in GrayText and ignores ForeColor.
            If Not Me.Enabled Then
                Using brush As New SolidBrush(SystemColors.GrayText)
                    e.Graphics.DrawString(Me.Text, Me.Font, brush, rcText, sf)
                End Using
            Else
                Using brush As New SolidBrush(Me.ForeColor)
                    e.Graphics.DrawString(Me.Text, Me.Font, brush, rcText, sf)
                End Using
            End If

        Else
            ' Under the system theme, none of the custom drawing above runs.
            MyBase.OnPaint(e)
        End If

    End Sub

    <System.ComponentModel.DefaultValue(True)>
    Public Shadows Property Focusable() As Boolean
        Get
            ' Backed by the Selectable control style. Setting False stops the button from taking
            ' focus.
            Return GetStyle(ControlStyles.Selectable)
        End Get
        Set(ByVal value As Boolean)
            SetStyle(ControlStyles.Selectable, value)
        End Set
    End Property
End Class
