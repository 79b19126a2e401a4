' Draws a themed button whose picture is loaded by icon name and drawn by its own OnPaint. Under
' the system theme, or for the button named btnExtendedFunctions, drawing is left to the base
' button. Otherwise it fills a hover-dependent background and centres the picture alone, or lays
' out picture and text side by side, or draws only a border. Disabled pictures are redrawn as
' darker greyscale copies. Mouse enter and leave set the hover flag and force a repaint. Every
' custom paint starts or stops the base wait animation.
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.ComponentModel

Public Class ucCustomFormPictureButton
    Inherits ucCustomFormButton

    Private mstrPicture As String
    Private mstrButtonID As String
    Private UseCustomPaint As Boolean = True
    Private isMouseOver As Boolean = False

    Public Overrides ReadOnly Property TypeName As String
        Get
            Return "PictureButton"
        End Get
    End Property

    Public Sub New()
        DoubleBuffered = True
        ' Custom themes get their own event handlers and control styles. The system theme keeps
        ' the standard picture-left-of-text layout.
        If Not clTheme.IsSystemTheme Then
            clTheme.Current.AddEventHandlers(Me)
            SetStyle(clTheme.Current.GetControlStyles(Me), True)
        Else
            TextImageRelation = TextImageRelation.ImageBeforeText
        End If
    End Sub

    Public Property Picture As String
        Get
            Return mstrPicture
        End Get
        Set(value As String)
            mstrPicture = value
            If Not String.IsNullOrEmpty(value) Then
                ' Goes through the shadowed Image setter, so the 16-pixel icon ends up in
                ' MyBase.Image, which OnPaint reads. Null or empty names keep the current image.
                Image = mdGlobals.IconStore.GetImage(value, 16, clIconStore.enIconState.NormalIcon)
            End If
        End Set
    End Property

    Protected Overrides ReadOnly Property ShowFocusCues As Boolean
        Get
            ' Suppresses the focus rectangle, even when the button is reached by keyboard.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The getter always returns Nothing and the property is not serialized by the designer, so the
    ''' picture is rebuilt from Picture rather than stored as image data. Painting uses MyBase.Image
    ''' directly.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property Image As Image
        Get
            Return Nothing
        End Get
        Set(value As Image)
            MyBase.Image = value
        End Set
    End Property

    Public Property id As String
        Set(value As String)
            mstrButtonID = value
        End Set
        Get
            Return mstrButtonID
        End Get
    End Property

    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' Only non-empty text changes the layout, overlaying text on the image under custom
            ' themes. Clearing the text leaves the last layout in place.
            If mdTools.IsNotEmpty(value) Then
                If clTheme.IsSystemTheme Then
                    TextImageRelation = TextImageRelation.ImageBeforeText
                Else
                    TextImageRelation = TextImageRelation.Overlay
                End If
            End If
            MyBase.Text = value
        End Set
    End Property

    Public Shadows Property ToolTipText As String
        Get
            Return MyBase.ToolTipText
        End Get
        Set(value As String)
            MyBase.ToolTipText = value
        End Set
    End Property

    Public Property UseCustomPainting As Boolean
        Get
            Return UseCustomPaint
        End Get
        Set(value As Boolean)
            UseCustomPaint = value
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If clTheme.IsSystemTheme OrElse Name = "btnExtendedFunctions" Then

            Call MyBase.OnPaint(e)
            Return
        End If

        ' A back colour that is a system colour counts as flat, the only case where the hover
        ' highlight is used.
        Dim isFlat As Boolean = clTheme.IsSystemColor(BackColor)

        Dim g As Graphics = e.Graphics
        Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
        Dim bEnabled As Boolean = Enabled
        Dim bPic As Boolean = MyBase.Image IsNot Nothing
        Dim HoverColor As Color
        Dim oTextbox As ucCustomFormTextBox = TryCast(Parent, ucCustomFormTextBox)
        ' A hover state on a parent text box also highlights the button, as if the mouse were over
        ' it.
        Dim bEdited As Boolean = If(oTextbox Is Nothing, False, oTextbox.bHover)
        If (isMouseOver OrElse bEdited) AndAlso bEnabled AndAlso isFlat Then
            HoverColor = clMimevel2023Theme.HoverColor
        ElseIf Not clTheme.IsSystemColor(BackColor) AndAlso BackColor <> Color.Transparent Then
            HoverColor = BackColor
        Else
            HoverColor = SystemColors.Window
        End If
        Using sb As New SolidBrush(HoverColor)
            ' A picture-only button fills its full area because it gets no border. The other cases
            ' fill the one-pixel-smaller rectangle that the border outlines.
            If bPic AndAlso String.IsNullOrEmpty(Text) Then
                Dim rect = New Rectangle(0, 0, Width, Height)
                g.FillRectangle(sb, rect)
            Else
                g.FillRectangle(sb, r)
            End If
        End Using


        ' Text/Picture drawing
        Dim pH As Integer = Width \ 2
        Dim pV As Integer = Height \ 2

        If bPic AndAlso String.IsNullOrEmpty(Text) Then ' only picture 

            ' Centres the picture: width 24 with a 16-pixel image gives pX = 12 - 8 = 4.
            Dim pX As Integer = pH - MyBase.Image.Width \ 2
            Dim pY As Integer = pV - MyBase.Image.Height \ 2
            Dim bmp As New Bitmap(MyBase.Image, New Size(MyBase.Image.Width, MyBase.Image.Height))
            ' The factor is -0.12, so disabled pictures become greyscale and darker (see
            ' AdjustContrast).
            If Not Enabled Then bmp = AdjustContrast(bmp, -1 * 12 / 100)
            g.DrawImage(bmp, New Point(pX, pY))

        ElseIf Not String.IsNullOrEmpty(Text) Then
            ' Draw border around control
            If isMouseOver Then
                Using pen As New Pen(PrimaryColor.GetColorScheme, 1)
                    g.DrawRectangle(pen, r)
                End Using
            Else
                Using pen As New Pen(SystemColors.ActiveBorder, 1)
                    g.DrawRectangle(pen, r)
                End Using
            End If
            Dim imgWidth As Integer = If(bPic, MyBase.Image.Width, 0)
            Dim rc As New Rectangle(0, 0, Width, Height)
            Dim margin As Integer = 2
            If bPic Then
                ' With a picture, the text area starts 4 pixels after the image and stops margin
                ' pixels before the right edge.
                rc = New Rectangle(imgWidth + 4, 0, Width - imgWidth - 4 - margin, Height)
            End If
            Dim sz As Size = TextRenderer.MeasureText(g, Text, Font, rc.Size, TextFormatFlags.WordBreak)
            Dim xText As Integer = Math.Max(rc.X, CInt((Width - sz.Width - margin) / 2))
            If bPic Then
                ' Centres picture and measured text as one block, at least 4 pixels from the left.
                ' E.g. width 120, image 16 and text 60 give (120-16-60-2)\2 = 21, so the image
                ' sits at 21 and the text at 37.
                Dim pX As Integer = Math.Max(4, (Width - imgWidth - sz.Width - margin) \ 2)
                Dim pY As Integer = pV - MyBase.Image.Height \ 2
                Dim bmp As New Bitmap(MyBase.Image, New Size(MyBase.Image.Width, MyBase.Image.Height))
                If Not Enabled Then bmp = AdjustContrast(bmp, -1 * 12 / 100)
                g.DrawImage(bmp, New Point(pX, pY))
                xText = pX + MyBase.Image.Width
            End If
            Dim sfTextDraw As New StringFormat
            sfTextDraw.LineAlignment = StringAlignment.Center
            ' Under UseMnemonic an ampersand marks a hotkey and is hidden. Otherwise it is drawn
            ' literally.
            sfTextDraw.HotkeyPrefix = If(UseMnemonic, Drawing.Text.HotkeyPrefix.Hide, Drawing.Text.HotkeyPrefix.None)
            sfTextDraw.Alignment = If(bPic, StringAlignment.Near, StringAlignment.Center)
            ' Without a picture, the text is centred across the whole width instead of the
            ' computed offset.
            If Not bPic Then xText = 0
            Dim rc1 As New Rectangle(xText, 0, Width - margin - xText, Height)
            If Not Enabled Then
                Using br As New SolidBrush(SystemColors.GrayText)
                    e.Graphics.DrawString(Text, Font, br, rc1, sfTextDraw)
                End Using
            Else
                Using br As New SolidBrush(ForeColor)
                    e.Graphics.DrawString(Text, Font, br, rc1, sfTextDraw)
                End Using
            End If

        Else ' no text, no pic
            If isMouseOver Then
                Using pen As New Pen(PrimaryColor.GetColorScheme, 1)
                    g.DrawRectangle(pen, r)
                End Using
            Else
                Using pen As New Pen(SystemColors.ActiveBorder, 1)
                    g.DrawRectangle(pen, r)
                End Using
            End If
        End If

        ' Runs on every custom paint, so the animation follows the base flag without separate
        ' calls.
        If mbDisabledInsideClickHandler Then
            StartWaitAnimation()
        Else
            StopWaitAnimationAndDestroyImage()
        End If
    End Sub

    ''' <summary>
    ''' Returns a greyscale copy and leaves the input bitmap unchanged. Alpha is kept per pixel.
    ''' </summary>
    Private Function AdjustContrast(ByVal bitmap As Bitmap, ByVal factor As Double) As Bitmap
        Dim adjustedBitmap As New Bitmap(bitmap)

        For y As Integer = 0 To adjustedBitmap.Height - 1
            For x As Integer = 0 To adjustedBitmap.Width - 1
                Dim pixelColor As Color = adjustedBitmap.GetPixel(x, y)
                ' Brightness is 0..1, scaled to 0..255 and shifted by factor*255. With -0.12 the
                ' shift is CInt(-30.6) = -31, so brightness 0.5 (128) becomes 97.
                Dim newBrightness As Integer = CInt(pixelColor.GetBrightness() * 255) + CInt(factor * 255)
                ' Clamps to 0..255 so Color.FromArgb never receives an out-of-range channel.
                newBrightness = Math.Max(Math.Min(newBrightness, 255), 0)
                Dim newColor As Color = Color.FromArgb(pixelColor.A, newBrightness, newBrightness, newBrightness)
                adjustedBitmap.SetPixel(x, y, newColor)
            Next
        Next

        Return adjustedBitmap
    End Function

    Private Sub CustomButton_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        isMouseOver = True
        Invalidate()
    End Sub

    Private Sub CustomButton_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        isMouseOver = False
        Invalidate()
    End Sub

End Class
