' Draws a filled ellipse badge with text on a transparent label, which also works as a custom form
' control. Data, Caption and Text all read and write the same Label text. Changing Text asks the
' parent to repaint the badge's area. The constructor turns on user painting and transparency and
' turns off double buffering, and CreateParams adds the transparent window style. As a result,
' OnPaint draws only the ellipse and string over whatever the parent has already painted.
Imports System
Imports System.Linq
Imports System.Windows.Forms

Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' Eine kleine "Sprechblase" mit einem Text.
''' </summary>
Public Class ucCustomFormBadge
    Inherits Label
    Implements ICustomFormControl

#Region "ICustomFormControl Interface"
    Private moExtension As clCustomFormControlExtension
    Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return Text
        End Get
        Set
            Text = MakeText(Value)
        End Set
    End Property

    Public Property Caption As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
            ' The parent can only be invalidated once it has a window handle; before that, the
            ' text simply appears on the first paint.
            If Parent IsNot Nothing AndAlso Parent.IsHandleCreated Then
                Dim blob = New Rectangle(Location, Size)
                ' Location and Size are in parent coordinates. Invalidating that parent region
                ' with children makes the background behind the transparent badge redraw before
                ' the new text.
                Parent.Invalidate(blob, True)
            End If
        End Set
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "Badge"
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub
#End Region


    Public ToolTipText As String

    Public Sub New()
        moExtension = New clCustomFormControlExtension(Me)

        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        SetStyle(ControlStyles.Opaque, True)
        DoubleBuffered = False
    End Sub

    Private Const WS_EX_TRANSPARENT As Integer = &H20

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = WS_EX_TRANSPARENT Or cp.ExStyle
            Return cp
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' For empty text nothing is painted, so only the parent's background shows through.
        If IsNotEmpty(Text) Then
            e.Graphics.FillEllipse(New SolidBrush(ForeColor), ClientRectangle)
            ' The ellipse uses ForeColor and the text BackColor; y = Max(10, height - top and
            ' bottom padding - rounded font points - 2) >> 1. Height 30, no padding, 9pt gives 19
            ' >> 1 = 9; height 20 gives Max(10, 9) >> 1 = 5.
            e.Graphics.DrawString(Text, Font, New SolidBrush(BackColor), 10, (Max(10L, (ClientRectangle.Height - Padding.Top) - Padding.Bottom - CLng(System.Math.Round(Font.SizeInPoints)) - 2) >> 1))
        End If
    End Sub

End Class
