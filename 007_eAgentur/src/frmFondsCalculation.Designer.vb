Partial Class frmFondsCalculation
    Inherits frmDataPaneForm

    Private components As System.ComponentModel.IContainer

    'NOTE: Der folgende Prozeduraufruf ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist NICHT möglich.
    Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.lblCount = New System.Windows.Forms.Label()
		Me.groupSelector = New eAgentur.ucGroupBox()
		Me.pnlRightAlignedTopButtonPanel = New System.Windows.Forms.Panel()
		Me.btCalcStats = New eAgentur.MimevelControlsButton()
		Me.btImport = New eAgentur.MimevelControlsButton()
		Me.btCopyPrevPeriod = New eAgentur.MimevelControlsButton()
		Me.btCopy = New eAgentur.MimevelControlsButton()
		Me.btAddNew = New eAgentur.MimevelControlsButton()
		Me.btCopyOtherPeriod = New eAgentur.MimevelControlsButton()
		Me.btDelete = New eAgentur.MimevelControlsButton()
		Me.btExport = New eAgentur.MimevelControlsButton()
		Me.gridCalcItems = New eAgentur.ucDataGridView()
		Me.btCheckAll = New eAgentur.MimevelControlsButton()
		Me.btUncheckAll = New eAgentur.MimevelControlsButton()
		Me.btWerteEinbuchen = New eAgentur.MimevelControlsButton()
		Me.btTestFull = New eAgentur.MimevelControlsButton()
		Me.btRunAction = New eAgentur.MimevelControlsButton()
		Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
		Me.Navigator = New eAgentur.ucDateNavigator()
		Me.GroupBox3 = New eAgentur.ucGroupBox()
		Me.btStartCampaign = New eAgentur.MimevelControlsButton()
		Me.btPrintOutList = New eAgentur.MimevelControlsButton()
		Me.btPrintOutSingle = New eAgentur.MimevelControlsButton()
		Me.GroupBox2 = New eAgentur.ucGroupBox()
		Me.btnSimulatePaymentFile = New eAgentur.MimevelControlsButton()
		Me.btnDTAUS = New eAgentur.MimevelControlsButton()
		Me.GroupBox1 = New eAgentur.ucGroupBox()
		Me.btTestSingleContract = New eAgentur.MimevelControlsButton()
		Me.splitMain = New eAgentur.ucSplitter()
		Me.tabResults = New eAgentur.ucStylableTabControl()
		Me.tpValues = New System.Windows.Forms.TabPage()
		Me.btAddNewValueToolTipPanel = New System.Windows.Forms.Panel()
		Me.btAddNewValue = New eAgentur.MimevelControlsButton()
		Me.SearchValuesTextBoxControl = New eAgentur.ucTextBoxWithClearAndTimout()
		Me.gridValues = New eAgentur.ucDataGridView()
		Me.tpTransactions = New System.Windows.Forms.TabPage()
		Me.SearchTransTextBoxControl = New eAgentur.ucTextBoxWithClearAndTimout()
		Me.gridTrans = New eAgentur.ucDataGridView()
		Me.tpShareTrans = New System.Windows.Forms.TabPage()
		Me.SearchShareTransTextBoxControl = New eAgentur.ucTextBoxWithClearAndTimout()
		Me.gridShareTrans = New eAgentur.ucDataGridView()
		Me.tpReceipt = New System.Windows.Forms.TabPage()
		Me.SearchReceiptTextBoxControl = New eAgentur.ucTextBoxWithClearAndTimout()
		Me.gridReceipt = New eAgentur.ucDataGridView()
		Me.tabEvents = New System.Windows.Forms.TabPage()
		Me.SearchEventsTextBoxControl = New eAgentur.ucTextBoxWithClearAndTimout()
		Me.gridEvents = New eAgentur.ucDataGridView()
		Me.GroupBox4 = New eAgentur.ucGroupBox()
		Me.groupSelector.SuspendLayout()
		Me.pnlRightAlignedTopButtonPanel.SuspendLayout()
		CType(Me.gridCalcItems, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.GroupBox3.SuspendLayout()
		Me.GroupBox2.SuspendLayout()
		Me.GroupBox1.SuspendLayout()
		CType(Me.splitMain, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.splitMain.Panel1.SuspendLayout()
		Me.splitMain.Panel2.SuspendLayout()
		Me.splitMain.SuspendLayout()
		Me.tabResults.SuspendLayout()
		Me.tpValues.SuspendLayout()
		CType(Me.gridValues, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tpTransactions.SuspendLayout()
		CType(Me.gridTrans, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tpShareTrans.SuspendLayout()
		CType(Me.gridShareTrans, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tpReceipt.SuspendLayout()
		CType(Me.gridReceipt, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tabEvents.SuspendLayout()
		CType(Me.gridEvents, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.GroupBox4.SuspendLayout()
		Me.SuspendLayout()
		'
		'Label2
		'
		Me.Label2.BackColor = System.Drawing.SystemColors.Window
		Me.Label2.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Label2.Location = New System.Drawing.Point(8, 16)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(105, 17)
		Me.Label2.TabIndex = 18
		Me.Label2.Text = "Empfängernummer:"
		'
		'lblCount
		'
		Me.lblCount.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
		Me.lblCount.Location = New System.Drawing.Point(92, 22)
		Me.lblCount.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
		Me.lblCount.Name = "lblCount"
		Me.lblCount.Size = New System.Drawing.Size(127, 26)
		Me.lblCount.TabIndex = 45
		Me.lblCount.Text = "Hinweistexte"
		Me.lblCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'groupSelector
		'
		Me.groupSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.groupSelector.Checked = True
		Me.groupSelector.Controls.Add(Me.pnlRightAlignedTopButtonPanel)
		Me.groupSelector.Controls.Add(Me.lblCount)
		Me.groupSelector.Controls.Add(Me.gridCalcItems)
		Me.groupSelector.Controls.Add(Me.btCheckAll)
		Me.groupSelector.Controls.Add(Me.btUncheckAll)
		Me.groupSelector.Location = New System.Drawing.Point(0, 0)
		Me.groupSelector.Name = "groupSelector"
		Me.groupSelector.Readonly = False
		Me.groupSelector.ShowCheckbox = False
		Me.groupSelector.Size = New System.Drawing.Size(1102, 194)
		Me.groupSelector.TabIndex = 44
		Me.groupSelector.TabStop = False
		Me.groupSelector.Text = "Berechnungen auswählen"
		'
		'pnlRightAlignedTopButtonPanel
		'
		Me.pnlRightAlignedTopButtonPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.pnlRightAlignedTopButtonPanel.Controls.Add(Me.btCalcStats)
		Me.pnlRightAlignedTopButtonPanel.Controls.Add(Me.btImport)
		Me.pnlRightAlignedTopButtonPanel.Controls.Add(Me.btCopyPrevPeriod)
		Me.pnlRightAlignedTopButtonPanel.Controls.Add(Me.btCopy)
		Me.pnlRightAlignedTopButtonPanel.Controls.Add(Me.btAddNew)
		Me.pnlRightAlignedTopButtonPanel.Controls.Add(Me.btCopyOtherPeriod)
		Me.pnlRightAlignedTopButtonPanel.Controls.Add(Me.btDelete)
		Me.pnlRightAlignedTopButtonPanel.Controls.Add(Me.btExport)
		Me.pnlRightAlignedTopButtonPanel.Location = New System.Drawing.Point(202, 20)
		Me.pnlRightAlignedTopButtonPanel.Name = "pnlRightAlignedTopButtonPanel"
		Me.pnlRightAlignedTopButtonPanel.Size = New System.Drawing.Size(894, 36)
		Me.pnlRightAlignedTopButtonPanel.TabIndex = 60
		'
		'btCalcStats
		'
		Me.btCalcStats.BackColor = System.Drawing.SystemColors.Window
		Me.btCalcStats.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btCalcStats.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.btCalcStats.Location = New System.Drawing.Point(4, 1)
		Me.btCalcStats.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btCalcStats.Name = "btCalcStats"
		Me.btCalcStats.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCalcStats.Size = New System.Drawing.Size(215, 29)
		Me.btCalcStats.TabIndex = 56
		Me.btCalcStats.Text = "berechnete Summen anzeigen"
		Me.btCalcStats.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.btCalcStats.UseVisualStyleBackColor = True
		'
		'btImport
		'
		Me.btImport.BackColor = System.Drawing.SystemColors.Window
		Me.btImport.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btImport.Location = New System.Drawing.Point(703, 0)
		Me.btImport.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btImport.Name = "btImport"
		Me.btImport.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btImport.Size = New System.Drawing.Size(35, 29)
		Me.btImport.TabIndex = 59
		Me.btImport.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btImport.UseVisualStyleBackColor = True
		'
		'btCopyPrevPeriod
		'
		Me.btCopyPrevPeriod.BackColor = System.Drawing.SystemColors.Window
		Me.btCopyPrevPeriod.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btCopyPrevPeriod.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.btCopyPrevPeriod.Location = New System.Drawing.Point(455, 0)
		Me.btCopyPrevPeriod.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btCopyPrevPeriod.Name = "btCopyPrevPeriod"
		Me.btCopyPrevPeriod.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCopyPrevPeriod.Size = New System.Drawing.Size(241, 29)
		Me.btCopyPrevPeriod.TabIndex = 56
		Me.btCopyPrevPeriod.Text = "aus vorheriger Periode kopieren"
		Me.btCopyPrevPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.btCopyPrevPeriod.UseVisualStyleBackColor = True
		'
		'btCopy
		'
		Me.btCopy.BackColor = System.Drawing.SystemColors.Window
		Me.btCopy.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btCopy.Location = New System.Drawing.Point(779, 0)
		Me.btCopy.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btCopy.Name = "btCopy"
		Me.btCopy.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCopy.Size = New System.Drawing.Size(35, 29)
		Me.btCopy.TabIndex = 56
		Me.btCopy.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btCopy.UseVisualStyleBackColor = True
		'
		'btAddNew
		'
		Me.btAddNew.BackColor = System.Drawing.SystemColors.Window
		Me.btAddNew.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btAddNew.Location = New System.Drawing.Point(856, 0)
		Me.btAddNew.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btAddNew.Name = "btAddNew"
		Me.btAddNew.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btAddNew.Size = New System.Drawing.Size(35, 29)
		Me.btAddNew.TabIndex = 56
		Me.btAddNew.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btAddNew.UseVisualStyleBackColor = True
		'
		'btCopyOtherPeriod
		'
		Me.btCopyOtherPeriod.BackColor = System.Drawing.SystemColors.Window
		Me.btCopyOtherPeriod.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btCopyOtherPeriod.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.btCopyOtherPeriod.Location = New System.Drawing.Point(227, 1)
		Me.btCopyOtherPeriod.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btCopyOtherPeriod.Name = "btCopyOtherPeriod"
		Me.btCopyOtherPeriod.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCopyOtherPeriod.Size = New System.Drawing.Size(220, 29)
		Me.btCopyOtherPeriod.TabIndex = 57
		Me.btCopyOtherPeriod.Text = "in andere Periode kopieren"
		Me.btCopyOtherPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.btCopyOtherPeriod.UseVisualStyleBackColor = True
		'
		'btDelete
		'
		Me.btDelete.BackColor = System.Drawing.SystemColors.Window
		Me.btDelete.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btDelete.Location = New System.Drawing.Point(818, 0)
		Me.btDelete.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btDelete.Name = "btDelete"
		Me.btDelete.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btDelete.Size = New System.Drawing.Size(35, 29)
		Me.btDelete.TabIndex = 56
		Me.btDelete.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btDelete.UseVisualStyleBackColor = True
		'
		'btExport
		'
		Me.btExport.BackColor = System.Drawing.SystemColors.Window
		Me.btExport.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btExport.Location = New System.Drawing.Point(742, 0)
		Me.btExport.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btExport.Name = "btExport"
		Me.btExport.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btExport.Size = New System.Drawing.Size(35, 29)
		Me.btExport.TabIndex = 58
		Me.btExport.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btExport.UseVisualStyleBackColor = True
		'
		'gridCalcItems
		'
		Me.gridCalcItems.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.gridCalcItems.ColumnHeadersHeight = 24
		Me.gridCalcItems.ColumnHeaderTextStyle = False
		Me.gridCalcItems.Location = New System.Drawing.Point(6, 58)
		Me.gridCalcItems.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.gridCalcItems.MultiSelect = True
		Me.gridCalcItems.Name = "gridCalcItems"
		Me.gridCalcItems.ReadOnly = True
		Me.gridCalcItems.Size = New System.Drawing.Size(1090, 127)
		Me.gridCalcItems.TabIndex = 43
		'
		'btCheckAll
		'
		Me.btCheckAll.BackColor = System.Drawing.SystemColors.Window
		Me.btCheckAll.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btCheckAll.Location = New System.Drawing.Point(6, 20)
		Me.btCheckAll.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btCheckAll.Name = "btCheckAll"
		Me.btCheckAll.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCheckAll.Size = New System.Drawing.Size(35, 29)
		Me.btCheckAll.TabIndex = 29
		Me.btCheckAll.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btCheckAll.UseVisualStyleBackColor = True
		'
		'btUncheckAll
		'
		Me.btUncheckAll.BackColor = System.Drawing.SystemColors.Window
		Me.btUncheckAll.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btUncheckAll.Location = New System.Drawing.Point(48, 20)
		Me.btUncheckAll.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btUncheckAll.Name = "btUncheckAll"
		Me.btUncheckAll.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btUncheckAll.Size = New System.Drawing.Size(35, 29)
		Me.btUncheckAll.TabIndex = 30
		Me.btUncheckAll.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btUncheckAll.UseVisualStyleBackColor = True
		'
		'btWerteEinbuchen
		'
		Me.btWerteEinbuchen.Location = New System.Drawing.Point(7, 62)
		Me.btWerteEinbuchen.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btWerteEinbuchen.Name = "btWerteEinbuchen"
		Me.btWerteEinbuchen.Size = New System.Drawing.Size(209, 33)
		Me.btWerteEinbuchen.TabIndex = 0
		Me.btWerteEinbuchen.Text = "Werte einbuchen"
		Me.btWerteEinbuchen.UseVisualStyleBackColor = True
		'
		'btTestFull
		'
		Me.btTestFull.Location = New System.Drawing.Point(7, 22)
		Me.btTestFull.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btTestFull.Name = "btTestFull"
		Me.btTestFull.Size = New System.Drawing.Size(100, 45)
		Me.btTestFull.TabIndex = 0
		Me.btTestFull.Text = "Gesamt"
		Me.btTestFull.UseVisualStyleBackColor = True
		'
		'btRunAction
		'
		Me.btRunAction.Location = New System.Drawing.Point(7, 22)
		Me.btRunAction.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btRunAction.Name = "btRunAction"
		Me.btRunAction.Size = New System.Drawing.Size(209, 33)
		Me.btRunAction.TabIndex = 55
		Me.btRunAction.Text = "Berechnung starten"
		Me.btRunAction.UseVisualStyleBackColor = True
		'
		'Navigator
		'
		Me.Navigator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Navigator.BackColor = System.Drawing.SystemColors.AppWorkspace
		Me.Navigator.EnableInfinityButton = False
		Me.Navigator.FilterEnabled = True
		Me.Navigator.FixedIntervall = ""
		Me.Navigator.Location = New System.Drawing.Point(3, 5)
		Me.Navigator.Margin = New System.Windows.Forms.Padding(7, 9, 7, 9)
		Me.Navigator.MinimumSize = New System.Drawing.Size(467, 27)
		Me.Navigator.Name = "Navigator"
		Me.Navigator.RunsOnTerms = True
		Me.Navigator.Size = New System.Drawing.Size(1102, 27)
		Me.Navigator.SlaveNavigator = Nothing
		Me.Navigator.TabIndex = 64
		'
		'GroupBox3
		'
		Me.GroupBox3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.GroupBox3.Checked = True
		Me.GroupBox3.Controls.Add(Me.btStartCampaign)
		Me.GroupBox3.Controls.Add(Me.btPrintOutList)
		Me.GroupBox3.Controls.Add(Me.btPrintOutSingle)
		Me.GroupBox3.Location = New System.Drawing.Point(1115, 339)
		Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.GroupBox3.Name = "GroupBox3"
		Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.GroupBox3.Readonly = False
		Me.GroupBox3.ShowCheckbox = False
		Me.GroupBox3.Size = New System.Drawing.Size(223, 143)
		Me.GroupBox3.TabIndex = 82
		Me.GroupBox3.TabStop = False
		Me.GroupBox3.Text = "Druck und Ausgabe"
		'
		'btStartCampaign
		'
		Me.btStartCampaign.BackColor = System.Drawing.SystemColors.Window
		Me.btStartCampaign.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btStartCampaign.Location = New System.Drawing.Point(7, 21)
		Me.btStartCampaign.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btStartCampaign.Name = "btStartCampaign"
		Me.btStartCampaign.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btStartCampaign.Size = New System.Drawing.Size(209, 33)
		Me.btStartCampaign.TabIndex = 70
		Me.btStartCampaign.Text = "Kampagne öffnen"
		Me.btStartCampaign.UseVisualStyleBackColor = True
		'
		'btPrintOutList
		'
		Me.btPrintOutList.BackColor = System.Drawing.SystemColors.Window
		Me.btPrintOutList.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btPrintOutList.Location = New System.Drawing.Point(7, 61)
		Me.btPrintOutList.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btPrintOutList.Name = "btPrintOutList"
		Me.btPrintOutList.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btPrintOutList.Size = New System.Drawing.Size(209, 33)
		Me.btPrintOutList.TabIndex = 68
		Me.btPrintOutList.Text = "Listen"
		Me.btPrintOutList.UseVisualStyleBackColor = True
		'
		'btPrintOutSingle
		'
		Me.btPrintOutSingle.BackColor = System.Drawing.SystemColors.Window
		Me.btPrintOutSingle.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btPrintOutSingle.Location = New System.Drawing.Point(7, 102)
		Me.btPrintOutSingle.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btPrintOutSingle.Name = "btPrintOutSingle"
		Me.btPrintOutSingle.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btPrintOutSingle.Size = New System.Drawing.Size(209, 33)
		Me.btPrintOutSingle.TabIndex = 68
		Me.btPrintOutSingle.Text = "Belege"
		Me.btPrintOutSingle.UseVisualStyleBackColor = True
		'
		'GroupBox2
		'
		Me.GroupBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.GroupBox2.BackColor = System.Drawing.SystemColors.Window
		Me.GroupBox2.Checked = True
		Me.GroupBox2.Controls.Add(Me.btnSimulatePaymentFile)
		Me.GroupBox2.Controls.Add(Me.btnDTAUS)
		Me.GroupBox2.ForeColor = System.Drawing.SystemColors.WindowText
		Me.GroupBox2.Location = New System.Drawing.Point(1115, 228)
		Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.GroupBox2.Name = "GroupBox2"
		Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.GroupBox2.Readonly = False
		Me.GroupBox2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.GroupBox2.ShowCheckbox = False
		Me.GroupBox2.Size = New System.Drawing.Size(223, 104)
		Me.GroupBox2.TabIndex = 80
		Me.GroupBox2.TabStop = False
		Me.GroupBox2.Text = "Zahlungsverkehr"
		'
		'btnSimulatePaymentFile
		'
		Me.btnSimulatePaymentFile.BackColor = System.Drawing.SystemColors.Window
		Me.btnSimulatePaymentFile.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btnSimulatePaymentFile.Location = New System.Drawing.Point(7, 22)
		Me.btnSimulatePaymentFile.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
		Me.btnSimulatePaymentFile.Name = "btnSimulatePaymentFile"
		Me.btnSimulatePaymentFile.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnSimulatePaymentFile.Size = New System.Drawing.Size(209, 33)
		Me.btnSimulatePaymentFile.TabIndex = 26
		Me.btnSimulatePaymentFile.Text = "Zahlungsverkehr simulieren"
		Me.btnSimulatePaymentFile.UseVisualStyleBackColor = True
		'
		'btnDTAUS
		'
		Me.btnDTAUS.BackColor = System.Drawing.SystemColors.Window
		Me.btnDTAUS.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btnDTAUS.Location = New System.Drawing.Point(7, 62)
		Me.btnDTAUS.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btnDTAUS.Name = "btnDTAUS"
		Me.btnDTAUS.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnDTAUS.Size = New System.Drawing.Size(209, 33)
		Me.btnDTAUS.TabIndex = 25
		Me.btnDTAUS.Text = "Datei erstellen"
		Me.btnDTAUS.UseVisualStyleBackColor = True
		'
		'GroupBox1
		'
		Me.GroupBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.GroupBox1.BackColor = System.Drawing.SystemColors.Window
		Me.GroupBox1.Checked = True
		Me.GroupBox1.Controls.Add(Me.btRunAction)
		Me.GroupBox1.Controls.Add(Me.btWerteEinbuchen)
		Me.GroupBox1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.GroupBox1.Location = New System.Drawing.Point(1115, 38)
		Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.GroupBox1.Readonly = False
		Me.GroupBox1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.GroupBox1.ShowCheckbox = False
		Me.GroupBox1.Size = New System.Drawing.Size(223, 103)
		Me.GroupBox1.TabIndex = 81
		Me.GroupBox1.TabStop = False
		Me.GroupBox1.Text = "Berechnung"
		'
		'btTestSingleContract
		'
		Me.btTestSingleContract.Location = New System.Drawing.Point(114, 22)
		Me.btTestSingleContract.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btTestSingleContract.Name = "btTestSingleContract"
		Me.btTestSingleContract.Size = New System.Drawing.Size(100, 45)
		Me.btTestSingleContract.TabIndex = 0
		Me.btTestSingleContract.Text = "akt.Vertrag/" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Beteiligung"
		Me.btTestSingleContract.UseVisualStyleBackColor = True
		'
		'splitMain
		'
		Me.splitMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.splitMain.Location = New System.Drawing.Point(3, 38)
		Me.splitMain.Margin = New System.Windows.Forms.Padding(7, 9, 7, 9)
		Me.splitMain.Name = "splitMain"
		Me.splitMain.Orientation = System.Windows.Forms.Orientation.Horizontal
		'
		'splitMain.Panel1
		'
		Me.splitMain.Panel1.Controls.Add(Me.groupSelector)
		Me.splitMain.Panel1.Location = New System.Drawing.Point(0, 0)
		Me.splitMain.Panel1.Name = "Panel1"
		Me.splitMain.Panel1.Size = New System.Drawing.Size(1102, 194)
		Me.splitMain.Panel1.TabIndex = 0
		Me.splitMain.Panel1Collapsed = False
		Me.splitMain.Panel1MinSize = 100
		'
		'splitMain.Panel2
		'
		Me.splitMain.Panel2.Controls.Add(Me.tabResults)
		Me.splitMain.Panel2.Location = New System.Drawing.Point(0, 197)
		Me.splitMain.Panel2.Name = "Panel2"
		Me.splitMain.Panel2.Size = New System.Drawing.Size(1102, 318)
		Me.splitMain.Panel2.TabIndex = 1
		Me.splitMain.Panel2Collapsed = False
		Me.splitMain.Panel2MinSize = 100
		Me.splitMain.Size = New System.Drawing.Size(1102, 515)
		Me.splitMain.SplitterMode = ucSplitter.enSplitMode.enPercentage
		Me.splitMain.SplitterPercent = 37.6699R
		Me.splitMain.TabIndex = 83
		'
		'tabResults
		'
		Me.tabResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tabResults.Controls.Add(Me.tpValues)
		Me.tabResults.Controls.Add(Me.tpTransactions)
		Me.tabResults.Controls.Add(Me.tpShareTrans)
		Me.tabResults.Controls.Add(Me.tpReceipt)
		Me.tabResults.Controls.Add(Me.tabEvents)
		Me.tabResults.Location = New System.Drawing.Point(0, 0)
		Me.tabResults.Name = "tabResults"
		Me.tabResults.SelectedIndex = 0
		Me.tabResults.Size = New System.Drawing.Size(1102, 318)
		Me.tabResults.TabIndex = 45
		'
		'tpValues
		'
		Me.tpValues.Controls.Add(Me.btAddNewValueToolTipPanel)
		Me.tpValues.Controls.Add(Me.btAddNewValue)
		Me.tpValues.Controls.Add(Me.SearchValuesTextBoxControl)
		Me.tpValues.Controls.Add(Me.gridValues)
		Me.tpValues.Location = New System.Drawing.Point(4, 24)
		Me.tpValues.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tpValues.Name = "tpValues"
		Me.tpValues.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tpValues.Size = New System.Drawing.Size(1094, 290)
		Me.tpValues.TabIndex = 0
		Me.tpValues.Text = "Werte"
		Me.tpValues.UseVisualStyleBackColor = True
		'
		'btAddNewValueToolTipPanel
		'
		Me.btAddNewValueToolTipPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btAddNewValueToolTipPanel.Location = New System.Drawing.Point(1808, 3)
		Me.btAddNewValueToolTipPanel.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btAddNewValueToolTipPanel.Name = "btAddNewValueToolTipPanel"
		Me.btAddNewValueToolTipPanel.Size = New System.Drawing.Size(31, 31)
		Me.btAddNewValueToolTipPanel.TabIndex = 86
		'
		'btAddNewValue
		'
		Me.btAddNewValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btAddNewValue.BackColor = System.Drawing.SystemColors.Window
		Me.btAddNewValue.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btAddNewValue.Location = New System.Drawing.Point(920, 6)
		Me.btAddNewValue.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.btAddNewValue.Name = "btAddNewValue"
		Me.btAddNewValue.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btAddNewValue.Size = New System.Drawing.Size(24, 24)
		Me.btAddNewValue.TabIndex = 57
		Me.btAddNewValue.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btAddNewValue.UseVisualStyleBackColor = True
		'
		'SearchValuesTextBoxControl
		'
		Me.SearchValuesTextBoxControl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SearchValuesTextBoxControl.BackColor = System.Drawing.SystemColors.Window
		Me.SearchValuesTextBoxControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.SearchValuesTextBoxControl.ControlName = Nothing
		Me.SearchValuesTextBoxControl.Location = New System.Drawing.Point(948, 6)
		Me.SearchValuesTextBoxControl.Margin = New System.Windows.Forms.Padding(0)
		Me.SearchValuesTextBoxControl.MinimumSize = New System.Drawing.Size(40, 22)
		Me.SearchValuesTextBoxControl.Name = "SearchValuesTextBoxControl"
		Me.SearchValuesTextBoxControl.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
		Me.SearchValuesTextBoxControl.Size = New System.Drawing.Size(139, 25)
		Me.SearchValuesTextBoxControl.TabIndex = 85
		'
		'gridValues
		'
		Me.gridValues.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.gridValues.ColumnHeadersHeight = 24
		Me.gridValues.ColumnHeaderTextStyle = False
		Me.gridValues.Location = New System.Drawing.Point(8, 34)
		Me.gridValues.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.gridValues.MultiSelect = True
		Me.gridValues.Name = "gridValues"
		Me.gridValues.ReadOnly = True
		Me.gridValues.Size = New System.Drawing.Size(1078, 250)
		Me.gridValues.TabIndex = 44
		'
		'tpTransactions
		'
		Me.tpTransactions.Controls.Add(Me.SearchTransTextBoxControl)
		Me.tpTransactions.Controls.Add(Me.gridTrans)
		Me.tpTransactions.Location = New System.Drawing.Point(4, 24)
		Me.tpTransactions.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tpTransactions.Name = "tpTransactions"
		Me.tpTransactions.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tpTransactions.Size = New System.Drawing.Size(1094, 290)
		Me.tpTransactions.TabIndex = 1
		Me.tpTransactions.Text = "Buchungen"
		Me.tpTransactions.UseVisualStyleBackColor = True
		'
		'SearchTransTextBoxControl
		'
		Me.SearchTransTextBoxControl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SearchTransTextBoxControl.BackColor = System.Drawing.SystemColors.Window
		Me.SearchTransTextBoxControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.SearchTransTextBoxControl.ControlName = Nothing
		Me.SearchTransTextBoxControl.Location = New System.Drawing.Point(948, 6)
		Me.SearchTransTextBoxControl.Margin = New System.Windows.Forms.Padding(0)
		Me.SearchTransTextBoxControl.MinimumSize = New System.Drawing.Size(40, 22)
		Me.SearchTransTextBoxControl.Name = "SearchTransTextBoxControl"
		Me.SearchTransTextBoxControl.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
		Me.SearchTransTextBoxControl.Size = New System.Drawing.Size(139, 25)
		Me.SearchTransTextBoxControl.TabIndex = 86
		'
		'gridTrans
		'
		Me.gridTrans.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.gridTrans.ColumnHeadersHeight = 24
		Me.gridTrans.ColumnHeaderTextStyle = False
		Me.gridTrans.Location = New System.Drawing.Point(8, 34)
		Me.gridTrans.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.gridTrans.MultiSelect = True
		Me.gridTrans.Name = "gridTrans"
		Me.gridTrans.ReadOnly = True
		Me.gridTrans.Size = New System.Drawing.Size(1078, 250)
		Me.gridTrans.TabIndex = 45
		'
		'tpShareTrans
		'
		Me.tpShareTrans.Controls.Add(Me.SearchShareTransTextBoxControl)
		Me.tpShareTrans.Controls.Add(Me.gridShareTrans)
		Me.tpShareTrans.Location = New System.Drawing.Point(4, 24)
		Me.tpShareTrans.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tpShareTrans.Name = "tpShareTrans"
		Me.tpShareTrans.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tpShareTrans.Size = New System.Drawing.Size(1094, 290)
		Me.tpShareTrans.TabIndex = 1
		Me.tpShareTrans.Text = "Anteilsbuchungen"
		Me.tpShareTrans.UseVisualStyleBackColor = True
		'
		'SearchShareTransTextBoxControl
		'
		Me.SearchShareTransTextBoxControl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SearchShareTransTextBoxControl.BackColor = System.Drawing.SystemColors.Window
		Me.SearchShareTransTextBoxControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.SearchShareTransTextBoxControl.ControlName = Nothing
		Me.SearchShareTransTextBoxControl.Location = New System.Drawing.Point(948, 6)
		Me.SearchShareTransTextBoxControl.Margin = New System.Windows.Forms.Padding(0)
		Me.SearchShareTransTextBoxControl.MinimumSize = New System.Drawing.Size(40, 22)
		Me.SearchShareTransTextBoxControl.Name = "SearchShareTransTextBoxControl"
		Me.SearchShareTransTextBoxControl.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
		Me.SearchShareTransTextBoxControl.Size = New System.Drawing.Size(139, 25)
		Me.SearchShareTransTextBoxControl.TabIndex = 87
		'
		'gridShareTrans
		'
		Me.gridShareTrans.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.gridShareTrans.ColumnHeadersHeight = 24
		Me.gridShareTrans.ColumnHeaderTextStyle = False
		Me.gridShareTrans.Location = New System.Drawing.Point(8, 34)
		Me.gridShareTrans.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.gridShareTrans.MultiSelect = True
		Me.gridShareTrans.Name = "gridShareTrans"
		Me.gridShareTrans.ReadOnly = True
		Me.gridShareTrans.Size = New System.Drawing.Size(1078, 250)
		Me.gridShareTrans.TabIndex = 45
		'
		'tpReceipt
		'
		Me.tpReceipt.Controls.Add(Me.SearchReceiptTextBoxControl)
		Me.tpReceipt.Controls.Add(Me.gridReceipt)
		Me.tpReceipt.Location = New System.Drawing.Point(4, 24)
		Me.tpReceipt.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tpReceipt.Name = "tpReceipt"
		Me.tpReceipt.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tpReceipt.Size = New System.Drawing.Size(1094, 290)
		Me.tpReceipt.TabIndex = 1
		Me.tpReceipt.Text = "Belege"
		Me.tpReceipt.UseVisualStyleBackColor = True
		'
		'SearchReceiptTextBoxControl
		'
		Me.SearchReceiptTextBoxControl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SearchReceiptTextBoxControl.BackColor = System.Drawing.SystemColors.Window
		Me.SearchReceiptTextBoxControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.SearchReceiptTextBoxControl.ControlName = Nothing
		Me.SearchReceiptTextBoxControl.Location = New System.Drawing.Point(948, 6)
		Me.SearchReceiptTextBoxControl.Margin = New System.Windows.Forms.Padding(0)
		Me.SearchReceiptTextBoxControl.MinimumSize = New System.Drawing.Size(40, 22)
		Me.SearchReceiptTextBoxControl.Name = "SearchReceiptTextBoxControl"
		Me.SearchReceiptTextBoxControl.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
		Me.SearchReceiptTextBoxControl.Size = New System.Drawing.Size(139, 25)
		Me.SearchReceiptTextBoxControl.TabIndex = 88
		'
		'gridReceipt
		'
		Me.gridReceipt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.gridReceipt.ColumnHeadersHeight = 24
		Me.gridReceipt.ColumnHeaderTextStyle = False
		Me.gridReceipt.Location = New System.Drawing.Point(8, 34)
		Me.gridReceipt.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.gridReceipt.MultiSelect = True
		Me.gridReceipt.Name = "gridReceipt"
		Me.gridReceipt.ReadOnly = True
		Me.gridReceipt.Size = New System.Drawing.Size(1078, 250)
		Me.gridReceipt.TabIndex = 45
		'
		'tabEvents
		'
		Me.tabEvents.Controls.Add(Me.SearchEventsTextBoxControl)
		Me.tabEvents.Controls.Add(Me.gridEvents)
		Me.tabEvents.Location = New System.Drawing.Point(4, 24)
		Me.tabEvents.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tabEvents.Name = "tabEvents"
		Me.tabEvents.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.tabEvents.Size = New System.Drawing.Size(1094, 290)
		Me.tabEvents.TabIndex = 2
		Me.tabEvents.Text = "Ereignisse"
		Me.tabEvents.UseVisualStyleBackColor = True
		'
		'SearchEventsTextBoxControl
		'
		Me.SearchEventsTextBoxControl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SearchEventsTextBoxControl.BackColor = System.Drawing.SystemColors.Window
		Me.SearchEventsTextBoxControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.SearchEventsTextBoxControl.ControlName = Nothing
		Me.SearchEventsTextBoxControl.Location = New System.Drawing.Point(948, 6)
		Me.SearchEventsTextBoxControl.Margin = New System.Windows.Forms.Padding(0)
		Me.SearchEventsTextBoxControl.MinimumSize = New System.Drawing.Size(40, 22)
		Me.SearchEventsTextBoxControl.Name = "SearchEventsTextBoxControl"
		Me.SearchEventsTextBoxControl.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
		Me.SearchEventsTextBoxControl.Size = New System.Drawing.Size(139, 25)
		Me.SearchEventsTextBoxControl.TabIndex = 90
		'
		'gridEvents
		'
		Me.gridEvents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.gridEvents.ColumnHeadersHeight = 24
		Me.gridEvents.ColumnHeaderTextStyle = False
		Me.gridEvents.Location = New System.Drawing.Point(8, 34)
		Me.gridEvents.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.gridEvents.MultiSelect = True
		Me.gridEvents.Name = "gridEvents"
		Me.gridEvents.ReadOnly = True
		Me.gridEvents.Size = New System.Drawing.Size(1078, 250)
		Me.gridEvents.TabIndex = 89
		'
		'GroupBox4
		'
		Me.GroupBox4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.GroupBox4.Checked = True
		Me.GroupBox4.Controls.Add(Me.btTestFull)
		Me.GroupBox4.Controls.Add(Me.btTestSingleContract)
		Me.GroupBox4.Location = New System.Drawing.Point(1115, 148)
		Me.GroupBox4.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.GroupBox4.Name = "GroupBox4"
		Me.GroupBox4.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.GroupBox4.Readonly = False
		Me.GroupBox4.ShowCheckbox = False
		Me.GroupBox4.Size = New System.Drawing.Size(223, 74)
		Me.GroupBox4.TabIndex = 84
		Me.GroupBox4.TabStop = False
		Me.GroupBox4.Text = "Testberechnung"
		'
		'frmFondsCalculation
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(1349, 556)
		Me.Controls.Add(Me.GroupBox4)
		Me.Controls.Add(Me.splitMain)
		Me.Controls.Add(Me.GroupBox1)
		Me.Controls.Add(Me.GroupBox3)
		Me.Controls.Add(Me.GroupBox2)
		Me.Controls.Add(Me.Navigator)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.MaximizeBox = False
		Me.MinimumSize = New System.Drawing.Size(1164, 525)
		Me.Name = "frmFondsCalculation"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.groupSelector.ResumeLayout(False)
		Me.pnlRightAlignedTopButtonPanel.ResumeLayout(False)
		CType(Me.gridCalcItems, System.ComponentModel.ISupportInitialize).EndInit()
		Me.GroupBox3.ResumeLayout(False)
		Me.GroupBox2.ResumeLayout(False)
		Me.GroupBox1.ResumeLayout(False)
		Me.splitMain.Panel1.ResumeLayout(False)
		Me.splitMain.Panel2.ResumeLayout(False)
		CType(Me.splitMain, System.ComponentModel.ISupportInitialize).EndInit()
		Me.splitMain.ResumeLayout(False)
		Me.tabResults.ResumeLayout(False)
		Me.tpValues.ResumeLayout(False)
		CType(Me.gridValues, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tpTransactions.ResumeLayout(False)
		CType(Me.gridTrans, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tpShareTrans.ResumeLayout(False)
		CType(Me.gridShareTrans, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tpReceipt.ResumeLayout(False)
		CType(Me.gridReceipt, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tabEvents.ResumeLayout(False)
		CType(Me.gridEvents, System.ComponentModel.ISupportInitialize).EndInit()
		Me.GroupBox4.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
End Class
