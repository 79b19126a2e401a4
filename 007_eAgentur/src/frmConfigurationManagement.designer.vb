Partial Class frmConfigurationManagement
    Inherits frmManagedForm

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfigurationManagement))
        Me.lblLastCommit = New System.Windows.Forms.Label()
        Me.txtLastCommit = New eAgentur.ucCustomFormTextBox()
        Me.lvSystemChanges = New eAgentur.ucCustomDataGridView()
        Me.btGetChanges = New eAgentur.ucCustomFormButton()
        Me.btApplyChanges = New eAgentur.ucCustomFormButton()
        Me.btSubmitChanges = New eAgentur.ucCustomFormButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btCheckAll = New eAgentur.ucCustomFormButton()
        Me.btUncheckAll = New eAgentur.ucCustomFormButton()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtCommitMessage = New eAgentur.ucCustomFormTextBox()
        Me.lblCommitMessage = New System.Windows.Forms.Label()
        Me.groupCommit = New eAgentur.ucGroupBox()
        Me.chkPushRenames = New eAgentur.ucCustomFormCheckBox()
        Me.chkDeleteServer = New eAgentur.ucCustomFormCheckBox()
        Me.btRemoveEmptyFieldsFromRepository = New eAgentur.ucCustomFormButton()
        Me.groupPull = New eAgentur.ucGroupBox()
        Me.ShowCurrentApply = New eAgentur.ucCustomFormCheckBox()
        Me.AddOnWebserver = New eAgentur.ucCustomFormCheckBox()
        Me.btDiff = New eAgentur.ucCustomFormButton()
        Me.SearchSystemItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.SearchProductItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.SearchDalmeRiaItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.SearchCMSItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.SearchDataBaseItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.SearchSettingItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.Searchi18nItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.groupLocalChanges = New eAgentur.ucGroupBox()
        Me.btnRemoveDefaultForms = New eAgentur.ucCustomFormButton()
        Me.btnSetStandard = New eAgentur.ucCustomFormButton()
        Me.btnCompareStandard = New eAgentur.ucCustomFormButton()
        Me.btDeleteLokal = New eAgentur.ucCustomFormButton()
        Me.btLog = New eAgentur.ucCustomFormButton()
        Me.GroupBoxLeft = New eAgentur.ucCustomFormGroupBox()
        Me.SearchAccountingItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.chkShowRenames = New eAgentur.ucCustomFormCheckBox()
        Me.frmProgress = New eAgentur.ucCustomFormGroupBox()
        Me.ProgressBar = New eAgentur.ucSpecialProgress()
        Me.frmPowerFunctions = New eAgentur.ucGroupBox()
        Me.btnIgnoreElement = New eAgentur.ucCustomFormButton()
        Me.btRecalcFileHashes = New eAgentur.ucCustomFormButton()
        Me.btnFixWrongXMLInRepository = New eAgentur.ucCustomFormButton()
        Me.btCheckRealFileHashes = New eAgentur.ucCustomFormButton()
        Me.comboBranch = New eAgentur.ucCustomFormComboBox()
        Me.configTabs = New eAgentur.ucCustomFormTabControl()
        Me.tabSystemConfig = New System.Windows.Forms.TabPage()
        Me.tabProductConfig = New System.Windows.Forms.TabPage()
        Me.lvProductChanges = New eAgentur.ucCustomDataGridView()
        Me.tabAccountingConfig = New System.Windows.Forms.TabPage()
        Me.lvAccountingChanges = New eAgentur.ucCustomDataGridView()
        Me.tabDalmeRiaConfig = New System.Windows.Forms.TabPage()
        Me.lvDalmeRiaChanges = New eAgentur.ucCustomDataGridView()
        Me.tabDBConfig = New System.Windows.Forms.TabPage()
        Me.lvDataBaseChanges = New eAgentur.ucCustomDataGridView()
        Me.tabSettingsConfig = New System.Windows.Forms.TabPage()
        Me.lvSettingChanges = New eAgentur.ucCustomDataGridView()
        Me.tabCMSConfig = New System.Windows.Forms.TabPage()
        Me.lvCMSChanges = New eAgentur.ucCustomDataGridView()
        Me.tabi18nConfig = New System.Windows.Forms.TabPage()
        Me.lvi18nChanges = New eAgentur.ucCustomDataGridView()
        Me.tabManagement = New System.Windows.Forms.TabPage()
        Me.frmDeprecatedFields = New eAgentur.ucGroupBox()
        Me.btnDeleteBE_PaymentAccountLockFields = New eAgentur.MimevelControlsButton()
        Me.frmRefresh = New eAgentur.ucGroupBox()
        Me.btnPullRepo = New eAgentur.MimevelControlsButton()
        Me.btnRecalcHashes = New eAgentur.MimevelControlsButton()
        Me.GroupBox2 = New eAgentur.ucGroupBox()
        Me.chkCompileJavaScripts = New eAgentur.ucCustomFormCheckBox()
        Me.dgvConfigErrors = New eAgentur.ucDataGridView()
        Me.chkCompileNetScripts = New eAgentur.ucCustomFormCheckBox()
        Me.btCheckConfig = New eAgentur.ucCustomFormButton()
        Me.GroupBox1 = New eAgentur.ucGroupBox()
        Me.txtConfigManagementVersion = New eAgentur.ucCustomFormTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnUpdateConfigManagement = New eAgentur.MimevelControlsButton()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.GroubBoxRigth = New eAgentur.ucCustomFormGroupBox()
        Me.lblCommtiTo = New eAgentur.ucCustomFormLabel()
        Me.lblCommitFrom = New eAgentur.ucCustomFormLabel()
        Me.txtCommitTo = New eAgentur.ucCustomFormDateField()
        Me.txtCommitFrom = New eAgentur.ucCustomFormDateField()
        Me.btClearFilter = New eAgentur.ucCustomFormButton()
        Me.btUncheckAllCommits = New eAgentur.ucCustomFormButton()
        Me.btCheckAllCommits = New eAgentur.ucCustomFormButton()
        Me.SearchCommitItems = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.AllCommits = New eAgentur.ucCustomFormCheckBox()
        Me.GroupBoxCommitMessage = New eAgentur.ucCustomFormGroupBox()
        Me.txtCommitComment = New eAgentur.ucCustomFormTextBox()
        Me.btCheckFilesCommit = New eAgentur.ucCustomFormButton()
        Me.lvCommitFiles = New eAgentur.ucCustomDataGridView()
        Me.lvCommits = New eAgentur.ucDataGridView()
        Me.UcSplitter1 = New eAgentur.ucSplitter()
        CType(Me.lvSystemChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupCommit.SuspendLayout()
        Me.groupPull.SuspendLayout()
        Me.groupLocalChanges.SuspendLayout()
        Me.GroupBoxLeft.SuspendLayout()
        Me.frmProgress.SuspendLayout()
        Me.frmPowerFunctions.SuspendLayout()
        Me.configTabs.SuspendLayout()
        Me.tabSystemConfig.SuspendLayout()
        Me.tabProductConfig.SuspendLayout()
        CType(Me.lvProductChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabAccountingConfig.SuspendLayout()
        CType(Me.lvAccountingChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabDalmeRiaConfig.SuspendLayout()
        CType(Me.lvDalmeRiaChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabDBConfig.SuspendLayout()
        CType(Me.lvDataBaseChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabSettingsConfig.SuspendLayout()
        CType(Me.lvSettingChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabCMSConfig.SuspendLayout()
        CType(Me.lvCMSChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabi18nConfig.SuspendLayout()
        CType(Me.lvi18nChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabManagement.SuspendLayout()
        Me.frmDeprecatedFields.SuspendLayout()
        Me.frmRefresh.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.dgvConfigErrors, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroubBoxRigth.SuspendLayout()
        Me.GroupBoxCommitMessage.SuspendLayout()
        CType(Me.lvCommitFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lvCommits, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UcSplitter1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.UcSplitter1.Panel1.SuspendLayout()
        Me.UcSplitter1.Panel2.SuspendLayout()
        Me.UcSplitter1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblLastCommit
        '
        Me.lblLastCommit.AutoSize = True
        Me.lblLastCommit.Location = New System.Drawing.Point(9, 24)
        Me.lblLastCommit.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLastCommit.Name = "lblLastCommit"
        Me.lblLastCommit.Size = New System.Drawing.Size(89, 15)
        Me.lblLastCommit.TabIndex = 0
        Me.lblLastCommit.Text = "Letzter Commit"
        '
        'txtLastCommit
        '
        Me.txtLastCommit.Location = New System.Drawing.Point(106, 21)
        Me.txtLastCommit.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtLastCommit.Name = "txtLastCommit"
        Me.txtLastCommit.Size = New System.Drawing.Size(227, 23)
        Me.txtLastCommit.TabIndex = 1
        '
        'lvSystemChanges
        '
        Me.lvSystemChanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvSystemChanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvSystemChanges.ColumnHeaderTextStyle = False
        Me.lvSystemChanges.Location = New System.Drawing.Point(4, 3)
        Me.lvSystemChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvSystemChanges.Name = "lvSystemChanges"
        Me.lvSystemChanges.Size = New System.Drawing.Size(1129, 480)
        Me.lvSystemChanges.TabIndex = 2
        '
        'btGetChanges
        '
        Me.btGetChanges.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btGetChanges.Caption = ""
        Me.btGetChanges.ControlName = Nothing
        Me.btGetChanges.Location = New System.Drawing.Point(901, 19)
        Me.btGetChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btGetChanges.Name = "btGetChanges"
        Me.btGetChanges.Size = New System.Drawing.Size(34, 30)
        Me.btGetChanges.TabIndex = 3
        Me.btGetChanges.UseVisualStyleBackColor = True
        '
        'btApplyChanges
        '
        Me.btApplyChanges.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btApplyChanges.Caption = "Änderungen lokal anwenden"
        Me.btApplyChanges.ControlName = Nothing
        Me.btApplyChanges.Data = "Änderungen lokal anwenden"
        Me.btApplyChanges.Location = New System.Drawing.Point(580, 22)
        Me.btApplyChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btApplyChanges.Name = "btApplyChanges"
        Me.btApplyChanges.Size = New System.Drawing.Size(125, 48)
        Me.btApplyChanges.TabIndex = 3
        Me.btApplyChanges.Text = "Änderungen lokal anwenden"
        Me.btApplyChanges.UseVisualStyleBackColor = True
        '
        'btSubmitChanges
        '
        Me.btSubmitChanges.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btSubmitChanges.Caption = "Änderungen an Server übermitteln"
        Me.btSubmitChanges.ControlName = Nothing
        Me.btSubmitChanges.Data = "Änderungen an Server übermitteln"
        Me.btSubmitChanges.Location = New System.Drawing.Point(1007, 22)
        Me.btSubmitChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btSubmitChanges.Name = "btSubmitChanges"
        Me.btSubmitChanges.Size = New System.Drawing.Size(125, 48)
        Me.btSubmitChanges.TabIndex = 3
        Me.btSubmitChanges.Text = "Änderungen an Server übermitteln"
        Me.btSubmitChanges.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(340, 24)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 15)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Branch"
        '
        'btCheckAll
        '
        Me.btCheckAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCheckAll.Caption = ""
        Me.btCheckAll.ControlName = Nothing
        Me.btCheckAll.Location = New System.Drawing.Point(942, 19)
        Me.btCheckAll.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btCheckAll.Name = "btCheckAll"
        Me.btCheckAll.Size = New System.Drawing.Size(34, 30)
        Me.btCheckAll.TabIndex = 6
        Me.btCheckAll.UseVisualStyleBackColor = True
        '
        'btUncheckAll
        '
        Me.btUncheckAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btUncheckAll.Caption = ""
        Me.btUncheckAll.ControlName = Nothing
        Me.btUncheckAll.Location = New System.Drawing.Point(981, 19)
        Me.btUncheckAll.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btUncheckAll.Name = "btUncheckAll"
        Me.btUncheckAll.Size = New System.Drawing.Size(34, 30)
        Me.btUncheckAll.TabIndex = 7
        Me.btUncheckAll.UseVisualStyleBackColor = True
        '
        'txtCommitMessage
        '
        Me.txtCommitMessage.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCommitMessage.Location = New System.Drawing.Point(96, 22)
        Me.txtCommitMessage.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtCommitMessage.Multiline = True
        Me.txtCommitMessage.Name = "txtCommitMessage"
        Me.txtCommitMessage.Size = New System.Drawing.Size(719, 92)
        Me.txtCommitMessage.TabIndex = 9
        '
        'lblCommitMessage
        '
        Me.lblCommitMessage.AutoSize = True
        Me.lblCommitMessage.Location = New System.Drawing.Point(16, 22)
        Me.lblCommitMessage.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCommitMessage.Name = "lblCommitMessage"
        Me.lblCommitMessage.Size = New System.Drawing.Size(70, 15)
        Me.lblCommitMessage.TabIndex = 8
        Me.lblCommitMessage.Text = "Kommentar"
        '
        'groupCommit
        '
        Me.groupCommit.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right) _
            Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.groupCommit.Checked = True
        Me.groupCommit.Controls.Add(Me.chkPushRenames)
        Me.groupCommit.Controls.Add(Me.chkDeleteServer)
        Me.groupCommit.Controls.Add(Me.lblCommitMessage)
        Me.groupCommit.Controls.Add(Me.txtCommitMessage)
        Me.groupCommit.Controls.Add(Me.btSubmitChanges)
        Me.groupCommit.Location = New System.Drawing.Point(8, 574)
        Me.groupCommit.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupCommit.Name = "groupCommit"
        Me.groupCommit.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupCommit.Readonly = False
        Me.groupCommit.ShowCheckbox = False
        Me.groupCommit.Size = New System.Drawing.Size(1140, 121)
        Me.groupCommit.TabIndex = 10
        Me.groupCommit.TabStop = False
        Me.groupCommit.Text = "Änderungen an Server übermitteln"
        '
        'chkPushRenames
        '
        Me.chkPushRenames.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkPushRenames.Caption = "Namensänderungen automatisch übermitteln"
        Me.chkPushRenames.Checked = True
        Me.chkPushRenames.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPushRenames.ControlName = Nothing
        Me.chkPushRenames.Data = True
        Me.chkPushRenames.Location = New System.Drawing.Point(822, 72)
        Me.chkPushRenames.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkPushRenames.Name = "chkPushRenames"
        Me.chkPushRenames.Size = New System.Drawing.Size(310, 20)
        Me.chkPushRenames.TabIndex = 11
        Me.chkPushRenames.Text = "Namensänderungen automatisch übermitteln"
        Me.chkPushRenames.UseVisualStyleBackColor = True
        Me.chkPushRenames.Value = True
        '
        'chkDeleteServer
        '
        Me.chkDeleteServer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkDeleteServer.Caption = "Dateien am Server löschen"
        Me.chkDeleteServer.ControlName = Nothing
        Me.chkDeleteServer.Data = False
        Me.chkDeleteServer.Location = New System.Drawing.Point(822, 97)
        Me.chkDeleteServer.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkDeleteServer.Name = "chkDeleteServer"
        Me.chkDeleteServer.Size = New System.Drawing.Size(289, 20)
        Me.chkDeleteServer.TabIndex = 10
        Me.chkDeleteServer.Text = "Dateien am Server löschen"
        Me.chkDeleteServer.UseVisualStyleBackColor = True
        Me.chkDeleteServer.Value = False
        '
        'btRemoveEmptyFieldsFromRepository
        '
        Me.btRemoveEmptyFieldsFromRepository.Caption = "Leere Felder vom Repository entfernen"
        Me.btRemoveEmptyFieldsFromRepository.ControlName = Nothing
        Me.btRemoveEmptyFieldsFromRepository.Data = "Leere Felder vom Repository entfernen"
        Me.btRemoveEmptyFieldsFromRepository.Location = New System.Drawing.Point(161, 19)
        Me.btRemoveEmptyFieldsFromRepository.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btRemoveEmptyFieldsFromRepository.Name = "btRemoveEmptyFieldsFromRepository"
        Me.btRemoveEmptyFieldsFromRepository.Size = New System.Drawing.Size(145, 44)
        Me.btRemoveEmptyFieldsFromRepository.TabIndex = 20
        Me.btRemoveEmptyFieldsFromRepository.Text = "Leere Felder vom Repository entfernen"
        Me.btRemoveEmptyFieldsFromRepository.UseVisualStyleBackColor = True
        '
        'groupPull
        '
        Me.groupPull.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right) _
            Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.groupPull.Checked = True
        Me.groupPull.Controls.Add(Me.ShowCurrentApply)
        Me.groupPull.Controls.Add(Me.AddOnWebserver)
        Me.groupPull.Controls.Add(Me.btApplyChanges)
        Me.groupPull.Location = New System.Drawing.Point(435, 696)
        Me.groupPull.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupPull.Name = "groupPull"
        Me.groupPull.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupPull.Readonly = False
        Me.groupPull.ShowCheckbox = False
        Me.groupPull.Size = New System.Drawing.Size(715, 74)
        Me.groupPull.TabIndex = 11
        Me.groupPull.TabStop = False
        Me.groupPull.Text = "Änderungen vom Server lokal anwenden"
        '
        'ShowCurrentApply
        '
        Me.ShowCurrentApply.AutoSize = True
        Me.ShowCurrentApply.Caption = "Fortschritt mitverfolgen"
        Me.ShowCurrentApply.Checked = True
        Me.ShowCurrentApply.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ShowCurrentApply.ControlName = Nothing
        Me.ShowCurrentApply.Data = True
        Me.ShowCurrentApply.Location = New System.Drawing.Point(10, 48)
        Me.ShowCurrentApply.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ShowCurrentApply.Name = "ShowCurrentApply"
        Me.ShowCurrentApply.Size = New System.Drawing.Size(151, 19)
        Me.ShowCurrentApply.TabIndex = 5
        Me.ShowCurrentApply.Text = "Fortschritt mitverfolgen"
        Me.ShowCurrentApply.UseVisualStyleBackColor = True
        Me.ShowCurrentApply.Value = True
        '
        'AddOnWebserver
        '
        Me.AddOnWebserver.AutoSize = True
        Me.AddOnWebserver.Caption = "Neue Produkte am Webserver anlegen"
        Me.AddOnWebserver.ControlName = Nothing
        Me.AddOnWebserver.Data = False
        Me.AddOnWebserver.Location = New System.Drawing.Point(10, 22)
        Me.AddOnWebserver.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.AddOnWebserver.Name = "AddOnWebserver"
        Me.AddOnWebserver.Size = New System.Drawing.Size(228, 19)
        Me.AddOnWebserver.TabIndex = 4
        Me.AddOnWebserver.Text = "Neue Produkte am Webserver anlegen"
        Me.AddOnWebserver.UseVisualStyleBackColor = True
        Me.AddOnWebserver.Value = False
        Me.AddOnWebserver.Visible = False
        '
        'btDiff
        '
        Me.btDiff.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btDiff.Caption = ""
        Me.btDiff.ControlName = Nothing
        Me.btDiff.Location = New System.Drawing.Point(860, 19)
        Me.btDiff.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btDiff.Name = "btDiff"
        Me.btDiff.Size = New System.Drawing.Size(34, 30)
        Me.btDiff.TabIndex = 12
        Me.btDiff.UseVisualStyleBackColor = True
        '
        'SearchSystemItems
        '
        Me.SearchSystemItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchSystemItems.BackColor = System.Drawing.SystemColors.Window
        Me.SearchSystemItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SearchSystemItems.ControlName = Nothing
        Me.SearchSystemItems.Location = New System.Drawing.Point(1019, 21)
        Me.SearchSystemItems.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchSystemItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.SearchSystemItems.Name = "SearchSystemItems"
        Me.SearchSystemItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.SearchSystemItems.Size = New System.Drawing.Size(138, 24)
        Me.SearchSystemItems.TabIndex = 13
        '
        'SearchProductItems
        '
        Me.SearchProductItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchProductItems.BackColor = System.Drawing.SystemColors.Window
        Me.SearchProductItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SearchProductItems.ControlName = Nothing
        Me.SearchProductItems.Location = New System.Drawing.Point(1019, 21)
        Me.SearchProductItems.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchProductItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.SearchProductItems.Name = "SearchProductItems"
        Me.SearchProductItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.SearchProductItems.Size = New System.Drawing.Size(138, 24)
        Me.SearchProductItems.TabIndex = 13
        Me.SearchProductItems.Visible = False
        '
        'SearchDalmeRiaItems
        '
        Me.SearchDalmeRiaItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchDalmeRiaItems.BackColor = System.Drawing.SystemColors.Window
        Me.SearchDalmeRiaItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SearchDalmeRiaItems.ControlName = Nothing
        Me.SearchDalmeRiaItems.Location = New System.Drawing.Point(1019, 21)
        Me.SearchDalmeRiaItems.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchDalmeRiaItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.SearchDalmeRiaItems.Name = "SearchDalmeRiaItems"
        Me.SearchDalmeRiaItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.SearchDalmeRiaItems.Size = New System.Drawing.Size(138, 24)
        Me.SearchDalmeRiaItems.TabIndex = 13
        Me.SearchDalmeRiaItems.Visible = False
        '
        'SearchCMSItems
        '
        Me.SearchCMSItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchCMSItems.BackColor = System.Drawing.SystemColors.Window
        Me.SearchCMSItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SearchCMSItems.ControlName = Nothing
        Me.SearchCMSItems.Location = New System.Drawing.Point(1019, 21)
        Me.SearchCMSItems.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchCMSItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.SearchCMSItems.Name = "SearchCMSItems"
        Me.SearchCMSItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.SearchCMSItems.Size = New System.Drawing.Size(138, 24)
        Me.SearchCMSItems.TabIndex = 13
        Me.SearchCMSItems.Visible = False
        '
        'SearchDataBaseItems
        '
        Me.SearchDataBaseItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchDataBaseItems.BackColor = System.Drawing.SystemColors.Window
        Me.SearchDataBaseItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SearchDataBaseItems.ControlName = Nothing
        Me.SearchDataBaseItems.Location = New System.Drawing.Point(1019, 21)
        Me.SearchDataBaseItems.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchDataBaseItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.SearchDataBaseItems.Name = "SearchDataBaseItems"
        Me.SearchDataBaseItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.SearchDataBaseItems.Size = New System.Drawing.Size(138, 24)
        Me.SearchDataBaseItems.TabIndex = 13
        Me.SearchDataBaseItems.Visible = False
        '
        'SearchSettingItems
        '
        Me.SearchSettingItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchSettingItems.BackColor = System.Drawing.SystemColors.Window
        Me.SearchSettingItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SearchSettingItems.ControlName = Nothing
        Me.SearchSettingItems.Location = New System.Drawing.Point(1019, 21)
        Me.SearchSettingItems.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchSettingItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.SearchSettingItems.Name = "SearchSettingItems"
        Me.SearchSettingItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.SearchSettingItems.Size = New System.Drawing.Size(138, 24)
        Me.SearchSettingItems.TabIndex = 13
        Me.SearchSettingItems.Visible = False
        '
        'Searchi18nItems
        '
        Me.Searchi18nItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Searchi18nItems.BackColor = System.Drawing.SystemColors.Window
        Me.Searchi18nItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Searchi18nItems.ControlName = Nothing
        Me.Searchi18nItems.Location = New System.Drawing.Point(1019, 21)
        Me.Searchi18nItems.Margin = New System.Windows.Forms.Padding(0)
        Me.Searchi18nItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.Searchi18nItems.Name = "Searchi18nItems"
        Me.Searchi18nItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.Searchi18nItems.Size = New System.Drawing.Size(138, 24)
        Me.Searchi18nItems.TabIndex = 14
        Me.Searchi18nItems.Visible = False
        '
        'groupLocalChanges
        '
        Me.groupLocalChanges.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right) _
            Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.groupLocalChanges.Checked = True
        Me.groupLocalChanges.Controls.Add(Me.btnRemoveDefaultForms)
        Me.groupLocalChanges.Controls.Add(Me.btnSetStandard)
        Me.groupLocalChanges.Controls.Add(Me.btnCompareStandard)
        Me.groupLocalChanges.Controls.Add(Me.btDeleteLokal)
        Me.groupLocalChanges.Location = New System.Drawing.Point(435, 772)
        Me.groupLocalChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupLocalChanges.Name = "groupLocalChanges"
        Me.groupLocalChanges.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupLocalChanges.Readonly = False
        Me.groupLocalChanges.ShowCheckbox = False
        Me.groupLocalChanges.Size = New System.Drawing.Size(713, 68)
        Me.groupLocalChanges.TabIndex = 12
        Me.groupLocalChanges.TabStop = False
        Me.groupLocalChanges.Text = "Lokale Änderungen"
        '
        'btnRemoveDefaultForms
        '
        Me.btnRemoveDefaultForms.Caption = "Standard Oberflächen entfernen"
        Me.btnRemoveDefaultForms.ControlName = Nothing
        Me.btnRemoveDefaultForms.Data = "Standard Oberflächen entfernen"
        Me.btnRemoveDefaultForms.Location = New System.Drawing.Point(8, 18)
        Me.btnRemoveDefaultForms.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnRemoveDefaultForms.Name = "btnRemoveDefaultForms"
        Me.btnRemoveDefaultForms.Size = New System.Drawing.Size(145, 44)
        Me.btnRemoveDefaultForms.TabIndex = 6
        Me.btnRemoveDefaultForms.Text = "Standard Oberflächen entfernen"
        Me.btnRemoveDefaultForms.UseVisualStyleBackColor = True
        '
        'btnSetStandard
        '
        Me.btnSetStandard.Caption = "Auf Standard setzen"
        Me.btnSetStandard.ControlName = Nothing
        Me.btnSetStandard.Data = "Auf Standard setzen"
        Me.btnSetStandard.Enabled = False
        Me.btnSetStandard.Location = New System.Drawing.Point(161, 18)
        Me.btnSetStandard.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSetStandard.Name = "btnSetStandard"
        Me.btnSetStandard.Size = New System.Drawing.Size(145, 44)
        Me.btnSetStandard.TabIndex = 5
        Me.btnSetStandard.Text = "Auf Standard setzen"
        Me.btnSetStandard.UseVisualStyleBackColor = True
        '
        'btnCompareStandard
        '
        Me.btnCompareStandard.Caption = "Mit Standard vergleichen"
        Me.btnCompareStandard.ControlName = Nothing
        Me.btnCompareStandard.Data = "Mit Standard vergleichen"
        Me.btnCompareStandard.Enabled = False
        Me.btnCompareStandard.Location = New System.Drawing.Point(314, 18)
        Me.btnCompareStandard.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnCompareStandard.Name = "btnCompareStandard"
        Me.btnCompareStandard.Size = New System.Drawing.Size(125, 44)
        Me.btnCompareStandard.TabIndex = 4
        Me.btnCompareStandard.Text = "Mit Standard vergleichen"
        Me.btnCompareStandard.UseVisualStyleBackColor = True
        '
        'btDeleteLokal
        '
        Me.btDeleteLokal.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btDeleteLokal.Caption = "Daten lokal löschen"
        Me.btDeleteLokal.ControlName = Nothing
        Me.btDeleteLokal.Data = "Daten lokal löschen"
        Me.btDeleteLokal.Location = New System.Drawing.Point(580, 18)
        Me.btDeleteLokal.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btDeleteLokal.Name = "btDeleteLokal"
        Me.btDeleteLokal.Size = New System.Drawing.Size(125, 44)
        Me.btDeleteLokal.TabIndex = 3
        Me.btDeleteLokal.Text = "Daten lokal löschen"
        Me.btDeleteLokal.UseVisualStyleBackColor = True
        '
        'btLog
        '
        Me.btLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btLog.Caption = ""
        Me.btLog.ControlName = Nothing
        Me.btLog.Location = New System.Drawing.Point(324, 21)
        Me.btLog.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btLog.Name = "btLog"
        Me.btLog.Size = New System.Drawing.Size(34, 30)
        Me.btLog.TabIndex = 14
        Me.btLog.UseVisualStyleBackColor = True
        '
        'GroupBoxLeft
        '
        Me.GroupBoxLeft.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxLeft.BackColor = System.Drawing.SystemColors.Window
        Me.GroupBoxLeft.Caption = "Dateien"
        Me.GroupBoxLeft.Checked = True
        Me.GroupBoxLeft.ControlName = Nothing
        Me.GroupBoxLeft.Controls.Add(Me.SearchAccountingItems)
        Me.GroupBoxLeft.Controls.Add(Me.chkShowRenames)
        Me.GroupBoxLeft.Controls.Add(Me.frmProgress)
        Me.GroupBoxLeft.Controls.Add(Me.frmPowerFunctions)
        Me.GroupBoxLeft.Controls.Add(Me.comboBranch)
        Me.GroupBoxLeft.Controls.Add(Me.configTabs)
        Me.GroupBoxLeft.Controls.Add(Me.txtLastCommit)
        Me.GroupBoxLeft.Controls.Add(Me.lblLastCommit)
        Me.GroupBoxLeft.Controls.Add(Me.SearchSystemItems)
        Me.GroupBoxLeft.Controls.Add(Me.SearchProductItems)
        Me.GroupBoxLeft.Controls.Add(Me.SearchDalmeRiaItems)
        Me.GroupBoxLeft.Controls.Add(Me.SearchCMSItems)
        Me.GroupBoxLeft.Controls.Add(Me.SearchDataBaseItems)
        Me.GroupBoxLeft.Controls.Add(Me.SearchSettingItems)
        Me.GroupBoxLeft.Controls.Add(Me.Searchi18nItems)
        Me.GroupBoxLeft.Controls.Add(Me.btDiff)
        Me.GroupBoxLeft.Controls.Add(Me.groupLocalChanges)
        Me.GroupBoxLeft.Controls.Add(Me.btUncheckAll)
        Me.GroupBoxLeft.Controls.Add(Me.Label1)
        Me.GroupBoxLeft.Controls.Add(Me.btCheckAll)
        Me.GroupBoxLeft.Controls.Add(Me.btGetChanges)
        Me.GroupBoxLeft.Controls.Add(Me.groupPull)
        Me.GroupBoxLeft.Controls.Add(Me.groupCommit)
        Me.GroupBoxLeft.Data = True
        Me.GroupBoxLeft.Location = New System.Drawing.Point(3, 3)
        Me.GroupBoxLeft.Name = "GroupBoxLeft"
        Me.GroupBoxLeft.Readonly = False
        Me.GroupBoxLeft.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        Me.GroupBoxLeft.ShowCheckbox = False
        Me.GroupBoxLeft.Size = New System.Drawing.Size(1160, 918)
        Me.GroupBoxLeft.TabIndex = 15
        Me.GroupBoxLeft.TabStop = False
        Me.GroupBoxLeft.Text = "Dateien"
        '
        'SearchAccountingItems
        '
        Me.SearchAccountingItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchAccountingItems.BackColor = System.Drawing.SystemColors.Window
        Me.SearchAccountingItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SearchAccountingItems.ControlName = Nothing
        Me.SearchAccountingItems.Location = New System.Drawing.Point(1019, 19)
        Me.SearchAccountingItems.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchAccountingItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.SearchAccountingItems.Name = "SearchAccountingItems"
        Me.SearchAccountingItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.SearchAccountingItems.Size = New System.Drawing.Size(138, 24)
        Me.SearchAccountingItems.TabIndex = 18
        Me.SearchAccountingItems.Visible = False
        '
        'chkShowRenames
        '
        Me.chkShowRenames.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkShowRenames.Caption = "Namensänderungen anzeigen"
        Me.chkShowRenames.ControlName = Nothing
        Me.chkShowRenames.Data = False
        Me.chkShowRenames.Location = New System.Drawing.Point(670, 24)
        Me.chkShowRenames.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkShowRenames.Name = "chkShowRenames"
        Me.chkShowRenames.Size = New System.Drawing.Size(190, 20)
        Me.chkShowRenames.TabIndex = 12
        Me.chkShowRenames.Text = "Namensänderungen anzeigen"
        Me.chkShowRenames.UseVisualStyleBackColor = True
        Me.chkShowRenames.Value = False
        '
        'frmProgress
        '
        Me.frmProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.frmProgress.BackColor = System.Drawing.SystemColors.Window
        Me.frmProgress.Caption = "Aktueller Status"
        Me.frmProgress.Checked = True
        Me.frmProgress.ControlName = Nothing
        Me.frmProgress.Controls.Add(Me.ProgressBar)
        Me.frmProgress.Data = True
        Me.frmProgress.Location = New System.Drawing.Point(9, 696)
        Me.frmProgress.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmProgress.Name = "frmProgress"
        Me.frmProgress.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmProgress.Readonly = False
        Me.frmProgress.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        Me.frmProgress.ShowCheckbox = False
        Me.frmProgress.Size = New System.Drawing.Size(410, 216)
        Me.frmProgress.TabIndex = 17
        Me.frmProgress.TabStop = False
        Me.frmProgress.Text = "Aktueller Status"
        '
        'ProgressBar
        '
        Me.ProgressBar.BackColor = System.Drawing.Color.Transparent
        Me.ProgressBar.CanTerminate = True
        Me.ProgressBar.Location = New System.Drawing.Point(5, 38)
        Me.ProgressBar.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Progress = Nothing
        Me.ProgressBar.ReadOnly = False
        Me.ProgressBar.Size = New System.Drawing.Size(388, 153)
        Me.ProgressBar.StartButtonVisible = True
        Me.ProgressBar.TabIndex = 0
        '
        'frmPowerFunctions
        '
        Me.frmPowerFunctions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right) _
            Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.frmPowerFunctions.Checked = True
        Me.frmPowerFunctions.Controls.Add(Me.btnIgnoreElement)
        Me.frmPowerFunctions.Controls.Add(Me.btRecalcFileHashes)
        Me.frmPowerFunctions.Controls.Add(Me.btRemoveEmptyFieldsFromRepository)
        Me.frmPowerFunctions.Controls.Add(Me.btnFixWrongXMLInRepository)
        Me.frmPowerFunctions.Controls.Add(Me.btCheckRealFileHashes)
        Me.frmPowerFunctions.Location = New System.Drawing.Point(435, 843)
        Me.frmPowerFunctions.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmPowerFunctions.Name = "frmPowerFunctions"
        Me.frmPowerFunctions.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmPowerFunctions.Readonly = False
        Me.frmPowerFunctions.ShowCheckbox = False
        Me.frmPowerFunctions.Size = New System.Drawing.Size(713, 69)
        Me.frmPowerFunctions.TabIndex = 16
        Me.frmPowerFunctions.TabStop = False
        Me.frmPowerFunctions.Text = "Weitere Funktionen"
        '
        'btnIgnoreElement
        '
        Me.btnIgnoreElement.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnIgnoreElement.Caption = "Von der Konfiguration ausschließen"
        Me.btnIgnoreElement.ControlName = Nothing
        Me.btnIgnoreElement.Data = "Von der Konfiguration ausschließen"
        Me.btnIgnoreElement.Location = New System.Drawing.Point(8, 19)
        Me.btnIgnoreElement.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnIgnoreElement.Name = "btnIgnoreElement"
        Me.btnIgnoreElement.Size = New System.Drawing.Size(145, 44)
        Me.btnIgnoreElement.TabIndex = 7
        Me.btnIgnoreElement.Text = "Von der Konfiguration ausschließen"
        Me.btnIgnoreElement.UseVisualStyleBackColor = True
        '
        'btRecalcFileHashes
        '
        Me.btRecalcFileHashes.Caption = "FileHash neu berechnen"
        Me.btRecalcFileHashes.ControlName = Nothing
        Me.btRecalcFileHashes.Data = "FileHash neu berechnen"
        Me.btRecalcFileHashes.Location = New System.Drawing.Point(314, 19)
        Me.btRecalcFileHashes.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btRecalcFileHashes.Name = "btRecalcFileHashes"
        Me.btRecalcFileHashes.Size = New System.Drawing.Size(125, 44)
        Me.btRecalcFileHashes.TabIndex = 23
        Me.btRecalcFileHashes.Text = "FileHash neu berechnen"
        Me.btRecalcFileHashes.UseVisualStyleBackColor = True
        '
        'btnFixWrongXMLInRepository
        '
        Me.btnFixWrongXMLInRepository.Caption = "falsches XML bereinigen"
        Me.btnFixWrongXMLInRepository.ControlName = Nothing
        Me.btnFixWrongXMLInRepository.Data = "falsches XML bereinigen"
        Me.btnFixWrongXMLInRepository.Location = New System.Drawing.Point(580, 19)
        Me.btnFixWrongXMLInRepository.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnFixWrongXMLInRepository.Name = "btnFixWrongXMLInRepository"
        Me.btnFixWrongXMLInRepository.Size = New System.Drawing.Size(125, 44)
        Me.btnFixWrongXMLInRepository.TabIndex = 22
        Me.btnFixWrongXMLInRepository.Text = "falsches XML bereinigen"
        Me.btnFixWrongXMLInRepository.UseVisualStyleBackColor = True
        Me.btnFixWrongXMLInRepository.Visible = False
        '
        'btCheckRealFileHashes
        '
        Me.btCheckRealFileHashes.Caption = "Datei Hashes prüfen"
        Me.btCheckRealFileHashes.ControlName = Nothing
        Me.btCheckRealFileHashes.Data = "Datei Hashes prüfen"
        Me.btCheckRealFileHashes.Location = New System.Drawing.Point(447, 19)
        Me.btCheckRealFileHashes.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btCheckRealFileHashes.Name = "btCheckRealFileHashes"
        Me.btCheckRealFileHashes.Size = New System.Drawing.Size(125, 44)
        Me.btCheckRealFileHashes.TabIndex = 21
        Me.btCheckRealFileHashes.Text = "Datei Hashes prüfen"
        Me.btCheckRealFileHashes.UseVisualStyleBackColor = True
        '
        'comboBranch
        '
        Me.comboBranch.CategoryControlName = Nothing
        Me.comboBranch.CategoryFilterFieldID = Nothing
        Me.comboBranch.EditEntriesDelegate = Nothing
        Me.comboBranch.ItemHeight = 19
        Me.comboBranch.Location = New System.Drawing.Point(392, 21)
        Me.comboBranch.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.comboBranch.MaxDropDownItems = 30
        Me.comboBranch.Name = "comboBranch"
        Me.comboBranch.ShowAllColumnsInTextbox = False
        Me.comboBranch.Size = New System.Drawing.Size(227, 25)
        Me.comboBranch.TabIndex = 15
        Me.comboBranch.UnselectEnabled = False
        Me.comboBranch.ValidatorErrorMessage = Nothing
        Me.comboBranch.ValidatorRegEx = Nothing
        Me.comboBranch.ValidatorType = clControlValidatorType.enNone
        '
        'configTabs
        '
        Me.configTabs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.configTabs.Caption = ""
        Me.configTabs.ControlName = Nothing
        Me.configTabs.Controls.Add(Me.tabSystemConfig)
        Me.configTabs.Controls.Add(Me.tabProductConfig)
        Me.configTabs.Controls.Add(Me.tabAccountingConfig)
        Me.configTabs.Controls.Add(Me.tabDalmeRiaConfig)
        Me.configTabs.Controls.Add(Me.tabDBConfig)
        Me.configTabs.Controls.Add(Me.tabSettingsConfig)
        Me.configTabs.Controls.Add(Me.tabCMSConfig)
        Me.configTabs.Controls.Add(Me.tabi18nConfig)
        Me.configTabs.Controls.Add(Me.tabManagement)
        Me.configTabs.Data = True
        Me.configTabs.Location = New System.Drawing.Point(7, 57)
        Me.configTabs.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.configTabs.Name = "configTabs"
        Me.configTabs.SelectedIndex = 0
        Me.configTabs.Size = New System.Drawing.Size(1139, 511)
        Me.configTabs.TabIndex = 14
        '
        'tabSystemConfig
        '
        Me.tabSystemConfig.Controls.Add(Me.lvSystemChanges)
        Me.tabSystemConfig.Location = New System.Drawing.Point(1, 24)
        Me.tabSystemConfig.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabSystemConfig.Name = "tabSystemConfig"
        Me.tabSystemConfig.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabSystemConfig.Size = New System.Drawing.Size(1137, 486)
        Me.tabSystemConfig.TabIndex = 0
        Me.tabSystemConfig.Text = "System-Konfiguration"
        Me.tabSystemConfig.UseVisualStyleBackColor = True
        '
        'tabProductConfig
        '
        Me.tabProductConfig.Controls.Add(Me.lvProductChanges)
        Me.tabProductConfig.Location = New System.Drawing.Point(1, 24)
        Me.tabProductConfig.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabProductConfig.Name = "tabProductConfig"
        Me.tabProductConfig.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabProductConfig.Size = New System.Drawing.Size(1137, 486)
        Me.tabProductConfig.TabIndex = 1
        Me.tabProductConfig.Text = "Produkt-Konfiguration"
        Me.tabProductConfig.UseVisualStyleBackColor = True
        '
        'lvProductChanges
        '
        Me.lvProductChanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvProductChanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvProductChanges.ColumnHeaderTextStyle = False
        Me.lvProductChanges.Location = New System.Drawing.Point(4, 3)
        Me.lvProductChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvProductChanges.Name = "lvProductChanges"
        Me.lvProductChanges.Size = New System.Drawing.Size(1129, 480)
        Me.lvProductChanges.TabIndex = 0
        '
        'tabAccountingConfig
        '
        Me.tabAccountingConfig.Controls.Add(Me.lvAccountingChanges)
        Me.tabAccountingConfig.Location = New System.Drawing.Point(1, 24)
        Me.tabAccountingConfig.Name = "tabAccountingConfig"
        Me.tabAccountingConfig.Padding = New System.Windows.Forms.Padding(3)
        Me.tabAccountingConfig.Size = New System.Drawing.Size(1137, 486)
        Me.tabAccountingConfig.TabIndex = 8
        Me.tabAccountingConfig.Text = "Buchhaltungs-Konfiguration"
        Me.tabAccountingConfig.UseVisualStyleBackColor = True
        '
        'lvAccountingChanges
        '
        Me.lvAccountingChanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvAccountingChanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvAccountingChanges.ColumnHeaderTextStyle = False
        Me.lvAccountingChanges.ControlName = Nothing
        Me.lvAccountingChanges.Location = New System.Drawing.Point(4, 3)
        Me.lvAccountingChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvAccountingChanges.Name = "lvAccountingChanges"
        Me.lvAccountingChanges.Size = New System.Drawing.Size(1129, 480)
        Me.lvAccountingChanges.TabIndex = 1
        '
        'tabDalmeRiaConfig
        '
        Me.tabDalmeRiaConfig.Controls.Add(Me.lvDalmeRiaChanges)
        Me.tabDalmeRiaConfig.Location = New System.Drawing.Point(1, 24)
        Me.tabDalmeRiaConfig.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabDalmeRiaConfig.Name = "tabDalmeRiaConfig"
        Me.tabDalmeRiaConfig.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabDalmeRiaConfig.Size = New System.Drawing.Size(1137, 486)
        Me.tabDalmeRiaConfig.TabIndex = 2
        Me.tabDalmeRiaConfig.Text = "dalmeRia-Konfiguration"
        Me.tabDalmeRiaConfig.UseVisualStyleBackColor = True
        '
        'lvDalmeRiaChanges
        '
        Me.lvDalmeRiaChanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvDalmeRiaChanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvDalmeRiaChanges.ColumnHeaderTextStyle = False
        Me.lvDalmeRiaChanges.ControlName = Nothing
        Me.lvDalmeRiaChanges.Location = New System.Drawing.Point(4, 3)
        Me.lvDalmeRiaChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvDalmeRiaChanges.Name = "lvDalmeRiaChanges"
        Me.lvDalmeRiaChanges.Size = New System.Drawing.Size(1129, 480)
        Me.lvDalmeRiaChanges.TabIndex = 1
        '
        'tabDBConfig
        '
        Me.tabDBConfig.Controls.Add(Me.lvDataBaseChanges)
        Me.tabDBConfig.Location = New System.Drawing.Point(1, 24)
        Me.tabDBConfig.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabDBConfig.Name = "tabDBConfig"
        Me.tabDBConfig.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabDBConfig.Size = New System.Drawing.Size(1137, 486)
        Me.tabDBConfig.TabIndex = 3
        Me.tabDBConfig.Text = "DB-Konfiguration"
        Me.tabDBConfig.UseVisualStyleBackColor = True
        '
        'lvDataBaseChanges
        '
        Me.lvDataBaseChanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvDataBaseChanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvDataBaseChanges.ColumnHeaderTextStyle = False
        Me.lvDataBaseChanges.ControlName = Nothing
        Me.lvDataBaseChanges.Location = New System.Drawing.Point(4, 3)
        Me.lvDataBaseChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvDataBaseChanges.Name = "lvDataBaseChanges"
        Me.lvDataBaseChanges.Size = New System.Drawing.Size(1129, 480)
        Me.lvDataBaseChanges.TabIndex = 1
        '
        'tabSettingsConfig
        '
        Me.tabSettingsConfig.Controls.Add(Me.lvSettingChanges)
        Me.tabSettingsConfig.Location = New System.Drawing.Point(1, 24)
        Me.tabSettingsConfig.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabSettingsConfig.Name = "tabSettingsConfig"
        Me.tabSettingsConfig.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabSettingsConfig.Size = New System.Drawing.Size(1137, 486)
        Me.tabSettingsConfig.TabIndex = 4
        Me.tabSettingsConfig.Text = "Einstellungen"
        Me.tabSettingsConfig.UseVisualStyleBackColor = True
        '
        'lvSettingChanges
        '
        Me.lvSettingChanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvSettingChanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvSettingChanges.ColumnHeaderTextStyle = False
        Me.lvSettingChanges.ControlName = Nothing
        Me.lvSettingChanges.Location = New System.Drawing.Point(4, 3)
        Me.lvSettingChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvSettingChanges.Name = "lvSettingChanges"
        Me.lvSettingChanges.Size = New System.Drawing.Size(1129, 480)
        Me.lvSettingChanges.TabIndex = 1
        '
        'tabCMSConfig
        '
        Me.tabCMSConfig.Controls.Add(Me.lvCMSChanges)
        Me.tabCMSConfig.Location = New System.Drawing.Point(1, 24)
        Me.tabCMSConfig.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabCMSConfig.Name = "tabCMSConfig"
        Me.tabCMSConfig.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabCMSConfig.Size = New System.Drawing.Size(1137, 486)
        Me.tabCMSConfig.TabIndex = 5
        Me.tabCMSConfig.Text = "CMS-Konfiguration"
        Me.tabCMSConfig.UseVisualStyleBackColor = True
        '
        'lvCMSChanges
        '
        Me.lvCMSChanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvCMSChanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvCMSChanges.ColumnHeaderTextStyle = False
        Me.lvCMSChanges.ControlName = Nothing
        Me.lvCMSChanges.Location = New System.Drawing.Point(4, 3)
        Me.lvCMSChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvCMSChanges.Name = "lvCMSChanges"
        Me.lvCMSChanges.Size = New System.Drawing.Size(1129, 480)
        Me.lvCMSChanges.TabIndex = 1
        '
        'tabi18nConfig
        '
        Me.tabi18nConfig.Controls.Add(Me.lvi18nChanges)
        Me.tabi18nConfig.Location = New System.Drawing.Point(1, 24)
        Me.tabi18nConfig.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabi18nConfig.Name = "tabi18nConfig"
        Me.tabi18nConfig.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabi18nConfig.Size = New System.Drawing.Size(1137, 486)
        Me.tabi18nConfig.TabIndex = 6
        Me.tabi18nConfig.Text = "Übersetzungen"
        Me.tabi18nConfig.UseVisualStyleBackColor = True
        '
        'lvi18nChanges
        '
        Me.lvi18nChanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvi18nChanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvi18nChanges.ColumnHeaderTextStyle = False
        Me.lvi18nChanges.ControlName = Nothing
        Me.lvi18nChanges.Location = New System.Drawing.Point(4, 3)
        Me.lvi18nChanges.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvi18nChanges.Name = "lvi18nChanges"
        Me.lvi18nChanges.Size = New System.Drawing.Size(1129, 480)
        Me.lvi18nChanges.TabIndex = 2
        '
        'tabManagement
        '
        Me.tabManagement.Controls.Add(Me.frmDeprecatedFields)
        Me.tabManagement.Controls.Add(Me.frmRefresh)
        Me.tabManagement.Controls.Add(Me.GroupBox2)
        Me.tabManagement.Controls.Add(Me.GroupBox1)
        Me.tabManagement.Controls.Add(Me.lblInfo)
        Me.tabManagement.Location = New System.Drawing.Point(1, 24)
        Me.tabManagement.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabManagement.Name = "tabManagement"
        Me.tabManagement.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tabManagement.Size = New System.Drawing.Size(1137, 486)
        Me.tabManagement.TabIndex = 7
        Me.tabManagement.Text = "Übersicht"
        Me.tabManagement.UseVisualStyleBackColor = True
        '
        'frmDeprecatedFields
        '
        Me.frmDeprecatedFields.Checked = True
        Me.frmDeprecatedFields.Controls.Add(Me.btnDeleteBE_PaymentAccountLockFields)
        Me.frmDeprecatedFields.Location = New System.Drawing.Point(709, 40)
        Me.frmDeprecatedFields.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmDeprecatedFields.Name = "frmDeprecatedFields"
        Me.frmDeprecatedFields.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmDeprecatedFields.Readonly = False
        Me.frmDeprecatedFields.ShowCheckbox = False
        Me.frmDeprecatedFields.Size = New System.Drawing.Size(400, 87)
        Me.frmDeprecatedFields.TabIndex = 8
        Me.frmDeprecatedFields.TabStop = False
        Me.frmDeprecatedFields.Text = "Komfortfunktion - Nicht mehr verwendete Deprecated Felder Löschen"
        '
        'btnDeleteBE_PaymentAccountLockFields
        '
        Me.btnDeleteBE_PaymentAccountLockFields.Location = New System.Drawing.Point(7, 37)
        Me.btnDeleteBE_PaymentAccountLockFields.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnDeleteBE_PaymentAccountLockFields.Name = "btnDeleteBE_PaymentAccountLockFields"
        Me.btnDeleteBE_PaymentAccountLockFields.Size = New System.Drawing.Size(376, 38)
        Me.btnDeleteBE_PaymentAccountLockFields.TabIndex = 6
        Me.btnDeleteBE_PaymentAccountLockFields.Text = "BE_Gesperrt und BE_AuszahlungGesperrt löschen"
        Me.btnDeleteBE_PaymentAccountLockFields.UseVisualStyleBackColor = True
        '
        'frmRefresh
        '
        Me.frmRefresh.Checked = True
        Me.frmRefresh.Controls.Add(Me.btnPullRepo)
        Me.frmRefresh.Controls.Add(Me.btnRecalcHashes)
        Me.frmRefresh.Location = New System.Drawing.Point(9, 40)
        Me.frmRefresh.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmRefresh.Name = "frmRefresh"
        Me.frmRefresh.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmRefresh.Readonly = False
        Me.frmRefresh.ShowCheckbox = False
        Me.frmRefresh.Size = New System.Drawing.Size(320, 87)
        Me.frmRefresh.TabIndex = 7
        Me.frmRefresh.TabStop = False
        Me.frmRefresh.Text = "Manuelle Datenaktualisierung"
        '
        'btnPullRepo
        '
        Me.btnPullRepo.Location = New System.Drawing.Point(7, 22)
        Me.btnPullRepo.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnPullRepo.Name = "btnPullRepo"
        Me.btnPullRepo.Size = New System.Drawing.Size(301, 27)
        Me.btnPullRepo.TabIndex = 0
        Me.btnPullRepo.Text = "Server Informationen aktualisieren"
        Me.btnPullRepo.UseVisualStyleBackColor = True
        '
        'btnRecalcHashes
        '
        Me.btnRecalcHashes.Location = New System.Drawing.Point(8, 55)
        Me.btnRecalcHashes.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnRecalcHashes.Name = "btnRecalcHashes"
        Me.btnRecalcHashes.Size = New System.Drawing.Size(300, 27)
        Me.btnRecalcHashes.TabIndex = 1
        Me.btnRecalcHashes.Text = "Lokale Informationen aktualisieren"
        Me.btnRecalcHashes.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Checked = True
        Me.GroupBox2.Controls.Add(Me.chkCompileJavaScripts)
        Me.GroupBox2.Controls.Add(Me.dgvConfigErrors)
        Me.GroupBox2.Controls.Add(Me.chkCompileNetScripts)
        Me.GroupBox2.Controls.Add(Me.btCheckConfig)
        Me.GroupBox2.Location = New System.Drawing.Point(9, 129)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox2.Readonly = False
        Me.GroupBox2.ShowCheckbox = False
        Me.GroupBox2.Size = New System.Drawing.Size(558, 281)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Konsistenzprüfung der Konfiguration"
        '
        'chkCompileJavaScripts
        '
        Me.chkCompileJavaScripts.AutoSize = True
        Me.chkCompileJavaScripts.Caption = "Middleware-Scripte überprüfen"
        Me.chkCompileJavaScripts.ControlName = Nothing
        Me.chkCompileJavaScripts.Data = False
        Me.chkCompileJavaScripts.Location = New System.Drawing.Point(192, 58)
        Me.chkCompileJavaScripts.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkCompileJavaScripts.Name = "chkCompileJavaScripts"
        Me.chkCompileJavaScripts.Size = New System.Drawing.Size(191, 19)
        Me.chkCompileJavaScripts.TabIndex = 4
        Me.chkCompileJavaScripts.Text = "Middleware-Scripte überprüfen"
        Me.chkCompileJavaScripts.UseVisualStyleBackColor = True
        Me.chkCompileJavaScripts.Value = False
        '
        'dgvConfigErrors
        '
        Me.dgvConfigErrors.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvConfigErrors.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvConfigErrors.ColumnHeaderTextStyle = False
        Me.dgvConfigErrors.Location = New System.Drawing.Point(8, 85)
        Me.dgvConfigErrors.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.dgvConfigErrors.Name = "dgvConfigErrors"
        Me.dgvConfigErrors.Size = New System.Drawing.Size(538, 188)
        Me.dgvConfigErrors.TabIndex = 3
        '
        'chkCompileNetScripts
        '
        Me.chkCompileNetScripts.AutoSize = True
        Me.chkCompileNetScripts.Caption = ".NET-Scripte überprüfen"
        Me.chkCompileNetScripts.Checked = True
        Me.chkCompileNetScripts.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCompileNetScripts.ControlName = Nothing
        Me.chkCompileNetScripts.Data = True
        Me.chkCompileNetScripts.Location = New System.Drawing.Point(10, 58)
        Me.chkCompileNetScripts.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkCompileNetScripts.Name = "chkCompileNetScripts"
        Me.chkCompileNetScripts.Size = New System.Drawing.Size(154, 19)
        Me.chkCompileNetScripts.TabIndex = 2
        Me.chkCompileNetScripts.Text = ".NET-Scripte überprüfen"
        Me.chkCompileNetScripts.UseVisualStyleBackColor = True
        Me.chkCompileNetScripts.Value = True
        '
        'btCheckConfig
        '
        Me.btCheckConfig.Caption = "Konfiguration überprüfen"
        Me.btCheckConfig.ControlName = Nothing
        Me.btCheckConfig.Data = "Konfiguration überprüfen"
        Me.btCheckConfig.Location = New System.Drawing.Point(10, 23)
        Me.btCheckConfig.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btCheckConfig.Name = "btCheckConfig"
        Me.btCheckConfig.Size = New System.Drawing.Size(298, 27)
        Me.btCheckConfig.TabIndex = 0
        Me.btCheckConfig.Text = "Konfiguration überprüfen"
        Me.btCheckConfig.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Checked = True
        Me.GroupBox1.Controls.Add(Me.txtConfigManagementVersion)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.btnUpdateConfigManagement)
        Me.GroupBox1.Location = New System.Drawing.Point(337, 40)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox1.Readonly = False
        Me.GroupBox1.ShowCheckbox = False
        Me.GroupBox1.Size = New System.Drawing.Size(364, 87)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Konfigurationsmanagement-Version"
        '
        'txtConfigManagementVersion
        '
        Me.txtConfigManagementVersion.BackColor = System.Drawing.SystemColors.Control
        Me.txtConfigManagementVersion.Location = New System.Drawing.Point(84, 18)
        Me.txtConfigManagementVersion.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtConfigManagementVersion.Name = "txtConfigManagementVersion"
        Me.txtConfigManagementVersion.ReadOnly = True
        Me.txtConfigManagementVersion.Size = New System.Drawing.Size(268, 23)
        Me.txtConfigManagementVersion.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 22)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(45, 15)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Version"
        '
        'btnUpdateConfigManagement
        '
        Me.btnUpdateConfigManagement.Location = New System.Drawing.Point(7, 48)
        Me.btnUpdateConfigManagement.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnUpdateConfigManagement.Name = "btnUpdateConfigManagement"
        Me.btnUpdateConfigManagement.Size = New System.Drawing.Size(345, 27)
        Me.btnUpdateConfigManagement.TabIndex = 3
        Me.btnUpdateConfigManagement.Text = "Aktualisierung"
        Me.btnUpdateConfigManagement.UseVisualStyleBackColor = True
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Location = New System.Drawing.Point(10, 7)
        Me.lblInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(717, 30)
        Me.lblInfo.TabIndex = 2
        Me.lblInfo.Text = "In diesem Reiter können die Daten manuell aktualisiert werden." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Auch können die Daten " &
    "auf Konsistenz überprüft werden und die Version vom Konfigurationsmanagement ge" &
    "prüft/aktualisiert werden."
        '
        'GroubBoxRigth
        '
        Me.GroubBoxRigth.BackColor = System.Drawing.SystemColors.Window
        Me.GroubBoxRigth.Caption = "Historie"
        Me.GroubBoxRigth.Checked = True
        Me.GroubBoxRigth.ControlName = Nothing
        Me.GroubBoxRigth.Controls.Add(Me.lblCommtiTo)
        Me.GroubBoxRigth.Controls.Add(Me.lblCommitFrom)
        Me.GroubBoxRigth.Controls.Add(Me.txtCommitTo)
        Me.GroubBoxRigth.Controls.Add(Me.txtCommitFrom)
        Me.GroubBoxRigth.Controls.Add(Me.btClearFilter)
        Me.GroubBoxRigth.Controls.Add(Me.btUncheckAllCommits)
        Me.GroubBoxRigth.Controls.Add(Me.btCheckAllCommits)
        Me.GroubBoxRigth.Controls.Add(Me.SearchCommitItems)
        Me.GroubBoxRigth.Controls.Add(Me.AllCommits)
        Me.GroubBoxRigth.Controls.Add(Me.GroupBoxCommitMessage)
        Me.GroubBoxRigth.Controls.Add(Me.btCheckFilesCommit)
        Me.GroubBoxRigth.Controls.Add(Me.lvCommitFiles)
        Me.GroubBoxRigth.Controls.Add(Me.lvCommits)
        Me.GroubBoxRigth.Controls.Add(Me.btLog)
        Me.GroubBoxRigth.Data = True
        Me.GroubBoxRigth.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroubBoxRigth.Location = New System.Drawing.Point(0, 0)
        Me.GroubBoxRigth.Name = "GroubBoxRigth"
        Me.GroubBoxRigth.Readonly = False
        Me.GroubBoxRigth.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        Me.GroubBoxRigth.ShowCheckbox = False
        Me.GroubBoxRigth.Size = New System.Drawing.Size(599, 924)
        Me.GroubBoxRigth.TabIndex = 16
        Me.GroubBoxRigth.TabStop = False
        Me.GroubBoxRigth.Text = "Historie"
        '
        'lblCommtiTo
        '
        Me.lblCommtiTo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCommtiTo.BackColor = System.Drawing.SystemColors.Window
        Me.lblCommtiTo.Caption = "bis"
        Me.lblCommtiTo.ControlName = Nothing
        Me.lblCommtiTo.Data = "bis"
        Me.lblCommtiTo.Location = New System.Drawing.Point(405, 56)
        Me.lblCommtiTo.Name = "lblCommtiTo"
        Me.lblCommtiTo.Size = New System.Drawing.Size(34, 23)
        Me.lblCommtiTo.TabIndex = 25
        Me.lblCommtiTo.Text = "bis"
        '
        'lblCommitFrom
        '
        Me.lblCommitFrom.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCommitFrom.BackColor = System.Drawing.SystemColors.Window
        Me.lblCommitFrom.Caption = "Von"
        Me.lblCommitFrom.ControlName = Nothing
        Me.lblCommitFrom.Data = "Von"
        Me.lblCommitFrom.Location = New System.Drawing.Point(247, 56)
        Me.lblCommitFrom.Name = "lblCommitFrom"
        Me.lblCommitFrom.Size = New System.Drawing.Size(41, 23)
        Me.lblCommitFrom.TabIndex = 24
        Me.lblCommitFrom.Text = "Von"
        '
        'txtCommitTo
        '
        Me.txtCommitTo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCommitTo.ControlName = Nothing
        Me.txtCommitTo.Data = Nothing
        Me.txtCommitTo.DateValue = Nothing
        Me.txtCommitTo.Location = New System.Drawing.Point(443, 56)
        Me.txtCommitTo.Name = "txtCommitTo"
        Me.txtCommitTo.Size = New System.Drawing.Size(99, 21)
        Me.txtCommitTo.TabIndex = 23
        Me.txtCommitTo.ValidatingType = GetType(Date)
        Me.txtCommitTo.Value = Nothing
        Me.txtCommitTo.WithTime = True
        '
        'txtCommitFrom
        '
        Me.txtCommitFrom.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCommitFrom.ControlName = Nothing
        Me.txtCommitFrom.Data = Nothing
        Me.txtCommitFrom.DateValue = Nothing
        Me.txtCommitFrom.Location = New System.Drawing.Point(294, 56)
        Me.txtCommitFrom.Name = "txtCommitFrom"
        Me.txtCommitFrom.Size = New System.Drawing.Size(106, 21)
        Me.txtCommitFrom.TabIndex = 22
        Me.txtCommitFrom.ValidatingType = GetType(Date)
        Me.txtCommitFrom.Value = Nothing
        Me.txtCommitFrom.WithTime = True
        '
        'btClearFilter
        '
        Me.btClearFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btClearFilter.Caption = ""
        Me.btClearFilter.ControlName = Nothing
        Me.btClearFilter.Location = New System.Drawing.Point(552, 51)
        Me.btClearFilter.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btClearFilter.Name = "btClearFilter"
        Me.btClearFilter.Size = New System.Drawing.Size(34, 30)
        Me.btClearFilter.TabIndex = 21
        Me.btClearFilter.UseVisualStyleBackColor = True
        '
        'btUncheckAllCommits
        '
        Me.btUncheckAllCommits.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btUncheckAllCommits.Caption = ""
        Me.btUncheckAllCommits.ControlName = Nothing
        Me.btUncheckAllCommits.Location = New System.Drawing.Point(405, 21)
        Me.btUncheckAllCommits.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btUncheckAllCommits.Name = "btUncheckAllCommits"
        Me.btUncheckAllCommits.Size = New System.Drawing.Size(34, 30)
        Me.btUncheckAllCommits.TabIndex = 20
        Me.btUncheckAllCommits.UseVisualStyleBackColor = True
        '
        'btCheckAllCommits
        '
        Me.btCheckAllCommits.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCheckAllCommits.Caption = ""
        Me.btCheckAllCommits.ControlName = Nothing
        Me.btCheckAllCommits.Location = New System.Drawing.Point(366, 21)
        Me.btCheckAllCommits.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btCheckAllCommits.Name = "btCheckAllCommits"
        Me.btCheckAllCommits.Size = New System.Drawing.Size(34, 30)
        Me.btCheckAllCommits.TabIndex = 19
        Me.btCheckAllCommits.UseVisualStyleBackColor = True
        '
        'SearchCommitItems
        '
        Me.SearchCommitItems.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchCommitItems.BackColor = System.Drawing.SystemColors.Window
        Me.SearchCommitItems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SearchCommitItems.ControlName = Nothing
        Me.SearchCommitItems.Location = New System.Drawing.Point(443, 21)
        Me.SearchCommitItems.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchCommitItems.MinimumSize = New System.Drawing.Size(40, 22)
        Me.SearchCommitItems.Name = "SearchCommitItems"
        Me.SearchCommitItems.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.SearchCommitItems.Size = New System.Drawing.Size(147, 24)
        Me.SearchCommitItems.TabIndex = 16
        '
        'AllCommits
        '
        Me.AllCommits.AutoSize = True
        Me.AllCommits.Caption = "Alle Commits abrufen"
        Me.AllCommits.ControlName = Nothing
        Me.AllCommits.Data = False
        Me.AllCommits.Location = New System.Drawing.Point(8, 56)
        Me.AllCommits.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.AllCommits.Name = "AllCommits"
        Me.AllCommits.Size = New System.Drawing.Size(142, 19)
        Me.AllCommits.TabIndex = 19
        Me.AllCommits.Text = "Alle Commits abrufen"
        Me.AllCommits.UseVisualStyleBackColor = True
        Me.AllCommits.Value = False
        '
        'GroupBoxCommitMessage
        '
        Me.GroupBoxCommitMessage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right) _
            Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxCommitMessage.BackColor = System.Drawing.SystemColors.Window
        Me.GroupBoxCommitMessage.Caption = "Commit Kommentar"
        Me.GroupBoxCommitMessage.Checked = True
        Me.GroupBoxCommitMessage.ControlName = Nothing
        Me.GroupBoxCommitMessage.Controls.Add(Me.txtCommitComment)
        Me.GroupBoxCommitMessage.Data = True
        Me.GroupBoxCommitMessage.Location = New System.Drawing.Point(8, 635)
        Me.GroupBoxCommitMessage.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBoxCommitMessage.Name = "GroupBoxCommitMessage"
        Me.GroupBoxCommitMessage.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBoxCommitMessage.Readonly = False
        Me.GroupBoxCommitMessage.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        Me.GroupBoxCommitMessage.ShowCheckbox = False
        Me.GroupBoxCommitMessage.Size = New System.Drawing.Size(582, 115)
        Me.GroupBoxCommitMessage.TabIndex = 18
        Me.GroupBoxCommitMessage.TabStop = False
        Me.GroupBoxCommitMessage.Text = "Commit Kommentar"
        '
        'txtCommitComment
        '
        Me.txtCommitComment.BackColor = System.Drawing.SystemColors.Control
        Me.txtCommitComment.Location = New System.Drawing.Point(7, 22)
        Me.txtCommitComment.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtCommitComment.Multiline = True
        Me.txtCommitComment.Name = "txtCommitComment"
        Me.txtCommitComment.ReadOnly = True
        Me.txtCommitComment.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtCommitComment.ShowPopOut = False
        Me.txtCommitComment.ShowStamper = False
        Me.txtCommitComment.Size = New System.Drawing.Size(567, 86)
        Me.txtCommitComment.TabIndex = 17
        Me.txtCommitComment.ValidationErrorPreventsSave = mdTypes.enOnOffDefault.Off
        '
        'btCheckFilesCommit
        '
        Me.btCheckFilesCommit.Caption = "Dateien des Commits auswählen"
        Me.btCheckFilesCommit.ControlName = Nothing
        Me.btCheckFilesCommit.Data = "Dateien des Commits auswählen"
        Me.btCheckFilesCommit.Location = New System.Drawing.Point(7, 21)
        Me.btCheckFilesCommit.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btCheckFilesCommit.Name = "btCheckFilesCommit"
        Me.btCheckFilesCommit.Size = New System.Drawing.Size(220, 30)
        Me.btCheckFilesCommit.TabIndex = 16
        Me.btCheckFilesCommit.Text = "Dateien des Commits auswählen"
        Me.btCheckFilesCommit.UseVisualStyleBackColor = True
        '
        'lvCommitFiles
        '
        Me.lvCommitFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right) _
            Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.lvCommitFiles.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvCommitFiles.ColumnHeaderTextStyle = False
        Me.lvCommitFiles.ControlName = Nothing
        Me.lvCommitFiles.Location = New System.Drawing.Point(8, 757)
        Me.lvCommitFiles.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvCommitFiles.Name = "lvCommitFiles"
        Me.lvCommitFiles.Size = New System.Drawing.Size(584, 158)
        Me.lvCommitFiles.TabIndex = 15
        '
        'lvCommits
        '
        Me.lvCommits.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvCommits.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lvCommits.ColumnHeaderTextStyle = False
        Me.lvCommits.Location = New System.Drawing.Point(8, 87)
        Me.lvCommits.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lvCommits.MultiSelect = True
        Me.lvCommits.Name = "lvCommits"
        Me.lvCommits.Size = New System.Drawing.Size(582, 542)
        Me.lvCommits.TabIndex = 0
        '
        'UcSplitter1
        '
        Me.UcSplitter1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcSplitter1.Location = New System.Drawing.Point(0, 0)
        Me.UcSplitter1.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.UcSplitter1.Name = "UcSplitter1"
        Me.UcSplitter1.Orientation = System.Windows.Forms.Orientation.Vertical
        '
        'UcSplitter1.Panel1
        '
        Me.UcSplitter1.Panel1.Controls.Add(Me.GroupBoxLeft)
        Me.UcSplitter1.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.UcSplitter1.Panel1.Name = "Panel1"
        Me.UcSplitter1.Panel1.Size = New System.Drawing.Size(1169, 924)
        Me.UcSplitter1.Panel1.TabIndex = 0
        Me.UcSplitter1.Panel1Collapsed = False
        Me.UcSplitter1.Panel1MinSize = 200
        '
        'UcSplitter1.Panel2
        '
        Me.UcSplitter1.Panel2.Controls.Add(Me.GroubBoxRigth)
        Me.UcSplitter1.Panel2.Location = New System.Drawing.Point(1172, 0)
        Me.UcSplitter1.Panel2.Name = "Panel2"
        Me.UcSplitter1.Panel2.Size = New System.Drawing.Size(599, 924)
        Me.UcSplitter1.Panel2.TabIndex = 1
        Me.UcSplitter1.Panel2Collapsed = False
        Me.UcSplitter1.Panel2MinSize = 200
        Me.UcSplitter1.Size = New System.Drawing.Size(1771, 924)
        Me.UcSplitter1.SplitterMode = ucSplitter.enSplitMode.enPercentage
        Me.UcSplitter1.SplitterPercent = 66.0079R
        Me.UcSplitter1.TabIndex = 17
        '
        'frmConfigurationManagement
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1771, 924)
        Me.Controls.Add(Me.UcSplitter1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MinimumSize = New System.Drawing.Size(1771, 924)
        Me.Name = "frmConfigurationManagement"
        CType(Me.lvSystemChanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupCommit.ResumeLayout(False)
        Me.groupCommit.PerformLayout()
        Me.groupPull.ResumeLayout(False)
        Me.groupPull.PerformLayout()
        Me.groupLocalChanges.ResumeLayout(False)
        Me.GroupBoxLeft.ResumeLayout(False)
        Me.GroupBoxLeft.PerformLayout()
        Me.frmProgress.ResumeLayout(False)
        Me.frmPowerFunctions.ResumeLayout(False)
        Me.configTabs.ResumeLayout(False)
        Me.tabSystemConfig.ResumeLayout(False)
        Me.tabProductConfig.ResumeLayout(False)
        CType(Me.lvProductChanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabAccountingConfig.ResumeLayout(False)
        CType(Me.lvAccountingChanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabDalmeRiaConfig.ResumeLayout(False)
        CType(Me.lvDalmeRiaChanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabDBConfig.ResumeLayout(False)
        CType(Me.lvDataBaseChanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabSettingsConfig.ResumeLayout(False)
        CType(Me.lvSettingChanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabCMSConfig.ResumeLayout(False)
        CType(Me.lvCMSChanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabi18nConfig.ResumeLayout(False)
        CType(Me.lvi18nChanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabManagement.ResumeLayout(False)
        Me.tabManagement.PerformLayout()
        Me.frmDeprecatedFields.ResumeLayout(False)
        Me.frmRefresh.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.dgvConfigErrors, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroubBoxRigth.ResumeLayout(False)
        Me.GroubBoxRigth.PerformLayout()
        Me.GroupBoxCommitMessage.ResumeLayout(False)
        Me.GroupBoxCommitMessage.PerformLayout()
        CType(Me.lvCommitFiles, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lvCommits, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UcSplitter1.Panel1.ResumeLayout(False)
        Me.UcSplitter1.Panel2.ResumeLayout(False)
        CType(Me.UcSplitter1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UcSplitter1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
