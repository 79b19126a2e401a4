''' <summary>
''' Saves and restores per-form window bounds, maximized state and splitter positions through
''' GetSetting/SetSetting, using a settings section named from the form. LoadSizeAndPos reads the
''' stored bounds or centers the form on the work area of the main form's screen, raises the size to
''' the form's minimum, clamps it into the work area with EnsureWithinWorkArea, and applies it
''' according to the border style. SaveSizeAndPos writes bounds only in the normal state, so the
''' stored values stay the last normal-state bounds, while the maximized flag is saved separately.
''' The remaining helpers clamp positions to the primary screen, enforce a minimum size and bring a
''' wrapped form to the front.
''' </summary>
Public Module mdFormPosition
    Private Const SPI_GETWORKAREA As Short = 48

    ''' <summary>
    ''' The Add methods change this value and return it so calls can be chained; called on a
    ''' variable, they change the variable too. IsEmpty looks only at Size and ignores WindowState.
    ''' </summary>
    Public Structure FormInfo
        Public Size As Drawing.Rectangle
        Public WindowState As Integer

        Public Function AddSize(ByVal Width As Integer, Height As Integer) As FormInfo
            Me.Size.Width += Width
            Me.Size.Height += Height
            Return Me
        End Function
        Public Function AddLocation(ByVal x As Integer, y As Integer) As FormInfo
            Me.Size.X += x
            Me.Size.Y += y
            Return Me
        End Function
        Public Function IsEmpty() As Boolean
            Return Me.Size.IsEmpty
        End Function

    End Structure

    Private Sub EnsureWithinWorkArea(ByRef FormPos As Rectangle)
        Dim rectWA As Rectangle = GetWorkArea(FormPos.Location)
        Dim Pt As Point

        Pt = rectWA.Location
        ' Moves the work area 7 pixels up and left without resizing it, so its right and bottom
        ' edges shift by the same amount.
        Pt = Point.Subtract(Pt, New Size(7, 7))
        rectWA.Location = Pt

        ' Width is clamped to the range from 200 to the work-area width; if the work area is
        ' narrower than 200, the work-area width wins.
        FormPos.Width = Min(Max(FormPos.Width, 200), rectWA.Width)
        FormPos.Height = Min(Max(FormPos.Height, 200), rectWA.Height)

        'bias to top-left:
        FormPos.X = Max(FormPos.Left, rectWA.Left)
        FormPos.Y = Max(FormPos.Top, rectWA.Top)

        'bias to bottom-right:
        FormPos.X = Min(FormPos.Right, rectWA.Right) - FormPos.Width
        ' With the work area at (0,0,1920,1040), shifted to (-7,-7), and a 400-wide form at
        ' X=1800: the first pass keeps X=1800, then X=Min(2200,1913)-400=1513, so the form ends
        ' inside. A form already inside keeps its position.
        FormPos.Y = Min(FormPos.Bottom, rectWA.Bottom) - FormPos.Height
    End Sub

    Public Function GetWorkArea(ByVal location As Point) As Rectangle
        For Each scr As Screen In System.Windows.Forms.Screen.AllScreens
            If scr.Bounds.Contains(location) Then
                ' Returns the working area of the first screen whose bounds contain the point, or
                ' the primary screen's working area otherwise.
                Return scr.WorkingArea
            End If
        Next

        Return System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
    End Function

    Public Function GetRegSection(frm As Form) As String
        ' Keyed by the form's Name, whereas the splitter methods key by TypeName, so the two kinds
        ' of settings may land in different sections.
        Return frm.Name & "_SettingsNET"
    End Function

    Public Sub LoadSizeAndPos(frm As Form)
        ' When no minimum is set, the starting size becomes the minimum, so a restore never makes
        ' the form smaller than that size.
        If frm.MinimumSize.Width = 0 AndAlso frm.MinimumSize.Height = 0 Then frm.MinimumSize = frm.Size

        Dim TargetBounds As New Rectangle
        Dim regSection As String = GetRegSection(frm)

        TargetBounds.Location = New Point(MakeInt(GetSetting("FormLeft", Int32.MinValue, regSection)),
                                          MakeInt(GetSetting("FormTop", Int32.MinValue, regSection)))
        ' Int32.MinValue marks a missing FormLeft. The form is then centered: work area 1920x1040
        ' and form 800x600 give X=560 and Y=220. A stored FormTop is overwritten in that case.
        If TargetBounds.X = Int32.MinValue Then
            Dim WorkArea As Rectangle = GetWorkArea(If(MainForm Is Nothing, frm.Location, DirectCast(MainForm, Form).Location))
            TargetBounds.X = WorkArea.Left + (WorkArea.Width - frm.Width) \ 2
            TargetBounds.Y = WorkArea.Top + (WorkArea.Height - frm.Height) \ 2
        End If
        If TargetBounds.X < 0 Then TargetBounds.X = 0
        If TargetBounds.Y < 0 Then TargetBounds.Y = 0

        ' Only sizable forms take their stored size; other border styles keep their current size.
        If frm.FormBorderStyle = FormBorderStyle.Sizable Then
            TargetBounds.Size = New Size(MakeInt(GetSetting("FormWidth", frm.Width.ToString, regSection)),
                                         MakeInt(GetSetting("FormHeight", frm.Height.ToString, regSection)))
        Else
            TargetBounds.Size = frm.Size
        End If
        If TargetBounds.Width < frm.MinimumSize.Width Then TargetBounds.Width = frm.MinimumSize.Width
        If TargetBounds.Height < frm.MinimumSize.Height Then TargetBounds.Height = frm.MinimumSize.Height
        EnsureWithinWorkArea(TargetBounds)

        ' Sizable forms get position and size. Other bordered forms are only moved. Borderless
        ' forms are moved only when they are neither docked Fill nor anchored on all four sides.
        If frm.FormBorderStyle = FormBorderStyle.Sizable Then
            ' (also change MinimumSize handler if changing minimum size requirements):
            frm.SetBounds(TargetBounds.Left, TargetBounds.Top, RectWidth(TargetBounds), RectHeight(TargetBounds))
        ElseIf frm.FormBorderStyle <> FormBorderStyle.None Then
            ' (also change MaximumSize handler if changing border requirements):
            frm.SetBounds(TargetBounds.Left, TargetBounds.Top, 0, 0, BoundsSpecified.X Or BoundsSpecified.Y)
        Else
            If frm.Dock <> DockStyle.Fill AndAlso frm.Anchor <> (AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right) Then
                frm.SetBounds(TargetBounds.Left, TargetBounds.Top, 0, 0, BoundsSpecified.X Or BoundsSpecified.Y)
            End If
        End If

        ' The maximized state is set after the bounds, so the restored normal-state bounds apply
        ' when the user un-maximizes the form.
        If MakeBool(GetSetting("WasMaximized", "False", regSection)) Then
            frm.WindowState = FormWindowState.Maximized
        End If

    End Sub

    Public Function RectHeight(r As Rectangle) As Integer
        Return (r.Bottom - r.Top)
    End Function

    Public Function RectWidth(r As Rectangle) As Integer
        Return (r.Right - r.Left)
    End Function

    'Shift rect to Include x, y
    Private Sub ShiftRect(r As Rectangle, x As Integer, y As Integer)
        r.Location = Point.Add(New Point(x, y), Nothing)
    End Sub

    Public Sub SaveSizeAndPos(frm As Form)
        Dim regSection As String = GetRegSection(frm)

        ' Minimized or maximized bounds are not normal-window bounds, so they are skipped and the
        ' last normal values remain stored.
        If frm.WindowState <> FormWindowState.Minimized AndAlso
          frm.WindowState <> FormWindowState.Maximized Then
            SetSetting("FormLeft", frm.Left, regSection)
            SetSetting("FormTop", frm.Top, regSection)
            SetSetting("FormWidth", frm.Width, regSection)
            SetSetting("FormHeight", frm.Height, regSection)
        End If
        SetSetting("WasMaximized", frm.WindowState = FormWindowState.Maximized, regSection)
        SetSetting("LastLoaded", DateTime.Now.ToString(), regSection)
    End Sub

    Public Sub SaveSplitter(frm As frmDataExplorerForm)
        Dim regSection As String = TypeName(frm) & "_SettingsNET"

        SetSetting("SplitterPos", frm.DataExplorer.SplitterPos, regSection)
    End Sub

    Public Sub LoadSplitter(frm As ucDataExplorer)
        ' Uses the type name of the containing form as the section, matching the
        ' frmDataExplorerForm overload of SaveSplitter when that form hosts the explorer; the
        ' default for a missing value is auto-scaled.
        Dim regSection As String = TypeName(frm.ParentForm) & "_SettingsNET"

        frm.SplitterPos = GetSetting("SplitterPos", GetAutoScaledX(frm.SplitterPos), regSection)
    End Sub

    Public Sub SaveSplitter(oCtrl As System.Windows.Forms.SplitContainer, frm As Form, Optional ByVal strID As String = "")
        Dim regSection As String = TypeName(frm) & "_SettingsNET"

        SetSetting("SplitterPos" & strID, oCtrl.SplitterDistance, regSection)
    End Sub

    Public Sub LoadSplitter(oCtrl As System.Windows.Forms.SplitContainer, frm As Form, Optional ByVal strID As String = "")
        Dim regSection As String = TypeName(frm) & "_SettingsNET"

        oCtrl.SplitterDistance = GetSetting("SplitterPos" & strID, GetAutoScaledX(oCtrl.SplitterDistance), regSection)
    End Sub

    'Neue Individuelle Kontrollklasse für SplitContainer hinzugefügt
    Public Sub SaveSplitter(oCtrl As ucSplitter, frm As Form, Optional ByVal strID As String = "")
        Dim regSection As String = TypeName(frm) & "_SettingsNET"

        ' The key suffix comes from Coalesce of strID and the control's name. Unlike the
        ' SplitContainer overload, the load default here is not auto-scaled.
        SetSetting("SplitterPos" & Coalesce(strID, oCtrl.Name), oCtrl.SplitterDistance, regSection)
    End Sub

    Public Sub LoadSplitter(oCtrl As ucSplitter, frm As Form, Optional ByVal strID As String = "")
        Dim regSection As String = TypeName(frm) & "_SettingsNET"

        oCtrl.SplitterDistance = GetSetting("SplitterPos" & Coalesce(strID, oCtrl.Name), oCtrl.SplitterDistance, regSection)
    End Sub

    Public Sub FixPos(frm As Form)

        If frm.Left < 0 Then frm.Left = 0
        ' Limits are taken from the primary screen only; with a 1920-wide screen and an 800-wide
        ' form, Left is capped at 1120. Abs means a 2000-wide form is capped at 80.
        If frm.Left > System.Math.Abs(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - frm.Width) Then
            frm.Left = System.Math.Abs(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - frm.Width)
        End If
        If frm.Top < 0 Then frm.Top = 0
        If frm.Top > System.Math.Abs(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - frm.Height) Then
            frm.Top = System.Math.Abs(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - frm.Height)
        End If

    End Sub

    Public Sub LimitMinFormSize(frm As Form, Optional nMinWidth As Integer = 4000, Optional nMinHeight As Integer = 3000)
        ' Only a sizable form in the normal state is enlarged; this method never shrinks a form.
        If Not frm.WindowState = FormWindowState.Minimized AndAlso
            Not frm.WindowState = FormWindowState.Maximized AndAlso
            frm.FormBorderStyle = FormBorderStyle.Sizable Then

            If frm.Width < nMinWidth Then frm.Width = nMinWidth
            If frm.Height < nMinHeight Then frm.Height = nMinHeight
        End If
    End Sub

    Public Sub ActivateForm(ByVal oFrm As clFormWrapper)

        If oFrm IsNot Nothing Then
            Dim frm As Form = oFrm.Form

            ' A null wrapper, a missing form or a disposed form is ignored. A minimized form is
            ' restored before Activate, which runs through InvokeIfRequired and only when the form
            ' does not already hold focus.
            If frm Is Nothing OrElse frm.IsDisposed Then Exit Sub

            If frm.WindowState = FormWindowState.Minimized Then
                frm.WindowState = FormWindowState.Normal
            End If
            If Not frm.ContainsFocus Then
                frm.InvokeIfRequired(Sub() frm.Activate())
            End If
        End If

    End Sub

End Module
