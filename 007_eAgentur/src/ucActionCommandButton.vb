' Draws a themed Windows Forms button that carries a process action and an optional action string.
' When a custom theme is active, OnPaint draws the button itself: the background, a border, and
' the icon and text centred together. Disabled icons are shown as darkened grayscale. The system
' theme, and any button named "btnMenuButton", use the standard button painting instead.
' MouseEnter and MouseLeave keep a hover flag that OnPaint reads, and they force a repaint only
' under a custom theme.
Imports eAgentur.Controls

Public Class ucActionCommandButton : Inherits System.Windows.Forms.Button : Implements IActionButton

    Private _Action As clProcessAction
    Private _ActionString As String
    Private isMouseOver As Boolean

    ''' <summary>
    ''' Sets a tight margin and turns off visual-style back colour so that BackColor is honoured,
    ''' then applies the current theme's button styling unless the system theme is in use.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        isMouseOver = False
        MyBase.Margin = New System.Windows.Forms.Padding(2, 0, 1, 0)
        Me.UseVisualStyleBackColor = False
        If Not clTheme.IsSystemTheme() Then
            clTheme.Current.StyleButton(Me)
        End If
    End Sub

    ''' <summary>
    ''' Gets/Sets the action
    ''' </summary>
    Public Property Action() As clProcessAction Implements IActionButton.Action
        Get
            Return _Action
        End Get
        Set(ByVal value As clProcessAction)
            _Action = value
        End Set
    End Property

    ''' <summary>
    ''' Every assigned value gets a leading space, so "Save" is stored as " Save". Even an empty
    ''' string becomes " ", which is not empty for the icon-only check in OnPaint.
    ''' </summary>
    Public Overrides Property Text() As String Implements IActionButton.Text
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = " " & value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Image only so it can satisfy IActionButton.Image. Reads and writes go
    ''' straight to the base button image.
    ''' </summary>
    Public Shadows Property Image As System.Drawing.Image Implements IActionButton.Image
        Get
            Return MyBase.Image
        End Get
        Set(value As System.Drawing.Image)
            MyBase.Image = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets the action string
    ''' </summary>
    Public Property ActionString() As String
        Get
            Return _ActionString
        End Get
        Set(ByVal value As String)
            _ActionString = value
        End Set
    End Property

    ''' <summary>
    ''' Custom painting runs only under a non-system theme and for buttons not named
    ''' "btnMenuButton". In every other case the base painter draws the button with the image before
    ''' the text.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not clTheme.IsSystemTheme AndAlso Not Me.Name = "btnMenuButton" Then
            Dim g = e.Graphics
            Dim rect = New Rectangle(0, 0, Width - 1, Height - 1)
            Dim bEnabled As Boolean = Me.Enabled
            Dim bIsSystemColor As Boolean = clTheme.IsSystemColor(Me.BackColor)
            Dim bHasImage As Boolean = Me.Image IsNot Nothing
            ' A hover on a parent ucCustomFormTextBox counts as a hover on this button, so the
            ' embedded button lights up together with its host box.
            Dim customFormTextBox As ucCustomFormTextBox = TryCast(Me.Parent, ucCustomFormTextBox)
            Dim bParentHovered As Boolean = If(customFormTextBox IsNot Nothing, customFormTextBox.bHover, False)
            'Backcolor
            Dim backColor As Color
            ' The hover colour applies only to enabled buttons whose BackColor is still a system
            ' colour. An explicit non-transparent custom BackColor is kept as it is. Anything else
            ' falls back to the window colour.
            If (isMouseOver OrElse bParentHovered) AndAlso bEnabled AndAlso bIsSystemColor Then
                backColor = clMimevel2023Theme.HoverColor
            ElseIf Not clTheme.IsSystemColor(Me.BackColor) AndAlso Me.BackColor <> Color.Transparent Then
                backColor = Me.BackColor
            Else
                backColor = SystemColors.Window
            End If

            Dim cx As Integer
            Using brushFill As New SolidBrush(backColor)
                ' Icon-only buttons fill the whole client area. Buttons with text fill one pixel
                ' less in width and height, which leaves room for the border rectangle drawn
                ' later.
                If bHasImage AndAlso String.IsNullOrEmpty(Text) Then
                    Dim rectF = New Rectangle(0, 0, Width, Height)
                    g.FillRectangle(brushFill, rectF)
                Else
                    g.FillRectangle(brushFill, rect)
                End If
            End Using
            cx = Me.Width \ 2
            Dim cy As Integer = Me.Height \ 2

            ' The icon-only case centres the image, draws it, and returns early, so no border is
            ' drawn.
            If bHasImage AndAlso String.IsNullOrEmpty(Text) Then
                Dim rectF = New Rectangle(0, 0, Width, Height)
                Dim x As Integer = cx - Me.Image.Width \ 2
                Dim y As Integer = cy - Me.Image.Height \ 2
                ' The image is rescaled to 16x16 before drawing. Disabled buttons get the darkened
                ' grayscale copy.
                Dim imageBitmap = New Bitmap(Me.Image, New Size(16, 16))
                If Not Me.Enabled Then
                    imageBitmap = AdjustContrast(imageBitmap, -0.15)
                End If
                g.DrawImage(imageBitmap, New Point(x, y))
                Return
            End If

            If Not String.IsNullOrEmpty(Text) Then
                If isMouseOver Then
                    ' The border uses the primary scheme colour while the pointer is over the
                    ' button and the active-border system colour otherwise.
                    Using pen = New Pen(PrimaryColor.GetColorScheme(), 1)
                        g.DrawRectangle(pen, rect)
                    End Using
                Else
                    Using pen = New Pen(SystemColors.ActiveBorder, 1)
                        g.DrawRectangle(pen, rect)
                    End Using
                End If


                ' Icon and text are centred as one block. For example, width 100, image 16 and
                ' text 60 give a total of 76, so xImage = 50 - 38 = 12 and the text starts at 28.
                Dim wImage As Integer = If(bHasImage, Me.Image.Width, 0)
                Dim wText As Integer = TextRenderer.MeasureText(Text, Me.Font).Width
                Dim wFull As Integer = wImage + wText
                Dim xImage As Integer = cx - wFull \ 2
                Dim xText As Integer = xImage + wImage
                Dim yImage As Integer = cy

                If bHasImage Then
                    yImage = yImage - Me.Image.Height \ 2
                    Dim imageBitmap = New Bitmap(Me.Image, New Size(16, 16))
                    If Not Me.Enabled Then
                        imageBitmap = AdjustContrast(imageBitmap, -0.15)
                    End If
                    g.DrawImage(imageBitmap, New Point(xImage, yImage))
                End If

                xText = xText
                Dim yText = cy - TextRenderer.MeasureText(Text, Me.Font).Height \ 2
                TextRenderer.DrawText(g, Text, Me.Font, New Point(xText, yText), Me.ForeColor)

            End If

        Else
            MyBase.TextImageRelation = TextImageRelation.ImageBeforeText
            MyBase.OnPaint(e)
        End If

    End Sub


    ''' <summary>
    ''' Works on a copy, so the input bitmap is left unchanged. Each pixel becomes gray at its
    ''' brightness times 255, plus factor times 255, clamped to 0 to 255. Alpha is kept. With factor
    ''' -0.15 (offset -38), a pixel of brightness 1.0 becomes gray 217.
    ''' </summary>
    Private Function AdjustContrast(bitmap As Bitmap, factor As Double) As Bitmap
        ' Erstellen Sie eine Kopie des Bitmaps, um es zu verändern
        Dim resultBitmap As New Bitmap(bitmap)

        ' Durchlaufen Sie jedes Pixel des Bildes und passen Sie den Kontrast an
        For y As Integer = 0 To resultBitmap.Height - 1
            For x As Integer = 0 To resultBitmap.Width - 1
                Dim pixel As Color = resultBitmap.GetPixel(x, y)

                ' Berechnen Sie den neuen Farbwert basierend auf dem angegebenen Kontrastfaktor
                Dim newValue As Integer = CInt(pixel.GetBrightness * 255) + CInt(factor * 255)
                newValue = Math.Max(Math.Min(newValue, 255), 0)
                Dim newColor As Color = Color.FromArgb(pixel.A, newValue, newValue, newValue)

                ' Setzen Sie den Pixel im resultierenden Bitmap mit der neuen Farbe
                resultBitmap.SetPixel(x, y, newColor)
            Next
        Next

        Return resultBitmap
    End Function


    ''' <summary>
    ''' Under the system theme the base button handles hover itself, so no repaint is requested.
    ''' </summary>
    Private Sub CustomButton_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        isMouseOver = True
        If Not clTheme.IsSystemTheme Then
            Invalidate()
        End If
    End Sub

    Private Sub CustomButton_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        isMouseOver = False
        If Not clTheme.IsSystemTheme Then
            Invalidate()
        End If
    End Sub
End Class
