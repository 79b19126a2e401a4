' Draws one breadcrumb step: a caption and a chevron arrow at its left edge, with colours chosen
' from its status and from whether the system theme is active. Status, Text and Number are plain
' stored values. OnPaint reads Status and Text on each paint, so changes appear at the next
' repaint. Painting also sets the control's BackColor and the colour of its bottom border control.
' Hovering switches to a 3D border, and a shared helper measures caption width in a fixed font.
Imports eAgentur.Fenster.clMsgBox
Imports eAgentur.Controls
Public Class ucBreadcrumb : Inherits UserControl

#Region "Public variables"
    ''' <summary>
    ''' Active and worked steps use the strong or scheme colours, normal steps use grays, and
    ''' disabled steps use muted grays for both arrow and text.
    ''' </summary>
    Enum enStatus
        enActive
        enNormal
        enDisabled
        enWorked
    End Enum

    Private mlStatus As enStatus

    Private _Text As String
    Private _Number As Integer
#End Region


#Region "Constructor"
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Text = "Text"
        Number = 1
    End Sub
#End Region

    Public Property Status() As enStatus
        Set(Value As enStatus)
            mlStatus = Value
        End Set
        Get
            Return mlStatus
        End Get
    End Property
    ''' <summary>
    ''' Stores the caption in its own field rather than in the base Text, and OnPaint draws it from
    ''' there.
    ''' </summary>
    Public Overrides Property Text() As String
        Set(Value As String)
            _Text = Value
        End Set
        Get
            Return _Text
        End Get
    End Property
    Public Property Number() As Integer
        Set(Value As Integer)
            _Number = Value
        End Set
        Get
            Return _Number
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)

        MyBase.OnPaint(e)

        Dim brFill As SolidBrush = Nothing
        Dim brFont As SolidBrush = Nothing

        Try
            Dim bIsSystemtheme As Boolean = True
            If Not clTheme.IsSystemTheme Then
                bIsSystemtheme = False
            End If

            ' Each status sets three things: the control background, the bottom border colour, and
            ' the arrow fill brush. Under a custom theme, the active and worked states both use
            ' the primary scheme colour for the border.
            Select Case Status
                Case enStatus.enActive
                    If bIsSystemtheme Then
                        BackColor = Color.FromArgb(255, 127, 127, 127)
                        pbBottomBorder.BackColor = Color.FromArgb(255, 119, 53, 55)
                        brFill = New SolidBrush(Color.FromArgb(255, 165, 3, 6))
                    Else
                        BackColor = SystemColors.Window
                        pbBottomBorder.BackColor = PrimaryColor.GetColorScheme()
                        brFill = New SolidBrush(PrimaryColor.GetColorScheme())
                    End If

                Case enStatus.enDisabled
                    If bIsSystemtheme Then
                        BackColor = Color.FromArgb(255, 196, 196, 196)
                        pbBottomBorder.BackColor = Color.FromArgb(255, 184, 184, 184)
                        brFill = New SolidBrush(Color.FromArgb(255, 168, 168, 168))
                    Else
                        BackColor = clMimevel2023Theme.DisabledColor
                        pbBottomBorder.BackColor = Color.FromArgb(255, 168, 168, 168)
                        brFill = New SolidBrush((Color.FromArgb(255, 168, 168, 168)))
                    End If

                Case enStatus.enNormal
                    If bIsSystemtheme Then
                        BackColor = Color.FromArgb(255, 196, 196, 196)
                        pbBottomBorder.BackColor = Color.FromArgb(255, 184, 184, 184)
                        brFill = New SolidBrush(Color.FromArgb(255, 168, 168, 168))
                    Else
                        BackColor = SystemColors.Window
                        pbBottomBorder.BackColor = Color.LightGray
                        brFill = New SolidBrush(Color.LightGray)
                    End If

                Case enStatus.enWorked
                    If bIsSystemtheme Then
                        BackColor = Color.FromArgb(255, 127, 127, 127)
                        pbBottomBorder.BackColor = Color.FromArgb(255, 144, 50, 52)
                        brFill = New SolidBrush(Color.FromArgb(255, 51, 51, 51))
                    Else
                        BackColor = SystemColors.Window
                        pbBottomBorder.BackColor = PrimaryColor.GetColorScheme()

                        brFill = New SolidBrush(Color.LightGray)
                    End If

            End Select

            ' The text brush only distinguishes disabled from all other states. In the custom
            ' theme, disabled text matches the gray used for the disabled arrow.
            If bIsSystemtheme Then
                If Status = enStatus.enDisabled Then
                    brFont = New SolidBrush(Color.FromArgb(-986896))
                Else
                    brFont = New SolidBrush(Color.FromArgb(-14671840))
                End If

            Else
                If Status = enStatus.enDisabled Then
                    brFont = New SolidBrush(Color.FromArgb(255, 168, 168, 168))
                Else
                    brFont = New SolidBrush(Color.FromArgb(-14671840))
                End If

            End If

            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit

            Dim sfFont As New StringFormat(StringFormatFlags.FitBlackBox)
            sfFont.LineAlignment = StringAlignment.Center
            ' The rectangle is auto-scaled first, then widened by the control width, so its final
            ' width is Me.Width plus the scaled negative width. The height is the font height plus
            ' 0.9, rounded, so a height of 20.3 becomes 21.
            Dim rcFont As Rectangle = GetAutoScaled(New Rectangle(23, 11, -40, 21))
            rcFont.Width += Me.Width
            rcFont.Height = CInt(Me.Font.GetHeight(e.Graphics) + 0.9)

            e.Graphics.DrawString(Text, Font, brFont, rcFont, sfFont)

            Const cmOffsetY As Integer = 14
            ' The chevron is anchored at the vertical centre. For a height of 40: miCorner = 12
            ' and miOffsetY = 18, giving points (0,4), (0,9), (10,18), (0,27), (0,32) and (12,18).
            Dim miCorner As Integer = CInt((Me.Height - 3) / 3)
            Dim miOffsetY As Integer = CInt(Me.Height / 2 - 2)
            Dim ptArrow As PointF() = {New Point(0, miOffsetY - cmOffsetY), New Point(0, miOffsetY - cmOffsetY + 5),
                                       New Point(10, miOffsetY), New Point(0, miOffsetY + cmOffsetY - 5),
                                       New Point(0, miOffsetY + cmOffsetY), New Point(miCorner, miOffsetY)}

            e.Graphics.FillPolygon(brFill, ptArrow)
        Finally
            ' The brushes are released in Finally, so they are disposed even if a drawing call
            ' throws.
            brFont?.Dispose()
            brFill?.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' A Fixed3D border serves as the hover highlight and is removed again on MouseLeave.
    ''' </summary>
    Private Sub ucBreadcrumb_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        BorderStyle = BorderStyle.Fixed3D

    End Sub

    Private Sub ucBreadcrumb_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        BorderStyle = BorderStyle.None

    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub


    ''' <summary>
    ''' Measures in Segoe UI 14 whatever font the control uses, so the result reflects that fixed
    ''' font rather than this control's Font.
    ''' </summary>
    Public Shared Function GetBreadcrumbStringLength(strText As String) As Integer
        Dim MyFont As New Font("Segoe UI", 14.00)

        Return TextRenderer.MeasureText(strText, MyFont).Width
    End Function
End Class
