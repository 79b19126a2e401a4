Partial Class frmBackupDB
    Inherits eAgentur.frmManagedForm

    Friend WithEvents GridBackupItems As eAgentur.ucDataGridView
    Friend WithEvents cmdBtnExecute As ucCustomFormButton
    Public WithEvents btCheckAll As MimevelControlsButton
    Public WithEvents btUnCheckAll As MimevelControlsButton
    Friend WithEvents lblInfo As Label
    Private components As System.ComponentModel.IContainer
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents txtFilter As ucCustomFormTextBox
    Friend WithEvents chkCreateContentsFile As ucCustomFormCheckBox
    Friend WithEvents grpBackupType As eAgentur.ucGroupBox
    Friend WithEvents chkTypeEncrypted As eAgentur.ucCustomFormRadioButton
    Friend WithEvents chkTypeAnonymised As eAgentur.ucCustomFormRadioButton
    Public WithEvents btCheckAllConfigTables As MimevelControlsButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents btUnCheckAllConfigTables As MimevelControlsButton
    Public WithEvents btUnCheckAllLogTables As MimevelControlsButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents btCheckAllLogTables As MimevelControlsButton
    Friend WithEvents cboConfigType As eAgentur.ucCustomFormComboBox
    Friend WithEvents cmdBtnExecute1 As ucCustomFormButton
    Friend WithEvents txtBackUpDate As ucCustomFormDateField
    Friend WithEvents cboBackupTarget As ucCustomFormComboBox
    Friend WithEvents btnAddBackUpTarget As ucCustomFormPictureButton
    Friend WithEvents txtLastBackupDate As ucCustomFormDateField
    Friend WithEvents frmPartialBackup As ucCustomFormGroupBox
    Friend WithEvents lblBackupTarget As Label
    Friend WithEvents chkLastRun As ucCustomFormRadioButton
    Friend WithEvents chkFreeTimeStamp As ucCustomFormRadioButton
    Friend WithEvents btnDeleteBackUpTarget As ucCustomFormPictureButton

    'Diese Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Protected Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.GridBackupItems = New eAgentur.ucDataGridView()
        Me.cmdBtnExecute = New ucCustomFormButton()
        Me.btCheckAll = New MimevelControlsButton()
        Me.btUnCheckAll = New MimevelControlsButton()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.txtFilter = New ucCustomFormTextBox()
        Me.chkCreateContentsFile = New ucCustomFormCheckBox()
        Me.grpBackupType = New eAgentur.ucGroupBox()
        Me.chkTypeEncrypted = New eAgentur.ucCustomFormRadioButton()
        Me.chkTypeAnonymised = New eAgentur.ucCustomFormRadioButton()
        Me.btCheckAllConfigTables = New MimevelControlsButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btUnCheckAllConfigTables = New MimevelControlsButton()
        Me.btUnCheckAllLogTables = New MimevelControlsButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btCheckAllLogTables = New MimevelControlsButton()
        Me.cboConfigType = New eAgentur.ucCustomFormComboBox()
        Me.cmdBtnExecute1 = New ucCustomFormButton()
        Me.txtBackUpDate = New ucCustomFormDateField()
        Me.cboBackupTarget = New ucCustomFormComboBox()
        Me.btnAddBackUpTarget = New ucCustomFormPictureButton()
        Me.txtLastBackupDate = New ucCustomFormDateField()
        Me.frmPartialBackup = New ucCustomFormGroupBox()
        Me.chkLastRun = New ucCustomFormRadioButton()
        Me.chkFreeTimeStamp = New ucCustomFormRadioButton()
        Me.lblBackupTarget = New System.Windows.Forms.Label()
        Me.btnDeleteBackUpTarget = New ucCustomFormPictureButton()
        CType(Me.GridBackupItems, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpBackupType.SuspendLayout()
        Me.frmPartialBackup.SuspendLayout()
        Me.SuspendLayout()
        '
        'GridBackupItems
        '
        Me.GridBackupItems.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GridBackupItems.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GridBackupItems.Location = New System.Drawing.Point(6, 34)
        Me.GridBackupItems.Name = "GridBackupItems"
        Me.GridBackupItems.Size = New System.Drawing.Size(881, 507)
        Me.GridBackupItems.TabIndex = 0
        '
        'cmdBtnExecute
        '
        Me.cmdBtnExecute.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBtnExecute.Caption = ""
        Me.cmdBtnExecute.ControlName = Nothing
        Me.cmdBtnExecute.Data = ""
        Me.cmdBtnExecute.Location = New System.Drawing.Point(893, 132)
        Me.cmdBtnExecute.Name = "cmdBtnExecute"
        Me.cmdBtnExecute.Size = New System.Drawing.Size(140, 33)
        Me.cmdBtnExecute.TabIndex = 1
        Me.cmdBtnExecute.UseVisualStyleBackColor = True
        '
        'btCheckAll
        '
        Me.btCheckAll.BackColor = System.Drawing.SystemColors.Window
        Me.btCheckAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.btCheckAll.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btCheckAll.Location = New System.Drawing.Point(35, 7)
        Me.btCheckAll.Name = "btCheckAll"
        Me.btCheckAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCheckAll.Size = New System.Drawing.Size(31, 25)
        Me.btCheckAll.TabIndex = 40
        Me.btCheckAll.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btCheckAll.UseVisualStyleBackColor = False
        '
        'btUnCheckAll
        '
        Me.btUnCheckAll.BackColor = System.Drawing.SystemColors.Window
        Me.btUnCheckAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.btUnCheckAll.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btUnCheckAll.Location = New System.Drawing.Point(72, 7)
        Me.btUnCheckAll.Name = "btUnCheckAll"
        Me.btUnCheckAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btUnCheckAll.Size = New System.Drawing.Size(31, 25)
        Me.btUnCheckAll.TabIndex = 39
        Me.btUnCheckAll.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btUnCheckAll.UseVisualStyleBackColor = False
        '
        'lblInfo
        '
        Me.lblInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfo.Location = New System.Drawing.Point(893, 168)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(140, 140)
        Me.lblInfo.TabIndex = 41
        '
        'lblFilter
        '
        Me.lblFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilter.AutoSize = True
        Me.lblFilter.Location = New System.Drawing.Point(704, 12)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(29, 13)
        Me.lblFilter.TabIndex = 42
        Me.lblFilter.Text = "Filter"
        '
        'txtFilter
        '
        Me.txtFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFilter.Location = New System.Drawing.Point(739, 9)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(163, 20)
        Me.txtFilter.TabIndex = 43
        '
        'chkCreateContentsFile
        '
        Me.chkCreateContentsFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkCreateContentsFile.AutoSize = True
        Me.chkCreateContentsFile.Location = New System.Drawing.Point(896, 106)
        Me.chkCreateContentsFile.Name = "chkCreateContentsFile"
        Me.chkCreateContentsFile.Size = New System.Drawing.Size(99, 17)
        Me.chkCreateContentsFile.TabIndex = 44
        Me.chkCreateContentsFile.Text = "mit Begleitzettel"
        Me.chkCreateContentsFile.UseVisualStyleBackColor = True
        '
        'grpBackupType
        '
        Me.grpBackupType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpBackupType.Controls.Add(Me.chkTypeEncrypted)
        Me.grpBackupType.Controls.Add(Me.chkTypeAnonymised)
        Me.grpBackupType.Location = New System.Drawing.Point(893, 35)
        Me.grpBackupType.Name = "grpBackupType"
        Me.grpBackupType.Size = New System.Drawing.Size(142, 65)
        Me.grpBackupType.TabIndex = 45
        Me.grpBackupType.TabStop = False
        Me.grpBackupType.Text = "Backup-Typ"
        '
        'chkTypeEncrypted
        '
        Me.chkTypeEncrypted.AutoSize = True
        Me.chkTypeEncrypted.Location = New System.Drawing.Point(6, 42)
        Me.chkTypeEncrypted.Name = "chkTypeEncrypted"
        Me.chkTypeEncrypted.Size = New System.Drawing.Size(86, 17)
        Me.chkTypeEncrypted.TabIndex = 1
        Me.chkTypeEncrypted.TabStop = True
        Me.chkTypeEncrypted.Text = "verschlüsselt"
        Me.chkTypeEncrypted.UseVisualStyleBackColor = True
        '
        'chkTypeAnonymised
        '
        Me.chkTypeAnonymised.AutoSize = True
        Me.chkTypeAnonymised.Checked = True
        Me.chkTypeAnonymised.Location = New System.Drawing.Point(6, 19)
        Me.chkTypeAnonymised.Name = "chkTypeAnonymised"
        Me.chkTypeAnonymised.Size = New System.Drawing.Size(83, 17)
        Me.chkTypeAnonymised.TabIndex = 0
        Me.chkTypeAnonymised.TabStop = True
        Me.chkTypeAnonymised.Text = "anonymisiert"
        Me.chkTypeAnonymised.UseVisualStyleBackColor = True
        '
        'btCheckAllConfigTables
        '
        Me.btCheckAllConfigTables.BackColor = System.Drawing.SystemColors.Window
        Me.btCheckAllConfigTables.Cursor = System.Windows.Forms.Cursors.Default
        Me.btCheckAllConfigTables.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btCheckAllConfigTables.Location = New System.Drawing.Point(368, 7)
        Me.btCheckAllConfigTables.Name = "btCheckAllConfigTables"
        Me.btCheckAllConfigTables.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCheckAllConfigTables.Size = New System.Drawing.Size(31, 25)
        Me.btCheckAllConfigTables.TabIndex = 46
        Me.btCheckAllConfigTables.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btCheckAllConfigTables.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 13)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "Alles:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(119, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(84, 13)
        Me.Label2.TabIndex = 48
        Me.Label2.Text = "Konfig-Tabellen:"
        '
        'btUnCheckAllConfigTables
        '
        Me.btUnCheckAllConfigTables.BackColor = System.Drawing.SystemColors.Window
        Me.btUnCheckAllConfigTables.Cursor = System.Windows.Forms.Cursors.Default
        Me.btUnCheckAllConfigTables.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btUnCheckAllConfigTables.Location = New System.Drawing.Point(405, 7)
        Me.btUnCheckAllConfigTables.Name = "btUnCheckAllConfigTables"
        Me.btUnCheckAllConfigTables.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btUnCheckAllConfigTables.Size = New System.Drawing.Size(31, 25)
        Me.btUnCheckAllConfigTables.TabIndex = 49
        Me.btUnCheckAllConfigTables.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btUnCheckAllConfigTables.UseVisualStyleBackColor = False
        '
        'btUnCheckAllLogTables
        '
        Me.btUnCheckAllLogTables.BackColor = System.Drawing.SystemColors.Window
        Me.btUnCheckAllLogTables.Cursor = System.Windows.Forms.Cursors.Default
        Me.btUnCheckAllLogTables.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btUnCheckAllLogTables.Location = New System.Drawing.Point(594, 7)
        Me.btUnCheckAllLogTables.Name = "btUnCheckAllLogTables"
        Me.btUnCheckAllLogTables.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btUnCheckAllLogTables.Size = New System.Drawing.Size(31, 25)
        Me.btUnCheckAllLogTables.TabIndex = 52
        Me.btUnCheckAllLogTables.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btUnCheckAllLogTables.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(442, 12)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(114, 13)
        Me.Label3.TabIndex = 51
        Me.Label3.Text = "Log/Deleted-Tabellen:"
        '
        'btCheckAllLogTables
        '
        Me.btCheckAllLogTables.BackColor = System.Drawing.SystemColors.Window
        Me.btCheckAllLogTables.Cursor = System.Windows.Forms.Cursors.Default
        Me.btCheckAllLogTables.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btCheckAllLogTables.Location = New System.Drawing.Point(557, 7)
        Me.btCheckAllLogTables.Name = "btCheckAllLogTables"
        Me.btCheckAllLogTables.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCheckAllLogTables.Size = New System.Drawing.Size(31, 25)
        Me.btCheckAllLogTables.TabIndex = 50
        Me.btCheckAllLogTables.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btCheckAllLogTables.UseVisualStyleBackColor = False
        '
        'cboConfigType
        '
        Me.cboConfigType.CategoryControlName = Nothing
        Me.cboConfigType.CategoryFilterFieldID = Nothing
        Me.cboConfigType.EditEntriesDelegate = Nothing
        Me.cboConfigType.Location = New System.Drawing.Point(209, 9)
        Me.cboConfigType.MaxDropDownItems = 30
        Me.cboConfigType.Name = "cboConfigType"
        Me.cboConfigType.ShowAllColumnsInTextbox = False
        Me.cboConfigType.Size = New System.Drawing.Size(153, 21)
        Me.cboConfigType.TabIndex = 53
        Me.cboConfigType.Tag = "enum,mdConfigurationManagement. enConfigType"
        Me.cboConfigType.UnselectEnabled = False
        Me.cboConfigType.ValidatorErrorMessage = Nothing
        Me.cboConfigType.ValidatorRegEx = Nothing
        Me.cboConfigType.ValidatorType = clControlValidatorType.enNone
        '
        'cmdBtnExecute1
        '
        Me.cmdBtnExecute1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBtnExecute1.Caption = "Inkrementelles Backup"
        Me.cmdBtnExecute1.ControlName = Nothing
        Me.cmdBtnExecute1.Data = "Inkrementelles Backup"
        Me.cmdBtnExecute1.Location = New System.Drawing.Point(3, 115)
        Me.cmdBtnExecute1.Name = "cmdBtnExecute1"
        Me.cmdBtnExecute1.Size = New System.Drawing.Size(123, 33)
        Me.cmdBtnExecute1.TabIndex = 55
        Me.cmdBtnExecute1.Text = "Inkrementelles Backup"
        Me.cmdBtnExecute1.UseVisualStyleBackColor = True
        '
        'txtBackUpDate
        '
        Me.txtBackUpDate.ControlName = Nothing
        Me.txtBackUpDate.Data = Nothing
        Me.txtBackUpDate.DateValue = Nothing
        Me.txtBackUpDate.Location = New System.Drawing.Point(6, 42)
        Me.txtBackUpDate.Name = "txtBackUpDate"
        Me.txtBackUpDate.Size = New System.Drawing.Size(130, 20)
        Me.txtBackUpDate.TabIndex = 56
        Me.txtBackUpDate.ValidatingType = GetType(Date)
        Me.txtBackUpDate.Value = Nothing
        Me.txtBackUpDate.WithTime = True
        '
        'cboBackupTarget
        '
        Me.cboBackupTarget.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboBackupTarget.CategoryControlName = Nothing
        Me.cboBackupTarget.CategoryFilterFieldID = Nothing
        Me.cboBackupTarget.EditEntriesDelegate = Nothing
        Me.cboBackupTarget.Location = New System.Drawing.Point(893, 360)
        Me.cboBackupTarget.MaxDropDownItems = 30
        Me.cboBackupTarget.Name = "cboBackupTarget"
        Me.cboBackupTarget.ShowAllColumnsInTextbox = False
        Me.cboBackupTarget.Size = New System.Drawing.Size(142, 21)
        Me.cboBackupTarget.TabIndex = 57
        Me.cboBackupTarget.UnselectEnabled = False
        Me.cboBackupTarget.ValidatorErrorMessage = Nothing
        Me.cboBackupTarget.ValidatorRegEx = Nothing
        Me.cboBackupTarget.ValidatorType = clControlValidatorType.enNone
        '
        'btnAddBackUpTarget
        '
        Me.btnAddBackUpTarget.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddBackUpTarget.Caption = ""
        Me.btnAddBackUpTarget.ControlName = Nothing
        Me.btnAddBackUpTarget.Data = ""
        Me.btnAddBackUpTarget.id = Nothing
        Me.btnAddBackUpTarget.Location = New System.Drawing.Point(893, 330)
        Me.btnAddBackUpTarget.Name = "btnAddBackUpTarget"
        Me.btnAddBackUpTarget.Picture = Nothing
        Me.btnAddBackUpTarget.Size = New System.Drawing.Size(24, 24)
        Me.btnAddBackUpTarget.TabIndex = 58
        Me.btnAddBackUpTarget.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnAddBackUpTarget.UseVisualStyleBackColor = True
        '
        'txtLastBackupDate
        '
        Me.txtLastBackupDate.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtLastBackupDate.ControlName = Nothing
        Me.txtLastBackupDate.Data = Nothing
        Me.txtLastBackupDate.DateValue = Nothing
        Me.txtLastBackupDate.Enabled = False
        Me.txtLastBackupDate.Location = New System.Drawing.Point(3, 91)
        Me.txtLastBackupDate.Name = "txtLastBackupDate"
        Me.txtLastBackupDate.ReadOnly = True
        Me.txtLastBackupDate.Size = New System.Drawing.Size(133, 20)
        Me.txtLastBackupDate.TabIndex = 60
        Me.txtLastBackupDate.ValidatingType = GetType(Date)
        Me.txtLastBackupDate.Value = Nothing
        Me.txtLastBackupDate.WithTime = True
        '
        'frmPartialBackup
        '
        Me.frmPartialBackup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmPartialBackup.BackColor = System.Drawing.SystemColors.Window
        Me.frmPartialBackup.Caption = "Inkrementelles Backup"
        Me.frmPartialBackup.Checked = True
        Me.frmPartialBackup.ControlName = Nothing
        Me.frmPartialBackup.Controls.Add(Me.cmdBtnExecute1)
        Me.frmPartialBackup.Controls.Add(Me.txtLastBackupDate)
        Me.frmPartialBackup.Controls.Add(Me.chkLastRun)
        Me.frmPartialBackup.Controls.Add(Me.chkFreeTimeStamp)
        Me.frmPartialBackup.Controls.Add(Me.txtBackUpDate)
        Me.frmPartialBackup.Data = True
        Me.frmPartialBackup.Location = New System.Drawing.Point(893, 387)
        Me.frmPartialBackup.Name = "frmPartialBackup"
        Me.frmPartialBackup.Readonly = False
        Me.frmPartialBackup.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        Me.frmPartialBackup.ShowCheckbox = False
        Me.frmPartialBackup.Size = New System.Drawing.Size(142, 154)
        Me.frmPartialBackup.TabIndex = 61
        Me.frmPartialBackup.TabStop = False
        Me.frmPartialBackup.Text = "Inkrementelles Backup"
        '
        'chkLastRun
        '
        Me.chkLastRun.AutoSize = True
        Me.chkLastRun.Checked = True
        Me.chkLastRun.Location = New System.Drawing.Point(6, 68)
        Me.chkLastRun.Name = "chkLastRun"
        Me.chkLastRun.Size = New System.Drawing.Size(101, 17)
        Me.chkLastRun.TabIndex = 2
        Me.chkLastRun.TabStop = True
        Me.chkLastRun.Text = "seit letztem Lauf"
        Me.chkLastRun.UseVisualStyleBackColor = True
        '
        'chkFreeTimeStamp
        '
        Me.chkFreeTimeStamp.AutoSize = True
        Me.chkFreeTimeStamp.Location = New System.Drawing.Point(6, 19)
        Me.chkFreeTimeStamp.Name = "chkFreeTimeStamp"
        Me.chkFreeTimeStamp.Size = New System.Drawing.Size(136, 17)
        Me.chkFreeTimeStamp.TabIndex = 2
        Me.chkFreeTimeStamp.Text = "individuelles Startdatum"
        Me.chkFreeTimeStamp.UseVisualStyleBackColor = True
        '
        'lblBackupTarget
        '
        Me.lblBackupTarget.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBackupTarget.AutoSize = True
        Me.lblBackupTarget.Location = New System.Drawing.Point(955, 336)
        Me.lblBackupTarget.Name = "lblBackupTarget"
        Me.lblBackupTarget.Size = New System.Drawing.Size(64, 13)
        Me.lblBackupTarget.TabIndex = 63
        Me.lblBackupTarget.Text = "Ziel-System"
        '
        'btnDeleteBackUpTarget
        '
        Me.btnDeleteBackUpTarget.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDeleteBackUpTarget.Caption = ""
        Me.btnDeleteBackUpTarget.ControlName = Nothing
        Me.btnDeleteBackUpTarget.Data = ""
        Me.btnDeleteBackUpTarget.id = Nothing
        Me.btnDeleteBackUpTarget.Location = New System.Drawing.Point(923, 330)
        Me.btnDeleteBackUpTarget.Name = "btnDeleteBackUpTarget"
        Me.btnDeleteBackUpTarget.Picture = Nothing
        Me.btnDeleteBackUpTarget.Size = New System.Drawing.Size(24, 24)
        Me.btnDeleteBackUpTarget.TabIndex = 64
        Me.btnDeleteBackUpTarget.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDeleteBackUpTarget.UseVisualStyleBackColor = True
        '
        'frmBackupDB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1045, 546)
        Me.Controls.Add(Me.btnDeleteBackUpTarget)
        Me.Controls.Add(Me.lblBackupTarget)
        Me.Controls.Add(Me.frmPartialBackup)
        Me.Controls.Add(Me.btnAddBackUpTarget)
        Me.Controls.Add(Me.cboBackupTarget)
        Me.Controls.Add(Me.cboConfigType)
        Me.Controls.Add(Me.btUnCheckAllLogTables)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btCheckAllLogTables)
        Me.Controls.Add(Me.btUnCheckAllConfigTables)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btCheckAllConfigTables)
        Me.Controls.Add(Me.grpBackupType)
        Me.Controls.Add(Me.chkCreateContentsFile)
        Me.Controls.Add(Me.txtFilter)
        Me.Controls.Add(Me.lblFilter)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.btCheckAll)
        Me.Controls.Add(Me.btUnCheckAll)
        Me.Controls.Add(Me.cmdBtnExecute)
        Me.Controls.Add(Me.GridBackupItems)
        Me.Name = "frmBackupDB"
        CType(Me.GridBackupItems, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpBackupType.ResumeLayout(False)
        Me.grpBackupType.PerformLayout()
        Me.frmPartialBackup.ResumeLayout(False)
        Me.frmPartialBackup.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
