<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColorScheme
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ColorScheme))
        Me.cboPredefinedSchemes = New eAgentur.ucSftCombo()
        Me.txtColorCode = New System.Windows.Forms.TextBox()
        Me.txtSelectionColor = New System.Windows.Forms.TextBox()
        Me.btnClose = New MimevelControlsButton()
        Me.btnSave = New MimevelControlsButton()
        Me.grpColorScheme = New eAgentur.ucGroupBox()
        Me.oInfoHeaderBackColor = New eAgentur.ucCustomFormPictureButton()
        Me.btnSelectHeaderBackColor = New eAgentur.ucCustomFormPictureButton()
        Me.lblHeaderBackColor = New System.Windows.Forms.Label()
        Me.txtHeaderBackColor = New System.Windows.Forms.TextBox()
        Me.chkPerformanceMode = New eAgentur.ucCustomFormCheckBox()
        Me.oInfoTextPrimary = New eAgentur.ucCustomFormPictureButton()
        Me.oInfoPerformanceMode = New eAgentur.ucCustomFormPictureButton()
        Me.oInfoTextSelection = New eAgentur.ucCustomFormPictureButton()
        Me.oInfoSelectionColor = New eAgentur.ucCustomFormPictureButton()
        Me.oInfoPrimaryColor = New eAgentur.ucCustomFormPictureButton()
        Me.lblPerformanceMode = New System.Windows.Forms.Label()
        Me.btnSelectColor = New eAgentur.ucCustomFormPictureButton()
        Me.lblColorCode = New System.Windows.Forms.Label()
        Me.lblPredefined = New System.Windows.Forms.Label()
        Me.lblSelectionColor = New System.Windows.Forms.Label()
        Me.btnSelectSelectionColor = New eAgentur.ucCustomFormPictureButton()
        Me.txtSelectionTextColor = New System.Windows.Forms.TextBox()
        Me.btnSelectSelectionTextColor = New eAgentur.ucCustomFormPictureButton()
        Me.lblSelectionTextColor = New System.Windows.Forms.Label()
        Me.lblPrimaryTextColor = New System.Windows.Forms.Label()
        Me.txtPrimaryTextColor = New System.Windows.Forms.TextBox()
        Me.btnSelectPrimaryTextColor = New eAgentur.ucCustomFormPictureButton()
        Me.TabControl1 = New eAgentur.ucStylableTabControl()
        Me.TabAllgemein = New System.Windows.Forms.TabPage()
        Me.TabErweitert = New System.Windows.Forms.TabPage()
        Me.frmActions = New eAgentur.ucGroupBox()
        Me.grpColorScheme.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabAllgemein.SuspendLayout()
        Me.frmActions.SuspendLayout()
        Me.SuspendLayout()
        '
        'cboPredefinedSchemes
        '
        Me.cboPredefinedSchemes.CategoryControlName = Nothing
        Me.cboPredefinedSchemes.CategoryFilterFieldID = Nothing
        Me.cboPredefinedSchemes.EditEntriesDelegate = Nothing
        Me.cboPredefinedSchemes.FormattingEnabled = True
        Me.cboPredefinedSchemes.ItemHeight = 19
        Me.cboPredefinedSchemes.Location = New System.Drawing.Point(175, 22)
        Me.cboPredefinedSchemes.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cboPredefinedSchemes.MaxDropDownItems = 30
        Me.cboPredefinedSchemes.Name = "cboPredefinedSchemes"
        Me.cboPredefinedSchemes.ShowAllColumnsInTextbox = False
        Me.cboPredefinedSchemes.Size = New System.Drawing.Size(164, 25)
        Me.cboPredefinedSchemes.TabIndex = 1
        Me.cboPredefinedSchemes.UnselectEnabled = False
        Me.cboPredefinedSchemes.ValidatorErrorMessage = Nothing
        Me.cboPredefinedSchemes.ValidatorRegEx = Nothing
        Me.cboPredefinedSchemes.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'txtColorCode
        '
        Me.txtColorCode.Location = New System.Drawing.Point(175, 78)
        Me.txtColorCode.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtColorCode.Name = "txtColorCode"
        Me.txtColorCode.Size = New System.Drawing.Size(102, 23)
        Me.txtColorCode.TabIndex = 2
        '
        'txtSelectionColor
        '
        Me.txtSelectionColor.Location = New System.Drawing.Point(175, 107)
        Me.txtSelectionColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtSelectionColor.Name = "txtSelectionColor"
        Me.txtSelectionColor.Size = New System.Drawing.Size(102, 23)
        Me.txtSelectionColor.TabIndex = 8
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(272, 22)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(99, 27)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Abbrechen"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(166, 22)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(99, 27)
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "Speichern"
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'grpColorScheme
        '
        Me.grpColorScheme.BackColor = System.Drawing.SystemColors.Window
        Me.grpColorScheme.Checked = True
        Me.grpColorScheme.Controls.Add(Me.oInfoHeaderBackColor)
        Me.grpColorScheme.Controls.Add(Me.btnSelectHeaderBackColor)
        Me.grpColorScheme.Controls.Add(Me.lblHeaderBackColor)
        Me.grpColorScheme.Controls.Add(Me.txtHeaderBackColor)
        Me.grpColorScheme.Controls.Add(Me.chkPerformanceMode)
        Me.grpColorScheme.Controls.Add(Me.oInfoTextPrimary)
        Me.grpColorScheme.Controls.Add(Me.oInfoPerformanceMode)
        Me.grpColorScheme.Controls.Add(Me.oInfoTextSelection)
        Me.grpColorScheme.Controls.Add(Me.oInfoSelectionColor)
        Me.grpColorScheme.Controls.Add(Me.oInfoPrimaryColor)
        Me.grpColorScheme.Controls.Add(Me.lblPerformanceMode)
        Me.grpColorScheme.Controls.Add(Me.btnSelectColor)
        Me.grpColorScheme.Controls.Add(Me.lblColorCode)
        Me.grpColorScheme.Controls.Add(Me.lblPredefined)
        Me.grpColorScheme.Controls.Add(Me.cboPredefinedSchemes)
        Me.grpColorScheme.Controls.Add(Me.txtColorCode)
        Me.grpColorScheme.Controls.Add(Me.txtSelectionColor)
        Me.grpColorScheme.Controls.Add(Me.lblSelectionColor)
        Me.grpColorScheme.Controls.Add(Me.btnSelectSelectionColor)
        Me.grpColorScheme.Controls.Add(Me.txtSelectionTextColor)
        Me.grpColorScheme.Controls.Add(Me.btnSelectSelectionTextColor)
        Me.grpColorScheme.Controls.Add(Me.lblSelectionTextColor)
        Me.grpColorScheme.Controls.Add(Me.lblPrimaryTextColor)
        Me.grpColorScheme.Controls.Add(Me.txtPrimaryTextColor)
        Me.grpColorScheme.Controls.Add(Me.btnSelectPrimaryTextColor)
        Me.grpColorScheme.Location = New System.Drawing.Point(7, 7)
        Me.grpColorScheme.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grpColorScheme.Name = "grpColorScheme"
        Me.grpColorScheme.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grpColorScheme.Readonly = False
        Me.grpColorScheme.ShowCheckbox = False
        Me.grpColorScheme.Size = New System.Drawing.Size(350, 230)
        Me.grpColorScheme.TabIndex = 5
        Me.grpColorScheme.TabStop = False
        Me.grpColorScheme.Text = "Farbschema"
        '
        'oInfoHeaderBackColor
        '
        Me.oInfoHeaderBackColor.Caption = ""
        Me.oInfoHeaderBackColor.ControlName = Nothing
        Me.oInfoHeaderBackColor.id = Nothing
        Me.oInfoHeaderBackColor.Location = New System.Drawing.Point(315, 135)
        Me.oInfoHeaderBackColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.oInfoHeaderBackColor.Name = "oInfoHeaderBackColor"
        Me.oInfoHeaderBackColor.Picture = "info,16"
        Me.oInfoHeaderBackColor.Size = New System.Drawing.Size(26, 25)
        Me.oInfoHeaderBackColor.TabIndex = 25
        Me.oInfoHeaderBackColor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.oInfoHeaderBackColor.ToolTipText = "Dieser Wert beeinflusst die Hintergrundfarbe der Titelzeile."
        Me.oInfoHeaderBackColor.UseCustomPainting = True
        Me.oInfoHeaderBackColor.UseVisualStyleBackColor = True
        '
        'btnSelectHeaderBackColor
        '
        Me.btnSelectHeaderBackColor.Caption = ""
        Me.btnSelectHeaderBackColor.ControlName = Nothing
        Me.btnSelectHeaderBackColor.id = Nothing
        Me.btnSelectHeaderBackColor.Location = New System.Drawing.Point(281, 135)
        Me.btnSelectHeaderBackColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSelectHeaderBackColor.Name = "btnSelectHeaderBackColor"
        Me.btnSelectHeaderBackColor.Picture = Nothing
        Me.btnSelectHeaderBackColor.Size = New System.Drawing.Size(26, 25)
        Me.btnSelectHeaderBackColor.TabIndex = 24
        Me.btnSelectHeaderBackColor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSelectHeaderBackColor.UseCustomPainting = True
        Me.btnSelectHeaderBackColor.UseVisualStyleBackColor = True
        '
        'lblHeaderBackColor
        '
        Me.lblHeaderBackColor.AutoSize = True
        Me.lblHeaderBackColor.Location = New System.Drawing.Point(8, 140)
        Me.lblHeaderBackColor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblHeaderBackColor.Name = "lblHeaderBackColor"
        Me.lblHeaderBackColor.Size = New System.Drawing.Size(86, 15)
        Me.lblHeaderBackColor.TabIndex = 23
        Me.lblHeaderBackColor.Text = "Kopfzeile (Hex)"
        '
        'txtHeaderBackColor
        '
        Me.txtHeaderBackColor.Location = New System.Drawing.Point(175, 136)
        Me.txtHeaderBackColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtHeaderBackColor.Name = "txtHeaderBackColor"
        Me.txtHeaderBackColor.Size = New System.Drawing.Size(102, 23)
        Me.txtHeaderBackColor.TabIndex = 22
        '
        'chkPerformanceMode
        '
        Me.chkPerformanceMode.Caption = ""
        Me.chkPerformanceMode.ControlName = Nothing
        Me.chkPerformanceMode.Data = CType(False, Object)
        Me.chkPerformanceMode.Location = New System.Drawing.Point(175, 50)
        Me.chkPerformanceMode.Margin = New System.Windows.Forms.Padding(0)
        Me.chkPerformanceMode.Name = "chkPerformanceMode"
        Me.chkPerformanceMode.Size = New System.Drawing.Size(132, 20)
        Me.chkPerformanceMode.TabIndex = 21
        Me.chkPerformanceMode.UseVisualStyleBackColor = True
        Me.chkPerformanceMode.Value = False
        '
        'oInfoTextPrimary
        '
        Me.oInfoTextPrimary.Caption = ""
        Me.oInfoTextPrimary.ControlName = Nothing
        Me.oInfoTextPrimary.id = Nothing
        Me.oInfoTextPrimary.Location = New System.Drawing.Point(315, 165)
        Me.oInfoTextPrimary.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.oInfoTextPrimary.Name = "oInfoTextPrimary"
        Me.oInfoTextPrimary.Picture = "info,16"
        Me.oInfoTextPrimary.Size = New System.Drawing.Size(26, 25)
        Me.oInfoTextPrimary.TabIndex = 18
        Me.oInfoTextPrimary.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.oInfoTextPrimary.ToolTipText = "Dieser Wert beeinflusst den Text und die Icons in der Titelzeile."
        Me.oInfoTextPrimary.UseCustomPainting = True
        Me.oInfoTextPrimary.UseVisualStyleBackColor = True
        '
        'oInfoPerformanceMode
        '
        Me.oInfoPerformanceMode.Caption = ""
        Me.oInfoPerformanceMode.ControlName = Nothing
        Me.oInfoPerformanceMode.id = Nothing
        Me.oInfoPerformanceMode.Location = New System.Drawing.Point(315, 47)
        Me.oInfoPerformanceMode.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.oInfoPerformanceMode.Name = "oInfoPerformanceMode"
        Me.oInfoPerformanceMode.Picture = "info,16"
        Me.oInfoPerformanceMode.Size = New System.Drawing.Size(26, 25)
        Me.oInfoPerformanceMode.TabIndex = 20
        Me.oInfoPerformanceMode.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.oInfoPerformanceMode.ToolTipText = "Diese Einstellung aktiviert oder deaktiviert die Darstellung der Steuerelemente i" & _
    "m neuen Design, um die Performance zu verbessern."
        Me.oInfoPerformanceMode.UseCustomPainting = True
        Me.oInfoPerformanceMode.UseVisualStyleBackColor = True
        '
        'oInfoTextSelection
        '
        Me.oInfoTextSelection.Caption = ""
        Me.oInfoTextSelection.ControlName = Nothing
        Me.oInfoTextSelection.id = Nothing
        Me.oInfoTextSelection.Location = New System.Drawing.Point(315, 195)
        Me.oInfoTextSelection.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.oInfoTextSelection.Name = "oInfoTextSelection"
        Me.oInfoTextSelection.Picture = "info,16"
        Me.oInfoTextSelection.Size = New System.Drawing.Size(26, 25)
        Me.oInfoTextSelection.TabIndex = 19
        Me.oInfoTextSelection.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.oInfoTextSelection.ToolTipText = "Dieser Wert beeinflusst den Text der ausgewählten Zeile oder Zelle in Tabellen."
        Me.oInfoTextSelection.UseCustomPainting = True
        Me.oInfoTextSelection.UseVisualStyleBackColor = True
        '
        'oInfoSelectionColor
        '
        Me.oInfoSelectionColor.Caption = ""
        Me.oInfoSelectionColor.ControlName = Nothing
        Me.oInfoSelectionColor.id = Nothing
        Me.oInfoSelectionColor.Location = New System.Drawing.Point(315, 106)
        Me.oInfoSelectionColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.oInfoSelectionColor.Name = "oInfoSelectionColor"
        Me.oInfoSelectionColor.Picture = "info,16"
        Me.oInfoSelectionColor.Size = New System.Drawing.Size(26, 25)
        Me.oInfoSelectionColor.TabIndex = 18
        Me.oInfoSelectionColor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.oInfoSelectionColor.ToolTipText = "Dieser Wert beeinflusst die Hintergrundfarbe der ausgewählten Zeile oder Zelle in" & _
    " Tabellen."
        Me.oInfoSelectionColor.UseCustomPainting = True
        Me.oInfoSelectionColor.UseVisualStyleBackColor = True
        '
        'oInfoPrimaryColor
        '
        Me.oInfoPrimaryColor.Caption = ""
        Me.oInfoPrimaryColor.ControlName = Nothing
        Me.oInfoPrimaryColor.id = Nothing
        Me.oInfoPrimaryColor.Location = New System.Drawing.Point(315, 77)
        Me.oInfoPrimaryColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.oInfoPrimaryColor.Name = "oInfoPrimaryColor"
        Me.oInfoPrimaryColor.Picture = "info,16"
        Me.oInfoPrimaryColor.Size = New System.Drawing.Size(26, 25)
        Me.oInfoPrimaryColor.TabIndex = 17
        Me.oInfoPrimaryColor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.oInfoPrimaryColor.ToolTipText = "Dieser Wert beeinflusst die Hintergrundfarbe der Titelzeile, die Hover-Effekte un" & _
    "d die Unterstreichungen von Steuerelementen."
        Me.oInfoPrimaryColor.UseCustomPainting = True
        Me.oInfoPrimaryColor.UseVisualStyleBackColor = True
        '
        'lblPerformanceMode
        '
        Me.lblPerformanceMode.AutoSize = True
        Me.lblPerformanceMode.Location = New System.Drawing.Point(8, 51)
        Me.lblPerformanceMode.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPerformanceMode.Name = "lblPerformanceMode"
        Me.lblPerformanceMode.Size = New System.Drawing.Size(106, 15)
        Me.lblPerformanceMode.TabIndex = 6
        Me.lblPerformanceMode.Text = "PerformanceMode"
        '
        'btnSelectColor
        '
        Me.btnSelectColor.Caption = ""
        Me.btnSelectColor.ControlName = Nothing
        Me.btnSelectColor.id = Nothing
        Me.btnSelectColor.Location = New System.Drawing.Point(281, 77)
        Me.btnSelectColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSelectColor.Name = "btnSelectColor"
        Me.btnSelectColor.Picture = ""
        Me.btnSelectColor.Size = New System.Drawing.Size(26, 25)
        Me.btnSelectColor.TabIndex = 5
        Me.btnSelectColor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSelectColor.UseCustomPainting = True
        Me.btnSelectColor.UseVisualStyleBackColor = True
        '
        'lblColorCode
        '
        Me.lblColorCode.AutoSize = True
        Me.lblColorCode.Location = New System.Drawing.Point(8, 82)
        Me.lblColorCode.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblColorCode.Name = "lblColorCode"
        Me.lblColorCode.Size = New System.Drawing.Size(100, 15)
        Me.lblColorCode.TabIndex = 4
        Me.lblColorCode.Text = "Primärfarbe (Hex)"
        '
        'lblPredefined
        '
        Me.lblPredefined.AutoSize = True
        Me.lblPredefined.Location = New System.Drawing.Point(8, 27)
        Me.lblPredefined.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPredefined.Name = "lblPredefined"
        Me.lblPredefined.Size = New System.Drawing.Size(68, 15)
        Me.lblPredefined.TabIndex = 3
        Me.lblPredefined.Text = "Vordefiniert"
        '
        'lblSelectionColor
        '
        Me.lblSelectionColor.AutoSize = True
        Me.lblSelectionColor.Location = New System.Drawing.Point(8, 111)
        Me.lblSelectionColor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSelectionColor.Name = "lblSelectionColor"
        Me.lblSelectionColor.Size = New System.Drawing.Size(118, 15)
        Me.lblSelectionColor.TabIndex = 9
        Me.lblSelectionColor.Text = "Selektionsfarbe (Hex)"
        '
        'btnSelectSelectionColor
        '
        Me.btnSelectSelectionColor.Caption = ""
        Me.btnSelectSelectionColor.ControlName = Nothing
        Me.btnSelectSelectionColor.id = Nothing
        Me.btnSelectSelectionColor.Location = New System.Drawing.Point(281, 106)
        Me.btnSelectSelectionColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSelectSelectionColor.Name = "btnSelectSelectionColor"
        Me.btnSelectSelectionColor.Picture = Nothing
        Me.btnSelectSelectionColor.Size = New System.Drawing.Size(26, 25)
        Me.btnSelectSelectionColor.TabIndex = 10
        Me.btnSelectSelectionColor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSelectSelectionColor.UseCustomPainting = True
        Me.btnSelectSelectionColor.UseVisualStyleBackColor = True
        '
        'txtSelectionTextColor
        '
        Me.txtSelectionTextColor.Location = New System.Drawing.Point(175, 196)
        Me.txtSelectionTextColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtSelectionTextColor.Name = "txtSelectionTextColor"
        Me.txtSelectionTextColor.Size = New System.Drawing.Size(102, 23)
        Me.txtSelectionTextColor.TabIndex = 11
        '
        'btnSelectSelectionTextColor
        '
        Me.btnSelectSelectionTextColor.Caption = ""
        Me.btnSelectSelectionTextColor.ControlName = Nothing
        Me.btnSelectSelectionTextColor.id = Nothing
        Me.btnSelectSelectionTextColor.Location = New System.Drawing.Point(281, 195)
        Me.btnSelectSelectionTextColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSelectSelectionTextColor.Name = "btnSelectSelectionTextColor"
        Me.btnSelectSelectionTextColor.Picture = Nothing
        Me.btnSelectSelectionTextColor.Size = New System.Drawing.Size(26, 25)
        Me.btnSelectSelectionTextColor.TabIndex = 12
        Me.btnSelectSelectionTextColor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSelectSelectionTextColor.UseCustomPainting = True
        Me.btnSelectSelectionTextColor.UseVisualStyleBackColor = True
        '
        'lblSelectionTextColor
        '
        Me.lblSelectionTextColor.AutoSize = True
        Me.lblSelectionTextColor.Location = New System.Drawing.Point(8, 200)
        Me.lblSelectionTextColor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSelectionTextColor.Name = "lblSelectionTextColor"
        Me.lblSelectionTextColor.Size = New System.Drawing.Size(137, 15)
        Me.lblSelectionTextColor.TabIndex = 13
        Me.lblSelectionTextColor.Text = "Textfarbe Selektion (Hex)"
        '
        'lblPrimaryTextColor
        '
        Me.lblPrimaryTextColor.AutoSize = True
        Me.lblPrimaryTextColor.Location = New System.Drawing.Point(8, 170)
        Me.lblPrimaryTextColor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPrimaryTextColor.Name = "lblPrimaryTextColor"
        Me.lblPrimaryTextColor.Size = New System.Drawing.Size(124, 15)
        Me.lblPrimaryTextColor.TabIndex = 14
        Me.lblPrimaryTextColor.Text = "Textfarbe Primär (Hex)"
        '
        'txtPrimaryTextColor
        '
        Me.txtPrimaryTextColor.Location = New System.Drawing.Point(175, 166)
        Me.txtPrimaryTextColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtPrimaryTextColor.Name = "txtPrimaryTextColor"
        Me.txtPrimaryTextColor.Size = New System.Drawing.Size(102, 23)
        Me.txtPrimaryTextColor.TabIndex = 15
        '
        'btnSelectPrimaryTextColor
        '
        Me.btnSelectPrimaryTextColor.Caption = ""
        Me.btnSelectPrimaryTextColor.ControlName = Nothing
        Me.btnSelectPrimaryTextColor.id = Nothing
        Me.btnSelectPrimaryTextColor.Location = New System.Drawing.Point(281, 165)
        Me.btnSelectPrimaryTextColor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSelectPrimaryTextColor.Name = "btnSelectPrimaryTextColor"
        Me.btnSelectPrimaryTextColor.Picture = Nothing
        Me.btnSelectPrimaryTextColor.Size = New System.Drawing.Size(26, 25)
        Me.btnSelectPrimaryTextColor.TabIndex = 16
        Me.btnSelectPrimaryTextColor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSelectPrimaryTextColor.UseCustomPainting = True
        Me.btnSelectPrimaryTextColor.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabAllgemein)
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(382, 282)
        Me.TabControl1.TabIndex = 6
        '
        'TabAllgemein
        '
        Me.TabAllgemein.BackColor = System.Drawing.SystemColors.Window
        Me.TabAllgemein.Controls.Add(Me.grpColorScheme)
        Me.TabAllgemein.Location = New System.Drawing.Point(4, 24)
        Me.TabAllgemein.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TabAllgemein.Name = "TabAllgemein"
        Me.TabAllgemein.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TabAllgemein.Size = New System.Drawing.Size(374, 254)
        Me.TabAllgemein.TabIndex = 0
        Me.TabAllgemein.Text = "Allgemein"
        '
        'TabErweitert
        '
        Me.TabErweitert.BackColor = System.Drawing.SystemColors.Window
        Me.TabErweitert.Location = New System.Drawing.Point(4, 22)
        Me.TabErweitert.Name = "TabErweitert"
        Me.TabErweitert.Padding = New System.Windows.Forms.Padding(3)
        Me.TabErweitert.Size = New System.Drawing.Size(777, 302)
        Me.TabErweitert.TabIndex = 1
        Me.TabErweitert.Text = "Erweitert"
        '
        'frmActions
        '
        Me.frmActions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmActions.Checked = True
        Me.frmActions.Controls.Add(Me.btnSave)
        Me.frmActions.Controls.Add(Me.btnClose)
        Me.frmActions.Location = New System.Drawing.Point(0, 288)
        Me.frmActions.Name = "frmActions"
        Me.frmActions.Readonly = False
        Me.frmActions.ShowCheckbox = False
        Me.frmActions.Size = New System.Drawing.Size(382, 61)
        Me.frmActions.TabIndex = 7
        Me.frmActions.TabStop = False
        '
        'ColorScheme
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(384, 361)
        Me.Controls.Add(Me.frmActions)
        Me.Controls.Add(Me.TabControl1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MinimumSize = New System.Drawing.Size(400, 400)
        Me.Name = "ColorScheme"
        Me.Text = "ColorScheme"
        Me.grpColorScheme.ResumeLayout(False)
        Me.grpColorScheme.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabAllgemein.ResumeLayout(False)
        Me.frmActions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cboPredefinedSchemes As ucSftCombo
    Friend WithEvents txtColorCode As TextBox
    Friend WithEvents txtSelectionColor As TextBox
    Friend WithEvents btnClose As MimevelControlsButton
    Friend WithEvents btnSave As MimevelControlsButton
    Friend WithEvents grpColorScheme As ucGroupBox
    Friend WithEvents lblColorCode As Label
    Friend WithEvents lblSelectionColor As Label
    Friend WithEvents lblPredefined As Label
    Friend WithEvents TabControl1 As ucStylableTabControl
    Friend WithEvents TabAllgemein As TabPage
    Friend WithEvents TabErweitert As TabPage
    Friend WithEvents btnSelectColor As ucCustomFormPictureButton
    Friend WithEvents btnSelectSelectionColor As ucCustomFormPictureButton
    Friend WithEvents lblPerformanceMode As Label
    Friend WithEvents lblSelectionTextColor As Label
    Friend WithEvents lblPrimaryTextColor As Label
    Friend WithEvents txtSelectionTextColor As TextBox
    Friend WithEvents txtPrimaryTextColor As TextBox
    Friend WithEvents btnSelectSelectionTextColor As ucCustomFormPictureButton
    Friend WithEvents btnSelectPrimaryTextColor As ucCustomFormPictureButton
    Friend WithEvents oColorCodeValidator As clControlValidator
    Friend WithEvents oInfoPerformanceMode As ucCustomFormPictureButton
    Friend WithEvents oInfoTextSelection As ucCustomFormPictureButton
    Friend WithEvents oInfoSelectionColor As ucCustomFormPictureButton
    Friend WithEvents oInfoPrimaryColor As ucCustomFormPictureButton
    Friend WithEvents oInfoTextPrimary As ucCustomFormPictureButton
    Friend WithEvents chkPerformanceMode As ucCustomFormCheckBox
    Friend WithEvents oInfoHeaderBackColor As ucCustomFormPictureButton
    Friend WithEvents btnSelectHeaderBackColor As ucCustomFormPictureButton
    Friend WithEvents lblHeaderBackColor As Label
    Friend WithEvents txtHeaderBackColor As TextBox
    Friend WithEvents frmActions As ucGroupBox
End Class
