''' <summary>
''' Lets the user pick the application's color scheme ("Standard", "System" or "Custom"), edit the
''' custom colors as HTML color codes, and save the result to the global theme settings. The
''' constructor takes the current global scheme, OnLoad fills the controls from it, and the combo
''' box's change handler enables or clears the custom color boxes. The color buttons open a color
''' dialog and write the chosen code into their text box. On save, the text boxes are validated and
''' copied into the shared settings object, which is then assigned to clTheme.ColorScheme.
''' </summary>
Public Class ColorScheme
    ''' <summary>
    ''' Working copy of the scheme. The constructor replaces this default, and btnSave_Click edits
    ''' it before handing it back to clTheme.
    ''' </summary>
    Dim moCurrentSettings As clSettings.clColorScheme = New clSettings.clColorScheme("Standard", False, "", "", "", "", "")
    ''' <summary>
    ''' All five color-code boxes, so OnLoad and the combo handler can recolor, clear or enable them
    ''' together. The header box is picked out by its Tag "HeaderBackColor".
    ''' </summary>
    Dim mcolTextControls As New List(Of TextBox)
    ''' <summary>
    ''' The matching color-picker buttons. The header button is picked out by its Name, not by its
    ''' Tag.
    ''' </summary>
    Dim mcolButtons As New List(Of ucCustomFormPictureButton)

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        moCurrentSettings = clTheme.GetGlobalColorScheme()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.Icon = mimevel.res.Instances.Icon("form_default_icon")
        ' The lists are filled here rather than in the field initializers because the designer
        ' controls only exist after InitializeComponent.
        mcolTextControls.AddRange(New TextBox() {txtColorCode, txtSelectionColor, txtSelectionTextColor, txtPrimaryTextColor, txtHeaderBackColor})
        mcolButtons.AddRange(New ucCustomFormPictureButton() {btnSelectSelectionColor, btnSelectColor, btnSelectSelectionTextColor, btnSelectPrimaryTextColor, btnSelectHeaderBackColor})
        ' The theme's hover handlers are taken off these boxes, so their BackColor is set only by
        ' SetColorCodeBackColor and shows the entered color.
        mcolTextControls.ForEach(Sub(oTextBox As TextBox)
                                     RemoveHandler oTextBox.MouseEnter, AddressOf clMimevel2023Theme.ucCustomFormTextBox_MouseEnter
                                     RemoveHandler oTextBox.MouseLeave, AddressOf clMimevel2023Theme.ucCustomFormTextBox_MouseLeave
                                 End Sub)

        cboPredefinedSchemes.LoadWithArray(New String() {"Standard", "System", "Custom"}, False, Nothing)
        ' The Tags name the matching settings property. The combo handler relies on
        ' "HeaderBackColor" to treat the header box differently.
        cboPredefinedSchemes.Tag = "ColorScheme"
        chkPerformanceMode.Tag = "PerformanceMode"
        txtColorCode.Tag = "PrimaryColor"
        txtPrimaryTextColor.Tag = "PrimaryTextColor"
        txtSelectionColor.Tag = "SelectionColor"
        txtSelectionTextColor.Tag = "SelectionTextColor"
        txtHeaderBackColor.Tag = "HeaderBackColor"

        Dim strColorScheme As String
        Dim blnEnabled As Boolean = False
        strColorScheme = clTheme.GetGlobalColorScheme().ColorScheme

        ' For the two predefined schemes only the header color is shown. Any other name, including
        ' "Custom", loads all five colors and unlocks the inputs.
        Select Case strColorScheme

            Case "Standard"
                cboPredefinedSchemes.SelectedKey = "Standard"
                txtHeaderBackColor.Text = moCurrentSettings.HeaderBackColor
            Case "System"
                cboPredefinedSchemes.SelectedKey = "System"
                txtHeaderBackColor.Text = moCurrentSettings.HeaderBackColor

            Case Else
                cboPredefinedSchemes.SelectedKey = moCurrentSettings.ColorScheme
                txtColorCode.Text = moCurrentSettings.PrimaryColor
                txtSelectionColor.Text = moCurrentSettings.SelectionColor
                txtSelectionTextColor.Text = moCurrentSettings.SelectionTextColor
                txtPrimaryTextColor.Text = moCurrentSettings.PrimaryTextColor
                txtHeaderBackColor.Text = moCurrentSettings.HeaderBackColor
                blnEnabled = True

        End Select
        ' Each box gets a preview: an empty box gets the default back color, and a box with a code
        ' gets that color as its background.
        mcolTextControls.ForEach(Sub(oTextBox As TextBox)
                                     SetColorCodeBackColor(oTextBox)

                                 End Sub)
        mcolTextControls.ForEach(Sub(oTextbox As TextBox)
                                     oTextbox.Enabled = blnEnabled
                                 End Sub)
        mcolButtons.ForEach(Sub(oButton As ucCustomFormPictureButton)
                                oButton.Enabled = blnEnabled
                                oButton.Image = eAgentur.IconStore.GetImage("edit", 16, clIconStore.enIconState.NormalIcon)
                            End Sub)
        ' The header color stays editable whatever scheme is chosen, which overrides the loop
        ' above.
        txtHeaderBackColor.Enabled = True
        btnSelectHeaderBackColor.Enabled = True
        chkPerformanceMode.Checked = mdTypes.MakeBool(moCurrentSettings.PerformanceMode)
        btnSave.Image = eAgentur.IconStore.GetImage("save", 16, clIconStore.enIconState.NormalIcon)
    End Sub

    ''' <summary>
    ''' Choosing "Custom" unlocks the color inputs and redraws the previews of filled boxes.
    ''' Choosing any other scheme clears every box except the header one and locks them. The header
    ''' box and its button are never touched here.
    ''' </summary>
    Private Sub cboPredfinedSchemes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPredefinedSchemes.SelectedIndexChanged
        Dim blnEnabled As Boolean = False
        If cboPredefinedSchemes.SelectedKey = "Custom" Then
            blnEnabled = True

            mcolTextControls.ForEach(Sub(oTextBox As TextBox)
                                         If IsNotEmpty(oTextBox.Text) Then
                                             SetColorCodeBackColor(oTextBox)
                                         End If
                                     End Sub)
        Else
            mcolTextControls.ForEach(Sub(oTextBox As TextBox)
                                         If MakeText(oTextBox.Tag) <> "HeaderBackColor" Then
                                             oTextBox.Text = ""
                                             SetColorCodeBackColor(oTextBox)
                                         End If
                                     End Sub)
        End If
        mcolTextControls.ForEach(Sub(oTextbox As TextBox)
                                     If MakeText(oTextbox.Tag) <> "HeaderBackColor" Then
                                         oTextbox.Enabled = blnEnabled
                                     End If
                                 End Sub)
        mcolButtons.ForEach(Sub(oButton As ucCustomFormPictureButton)
                                If MakeText(oButton.Name) <> "btnSelectHeaderBackColor" Then
                                    oButton.Enabled = blnEnabled
                                End If
                            End Sub)

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' For "Custom", each color is taken from its box, and an empty box falls back to the
        ' default scheme's value. For other schemes, only the header color and performance mode
        ' come from the form, and a fixed selection color is written.
        If cboPredefinedSchemes.SelectedKey = "Custom" Then
            ' Stores the combo's display text as the scheme name, not its SelectedKey.
            moCurrentSettings.ColorScheme = cboPredefinedSchemes.Text
            moCurrentSettings.PerformanceMode = chkPerformanceMode.Checked
            SetColorIfValid(txtColorCode, moCurrentSettings.PrimaryColor, clTheme.GetDefaultScheme.PrimaryColor)
            SetColorIfValid(txtSelectionColor, moCurrentSettings.SelectionColor, clTheme.GetDefaultScheme.SelectionColor)
            SetColorIfValid(txtSelectionTextColor, moCurrentSettings.SelectionTextColor, clTheme.GetDefaultScheme.SelectionTextColor)
            SetColorIfValid(txtPrimaryTextColor, moCurrentSettings.PrimaryTextColor, clTheme.GetDefaultScheme.PrimaryTextColor)
            SetColorIfValid(txtHeaderBackColor, moCurrentSettings.HeaderBackColor, clTheme.GetDefaultScheme.HeaderBackColor)

            ' Assigning the edited object back is what hands the scheme to the theme. An invalid
            ' code only shows an error, and saving and closing still go ahead.
            clTheme.ColorScheme = moCurrentSettings
        Else
            moCurrentSettings.ColorScheme = cboPredefinedSchemes.Text
            moCurrentSettings.PerformanceMode = chkPerformanceMode.Checked
            SetColorIfValid(txtHeaderBackColor, moCurrentSettings.HeaderBackColor, clTheme.GetDefaultScheme.HeaderBackColor)

            moCurrentSettings.SelectionColor = "#808080"
            clTheme.ColorScheme = moCurrentSettings
        End If


        Me.Close()
    End Sub

    ''' <summary>
    ''' ByRef lets callers pass settings properties. VB copies the property in and writes the value
    ''' back after the call, so if the code is invalid the old value is written back unchanged.
    ''' </summary>
    Private Sub SetColorIfValid(oTextBox As TextBox, ByRef strSetting As String, strDefaultValue As String)
        If IsNotEmpty(oTextBox.Text) Then
            If IsValidColorCode(oTextBox.Text) Then
                strSetting = oTextBox.Text
            Else
                ' The setting keeps its previous value here. For example, "#GG0000" shows this
                ' message and leaves the old color in place.
                ShowError(_TF("Der Farbcode {0} ist ungültig", oTextBox.Text))
            End If
        Else
            ' An empty box means "use the default", not "keep the current value".
            strSetting = strDefaultValue
        End If
    End Sub

    Public Sub btnSelectColor_Click(sender As Object, e As EventArgs) Handles btnSelectColor.Click
        SetColor(txtColorCode)
    End Sub

    Public Sub btnSelectSelectionTextColor_Click(sender As Object, e As EventArgs) Handles btnSelectSelectionTextColor.Click
        SetColor(txtSelectionTextColor)
    End Sub

    Public Sub btnSelectPrimaryTextColor_Click(sender As Object, e As EventArgs) Handles btnSelectPrimaryTextColor.Click
        SetColor(txtPrimaryTextColor)
    End Sub

    Public Sub btnSelectSelctionColor_Click(sender As Object, e As EventArgs) Handles btnSelectSelectionColor.Click
        SetColor(txtSelectionColor)
    End Sub
    Public Sub btnSelectHeaderBackColor_Click(sender As Object, e As EventArgs) Handles btnSelectHeaderBackColor.Click
        SetColor(txtHeaderBackColor)
    End Sub
    Sub SetColor(txtColor As TextBox)
        Dim oColorDialog As ColorDialog = New ColorDialog()
        If oColorDialog.ShowDialog() = DialogResult.OK Then
            ' Color.FromArgb builds an unnamed color, so ToHtml returns hex rather than a color
            ' name. Pure red becomes "#FF0000", and the alpha value is dropped.
            Dim strColorCode As String = ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(oColorDialog.Color.A, oColorDialog.Color.R, oColorDialog.Color.G, oColorDialog.Color.B))
            txtColor.Text = strColorCode
            SetColorCodeBackColor(txtColor)
        End If
    End Sub

    Private Sub SetColorCodeBackColor(ctl As TextBox)
        ' An empty box resets only the background. The foreground keeps whatever color was last
        ' set.
        If IsNotEmpty(ctl.Text) Then
            Dim clr As Drawing.Color = ctl.BackColor
            Try
                ' Text that FromHtml cannot parse makes it throw. The catch then falls back to the
                ' default back color, so typing a partial code never breaks the preview.
                clr = ColorTranslator.FromHtml(ctl.Text)
            Catch
                clr = Control.DefaultBackColor
            End Try
            ctl.BackColor = clr

            ' Picks a readable text color for the new background.
            ctl.ForeColor = ForeColorForBackColor(clr)
        Else
            ctl.BackColor = Control.DefaultBackColor
        End If
    End Sub


    Public Function IsValidColorCode(colorCode As String) As Boolean
        ' A leading '#' is required, even though FromHtml would also accept names. "Red" is
        ' rejected here, while "#FF0000" passes.
        If Not colorCode.StartsWith("#"c) Then
            Return False
        End If
        Try
            Dim color = ColorTranslator.FromHtml(colorCode)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only the exact string "Nein" gives False. Anything else, including an empty string, gives
    ''' True.
    ''' </summary>
    Private Function GetBooleanValue(value As String) As Boolean
        If value = "Nein" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' All the info icons share one handler, and each shows its own tooltip text as the
    ''' description. The cast assumes every sender is a ucCustomFormPictureButton.
    ''' </summary>
    Private Sub ShowDescription(sender As Object, e As EventArgs) Handles oInfoTextSelection.Click, oInfoPrimaryColor.Click, oInfoTextPrimary.Click, oInfoSelectionColor.Click, oInfoPerformanceMode.Click, oInfoHeaderBackColor.Click
        Dim oControl As ucCustomFormPictureButton = CType(sender, ucCustomFormPictureButton)
        ShowInfo("Info", oControl.ToolTipText)
    End Sub

End Class
