' Draws a custom caption bar for a styled form: a menu button with a software-specific icon, the
' parent form's caption text, and close, maximize/restore and minimize buttons whose glyphs are
' painted by hand. Each button action becomes a WM_SYSCOMMAND message posted to the parent form,
' so the form's normal window handling carries out the close, resize or menu command. The
' constructor builds one glyph rectangle and pen that the three button Paint handlers share, and
' OnLoad picks the menu icon. Client-area hit tests are passed through, so clicks on empty bar
' area reach the window beneath.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports mimevel.res
Imports Microsoft.VisualBasic.FileIO
Public Class ucStyledDataExplorerCaptionBarControls
    Inherits UserControl

    ''' <summary>
    ''' A button that cannot be selected, so clicking a caption button does not take focus away from
    ''' the form's controls.
    ''' </summary>
    Public Class NoFocusSystemControlButton
        Inherits Button

        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.Selectable, False)
        End Sub
    End Class

    Public Class mimevelStyledMenuButton
        Inherits NoFocusSystemControlButton

        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.Selectable, False)
            ' User painting with all painting done in WM_PAINT lets OnPaint below draw the whole
            ' face instead of the standard button look.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        End Sub
        Private _Icon As Bitmap
        Public Property Icon As Bitmap
            Get
                Return _Icon
            End Get
            Set(value As Bitmap)
                _Icon = value
            End Set
        End Property
        Private _bScaleIcon As Boolean = True
        Public Property bScaleIcon As Boolean
            Get
                Return _bScaleIcon
            End Get
            Set(value As Boolean)
                _bScaleIcon = value
            End Set
        End Property
        ''' <summary>
        ''' Fills with the parent's back color so the button blends into the bar, then centers the
        ''' base Image and shifts it down by a scaled 4 pixels, the same shift the caption text
        ''' gets.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            'Draw background
            Using bBrush = New SolidBrush(Me.Parent.BackColor)
                e.Graphics.FillRectangle(bBrush, Me.ClientRectangle)
            End Using

            'Draw image
            If Me.Image IsNot Nothing Then
                If bScaleIcon Then
                    Dim availableSize As Size = Me.Size
                    ' The smaller ratio keeps the aspect ratio and fits both sides: a 32x32 image
                    ' in a 24x24 button gives 0.75, so it is drawn 24x24 at x = 0.
                    Dim scaleFactor As Double = Math.Min(CDbl(availableSize.Width) / Me.Image.Width,
                    CDbl(availableSize.Height) / Me.Image.Height)

                    Dim drawSize As Size = New Size(CInt(Me.Image.Width * scaleFactor), CInt(Me.Image.Height * scaleFactor))
                    Dim x As Integer = (Me.Width - drawSize.Width) \ 2
                    Dim y As Integer = (Me.Height - drawSize.Height) \ 2 + GetAutoScaledY(4)

                    e.Graphics.DrawImage(Me.Image, x, y, drawSize.Width, drawSize.Height)
                Else
                    ' Unscaled drawing uses native size; an image wider than the button gets a
                    ' negative offset, e.g. 32 wide in 24 gives drawX = -4, and is clipped on both
                    ' sides.
                    Dim drawX As Integer = (Me.Width - Me.Image.Width) \ 2
                    Dim drawY As Integer = (Me.Height - Me.Image.Height) \ 2 + GetAutoScaledY(4)
                    e.Graphics.DrawImage(Me.Image, drawX, drawY, Me.Image.Width, Me.Image.Height)
                End If
            End If
        End Sub
    End Class

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' The save button starts hidden and disabled; this control does not show or enable it.
        btnSave.BackgroundImage = Instances.Image("save_16")
        btnSave.Text = ""
        btnSave.BackgroundImageLayout = ImageLayout.Center
        btnSave.Visible = False 'only shows up when changed
        btnSave.Enabled = False

        btnClose.Text = ""
        btnRestore.Text = ""
        btnMinimize.Text = ""

        captionTextColorBrush = PrimaryColor.CaptionTextBrush

        ' themeName stays empty unless the system theme is active for a known software; then the
        ' icon comes from the icon store at 24 pixels and is drawn unscaled. Otherwise an embedded
        ' PNG is loaded and scaled to fit, and for any other software the designer image is kept.
        Dim themeName = String.Empty
        Dim DrawSize = 24
        Select Case mdGlobals.Software
            Case mdFieldmap.enSoftware.enIxbeRen
                If clTheme.IsSystemTheme Then
                    themeName = "eAgentur"
                    btnMenuButton.bScaleIcon = False
                Else
                    btnMenuButton.Image = New Bitmap(New IO.MemoryStream(mdTools.GetExeResourceAsBytes("eAgentur.ixbeRenIcon.png")))
                End If
            Case mdFieldmap.enSoftware.enDalmeRia
                If clTheme.IsSystemTheme Then
                    themeName = "dalmeRia"
                    btnMenuButton.bScaleIcon = False
                Else
                    btnMenuButton.Image = New Bitmap(New IO.MemoryStream(mdTools.GetExeResourceAsBytes("eAgentur.dalmeRiaIcon.png")))
                End If
        End Select

        If Not String.IsNullOrEmpty(themeName) Then
            btnMenuButton.Image = mdGlobals.IconStore.GetImage(themeName, DrawSize, clIconStore.enIconState.NormalIcon)
        End If

    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
    End Sub

    Private captionFont As New Font("Segoe UI", 8.75!)
    Private captionTextColorBrush As SolidBrush

    Private mButtonRect As Rectangle
    Private moButtonPen As Pen

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' The caption is the parent form's text, placed 10 scaled pixels right of the menu button
        ' and vertically centered on it, plus the scaled 4-pixel downward shift. ParentForm must
        ' be set when this paints.
        e.Graphics.DrawString(ParentForm.Text, captionFont, captionTextColorBrush, btnMenuButton.Left + btnMenuButton.Width + mdTools.GetAutoScaledX(10), btnMenuButton.Location.Y + (btnMenuButton.Height - captionFont.Height) \ 2 + mdTools.GetAutoScaledY(4))

    End Sub

    ''' <summary>
    ''' Starting at MinValue means the first click can never count as a double click.
    ''' </summary>
    Private lastClickTime As DateTime = DateTime.MinValue

    Private Sub btnMenuButton_Click(sender As Object, e As EventArgs) Handles btnMenuButton.Click
        ' A second click within 500 ms of the click that opened the menu posts the close command
        ' instead, like double-clicking a window icon; this branch leaves lastClickTime unchanged.
        If DateTime.Now.Subtract(lastClickTime).TotalMilliseconds < 500 Then

            PostSystemCommand(&HF060&)
            Exit Sub
        End If

        lastClickTime = DateTime.Now
        ShowSystemMenu()
    End Sub
    ''' <summary>
    ''' TPM_RETURNCMD makes TrackPopupMenuEx return the chosen command id instead of sending it, and
    ''' 0 when the menu is dismissed; the id is then posted to the form like any button command.
    ''' </summary>
    Private Sub ShowSystemMenu()
        ' Get the system menu of the form
        Dim hSysMenu As IntPtr = frmStyledDataExplorerForm.Win32.GetSystemMenu(ParentForm.Handle, False)
        ' Get the point below the left corner of the button
        Dim pt As Point = PointToScreen(New Point(0, btnMenuButton.Height))
        ' Show the system menu with the top left corner at the given point
        ' Store the result of the command
        Dim result As Integer = frmStyledDataExplorerForm.Win32.TrackPopupMenuEx(hSysMenu, frmStyledDataExplorerForm.Win32.TPM_TOPALIGN Or frmStyledDataExplorerForm.Win32.TPM_RETURNCMD, pt.X, pt.Y, Handle, IntPtr.Zero)
        ' Post a WM_SYSCOMMAND message if a command was selected
        If result <> 0 Then
            PostSystemCommand(result)
        End If
    End Sub
    ''' <summary>
    ''' Posting returns at once, so the form handles the command only after the current click or
    ''' menu handler has finished.
    ''' </summary>
    Private Sub PostSystemCommand(ByVal sysCmdId As Integer)
        ' Post the WM_SYSCOMMAND message with the given command identifier
        PostMessage(New HandleRef(ParentForm, Me.ParentForm.Handle), &H112, sysCmdId, 0)
    End Sub
    ''' <summary>
    ''' HandleRef keeps the form from being collected while the native call runs.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function PostMessage(hWnd As HandleRef, nMsg As Integer, wParam As Integer, lParam As Integer) As Boolean
    End Function
    ''' <summary>
    ''' MINIMIZE and ICON share a value, as do MAXIMIZE and ZOOM; the click handlers post these
    ''' values as literals.
    ''' </summary>
    Friend Enum SC As Integer
        SIZE = &HF000
        MOVE = &HF010
        MINIMIZE = &HF020
        MAXIMIZE = &HF030
        NEXTWINDOW = &HF040
        PREVWINDOW = &HF050
        CLOSE = &HF060
        VSCROLL = &HF070
        HSCROLL = &HF080
        MOUSEMENU = &HF090
        KEYMENU = &HF100
        ARRANGE = &HF110
        RESTORE = &HF120
        TASKLIST = &HF130
        SCREENSAVE = &HF140
        HOTKEY = &HF150
        [Default] = &HF160
        MONITORPOWER = &HF170
        CONTEXTHELP = &HF180
        SEPARATOR = &HF00F
        F_ISSECURE = &H1
        ICON = &HF020
        ZOOM = &HF030
    End Enum

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base call runs first so m.Result already holds the hit-test code before it is
        ' rewritten.
        MyBase.WndProc(m)

        ' Check if the message is a WM_NCHITTEST message
        If m.Msg = &H84 Then
            If (m.Result.ToInt32() = &H1) Then
                ' The client area was hit
                ' Set the result to -1 to pass the hit test on to the parent
                m.Result = New IntPtr(-1)
            End If
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        PostSystemCommand(&HF060&)
    End Sub

    Private Sub btnRestore_Click(sender As Object, e As EventArgs) Handles btnRestore.Click
        ' Maximized posts RESTORE; any other state posts MAXIMIZE, so the one button toggles.
        If ParentForm.WindowState = FormWindowState.Maximized Then
            PostSystemCommand(&HF120&)
        Else
            PostSystemCommand(&HF030&)
        End If
    End Sub

    Private Sub btnMinimize_Click(sender As Object, e As EventArgs) Handles btnMinimize.Click
        PostSystemCommand(&HF020&)
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Only the left and top padding are used, as the glyph origin: at scale 1 the rectangle
        ' spans (16,15) to (27,26).
        Dim padd As Padding = New Padding(GetAutoScaledX(16), GetAutoScaledY(15), GetAutoScaledX(16), GetAutoScaledY(15))

        Dim size As Size = GetAutoScaled(New Size(11, 11))

        mButtonRect = New Rectangle(padd.Left, padd.Top, size.Width, size.Height)
        ' The pen width follows the font scale factor, so glyph strokes thicken with DPI.
        moButtonPen = New Pen(PrimaryColor.GetPrimaryTextColor(), FontAutoScaleFactor.Height * 1.5F)
    End Sub

    Private Sub btnClose_Paint(sender As Object, e As PaintEventArgs) Handles btnClose.Paint


        ' The two diagonals of the shared rectangle form the close cross.
        e.Graphics.DrawLine(moButtonPen, mButtonRect.Left, mButtonRect.Top, mButtonRect.Right, mButtonRect.Bottom)
        e.Graphics.DrawLine(moButtonPen, mButtonRect.Left, mButtonRect.Bottom, mButtonRect.Right, mButtonRect.Top)
    End Sub

    Private Sub btnRestore_Paint(sender As Object, e As PaintEventArgs) Handles btnRestore.Paint

        ' A single square shows in Normal state; any other state draws the restore symbol of two
        ' overlapping squares.
        If ParentForm.WindowState = FormWindowState.Normal Then
            ' draw maximize symbol
            e.Graphics.DrawRectangle(moButtonPen, mButtonRect)
        Else
            ' draw restore symbol
            Dim rect1 As Rectangle = mButtonRect
            rect1.Offset(GetAutoScaledX(3), GetAutoScaledX(0))
            Dim rect2 As Rectangle = mButtonRect
            rect2.Offset(GetAutoScaledX(-2), GetAutoScaledY(3))
            Dim gstate As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save()
            ' Excluding the front square's area keeps the back square from showing through it.
            e.Graphics.ExcludeClip(rect2)
            e.Graphics.DrawRectangle(moButtonPen, rect1)
            e.Graphics.Restore(gstate)

            ' Combined with the first offset this moves rect1 by (-2,3) at scale 1, the same place
            ' as rect2, so the front square is drawn whole.
            rect1.Offset(GetAutoScaledX(-5), GetAutoScaledX(3))
            e.Graphics.DrawRectangle(moButtonPen, rect1)

        End If
    End Sub

    Private Sub btnMinimize_Paint(sender As Object, e As PaintEventArgs) Handles btnMinimize.Paint


        ' The minimize glyph is a single line along the bottom edge of the shared rectangle.
        e.Graphics.DrawLine(moButtonPen, mButtonRect.Left, mButtonRect.Bottom, mButtonRect.Right, mButtonRect.Bottom)
    End Sub

End Class
