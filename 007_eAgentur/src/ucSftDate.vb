' A masked text box for entering a date, or a date and time when WithTime is set, with a drop-down
' button that opens a MonthCalendar popup. The text is the only stored value: DateValue parses
' Text through FixDate and TextToDate, and its setter writes Text back in the pattern from
' GetLocalePattern. The nested ucDatePickButton talks to the box through three events. Popup pulls
' the current DateValue into the calendar, Changed pushes a picked date back into DateValue, and
' PopupClose returns focus to the box. Letter shortcuts in KeyDown also fill in common dates, and
' ucSftDateForToolbar hosts the box in a tool strip.
Option Explicit On

Imports System.Globalization
Imports System.Windows.Forms.VisualStyles.ComboBoxState
Imports eAgentur.ucSftDate.ucDatePickButton

Public Class ucSftDate
    Inherits ucCustomFormWindowlessDateControl

    ''' <summary>
    ''' Starts True so that setting the mask and size in the constructor raises no Changed event; it
    ''' is cleared at the end of New.
    ''' </summary>
    Private mbUpdateLock As Boolean = True

    Protected WithEvents moDatePicker As ucDatePickButton
    Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DatePickerChanged(ByVal sender As Object, ByVal e As EventArgs)


#Region "Form Scaling Support"

    ''' <summary>
    ''' Keeps the base lost-focus handling from running while focus sits on the picker button or its
    ''' popup is open, so opening the calendar does not count as leaving the field.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(e As EventArgs)
        If Not moDatePicker.Focused AndAlso Not moDatePicker.PopupOpen Then
            MyBase.OnLostFocus(e)
        End If
    End Sub

    Sub New()
        Me.DoubleBuffered = True
        Me.AutoSize = False

        moDatePicker = New ucDatePickButton
        SuspendLayout()
        moDatePicker.Name = "DatePicker"

        moDatePicker.TabIndex = 0
        moDatePicker.TabStop = False
        moDatePicker.AutoScaleMode = AutoScaleMode.None

        ' Turns every M, d, y, H, m and s of the pattern into the digit placeholder 0, so
        ' "dd/MM/yyyy" becomes the mask "00/00/0000"; the "/" and ":" remain as the mask's
        ' culture-dependent date and time separators.
        Mask = System.Text.RegularExpressions.Regex.Replace(GetLocalePattern(), "[MdyHms]", "0")
        ValidatingType = GetType(DateTime)

        Me.Controls.Add(moDatePicker)
        Size = New Size(96, 21)


        ResumeLayout(False)
        PerformLayout()
        mbUpdateLock = False


        ' Theme event handlers are attached only for a non-system theme outside performance mode,
        ' which are the same conditions WndProc uses for custom frame painting.
        If Not clTheme.IsSystemTheme AndAlso Not clMimevel2023Theme.PerformanceMode Then clTheme.Current.AddEventHandlers(Me)
    End Sub

    Private mbWithTime As Boolean = False
    Public Property WithTime As Boolean
        Get
            Return mbWithTime
        End Get
        Set(value As Boolean)
            ' The picker gets the flag too, so its popup shows a time selector, and the mask is
            ' rebuilt because GetLocalePattern appends " HH:mm" when the flag is set.
            mbWithTime = value
            moDatePicker.WithTime = value
            Mask = System.Text.RegularExpressions.Regex.Replace(GetLocalePattern(), "[MdyHms]", "0")
        End Set
    End Property


    ''' <summary>
    ''' Maske wie beim System.Windows.Forms.Maskedtextbox.
    ''' Siehe doku zur Maskedtextbox Control
    ''' ACHTUNG: Beim Setzen kümmert sich die Klasse selbst um die Anpassung an Locale/Zeitfreigabe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    <System.ComponentModel.Browsable(False)>
    Public Overloads Property Mask As String
        Get
            Return MyBase.Mask
        End Get
        Set(value As String)
            ' Hidden from the designer and property grid, so the mask worked out from the current
            ' culture at runtime is not written into form designer code.
            MyBase.Mask = value
        End Set
    End Property

    ''' <summary>
    ''' Wert als String im Locale-Format - also Nothing bei keiner Eingabe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Value As String
        Get
            ' Returns Nothing whenever DateValue cannot parse the text, so an empty or partial
            ' entry reads as Nothing rather than as a partial string.
            Return Me.DateValue?.ToString(GetLocalePattern(), CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            ' A string that TextToDate rejects gives Nothing, which clears the text.
            Me.DateValue = TextToDate(value)
        End Set
    End Property

    ''' <summary>
    ''' Cleans the input with FixDate and then parses it with the current culture; dates before the
    ''' year 1800 count as no date, so "01.02.1700" returns Nothing.
    ''' </summary>
    Public Function TextToDate(strValue As String) As Date?
        strValue = FixDate(strValue)

        Dim oDate As DateTime
        If DateTime.TryParse(strValue, oDate) Then
            If oDate.Year < 1800 Then
                Return Nothing
            Else
                Return oDate
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Property [DateValue]() As DateTime?
        Get
            ' Recomputed from the text on every read, so the result always matches what is shown.
            Return TextToDate(Me.Text)
        End Get
        Set(value As DateTime?)
            If value Is Nothing Then
                Me.Text = Nothing
            Else
                ' The locale pattern uses "/" as its separator, and in .NET format strings "/"
                ' stands for the culture's date separator, so a German culture writes
                ' "05.03.2024".
                Me.Text = value.Value.ToString(GetLocalePattern(), CultureInfo.CurrentCulture)
            End If
        End Set
    End Property

    Public ReadOnly Property [IsEmpty]() As Boolean
        Get
            Return [DateValue] Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gibt das Locale Datumsformat zurück im dotNet Funktionsaufrufformat, also D für 1 bis DD für 01
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLocalePattern() As String
        Dim lsSeparator As String
        Dim csSystemLocale As CultureInfo = CultureInfo.CurrentCulture
        lsSeparator = csSystemLocale.DateTimeFormat.DateSeparator
        Dim shortDate As String = csSystemLocale.DateTimeFormat.ShortDatePattern

        Dim sLocalePattern As String


        ' Doubles every one-letter part so that fields have a fixed width, then joins them with
        ' "/". For example, en-US "M/d/yyyy" becomes "MM/dd/yyyy" and de-DE "dd.MM.yyyy" becomes
        ' "dd/MM/yyyy". CChar keeps only the first character of the separator.
        sLocalePattern = String.Join("/", shortDate.Split(CChar(lsSeparator)).Select(Function(x) If(x.Length = 1, x & x, x)))

        ' With time enabled, the pattern grows to "dd/MM/yyyy HH:mm", and through the mask the
        ' text grows to 16 characters.
        If mbWithTime Then sLocalePattern &= " HH:mm"
        Return sLocalePattern
    End Function


    ''' <summary>
    ''' Versucht aus entgegengenommenen strValue ein datum zu machen
    ''' </summary>
    ''' <param name="strValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FixDate(strValue As String) As String
        Dim strTime As String = Nothing
        ' The time part is read from index 11 onward, which assumes a ten-character date followed
        ' by one space, as in "dd.MM.yyyy HH:mm".
        If WithTime Then
            If strValue.Length > 12 Then
                strTime = strValue.Substring(11)
                strTime = strTime.Replace(" ", "")
                Dim aTime = strTime.Split(":")

                ' Grows the split result to exactly three slots, hours, minutes and seconds, so
                ' that the loop can index 0 to 2 even when the text held only "14:30".
                ReDim Preserve aTime(2)
                strTime = ""
                For i As Integer = 0 To 2
                    If i > 0 Then strTime &= ":"
                    ' Each of the three time parts goes to clStrUtil.FixedLen with "0", length 2
                    ' and right alignment, and the parts are joined again with ":".
                    strTime &= clStrUtil.FixedLen(aTime(i), "0", 2, clStrUtil.enAlignment.enAlignRight, True)
                Next
            End If
        End If

        If strValue Is Nothing Then strValue = ""
        ' A ".." or " ." in the text means a day or month field was left blank in the mask, so the
        ' whole value is treated as empty and TextToDate returns Nothing.
        If strValue.Contains("..") OrElse strValue.Contains(" .") Then Return ""
        ' Left(10) keeps the date portion, and spaces left by unfilled mask positions are removed.
        strValue = strValue.Left(10).Replace(" ", "")
        ' Completes a partial year from the current year. If the year is 2025, "01.02." becomes
        ' "01.02.2025" and "01.02.2" gets "025" appended, which also gives "01.02.2025".
        If strValue.EndsWith("."c) Then strValue &= Year(Now).ToString()
        If strValue.EndsWith(".2") Then strValue &= Year(Now).ToString().Substring(1)
        If strValue.EndsWith(".20") Then strValue &= Year(Now).ToString().Substring(2)
        If strValue.EndsWith(".201") Then strValue &= Year(Now).ToString().Substring(3)

        ' The normalised time, if one was cut off above, is appended again after a single space.
        If strTime IsNot Nothing Then
            strValue &= " " & strTime
        End If
        Return strValue

    End Function


    ''' <summary>
    ''' Traditionelle Date Keys: E,G,H,J,M,L und F,I,K
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtInput_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Tab and Enter are left alone so that focus movement and dialog default buttons still
        ' work.
        If (e.KeyCode <> Keys.Tab AndAlso e.KeyCode <> Keys.Enter) Then
            'Sonderbehandlung: Daten eintragen ohne Punkt
            If (e.KeyCode = Keys.Decimal) Then
                ' The numeric keypad decimal key does not type a character. It moves the caret to
                ' the next field of the "dd.MM.yyyy HH:mm" layout: positions 0 to 2 go to 3
                ' (month), 3 to 5 go to 6 (year), and with time, 6 to 10 go to 11 (hour) and 11 to
                ' 12 go to 13.
                e.SuppressKeyPress = True
                If (Me.SelectionStart <= 2) Then
                    Me.SelectionStart = 3
                ElseIf (Me.SelectionStart <= 5) Then
                    Me.SelectionStart = 6
                ElseIf (Me.WithTime) Then
                    If (Me.SelectionStart <= 10) Then
                        Me.SelectionStart = 11
                    ElseIf (Me.SelectionStart <= 12) Then
                        Me.SelectionStart = 13
                    End If
                End If
            ElseIf ((e.Modifiers = Keys.None) OrElse (e.Modifiers = Keys.Shift)) Then
                'Tastatur-Sonderzeichen for Dates
                If (Not Me.ReadOnly) Then
                    Dim lsNewValue As String = Nothing
                    Dim lsNewTime As String = Nothing
                    ' Keeps any time already entered, meaning the text from index 11 onward, so
                    ' that a date shortcut changes only the date part.
                    If Me.WithTime AndAlso mdTypes.MakeText(Me.Value).Length > 12 Then
                        lsNewTime = Me.Value.Substring(11)
                    End If

                    Select Case e.KeyCode
                        Case Keys.E
                            lsNewValue = mdDate.ShiftDateToFirstOfMonth(Date.Today).ToString("dd.MM.yyyy")
                        Case Keys.G
                            lsNewValue = Date.Today.AddDays(-1).ToString("dd.MM.yyyy")
                        Case Keys.H
                            lsNewValue = Date.Today.ToString("dd.MM.yyyy")
                        Case Keys.J
                            ' Now includes the current time, so the existing time is dropped
                            ' instead of appended. The stored text then keeps only what the locale
                            ' pattern allows, which is HH:mm with time and no time otherwise.
                            lsNewValue = Date.Now.ToString("dd.MM.yyyy HH:mm:ss")
                            'Wir lassen bei jetzt die Zeit auch weg.
                            lsNewTime = Nothing
                        Case Keys.M
                            lsNewValue = Date.Today.AddDays(1).ToString("dd.MM.yyyy")
                        Case Keys.W
                            ' Shift+W goes one week back and plain W one week forward.
                            If (e.Modifiers = Keys.Shift) Then
                                lsNewValue = Date.Today.AddDays(-7).ToString("dd.MM.yyyy")
                            Else
                                lsNewValue = Date.Today.AddDays(7).ToString("dd.MM.yyyy")
                            End If

                        Case Keys.L
                            lsNewValue = mdDate.ShiftDateToLastOfMonth(Date.Today).ToString("dd.MM.yyyy")
                        Case Keys.F
                        Case Keys.I
                        Case Keys.K
                    End Select

                    ' The text is replaced and the key press suppressed only when a shortcut
                    ' produced a date; any other key reaches the masked input normally. The
                    ' shortcut strings are in "dd.MM.yyyy" and are parsed with the current culture
                    ' through Value.
                    If (lsNewValue IsNot Nothing) Then
                        If (lsNewTime IsNot Nothing) Then lsNewValue &= " " & lsNewTime
                        Me.Value = lsNewValue
                        e.SuppressKeyPress = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ucSftDate_NG_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        ' Places the button over the right edge and makes it 2 px above and 3 px taller than the
        ' box so it covers the border. For example, with a client width of 92 and a drop-down
        ' width of 17, Left is 92 - 17 + 2 = 77.
        moDatePicker.Top = -2
        moDatePicker.Height = Me.Height + 3
        moDatePicker.Width = ucCustomForm.ComboBoxDropdownWidth.Value
        moDatePicker.Left = Me.ClientSize.Width - moDatePicker.Width + 2
    End Sub


    ''' <summary>
    ''' Children are not scaled by the framework; the picker is laid out from the box's own size in
    ''' the Resize handler instead.
    ''' </summary>
    Protected Overrides ReadOnly Property ScaleChildren As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
    End Sub

    Protected Overrides Sub SetBoundsCore(ByVal x As Int32, ByVal y As Int32, ByVal width As Int32, ByVal height As Int32, ByVal specified As BoundsSpecified)
        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub

    Protected Overrides Function GetScaledBounds(bounds As Rectangle, factor As System.Drawing.SizeF, specified As System.Windows.Forms.BoundsSpecified) As Rectangle
        ' When there is a border, the scaled height grows by the difference between the
        ' auto-scaled border height and the raw border height. For example, if a 1 px border
        ' scales to 2, the box gets 1 px taller.
        Dim retv As Rectangle = MyBase.GetScaledBounds(bounds, factor, specified)

        If BorderStyle <> BorderStyle.None Then
            retv.Height += mdTools.GetAutoScaledY(SystemInformation.BorderSize.Height) - SystemInformation.BorderSize.Height
        End If

        Return retv
    End Function

#End Region

#Region " Hooking/Event Handling "

    Private Sub ucSftDate_TextChanged(sender As Object, e As System.EventArgs) Handles Me.TextChanged
        ' A VB Static local in an instance method keeps one value per control across calls.
        ' Changed is raised only when the parsed date really changes, so keystrokes that leave the
        ' date the same, or that keep it unparseable, raise nothing.
        If Not mbUpdateLock Then
            Static oOldValue As DateTime? = Nothing
            ' Boxing a Nullable that has no value gives Nothing, so the Is test is true only when
            ' both values are Nothing; two dates that are both set are compared by value.
            If DirectCast(oOldValue, Object) Is DirectCast(DateValue, Object) OrElse (oOldValue IsNot Nothing AndAlso DateValue IsNot Nothing AndAlso oOldValue.Value = DateValue.Value) Then
                'Nichts zu tun
            Else
                oOldValue = DateValue
                RaiseEvent Changed(Me, Nothing)
            End If
        End If
    End Sub


    Protected Overridable Sub DatePicker_Changed(oValue As DateTime?) Handles moDatePicker.Changed
        ' Writing DateValue changes Text, which also raises Changed through the TextChanged
        ' handler if the date differs; DatePickerChanged is raised afterwards.
        DateValue = oValue
        RaiseEvent DatePickerChanged(Me, Nothing)
    End Sub

    Protected Overridable Sub DatePicker_Popup(ByRef oValue As DateTime?) Handles moDatePicker.Popup
        ' Passed ByRef, so the picker receives the box's current date before showing the calendar.
        oValue = DateValue
    End Sub

    Protected Overridable Sub moDatePicker_PopupClose() Handles moDatePicker.PopupClose
        ' Closes the edit mode and puts focus back in the text box, so typing can continue after a
        ' pick.
        DeactivateEditMode()
        Focus()
    End Sub

#End Region

#Region "Read-Only Support"
    Protected Overrides Sub OnReadOnlyChanged(ByVal e As System.EventArgs)
        MyBase.OnReadOnlyChanged(e)
        If Me.ReadOnly Then
            Me.BackColor = SystemColors.ButtonFace
        Else
            ' Resets to Window only if the colour is still the read-only ButtonFace, so a
            ' BackColor set elsewhere is kept.
            If Me.BackColor = SystemColors.ButtonFace Then Me.BackColor = SystemColors.Window
        End If
    End Sub

    Friend Sub ValidateDate()
        ' Only a value that parses as a date is checked here; the check is for the year range the
        ' database accepts.
        If Not String.IsNullOrEmpty(Me.Value) AndAlso
                     Me.DateValue IsNot Nothing Then ' value changes etc. will be set by Box. Datum Value is always passed as DateTime to DB so here all that is needed is a validitiy check against invalid VFP value between 1753 and 2999.
            If Me.DateValue Is Nothing OrElse Me.DateValue.Value.Year < 1753 OrElse Me.DateValue.Value.Year > 9999 Then
                ' The field name comes from the "Set" entry of the control's Tag, and FieldMap
                ' turns it into the friendly name shown in the error.
                Dim sFieldName As String = (New clTagHandler(mdTypes.MakeText(Me.Tag)))("Set")
                mdTools.ShowError(_TF("Der im Feld {0} eingegebene Wert ({1})" & vbNewLine &
                                   " befindet sich außerhalb des gültigen Bereichs (1.Januar 1753 bis 31.Dezember 2999) und kann daher nicht in der Datenbank gespeichert werden", FieldMap(sFieldName).FriendlyName, Me.Value))
            End If
        End If
    End Sub

    Private Sub ucSftDate_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        'Damit beim Day-Feld diesdas ich erste Stelle vorgewählt ist.
        If Me.Text = "  .  ." Then Me.SelectionStart = 0
    End Sub
#End Region

#Region "Non-Client Windows Paint"
    ''' <summary>
    ''' Win32 message numbers for WM_NCPAINT (0x85) and WM_NCCALCSIZE (0x83).
    ''' </summary>
    Const WM_NCPAINT = 133
    Const WM_NCCALCSIZE = 131

    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim bCallBaseFunction As Boolean = True

        If Not clTheme.IsSystemTheme AndAlso Not clMimevel2023Theme.PerformanceMode AndAlso m.Msg = WM_NCPAINT Then
            ' Under a custom theme, the base handler paints first and the theme then draws the
            ' frame over the non-client area.
            MyBase.WndProc(m)

            ' Without a parent or with no size, nothing is drawn; the jump skips the second base
            ' call because the base already ran above.
            If Parent Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then GoTo end__
            Dim hdc As IntPtr = Win32.GetWindowDC(Me.Handle)

            Using gfx As Graphics = Graphics.FromHdc(hdc)


                ' The rectangle is offset by 1 px for the border and excluded from the clip, so
                ' only the frame around the text area is painted.
                Dim oRect As New Rectangle(1, 1, ClientRectangle.Width, ClientRectangle.Height)
                gfx.ExcludeClip(oRect)


                clTheme.Current.DrawDateField(gfx, Size, BorderStyle, Me.ReadOnly, Focused, Enabled)
            End Using
            ' The window DC from GetWindowDC is released after the Graphics object is disposed.
            Win32.ReleaseDC(Handle, hdc)

            bCallBaseFunction = False
        End If

        If bCallBaseFunction Then MyBase.WndProc(m)
end__:
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        DrawThemedDateBox(e.Graphics, False)
        MyBase.OnPaint(e)
    End Sub

    Private Sub DrawThemedDateBox(ByVal graphics As Graphics, ByVal bNcPaint As Boolean)
        ' The state is saved and restored so that the clip exclusion does not carry over into the
        ' base OnPaint that follows.
        Dim oGfxState As Drawing2D.GraphicsState = graphics.Save

        'Daten-Bereich
        graphics.ExcludeClip(ClientRectangle)
        graphics.FillRectangle(Brushes.MediumAquamarine, -100, -100, 400, 400)


        graphics.Restore(oGfxState)
    End Sub
#End Region

#Region "Window Create Param Override"
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim params As CreateParams = MyBase.CreateParams
            ' A requested height of exactly 29 is swapped for the default combo box item height;
            ' any other height passes through.
            If params.Height = 29 Then params.Height = ucCustomForm.GetDefaultComboBoxItemHeight()
            Return params
        End Get
    End Property

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

    Protected Overrides Sub OnRealHandleCreated()
        ' Removing and re-adding the picker after the real handle exists attaches it again as a
        ' child under the current window.
        MyBase.Controls.Remove(moDatePicker)
        MyBase.Controls.Add(moDatePicker)
    End Sub

#End Region

#Region "Custom Windowless Controls Support"
    'Custom Controls Support

    Public Overrides Sub WindowlessMouseDown(e As System.Windows.Forms.MouseEventArgs)
        MyBase.WindowlessMouseDown(e)

        If Me.Enabled Then
            ' The mouse position is converted to control-local coordinates. For example, with the
            ' box at X 100, a picker Left of 77 and a click at X 180, the local X is 80, which is
            ' at least 77, so the drop-down opens.
            Dim oLocation As Point = New Point(e.Location.X - Me.Location.X,
                                               e.Location.Y - Me.Location.Y)
            If oLocation.X >= moDatePicker.Left Then
                moDatePicker.Focus()
                moDatePicker.PerformDropDown()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles Painting of the custom windowless button
    ''' </summary>
    ''' <param name="gfx"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub WindowlessPaint(ByVal gfx As Graphics, ByRef layoutRect As Rectangle)
        MyBase.WindowlessPaint(gfx, layoutRect)
        ' Shifts drawing to the button's position and clips off 2 px at the top and bottom, so the
        ' button is painted inside the box's frame.
        gfx.TranslateTransform(moDatePicker.Left + 2, 0)
        gfx.IntersectClip(New Rectangle(0, 2, moDatePicker.Width - 1, Me.Height - 4))
        moDatePicker.DoPaint(gfx)
    End Sub
#End Region

#Region "DropDown Calendar"

    ''' <summary>
    ''' The drop-down button; it owns the popup window, the calendar and the optional time selector,
    ''' and reports back only through its three events.
    ''' </summary>
    Public Class ucDatePickButton
        Inherits UserControl


        Public Event Changed(oValue As DateTime?)
        Public Event Popup(ByRef oValue As DateTime?)
        Public Event PopupClose()

        ''' <summary>
        ''' True from just before the popup is shown until ClosePopup; the host reads it to ignore
        ''' focus loss and to draw the button as pressed.
        ''' </summary>
        Public PopupOpen As Boolean = False

        Private WithEvents moCalendar As MonthCalendar
        Private WithEvents moTimeSelector As TimeSelector
        Private moDropDownWindow As Form

        Sub New()
            Me.Cursor = Cursors.Arrow
        End Sub

        Friend Sub DoPaint(gfx As Graphics)
            Dim rect As New Rectangle(0, 1, ClientSize.Width, ClientSize.Height - 1)
            Dim state As System.Windows.Forms.VisualStyles.ComboBoxState = IIf(PopupOpen, System.Windows.Forms.VisualStyles.ComboBoxState.Pressed, System.Windows.Forms.VisualStyles.ComboBoxState.Normal)

            ' With the system theme, the native combo box button is drawn where visual styles
            ' support it, and otherwise a "..." push button; custom themes draw their own.
            If clTheme.IsSystemTheme Then
                If Windows.Forms.ComboBoxRenderer.IsSupported Then
                    ComboBoxRenderer.DrawDropDownButton(gfx, rect, state)
                Else
                    ButtonRenderer.DrawButton(gfx, rect, "...", Font, False, IIf(PopupOpen, Windows.Forms.VisualStyles.PushButtonState.Pressed, Windows.Forms.VisualStyles.PushButtonState.Normal))
                End If
            Else
                clTheme.Current.DrawDropDownButton(gfx, rect, state)
            End If
        End Sub


        Protected Overloads Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            DoPaint(e.Graphics)
        End Sub


        Private mbWithTime As Boolean = False
        Public Property WithTime As Boolean
            Get
                Return mbWithTime
            End Get
            Set(value As Boolean)
                mbWithTime = value
            End Set
        End Property

        Private Sub Usercontrol_Click(sender As Object, e As EventArgs) Handles Me.Click
            PerformDropDown()
        End Sub

        Friend Sub PerformDropDown()
            Dim oValue As Nullable(Of DateTime)
            ' Does nothing when disabled, and opens no popup when the host ucSftDate is read-only.
            If Me.Enabled = False Then Exit Sub
            'Bei ReadOnly gibt es kein Dropdown.
            If Me.Parent Is Nothing OrElse
                    Not TypeOf Parent Is ucSftDate OrElse
                    Not DirectCast(Parent, ucSftDate).ReadOnly Then

                ' A new borderless, topmost form is built on every drop-down; ClosePopup only
                ' hides it.
                moDropDownWindow = New Form With {
                    .TopMost = True
                }

                moCalendar = New MonthCalendar With {
                    .Location = New Point(0, 0),
                    .Dock = DockStyle.Fill
                }
                moDropDownWindow.Controls.Add(moCalendar)

                If WithTime Then
                    ' The time selector sits to the right of the calendar, and the calendar is
                    ' undocked so that both fit side by side.
                    moTimeSelector = New TimeSelector With {
                        .Location = New Point(moCalendar.Width, 1),
                        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
                    }
                    moCalendar.Dock = DockStyle.None
                    moDropDownWindow.Controls.Add(moTimeSelector)
                End If

                moDropDownWindow.ShowInTaskbar = False
                moDropDownWindow.FormBorderStyle = FormBorderStyle.None
                moDropDownWindow.WindowState = FormWindowState.Normal
                moDropDownWindow.StartPosition = FormStartPosition.Manual
                ' The first size adds 10 px of slack, because the calendar's real size is known
                ' only after the form has been shown.
                moDropDownWindow.Size = New Size(moCalendar.Size.Width + 10 + If(WithTime, moTimeSelector.Width + 3, 0), moCalendar.Size.Height + 10)

                Dim oPosition As Point = Location
                ' Puts the popup below the button with its right edge at the button's right edge
                ' plus 2, then converts the point to screen coordinates through the parent.
                oPosition.Offset(ClientSize.Width - moDropDownWindow.Size.Width + 2, ClientSize.Height)
                moDropDownWindow.Location = Parent.PointToScreen(oPosition)
                PopupOpen = True
                moDropDownWindow.Show()

                moCalendar.Location = New Point(0, 0)
                ' After Show, the window moves right by its width minus the calendar width and
                ' shrinks to fit. Without time, a first width of calendar + 10 becomes a 10 px
                ' shift, so the right edge stays where it was placed.
                moDropDownWindow.Location = New Point(moDropDownWindow.Location.X + moDropDownWindow.Size.Width - moCalendar.Size.Width,
                                                      moDropDownWindow.Location.Y)
                moDropDownWindow.Size = New Size(moCalendar.Size.Width + If(WithTime, moTimeSelector.Width + 3, 0), moCalendar.Size.Height)
                If WithTime Then
                    moTimeSelector.Size = New Size(moTimeSelector.Width, moCalendar.Size.Height - 1)
                End If
                ' The host fills oValue through the Popup event; if the box holds no date, it
                ' stays Nothing.
                RaiseEvent Popup(oValue)
                If oValue IsNot Nothing Then
                    moCalendar.SelectionStart = oValue.Value
                    moCalendar.SelectionEnd = oValue.Value
                    If WithTime Then
                        Dim oTime As TimeSpan = oValue.Value.TimeOfDay()
                        ' A date at exactly midnight, which is what a date without a time parses
                        ' to, opens the time selector at 10:00.
                        If oTime.TotalSeconds = 0 Then
                            oTime = New TimeSpan(10, 0, 0)
                        End If
                        moTimeSelector.Value = oTime
                    End If
                Else
                    moCalendar.SelectionStart = DateTime.MinValue
                End If
                moCalendar.Focus()
            End If
        End Sub


        Private Sub moCalendar_DateSelected(ByVal sender As [Object], ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles moCalendar.DateSelected
            OnValueChanged()
            ' Without a time selector, picking a day ends the popup. With one, the popup stays
            ' open so a time can still be chosen.
            If Not WithTime Then ClosePopup()
        End Sub

        Private Sub moCalendar_DateSelected(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles moCalendar.DoubleClick,
                                                                                                                moCalendar.MouseDoubleClick
            DateSelected()
        End Sub

        Private Sub moTimeSelector_Changed(sender As Object, e As EventArgs) Handles moTimeSelector.Changed
            OnValueChanged()
        End Sub

        Private Sub moTimeSelector_DateSelected(sender As Object, e As EventArgs) Handles moTimeSelector.TimeSelected
            DateSelected()
        End Sub

        Private Sub DateSelected()
            OnValueChanged()
            ClosePopup()
        End Sub

        Private Sub ClosePopup()
            moDropDownWindow.Hide()
            PopupOpen = False
            RaiseEvent PopupClose()
        End Sub

        Protected Overridable Sub OnValueChanged()
            ' The date part of the calendar selection plus the selected time of day; for example,
            ' 2024-03-05 and 14:30 give 2024-03-05 14:30.
            Dim oValue As DateTime = moCalendar.SelectionStart.Date
            If WithTime Then
                oValue = oValue.Add(moTimeSelector.Value)
            End If
            RaiseEvent Changed(oValue)
        End Sub

        Private Sub moCalendar_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles moCalendar.LostFocus
            ' The popup closes when the calendar loses focus, unless the focus went to the time
            ' selector.
            If Not WithTime OrElse Not moTimeSelector.ContainsFocus Then
                ClosePopup()
            End If
        End Sub

        Private Sub moTimeSelector_LostFocus(sender As Object, e As EventArgs) Handles moTimeSelector.LostFocus
            ClosePopup()
        End Sub
    End Class
#End Region

#Region "DateBox for Toolbar"

    <System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip Or System.Windows.Forms.Design.ToolStripItemDesignerAvailability.StatusStrip)>
    Public Class ucSftDateForToolbar
        Inherits ucToolStripItemContainer
        ''' <summary>
        ''' The wrapped ucSftDate instance, taken from the container's Control after the base
        ''' constructor receives a new box.
        ''' </summary>
        Public DateBox As ucSftDate

        Public Sub New()
            MyBase.New(New ucSftDate)
            Me.AutoSize = False
            Me.Padding = New Padding(0, 0, 3, 0)
            DateBox = Me.Control
            ' The box's Changed event is forwarded through RaiseEventChange.
            AddHandler DateBox.Changed, AddressOf RaiseEventChange
        End Sub

        Public Property Checked As Boolean = False
        Public Overloads Property Tag As Object
            Get
                Return DateBox.Tag
            End Get
            Set(value As Object)
                DateBox.Tag = value
            End Set
        End Property
        Public Overrides Property Data As Object
            Get
                Return DateBox.DateValue
            End Get
            Set(value As Object)
                ' Converted with mdTypes.MakedateNullable and Nothing as the fallback, then
                ' written to the box through DateValue.
                DateBox.DateValue = mdTypes.MakedateNullable(value, Nothing)
            End Set
        End Property

    End Class
#End Region


End Class
