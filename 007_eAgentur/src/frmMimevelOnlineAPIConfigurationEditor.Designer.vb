<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMimevelOnlineAPIConfigurationEditor
    Inherits frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtSettings = New ucCustomFormTextBox()
        Me.btnCancel = New MimevelControlsButton()
        Me.btnOK = New MimevelControlsButton()
        Me.btnSaveText = New MimevelControlsButton()
        Me.GroupBox1 = New ucGroupBox()
        Me.txtDesc = New ucCustomFormTextBox()
        Me.paramTabPage = New TabPage()
        Me.frmGroupSetting1 = New ucGroupBox()
        Me.txtValue1 = New ucCustomFormTextBox()
        Me.lblkey1 = New Label()
        Me.ucWebSettingsParams = New ucCustomFormTabControl()
        Me.GroupBox1.SuspendLayout()
        Me.paramTabPage.SuspendLayout()
        Me.frmGroupSetting1.SuspendLayout()
        Me.ucWebSettingsParams.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSettings
        '
        Me.txtSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSettings.Location = New System.Drawing.Point(12, 488)
        Me.txtSettings.Multiline = True
        Me.txtSettings.Name = "txtSettings"
        Me.txtSettings.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtSettings.Size = New System.Drawing.Size(735, 41)
        Me.txtSettings.TabIndex = 2
        Me.txtSettings.IsVisible = False
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(673, 534)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(592, 534)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnSaveText
        '
        Me.btnSaveText.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSaveText.Enabled = False
        Me.btnSaveText.Location = New System.Drawing.Point(12, 534)
        Me.btnSaveText.Name = "btnSaveText"
        Me.btnSaveText.Size = New System.Drawing.Size(281, 23)
        Me.btnSaveText.TabIndex = 18
        Me.btnSaveText.Text = "Text in mimevelOnlineAPIConfiguration Setting speichern"
        Me.btnSaveText.UseVisualStyleBackColor = True
        Me.btnSaveText.UseWaitCursor = True
        Me.btnSaveText.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.txtDesc)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 402)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(736, 80)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Info"
        '
        'txtDesc
        '
        Me.txtDesc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDesc.Location = New System.Drawing.Point(6, 19)
        Me.txtDesc.Multiline = True
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.ReadOnly = True
        Me.txtDesc.Size = New System.Drawing.Size(722, 55)
        Me.txtDesc.TabIndex = 0
        '
        'paramTabPage
        '
        Me.paramTabPage.AutoScroll = True
        Me.paramTabPage.BackColor = System.Drawing.SystemColors.Window
        Me.paramTabPage.Controls.Add(Me.frmGroupSetting1)
        Me.paramTabPage.Location = New System.Drawing.Point(1, 22)
        Me.paramTabPage.Name = "paramTabPage"
        Me.paramTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.paramTabPage.Size = New System.Drawing.Size(721, 364)
        Me.paramTabPage.TabIndex = 1
        Me.paramTabPage.Text = "Allgemein"
        '
        'frmGroupSetting1
        '
        Me.frmGroupSetting1.Controls.Add(Me.txtValue1)
        Me.frmGroupSetting1.Controls.Add(Me.lblkey1)
        Me.frmGroupSetting1.Location = New System.Drawing.Point(9, 6)
        Me.frmGroupSetting1.Name = "frmGroupSetting1"
        Me.frmGroupSetting1.Size = New System.Drawing.Size(706, 44)
        Me.frmGroupSetting1.TabIndex = 2
        Me.frmGroupSetting1.TabStop = False
        Me.frmGroupSetting1.Text = "GroupSetting1"
        '
        'txtValue1
        '
        Me.txtValue1.Alignment = HorizontalAlignment.Left
        Me.txtValue1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtValue1.ControlName = Nothing
        Me.txtValue1.Data = ""
        Me.txtValue1.Format = ""
        Me.txtValue1.Location = New System.Drawing.Point(270, 16)
        Me.txtValue1.Name = "txtValue1"
        Me.txtValue1.Size = New System.Drawing.Size(430, 20)
        Me.txtValue1.TabIndex = 1
        '
        'lblkey1
        '
        Me.lblkey1.AutoSize = True
        Me.lblkey1.Location = New System.Drawing.Point(8, 19)
        Me.lblkey1.Name = "lblkey1"
        Me.lblkey1.Size = New System.Drawing.Size(245, 13)
        Me.lblkey1.TabIndex = 0
        Me.lblkey1.Text = "keykeykeykeykeykeykeykeykeykeykeykeykeykey"
        '
        'ucWebSettingsParams
        '
        Me.ucWebSettingsParams.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucWebSettingsParams.Caption = ""
        Me.ucWebSettingsParams.ControlName = "ucWebSettingsParama"
        Me.ucWebSettingsParams.Controls.Add(Me.paramTabPage)
        Me.ucWebSettingsParams.Data = CObj(True)
        Me.ucWebSettingsParams.Location = New System.Drawing.Point(18, 9)
        Me.ucWebSettingsParams.Name = "ucWebSettingsParams"
        Me.ucWebSettingsParams.SelectedIndex = 0
        Me.ucWebSettingsParams.ShowHeader = True
        Me.ucWebSettingsParams.Size = New System.Drawing.Size(723, 387)
        Me.ucWebSettingsParams.TabIndex = 15
        '
        'frmMimevelOnlineAPIConfigurationEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(753, 561)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnSaveText)
        Me.Controls.Add(Me.ucWebSettingsParams)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtSettings)
        Me.Name = "frmMimevelOnlineAPIConfigurationEditor"
        Me.Text = "frmWebServerKonfigurationDialog"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.paramTabPage.ResumeLayout(False)
        Me.frmGroupSetting1.ResumeLayout(False)
        Me.frmGroupSetting1.PerformLayout()
        Me.ucWebSettingsParams.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtSettings As ucCustomFormTextBox
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnSaveText As MimevelControlsButton
    Friend WithEvents GroupBox1 As ucGroupBox
    Friend WithEvents txtDesc As ucCustomFormTextBox
    Friend WithEvents paramTabPage As TabPage
    Friend WithEvents frmGroupSetting1 As ucGroupBox
    Friend WithEvents txtValue1 As ucCustomFormTextBox
    Friend WithEvents lblkey1 As Label
    Friend WithEvents ucWebSettingsParams As ucCustomFormTabControl
End Class
