Partial Class frmStapelBuchung
    Inherits eAgentur.frmManagedForm

    Private components As System.ComponentModel.IContainer

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.gridTrans = New eAgentur.ucDataGridView()
        Me.cmdResetJournalingPeriod = New MimevelControlsButton()
        Me.cmdJournalTransactions = New MimevelControlsButton()
        Me.cmdSetJournalingPeriod = New MimevelControlsButton()
        Me.cmdStorno = New MimevelControlsButton()
        Me.filter_edit_Journaled = New eAgentur.ucStapelBuchungFilterJournaled()
        Me.groupDetails = New eAgentur.ucGroupBox()
        Me.lblStorno = New System.Windows.Forms.Label()
        Me.lblDocumentNo = New System.Windows.Forms.Label()
        Me.cmdChooseObject = New MimevelControlsButton()
        Me.lblAmount = New System.Windows.Forms.Label()
        Me.lblValutaDate = New System.Windows.Forms.Label()
        Me.lblFondsID = New System.Windows.Forms.Label()
        Me.lblDocumentDate = New System.Windows.Forms.Label()
        Me.ctlFondsID = New eAgentur.ucCustomFormTextBox()
        Me.lblComment = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblAccount = New System.Windows.Forms.Label()
        Me.lblVertragsNr = New System.Windows.Forms.Label()
        Me.lblBeteiligungsNr = New System.Windows.Forms.Label()
        Me.lbHaben = New System.Windows.Forms.Label()
        Me.ctlDocumentNo = New eAgentur.ucCustomFormTextBox()
        Me.ctlCurrency = New eAgentur.ucCustomFormComboBox()
        Me.ctlValue = New eAgentur.ucCustomFormTextBox()
        Me.ctlValutaDate = New eAgentur.ucCustomFormDateField()
        Me.valValutaDate = New eAgentur.ucCustomFormValidationResult()
        Me.ctlDocumentDate = New eAgentur.ucCustomFormDateField()
        Me.valDocumentDate = New eAgentur.ucCustomFormValidationResult()
        Me.ctlComment = New eAgentur.ucCustomFormTextBox()
        Me.ctlDescription = New eAgentur.ucCustomFormTextBox()
        Me.ctlAccount = New eAgentur.ucCustomFormComboBox()
        Me.ctlVertragsNr = New eAgentur.ucCustomFormTextBox()
        Me.ctlBeteiligungsNr = New eAgentur.ucCustomFormTextBox()
        Me.ctlTargetID = New eAgentur.ucCustomFormTextBox()
        Me.ctlTargetOwner = New eAgentur.ucCustomFormTextBox()
        Me.txtAccountingTargetTargetID = New eAgentur.ucCustomFormTextBox()
        Me.txtAccountingTargetRecordCaption = New eAgentur.ucCustomFormTextBox()
        Me.ctlContraAccount = New eAgentur.ucCustomFormComboBox()
        Me.lblVAT = New System.Windows.Forms.Label()
        Me.ctlVAT = New eAgentur.ucCustomFormComboBox()
        Me.groupDetails2 = New eAgentur.ucGroupBox()
        Me.ctlIndex = New eAgentur.ucCustomFormTextBox()
        Me.lblIndex = New System.Windows.Forms.Label()
        Me.lblExportedBy = New System.Windows.Forms.Label()
        Me.ctlExportUser = New eAgentur.ucCustomFormTextBox()
        Me.lblJournaledBy = New System.Windows.Forms.Label()
        Me.ctlJournalUser = New eAgentur.ucCustomFormTextBox()
        Me.ctlExportDate = New eAgentur.ucCustomFormTextBox()
        Me.lblExportedAt = New System.Windows.Forms.Label()
        Me.lblCreatedAt = New System.Windows.Forms.Label()
        Me.lblJournaledAt = New System.Windows.Forms.Label()
        Me.lblExported = New System.Windows.Forms.Label()
        Me.lblCreated = New System.Windows.Forms.Label()
        Me.lblJournaled = New System.Windows.Forms.Label()
        Me.lblTransactionNo = New System.Windows.Forms.Label()
        Me.lblCreatedBy = New System.Windows.Forms.Label()
        Me.ctlCreatedDate = New eAgentur.ucCustomFormTextBox()
        Me.ctlJournalDate = New eAgentur.ucCustomFormTextBox()
        Me.ctlTransaction = New eAgentur.ucCustomFormTextBox()
        Me.ctlCreatedUser = New eAgentur.ucCustomFormTextBox()
        Me.cmdSave = New MimevelControlsButton()
        Me.tabMain = New eAgentur.ucStylableTabControl()
        Me.tabCreate = New System.Windows.Forms.TabPage()
        Me.groupTemplate = New eAgentur.ucGroupBox()
        Me.cmdManageTemplates = New MimevelControlsButton()
        Me.comboTemplate = New eAgentur.ucCustomFormComboBox()
        Me.filter_new_Created = New eAgentur.ucStapelBuchungFilterCreated()
        Me.cmdDeleteTransaction = New MimevelControlsButton()
        Me.cmdNewTransaction = New MimevelControlsButton()
        Me.tabEditDelete = New System.Windows.Forms.TabPage()
        Me.cmdExchangeRate = New MimevelControlsButton()
        Me.cmdNewTransaction2 = New MimevelControlsButton()
        Me.filter_edit_Transaction = New eAgentur.ucStapelBuchungFilterTransaction()
        Me.cmdDeleteTransaction2 = New MimevelControlsButton()
        Me.filter_edit_Account = New eAgentur.ucStapelBuchungFilterAccount()
        Me.filter_edit_Created = New eAgentur.ucStapelBuchungFilterCreated()
        Me.filter_edit_Description = New eAgentur.ucStapelBuchungFilterDescription()
        Me.filter_edit_Contract = New eAgentur.ucStapelBuchungFilterAccountingTarget()
        Me.filter_edit_DocumentDate = New eAgentur.ucStapelBuchungFilterDocumentDate()
        Me.filter_edit_ForeignCurrency = New eAgentur.ucStapelBuchungFilterForeignCurrency()
        Me.tabJournal = New System.Windows.Forms.TabPage()
        Me.cmdShowJournalHistory = New MimevelControlsButton()
        Me.filter_journal_Journaled = New eAgentur.ucStapelBuchungFilterJournaled()
        Me.filter_journal_Account = New eAgentur.ucStapelBuchungFilterAccount()
        Me.filter_journal_AccountType = New eAgentur.ucStapelBuchungFilterAccountType()
        Me.filter_journal_Created = New eAgentur.ucStapelBuchungFilterCreated()
        Me.filter_journal_Transaction = New eAgentur.ucStapelBuchungFilterTransaction()
        Me.filter_journal_Contract = New eAgentur.ucStapelBuchungFilterAccountingTarget()
        Me.filter_journal_DocumentDate = New eAgentur.ucStapelBuchungFilterDocumentDate()
        Me.tabExport = New System.Windows.Forms.TabPage()
        Me.filter_export_Created = New eAgentur.ucStapelBuchungFilterCreated()
        Me.filter_export_Exported = New eAgentur.ucStapelBuchungFilterExported()
        Me.filter_export_AccountType = New eAgentur.ucStapelBuchungFilterAccountType()
        Me.cmdExportTransactionsTest = New MimevelControlsButton()
        Me.cmdExportTransactions = New MimevelControlsButton()
        Me.filter_export_Contract = New eAgentur.ucStapelBuchungFilterAccountingTarget()
        Me.filter_export_Journaled = New eAgentur.ucStapelBuchungFilterJournaled()
        Me.filter_export_DocumentDate = New eAgentur.ucStapelBuchungFilterDocumentDate()
        Me.filter_export_Transaction = New eAgentur.ucStapelBuchungFilterTransaction()
        Me.groupExportOptions = New eAgentur.ucGroupBox()
        Me.radioFileDoubleLine = New eAgentur.ucCustomFormRadioButton()
        Me.radioFileSingleLine = New eAgentur.ucCustomFormRadioButton()
        Me.chkCreateExportReceipt = New eAgentur.ucCustomFormCheckBox()
        Me.BindingNavigator = New System.Windows.Forms.BindingNavigator(Me.components)
        Me.BindingNavigatorCountItem = New System.Windows.Forms.ToolStripLabel()
        Me.BindingNavigatorMoveFirstItem = New System.Windows.Forms.ToolStripButton()
        Me.BindingNavigatorMovePreviousItem = New System.Windows.Forms.ToolStripButton()
        Me.BindingNavigatorSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.BindingNavigatorPositionItem = New System.Windows.Forms.ToolStripTextBox()
        Me.BindingNavigatorSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.BindingNavigatorMoveNextItem = New System.Windows.Forms.ToolStripButton()
        Me.BindingNavigatorMoveLastItem = New System.Windows.Forms.ToolStripButton()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ctlForeignTrade = New eAgentur.ucCustomFormDateField()
        Me.ctlForeignValue = New eAgentur.ucCustomFormTextBox()
        Me.ctlForeignCurrency = New eAgentur.ucCustomFormComboBox()
        Me.ctlForeignRate = New eAgentur.ucCustomFormTextBox()
        Me.chkShowOnly1000 = New eAgentur.ucCustomFormCheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.groupForeignCurrency = New eAgentur.ucGroupBox()
        Me.ctlForeignSource = New eAgentur.ucCustomFormComboBox()
        Me.lblExchangeRateSource = New System.Windows.Forms.Label()
        Me.ctlIsForeignValue = New eAgentur.ucCustomFormCheckBox()
        Me.cmdGetExchangeRate = New MimevelControlsButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.gridTrans, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupDetails.SuspendLayout()
        Me.groupDetails2.SuspendLayout()
        Me.tabMain.SuspendLayout()
        Me.tabCreate.SuspendLayout()
        Me.groupTemplate.SuspendLayout()
        Me.tabEditDelete.SuspendLayout()
        Me.tabJournal.SuspendLayout()
        Me.tabExport.SuspendLayout()
        Me.groupExportOptions.SuspendLayout()
        CType(Me.BindingNavigator, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BindingNavigator.SuspendLayout()
        Me.groupForeignCurrency.SuspendLayout()
        Me.SuspendLayout()
        '
        'gridTrans
        '
        Me.gridTrans.AllowUserToOrderColumns = True
        Me.gridTrans.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.gridTrans.BackgroundColor = System.Drawing.SystemColors.Window
        Me.gridTrans.CheckedRows = 0
        Me.gridTrans.ColumnConfig = Nothing
        Me.gridTrans.ColumnHeadersHeight = 20
        Me.gridTrans.ColumnHeaderTextStyle = False
        Me.gridTrans.ColumnsName = Nothing
        Me.gridTrans.Location = New System.Drawing.Point(3, 309)
        Me.gridTrans.Name = "gridTrans"
        Me.gridTrans.ReadOnly = True
        Me.gridTrans.Size = New System.Drawing.Size(1451, 451)
        Me.gridTrans.TabIndex = 11
        '
        'cmdResetJournalingPeriod
        '
        Me.cmdResetJournalingPeriod.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdResetJournalingPeriod.Location = New System.Drawing.Point(1316, 40)
        Me.cmdResetJournalingPeriod.Name = "cmdResetJournalingPeriod"
        Me.cmdResetJournalingPeriod.Size = New System.Drawing.Size(120, 35)
        Me.cmdResetJournalingPeriod.TabIndex = 6
        Me.cmdResetJournalingPeriod.Text = "geschlossene Periode wieder öffnen"
        Me.cmdResetJournalingPeriod.UseVisualStyleBackColor = True
        '
        'cmdJournalTransactions
        '
        Me.cmdJournalTransactions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdJournalTransactions.Location = New System.Drawing.Point(1316, 76)
        Me.cmdJournalTransactions.Name = "cmdJournalTransactions"
        Me.cmdJournalTransactions.Size = New System.Drawing.Size(120, 35)
        Me.cmdJournalTransactions.TabIndex = 5
        Me.cmdJournalTransactions.Text = "Buchungen festschreiben"
        Me.cmdJournalTransactions.UseVisualStyleBackColor = True
        '
        'cmdSetJournalingPeriod
        '
        Me.cmdSetJournalingPeriod.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSetJournalingPeriod.Location = New System.Drawing.Point(1316, 4)
        Me.cmdSetJournalingPeriod.Name = "cmdSetJournalingPeriod"
        Me.cmdSetJournalingPeriod.Size = New System.Drawing.Size(120, 35)
        Me.cmdSetJournalingPeriod.TabIndex = 5
        Me.cmdSetJournalingPeriod.Text = "Buchungsperiode 12/2007 schließen"
        Me.cmdSetJournalingPeriod.UseVisualStyleBackColor = True
        '
        'cmdStorno
        '
        Me.cmdStorno.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdStorno.Location = New System.Drawing.Point(1316, 76)
        Me.cmdStorno.Name = "cmdStorno"
        Me.cmdStorno.Size = New System.Drawing.Size(120, 35)
        Me.cmdStorno.TabIndex = 20
        Me.cmdStorno.Text = "Storno/&Korrektur"
        Me.cmdStorno.UseVisualStyleBackColor = True
        '
        'filter_edit_Journaled
        '
        Me.filter_edit_Journaled.BackColor = System.Drawing.SystemColors.Window
        Me.filter_edit_Journaled.Checked = False
        Me.filter_edit_Journaled.Location = New System.Drawing.Point(823, 4)
        Me.filter_edit_Journaled.Name = "filter_edit_Journaled"
        Me.filter_edit_Journaled.Readonly = False
        Me.filter_edit_Journaled.ShowCheckbox = True
        Me.filter_edit_Journaled.Size = New System.Drawing.Size(158, 104)
        Me.filter_edit_Journaled.TabIndex = 16
        Me.filter_edit_Journaled.TabStop = False
        Me.filter_edit_Journaled.Text = "Festschreibung"
        '
        'groupDetails
        '
        Me.groupDetails.BackColor = System.Drawing.SystemColors.Window
        Me.groupDetails.Checked = True
        Me.groupDetails.Controls.Add(Me.lblStorno)
        Me.groupDetails.Controls.Add(Me.lblDocumentNo)
        Me.groupDetails.Controls.Add(Me.cmdChooseObject)
        Me.groupDetails.Controls.Add(Me.lblAmount)
        Me.groupDetails.Controls.Add(Me.lblValutaDate)
        Me.groupDetails.Controls.Add(Me.lblFondsID)
        Me.groupDetails.Controls.Add(Me.lblDocumentDate)
        Me.groupDetails.Controls.Add(Me.ctlFondsID)
        Me.groupDetails.Controls.Add(Me.lblComment)
        Me.groupDetails.Controls.Add(Me.lblDescription)
        Me.groupDetails.Controls.Add(Me.lblAccount)
        Me.groupDetails.Controls.Add(Me.lblVertragsNr)
        Me.groupDetails.Controls.Add(Me.lblBeteiligungsNr)
        Me.groupDetails.Controls.Add(Me.lbHaben)
        Me.groupDetails.Controls.Add(Me.ctlDocumentNo)
        Me.groupDetails.Controls.Add(Me.ctlCurrency)
        Me.groupDetails.Controls.Add(Me.ctlValue)
        Me.groupDetails.Controls.Add(Me.ctlValutaDate)
        Me.groupDetails.Controls.Add(Me.valValutaDate)
        Me.groupDetails.Controls.Add(Me.ctlDocumentDate)
        Me.groupDetails.Controls.Add(Me.valDocumentDate)
        Me.groupDetails.Controls.Add(Me.ctlComment)
        Me.groupDetails.Controls.Add(Me.ctlDescription)
        Me.groupDetails.Controls.Add(Me.ctlAccount)
        Me.groupDetails.Controls.Add(Me.ctlVertragsNr)
        Me.groupDetails.Controls.Add(Me.ctlBeteiligungsNr)
        Me.groupDetails.Controls.Add(Me.ctlTargetID)
        Me.groupDetails.Controls.Add(Me.ctlTargetOwner)
        Me.groupDetails.Controls.Add(Me.txtAccountingTargetTargetID)
        Me.groupDetails.Controls.Add(Me.txtAccountingTargetRecordCaption)
        Me.groupDetails.Controls.Add(Me.ctlContraAccount)
        Me.groupDetails.Controls.Add(Me.lblVAT)
        Me.groupDetails.Controls.Add(Me.ctlVAT)
        Me.groupDetails.Location = New System.Drawing.Point(3, 147)
        Me.groupDetails.Name = "groupDetails"
        Me.groupDetails.Readonly = False
        Me.groupDetails.ShowCheckbox = False
        Me.groupDetails.Size = New System.Drawing.Size(657, 156)
        Me.groupDetails.TabIndex = 0
        Me.groupDetails.TabStop = False
        Me.groupDetails.Text = "Buchung bearbeiten"
        '
        'lblStorno
        '
        Me.lblStorno.AutoSize = True
        Me.lblStorno.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblStorno.Location = New System.Drawing.Point(6, 130)
        Me.lblStorno.Name = "lblStorno"
        Me.lblStorno.Size = New System.Drawing.Size(232, 13)
        Me.lblStorno.TabIndex = 11
        Me.lblStorno.Text = "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx"
        Me.lblStorno.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblStorno.Visible = False
        '
        'lblDocumentNo
        '
        Me.lblDocumentNo.AutoSize = True
        Me.lblDocumentNo.Location = New System.Drawing.Point(199, 64)
        Me.lblDocumentNo.Name = "lblDocumentNo"
        Me.lblDocumentNo.Size = New System.Drawing.Size(71, 13)
        Me.lblDocumentNo.TabIndex = 4
        Me.lblDocumentNo.Text = "Belegnummer"
        '
        'cmdChooseObject
        '
        Me.cmdChooseObject.Location = New System.Drawing.Point(626, 16)
        Me.cmdChooseObject.Name = "cmdChooseObject"
        Me.cmdChooseObject.Size = New System.Drawing.Size(26, 66)
        Me.cmdChooseObject.TabIndex = 5
        Me.cmdChooseObject.Text = "..."
        Me.cmdChooseObject.UseVisualStyleBackColor = True
        '
        'lblAmount
        '
        Me.lblAmount.AutoSize = True
        Me.lblAmount.Location = New System.Drawing.Point(199, 20)
        Me.lblAmount.Name = "lblAmount"
        Me.lblAmount.Size = New System.Drawing.Size(38, 13)
        Me.lblAmount.TabIndex = 4
        Me.lblAmount.Text = "Betrag"
        '
        'lblValutaDate
        '
        Me.lblValutaDate.AutoSize = True
        Me.lblValutaDate.Location = New System.Drawing.Point(6, 42)
        Me.lblValutaDate.Name = "lblValutaDate"
        Me.lblValutaDate.Size = New System.Drawing.Size(66, 13)
        Me.lblValutaDate.TabIndex = 4
        Me.lblValutaDate.Text = "Valutadatum"
        '
        'lblFondsID
        '
        Me.lblFondsID.AutoSize = True
        Me.lblFondsID.Location = New System.Drawing.Point(452, 20)
        Me.lblFondsID.Name = "lblFondsID"
        Me.lblFondsID.Size = New System.Drawing.Size(44, 13)
        Me.lblFondsID.TabIndex = 4
        Me.lblFondsID.Text = "Produkt"
        '
        'lblDocumentDate
        '
        Me.lblDocumentDate.AutoSize = True
        Me.lblDocumentDate.Location = New System.Drawing.Point(6, 20)
        Me.lblDocumentDate.Name = "lblDocumentDate"
        Me.lblDocumentDate.Size = New System.Drawing.Size(63, 13)
        Me.lblDocumentDate.TabIndex = 4
        Me.lblDocumentDate.Text = "Belegdatum"
        '
        'ctlFondsID
        '
        Me.ctlFondsID.Alignment = 0
        Me.ctlFondsID.ControlName = Nothing
        Me.ctlFondsID.Data = ""
        Me.ctlFondsID.Enabled = False
        Me.ctlFondsID.Format = ""
        Me.ctlFondsID.IconColor = System.Drawing.SystemColors.Window
        Me.ctlFondsID.Location = New System.Drawing.Point(526, 17)
        Me.ctlFondsID.Name = "ctlFondsID"
        Me.ctlFondsID.Size = New System.Drawing.Size(98, 20)
        Me.ctlFondsID.TabIndex = 3
        '
        'lblComment
        '
        Me.lblComment.AutoSize = True
        Me.lblComment.Location = New System.Drawing.Point(199, 86)
        Me.lblComment.Name = "lblComment"
        Me.lblComment.Size = New System.Drawing.Size(61, 13)
        Me.lblComment.TabIndex = 4
        Me.lblComment.Text = "Bemerkung"
        '
        'ctlTargetID
        '
        Me.ctlTargetID.Alignment = 0
        Me.ctlTargetID.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.ctlTargetID.ControlName = Nothing
        Me.ctlTargetID.Data = ""
        Me.ctlTargetID.Enabled = False
        Me.ctlTargetID.Format = ""
        Me.ctlTargetID.IconColor = System.Drawing.SystemColors.Window
        Me.ctlTargetID.Location = New System.Drawing.Point(200, 100)
        Me.ctlTargetID.Name = "ctlTargetID"
        Me.ctlTargetID.Size = New System.Drawing.Size(61, 13)
        Me.ctlTargetID.ReadOnly = True
        Me.ctlTargetID.TabIndex = 4
        '
        'ctlTargetOwner
        '
        Me.ctlTargetOwner.Alignment = 0
        Me.ctlTargetOwner.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.ctlTargetOwner.ControlName = Nothing
        Me.ctlTargetOwner.Data = ""
        Me.ctlTargetOwner.Enabled = False
        Me.ctlTargetOwner.Format = ""
        Me.ctlTargetOwner.IconColor = System.Drawing.SystemColors.Window
        Me.ctlTargetOwner.Location = New System.Drawing.Point(200, 124)
        Me.ctlTargetOwner.Name = "ctlTargetOwner"
        Me.ctlTargetOwner.Size = New System.Drawing.Size(61, 13)
        Me.ctlTargetOwner.ReadOnly = True
        Me.ctlTargetOwner.TabIndex = 4
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Location = New System.Drawing.Point(199, 42)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(72, 13)
        Me.lblDescription.TabIndex = 4
        Me.lblDescription.Text = "Buchungstext"
        '
        'lblAccount
        '
        Me.lblAccount.AutoSize = True
        Me.lblAccount.Location = New System.Drawing.Point(6, 64)
        Me.lblAccount.Name = "lblAccount"
        Me.lblAccount.Size = New System.Drawing.Size(35, 13)
        Me.lblAccount.TabIndex = 4
        Me.lblAccount.Text = "Konto"
        '
        'lblVertragsNr
        '
        Me.lblVertragsNr.AutoSize = True
        Me.lblVertragsNr.Location = New System.Drawing.Point(452, 64)
        Me.lblVertragsNr.Name = "lblVertragsNr"
        Me.lblVertragsNr.Size = New System.Drawing.Size(41, 13)
        Me.lblVertragsNr.TabIndex = 4
        Me.lblVertragsNr.Text = "Vertrag"
        '
        'lblBeteiligungsNr
        '
        Me.lblBeteiligungsNr.AutoSize = True
        Me.lblBeteiligungsNr.Location = New System.Drawing.Point(452, 42)
        Me.lblBeteiligungsNr.Name = "lblBeteiligungsNr"
        Me.lblBeteiligungsNr.Size = New System.Drawing.Size(59, 13)
        Me.lblBeteiligungsNr.TabIndex = 4
        Me.lblBeteiligungsNr.Text = "Beteiligung"
        '
        'lbHaben
        '
        Me.lbHaben.AutoSize = True
        Me.lbHaben.Location = New System.Drawing.Point(6, 86)
        Me.lbHaben.Name = "lbHaben"
        Me.lbHaben.Size = New System.Drawing.Size(66, 13)
        Me.lbHaben.TabIndex = 4
        Me.lbHaben.Text = "Gegenkonto"
        '
        'ctlDocumentNo
        '
        Me.ctlDocumentNo.Alignment = 0
        Me.ctlDocumentNo.ControlName = Nothing
        Me.ctlDocumentNo.Data = ""
        Me.ctlDocumentNo.Format = ""
        Me.ctlDocumentNo.IconColor = System.Drawing.SystemColors.Window
        Me.ctlDocumentNo.Location = New System.Drawing.Point(280, 61)
        Me.ctlDocumentNo.Name = "ctlDocumentNo"
        Me.ctlDocumentNo.Size = New System.Drawing.Size(155, 20)
        Me.ctlDocumentNo.TabIndex = 10
        '
        'ctlCurrency
        '
        Me.ctlCurrency.BackColor = System.Drawing.SystemColors.Info
        Me.ctlCurrency.CategoryControlName = Nothing
        Me.ctlCurrency.CategoryFilterFieldID = Nothing
        Me.ctlCurrency.EditEntriesDelegate = Nothing
        Me.ctlCurrency.Location = New System.Drawing.Point(384, 17)
        Me.ctlCurrency.MaxDropDownItems = 30
        Me.ctlCurrency.Name = "ctlCurrency"
        Me.ctlCurrency.ShowAllColumnsInTextbox = False
        Me.ctlCurrency.Size = New System.Drawing.Size(51, 21)
        Me.ctlCurrency.TabIndex = 8
        Me.ctlCurrency.Tag = "list,64000,64000,64800|filter,64000,@24664"
        Me.ctlCurrency.UnselectEnabled = False
        Me.ctlCurrency.ValidatorErrorMessage = Nothing
        Me.ctlCurrency.ValidatorRegEx = Nothing
        Me.ctlCurrency.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'ctlValue
        '
        Me.ctlValue.Alignment = 1
        Me.ctlValue.BackColor = System.Drawing.SystemColors.Info
        Me.ctlValue.ControlName = Nothing
        Me.ctlValue.Data = ""
        Me.ctlValue.Format = "#,##0.00"
        Me.ctlValue.IconColor = System.Drawing.SystemColors.Window
        Me.ctlValue.Location = New System.Drawing.Point(280, 17)
        Me.ctlValue.Name = "ctlValue"
        Me.ctlValue.Size = New System.Drawing.Size(98, 20)
        Me.ctlValue.TabIndex = 7
        Me.ctlValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ctlValutaDate
        '
        Me.ctlValutaDate.ControlName = Nothing
        Me.ctlValutaDate.Data = Nothing
        Me.ctlValutaDate.DateValue = Nothing
        Me.ctlValutaDate.Location = New System.Drawing.Point(84, 39)
        Me.ctlValutaDate.Name = "ctlValutaDate"
        Me.ctlValutaDate.Size = New System.Drawing.Size(98, 20)
        Me.ctlValutaDate.TabIndex = 1
        Me.ctlValutaDate.ValidatingType = GetType(Date)
        Me.ctlValutaDate.Value = Nothing
        Me.ctlValutaDate.WithTime = False
        '
        'valValutaDate
        '
        Me.valValutaDate.BackColor = System.Drawing.Color.Red
        Me.valValutaDate.ControlName = Nothing
        Me.valValutaDate.Data = Nothing
        Me.valValutaDate.Location = New System.Drawing.Point(182, 41)
        Me.valValutaDate.Name = "valValutaDate"
        Me.valValutaDate.Size = New System.Drawing.Size(16, 16)
        Me.valValutaDate.TabIndex = 99
        Me.valValutaDate.ValidatorErrorMessage = Nothing
        Me.valValutaDate.ValidatorRegEx = Nothing
        '
        'ctlDocumentDate
        '
        Me.ctlDocumentDate.BackColor = System.Drawing.SystemColors.Info
        Me.ctlDocumentDate.ControlName = Nothing
        Me.ctlDocumentDate.Data = Nothing
        Me.ctlDocumentDate.DateValue = Nothing
        Me.ctlDocumentDate.Location = New System.Drawing.Point(84, 17)
        Me.ctlDocumentDate.Name = "ctlDocumentDate"
        Me.ctlDocumentDate.Size = New System.Drawing.Size(98, 20)
        Me.ctlDocumentDate.TabIndex = 0
        Me.ctlDocumentDate.ValidatingType = GetType(Date)
        Me.ctlDocumentDate.Value = Nothing
        Me.ctlDocumentDate.WithTime = False
        '
        'valDocumentDate
        '
        Me.valDocumentDate.BackColor = System.Drawing.Color.Red
        Me.valDocumentDate.ControlName = Nothing
        Me.valDocumentDate.Data = Nothing
        Me.valDocumentDate.Location = New System.Drawing.Point(182, 19)
        Me.valDocumentDate.Name = "valDocumentDate"
        Me.valDocumentDate.Size = New System.Drawing.Size(16, 16)
        Me.valDocumentDate.TabIndex = 100
        Me.valDocumentDate.ValidatorErrorMessage = Nothing
        Me.valDocumentDate.ValidatorRegEx = Nothing
        '
        'ctlComment
        '
        Me.ctlComment.Alignment = 0
        Me.ctlComment.ControlName = Nothing
        Me.ctlComment.Data = ""
        Me.ctlComment.Format = ""
        Me.ctlComment.IconColor = System.Drawing.SystemColors.Window
        Me.ctlComment.Location = New System.Drawing.Point(280, 83)
        Me.ctlComment.Multiline = True
        Me.ctlComment.Name = "ctlComment"
        Me.ctlComment.Size = New System.Drawing.Size(371, 67)
        Me.ctlComment.TabIndex = 11
        '
        'ctlDescription
        '
        Me.ctlDescription.Alignment = 0
        Me.ctlDescription.BackColor = System.Drawing.SystemColors.Info
        Me.ctlDescription.ControlName = Nothing
        Me.ctlDescription.Data = ""
        Me.ctlDescription.Format = ""
        Me.ctlDescription.IconColor = System.Drawing.SystemColors.Window
        Me.ctlDescription.Location = New System.Drawing.Point(280, 39)
        Me.ctlDescription.Name = "ctlDescription"
        Me.ctlDescription.Size = New System.Drawing.Size(155, 20)
        Me.ctlDescription.TabIndex = 9
        '
        'ctlAccount
        '
        Me.ctlAccount.BackColor = System.Drawing.SystemColors.Info
        Me.ctlAccount.CategoryControlName = Nothing
        Me.ctlAccount.CategoryFilterFieldID = Nothing
        Me.ctlAccount.EditEntriesDelegate = Nothing
        Me.ctlAccount.FormattingEnabled = True
        Me.ctlAccount.Location = New System.Drawing.Point(84, 61)
        Me.ctlAccount.MaxDropDownItems = 30
        Me.ctlAccount.Name = "ctlAccount"
        Me.ctlAccount.ShowAllColumnsInTextbox = False
        Me.ctlAccount.Size = New System.Drawing.Size(98, 21)
        Me.ctlAccount.TabIndex = 2
        Me.ctlAccount.Tag = "list,61000,61000,61001|hideold"
        Me.ctlAccount.UnselectEnabled = False
        Me.ctlAccount.ValidatorErrorMessage = Nothing
        Me.ctlAccount.ValidatorRegEx = Nothing
        Me.ctlAccount.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'ctlVertragsNr
        '
        Me.ctlVertragsNr.Alignment = 0
        Me.ctlVertragsNr.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.ctlVertragsNr.ControlName = Nothing
        Me.ctlVertragsNr.Data = ""
        Me.ctlVertragsNr.Enabled = False
        Me.ctlVertragsNr.Format = ""
        Me.ctlVertragsNr.IconColor = System.Drawing.SystemColors.Window
        Me.ctlVertragsNr.Location = New System.Drawing.Point(526, 61)
        Me.ctlVertragsNr.Name = "ctlVertragsNr"
        Me.ctlVertragsNr.Size = New System.Drawing.Size(98, 20)
        Me.ctlVertragsNr.TabIndex = 4
        '
        'txtAccountingTargetTargetID
        '
        Me.txtAccountingTargetTargetID.Alignment = 0
        Me.txtAccountingTargetTargetID.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtAccountingTargetTargetID.ControlName = Nothing
        Me.txtAccountingTargetTargetID.Data = ""
        Me.txtAccountingTargetTargetID.Enabled = False
        Me.txtAccountingTargetTargetID.Format = ""
        Me.txtAccountingTargetTargetID.IconColor = System.Drawing.SystemColors.Window
        Me.txtAccountingTargetTargetID.Location = New System.Drawing.Point(526, 39)
        Me.txtAccountingTargetTargetID.Name = "txtAccountingTargetTargetID"
        Me.txtAccountingTargetTargetID.Size = New System.Drawing.Size(98, 20)
        Me.txtAccountingTargetTargetID.TabIndex = 4
        '
        'ctlBeteiligungsNr
        '
        Me.ctlBeteiligungsNr.Alignment = 0
        Me.ctlBeteiligungsNr.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.ctlBeteiligungsNr.ControlName = Nothing
        Me.ctlBeteiligungsNr.Data = ""
        Me.ctlBeteiligungsNr.Enabled = False
        Me.ctlBeteiligungsNr.Format = ""
        Me.ctlBeteiligungsNr.IconColor = System.Drawing.SystemColors.Window
        Me.ctlBeteiligungsNr.Location = New System.Drawing.Point(526, 39)
        Me.ctlBeteiligungsNr.Name = "ctlBeteiligungsNr"
        Me.ctlBeteiligungsNr.Size = New System.Drawing.Size(98, 20)
        Me.ctlBeteiligungsNr.TabIndex = 4
        '
        'txtAccountingTargetRecordCaption
        '
        Me.txtAccountingTargetRecordCaption.Alignment = 0
        Me.txtAccountingTargetRecordCaption.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtAccountingTargetRecordCaption.ControlName = Nothing
        Me.txtAccountingTargetRecordCaption.Data = ""
        Me.txtAccountingTargetRecordCaption.Enabled = False
        Me.txtAccountingTargetRecordCaption.Format = ""
        Me.txtAccountingTargetRecordCaption.IconColor = System.Drawing.SystemColors.Window
        Me.txtAccountingTargetRecordCaption.Location = New System.Drawing.Point(526, 61)
        Me.txtAccountingTargetRecordCaption.Name = "txtAccountingTargetRecordCaption"
        Me.txtAccountingTargetRecordCaption.Size = New System.Drawing.Size(98, 20)
        Me.txtAccountingTargetRecordCaption.TabIndex = 4
        '
        'ctlContraAccount
        '
        Me.ctlContraAccount.BackColor = System.Drawing.SystemColors.Info
        Me.ctlContraAccount.CategoryControlName = Nothing
        Me.ctlContraAccount.CategoryFilterFieldID = Nothing
        Me.ctlContraAccount.EditEntriesDelegate = Nothing
        Me.ctlContraAccount.FormattingEnabled = True
        Me.ctlContraAccount.Location = New System.Drawing.Point(84, 83)
        Me.ctlContraAccount.MaxDropDownItems = 30
        Me.ctlContraAccount.Name = "ctlContraAccount"
        Me.ctlContraAccount.ShowAllColumnsInTextbox = False
        Me.ctlContraAccount.Size = New System.Drawing.Size(98, 21)
        Me.ctlContraAccount.TabIndex = 3
        Me.ctlContraAccount.Tag = "list,61000,61000,61001|hideold"
        Me.ctlContraAccount.UnselectEnabled = False
        Me.ctlContraAccount.ValidatorErrorMessage = Nothing
        Me.ctlContraAccount.ValidatorRegEx = Nothing
        Me.ctlContraAccount.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'lblVAT
        '
        Me.lblVAT.AutoSize = True
        Me.lblVAT.Location = New System.Drawing.Point(6, 108)
        Me.lblVAT.Name = "lblVAT"
        Me.lblVAT.Size = New System.Drawing.Size(61, 13)
        Me.lblVAT.TabIndex = 4
        Me.lblVAT.Text = "USt-Kennz."
        '
        'ctlVAT
        '
        Me.ctlVAT.BackColor = System.Drawing.SystemColors.Window
        Me.ctlVAT.CategoryControlName = Nothing
        Me.ctlVAT.CategoryFilterFieldID = Nothing
        Me.ctlVAT.EditEntriesDelegate = Nothing
        Me.ctlVAT.Location = New System.Drawing.Point(84, 105)
        Me.ctlVAT.MaxDropDownItems = 30
        Me.ctlVAT.Name = "ctlVAT"
        Me.ctlVAT.ShowAllColumnsInTextbox = False
        Me.ctlVAT.Size = New System.Drawing.Size(98, 21)
        Me.ctlVAT.TabIndex = 6
        Me.ctlVAT.Tag = "lookup,USt"
        Me.ctlVAT.UnselectEnabled = True
        Me.ctlVAT.ValidatorErrorMessage = Nothing
        Me.ctlVAT.ValidatorRegEx = Nothing
        Me.ctlVAT.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'groupDetails2
        '
        Me.groupDetails2.BackColor = System.Drawing.SystemColors.Window
        Me.groupDetails2.Checked = True
        Me.groupDetails2.Controls.Add(Me.ctlIndex)
        Me.groupDetails2.Controls.Add(Me.lblIndex)
        Me.groupDetails2.Controls.Add(Me.lblExportedBy)
        Me.groupDetails2.Controls.Add(Me.ctlExportUser)
        Me.groupDetails2.Controls.Add(Me.lblJournaledBy)
        Me.groupDetails2.Controls.Add(Me.ctlJournalUser)
        Me.groupDetails2.Controls.Add(Me.ctlExportDate)
        Me.groupDetails2.Controls.Add(Me.lblExportedAt)
        Me.groupDetails2.Controls.Add(Me.lblCreatedAt)
        Me.groupDetails2.Controls.Add(Me.lblJournaledAt)
        Me.groupDetails2.Controls.Add(Me.lblExported)
        Me.groupDetails2.Controls.Add(Me.lblCreated)
        Me.groupDetails2.Controls.Add(Me.lblJournaled)
        Me.groupDetails2.Controls.Add(Me.lblTransactionNo)
        Me.groupDetails2.Controls.Add(Me.lblCreatedBy)
        Me.groupDetails2.Controls.Add(Me.ctlCreatedDate)
        Me.groupDetails2.Controls.Add(Me.ctlJournalDate)
        Me.groupDetails2.Controls.Add(Me.ctlTransaction)
        Me.groupDetails2.Controls.Add(Me.ctlCreatedUser)
        Me.groupDetails2.Location = New System.Drawing.Point(973, 147)
        Me.groupDetails2.Name = "groupDetails2"
        Me.groupDetails2.Readonly = False
        Me.groupDetails2.ShowCheckbox = False
        Me.groupDetails2.Size = New System.Drawing.Size(383, 109)
        Me.groupDetails2.TabIndex = 6
        Me.groupDetails2.TabStop = False
        Me.groupDetails2.Text = "Verarbeitungsinfos"
        '
        'ctlIndex
        '
        Me.ctlIndex.AccessibleDescription = ""
        Me.ctlIndex.Alignment = 0
        Me.ctlIndex.ControlName = Nothing
        Me.ctlIndex.Data = ""
        Me.ctlIndex.Enabled = False
        Me.ctlIndex.Format = ""
        Me.ctlIndex.IconColor = System.Drawing.SystemColors.Window
        Me.ctlIndex.Location = New System.Drawing.Point(327, 17)
        Me.ctlIndex.Name = "ctlIndex"
        Me.ctlIndex.Size = New System.Drawing.Size(51, 20)
        Me.ctlIndex.TabIndex = 15
        '
        'lblIndex
        '
        Me.lblIndex.AutoSize = True
        Me.lblIndex.Location = New System.Drawing.Point(246, 20)
        Me.lblIndex.Name = "lblIndex"
        Me.lblIndex.Size = New System.Drawing.Size(72, 13)
        Me.lblIndex.TabIndex = 14
        Me.lblIndex.Text = "Buchungs-Nr."
        '
        'lblExportedBy
        '
        Me.lblExportedBy.AutoSize = True
        Me.lblExportedBy.Location = New System.Drawing.Point(246, 86)
        Me.lblExportedBy.Name = "lblExportedBy"
        Me.lblExportedBy.Size = New System.Drawing.Size(25, 13)
        Me.lblExportedBy.TabIndex = 13
        Me.lblExportedBy.Text = "von"
        '
        'ctlExportUser
        '
        Me.ctlExportUser.Alignment = 0
        Me.ctlExportUser.ControlName = Nothing
        Me.ctlExportUser.Data = ""
        Me.ctlExportUser.Enabled = False
        Me.ctlExportUser.Format = ""
        Me.ctlExportUser.IconColor = System.Drawing.SystemColors.Window
        Me.ctlExportUser.Location = New System.Drawing.Point(280, 83)
        Me.ctlExportUser.Name = "ctlExportUser"
        Me.ctlExportUser.Size = New System.Drawing.Size(98, 20)
        Me.ctlExportUser.TabIndex = 12
        '
        'lblJournaledBy
        '
        Me.lblJournaledBy.AutoSize = True
        Me.lblJournaledBy.Location = New System.Drawing.Point(246, 64)
        Me.lblJournaledBy.Name = "lblJournaledBy"
        Me.lblJournaledBy.Size = New System.Drawing.Size(25, 13)
        Me.lblJournaledBy.TabIndex = 11
        Me.lblJournaledBy.Text = "von"
        '
        'ctlJournalUser
        '
        Me.ctlJournalUser.Alignment = 0
        Me.ctlJournalUser.ControlName = Nothing
        Me.ctlJournalUser.Data = ""
        Me.ctlJournalUser.Enabled = False
        Me.ctlJournalUser.Format = ""
        Me.ctlJournalUser.IconColor = System.Drawing.SystemColors.Window
        Me.ctlJournalUser.Location = New System.Drawing.Point(280, 61)
        Me.ctlJournalUser.Name = "ctlJournalUser"
        Me.ctlJournalUser.Size = New System.Drawing.Size(98, 20)
        Me.ctlJournalUser.TabIndex = 10
        '
        'ctlExportDate
        '
        Me.ctlExportDate.Alignment = 0
        Me.ctlExportDate.ControlName = Nothing
        Me.ctlExportDate.Data = ""
        Me.ctlExportDate.Enabled = False
        Me.ctlExportDate.Format = ""
        Me.ctlExportDate.IconColor = System.Drawing.SystemColors.Window
        Me.ctlExportDate.Location = New System.Drawing.Point(124, 83)
        Me.ctlExportDate.Name = "ctlExportDate"
        Me.ctlExportDate.Size = New System.Drawing.Size(108, 20)
        Me.ctlExportDate.TabIndex = 9
        '
        'lblExportedAt
        '
        Me.lblExportedAt.AutoSize = True
        Me.lblExportedAt.Location = New System.Drawing.Point(97, 86)
        Me.lblExportedAt.Name = "lblExportedAt"
        Me.lblExportedAt.Size = New System.Drawing.Size(21, 13)
        Me.lblExportedAt.TabIndex = 8
        Me.lblExportedAt.Text = "am"
        '
        'lblCreatedAt
        '
        Me.lblCreatedAt.AutoSize = True
        Me.lblCreatedAt.Location = New System.Drawing.Point(97, 42)
        Me.lblCreatedAt.Name = "lblCreatedAt"
        Me.lblCreatedAt.Size = New System.Drawing.Size(21, 13)
        Me.lblCreatedAt.TabIndex = 7
        Me.lblCreatedAt.Text = "am"
        '
        'lblJournaledAt
        '
        Me.lblJournaledAt.AutoSize = True
        Me.lblJournaledAt.Location = New System.Drawing.Point(97, 64)
        Me.lblJournaledAt.Name = "lblJournaledAt"
        Me.lblJournaledAt.Size = New System.Drawing.Size(21, 13)
        Me.lblJournaledAt.TabIndex = 6
        Me.lblJournaledAt.Text = "am"
        '
        'lblExported
        '
        Me.lblExported.AutoSize = True
        Me.lblExported.Location = New System.Drawing.Point(6, 86)
        Me.lblExported.Name = "lblExported"
        Me.lblExported.Size = New System.Drawing.Size(68, 13)
        Me.lblExported.TabIndex = 5
        Me.lblExported.Text = "Exportiert am"
        '
        'lblCreated
        '
        Me.lblCreated.AutoSize = True
        Me.lblCreated.Location = New System.Drawing.Point(6, 42)
        Me.lblCreated.Name = "lblCreated"
        Me.lblCreated.Size = New System.Drawing.Size(39, 13)
        Me.lblCreated.TabIndex = 4
        Me.lblCreated.Text = "Erfasst"
        '
        'lblJournaled
        '
        Me.lblJournaled.AutoSize = True
        Me.lblJournaled.Location = New System.Drawing.Point(6, 64)
        Me.lblJournaled.Name = "lblJournaled"
        Me.lblJournaled.Size = New System.Drawing.Size(85, 13)
        Me.lblJournaled.TabIndex = 4
        Me.lblJournaled.Text = "Festgeschrieben"
        '
        'lblTransactionNo
        '
        Me.lblTransactionNo.AutoSize = True
        Me.lblTransactionNo.Location = New System.Drawing.Point(6, 20)
        Me.lblTransactionNo.Name = "lblTransactionNo"
        Me.lblTransactionNo.Size = New System.Drawing.Size(85, 13)
        Me.lblTransactionNo.TabIndex = 4
        Me.lblTransactionNo.Text = "Transaktions-Nr."
        '
        'lblCreatedBy
        '
        Me.lblCreatedBy.AutoSize = True
        Me.lblCreatedBy.Location = New System.Drawing.Point(246, 42)
        Me.lblCreatedBy.Name = "lblCreatedBy"
        Me.lblCreatedBy.Size = New System.Drawing.Size(25, 13)
        Me.lblCreatedBy.TabIndex = 4
        Me.lblCreatedBy.Text = "von"
        '
        'ctlCreatedDate
        '
        Me.ctlCreatedDate.Alignment = 0
        Me.ctlCreatedDate.ControlName = Nothing
        Me.ctlCreatedDate.Data = ""
        Me.ctlCreatedDate.Enabled = False
        Me.ctlCreatedDate.Format = ""
        Me.ctlCreatedDate.IconColor = System.Drawing.SystemColors.Window
        Me.ctlCreatedDate.Location = New System.Drawing.Point(124, 39)
        Me.ctlCreatedDate.Name = "ctlCreatedDate"
        Me.ctlCreatedDate.Size = New System.Drawing.Size(108, 20)
        Me.ctlCreatedDate.TabIndex = 3
        '
        'ctlJournalDate
        '
        Me.ctlJournalDate.Alignment = 0
        Me.ctlJournalDate.ControlName = Nothing
        Me.ctlJournalDate.Data = ""
        Me.ctlJournalDate.Enabled = False
        Me.ctlJournalDate.Format = ""
        Me.ctlJournalDate.IconColor = System.Drawing.SystemColors.Window
        Me.ctlJournalDate.Location = New System.Drawing.Point(124, 61)
        Me.ctlJournalDate.Name = "ctlJournalDate"
        Me.ctlJournalDate.Size = New System.Drawing.Size(108, 20)
        Me.ctlJournalDate.TabIndex = 3
        '
        'ctlTransaction
        '
        Me.ctlTransaction.Alignment = 0
        Me.ctlTransaction.ControlName = Nothing
        Me.ctlTransaction.Data = ""
        Me.ctlTransaction.Enabled = False
        Me.ctlTransaction.Format = ""
        Me.ctlTransaction.IconColor = System.Drawing.SystemColors.Window
        Me.ctlTransaction.Location = New System.Drawing.Point(124, 17)
        Me.ctlTransaction.Name = "ctlTransaction"
        Me.ctlTransaction.Size = New System.Drawing.Size(108, 20)
        Me.ctlTransaction.TabIndex = 3
        '
        'ctlCreatedUser
        '
        Me.ctlCreatedUser.Alignment = 0
        Me.ctlCreatedUser.ControlName = Nothing
        Me.ctlCreatedUser.Data = ""
        Me.ctlCreatedUser.Enabled = False
        Me.ctlCreatedUser.Format = ""
        Me.ctlCreatedUser.IconColor = System.Drawing.SystemColors.Window
        Me.ctlCreatedUser.Location = New System.Drawing.Point(280, 39)
        Me.ctlCreatedUser.Name = "ctlCreatedUser"
        Me.ctlCreatedUser.Size = New System.Drawing.Size(98, 20)
        Me.ctlCreatedUser.TabIndex = 3
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(1236, 268)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(120, 35)
        Me.cmdSave.TabIndex = 1
        Me.cmdSave.Text = "&Speichern"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'tabMain
        '
        Me.tabMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabMain.Controls.Add(Me.tabCreate)
        Me.tabMain.Controls.Add(Me.tabEditDelete)
        Me.tabMain.Controls.Add(Me.tabJournal)
        Me.tabMain.Controls.Add(Me.tabExport)
        Me.tabMain.Location = New System.Drawing.Point(3, 1)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(1447, 140)
        Me.tabMain.TabIndex = 4
        '
        'tabCreate
        '
        Me.tabCreate.BackColor = System.Drawing.SystemColors.Window
        Me.tabCreate.Controls.Add(Me.groupTemplate)
        Me.tabCreate.Controls.Add(Me.filter_new_Created)
        Me.tabCreate.Controls.Add(Me.cmdDeleteTransaction)
        Me.tabCreate.Controls.Add(Me.cmdNewTransaction)
        Me.tabCreate.Location = New System.Drawing.Point(4, 22)
        Me.tabCreate.Name = "tabCreate"
        Me.tabCreate.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCreate.Size = New System.Drawing.Size(1439, 114)
        Me.tabCreate.TabIndex = 0
        Me.tabCreate.Text = "Stapel-Erfassung"
        '
        'groupTemplate
        '
        Me.groupTemplate.BackColor = System.Drawing.SystemColors.Window
        Me.groupTemplate.Checked = True
        Me.groupTemplate.Controls.Add(Me.cmdManageTemplates)
        Me.groupTemplate.Controls.Add(Me.comboTemplate)
        Me.groupTemplate.Location = New System.Drawing.Point(167, 4)
        Me.groupTemplate.Name = "groupTemplate"
        Me.groupTemplate.Readonly = False
        Me.groupTemplate.ShowCheckbox = False
        Me.groupTemplate.Size = New System.Drawing.Size(657, 104)
        Me.groupTemplate.TabIndex = 21
        Me.groupTemplate.TabStop = False
        Me.groupTemplate.Text = "Vorlage für neue Buchungssätze"
        '
        'cmdManageTemplates
        '
        Me.cmdManageTemplates.Location = New System.Drawing.Point(476, 46)
        Me.cmdManageTemplates.Name = "cmdManageTemplates"
        Me.cmdManageTemplates.Size = New System.Drawing.Size(176, 29)
        Me.cmdManageTemplates.TabIndex = 21
        Me.cmdManageTemplates.Text = "Vorlagen pflegen"
        '
        'comboTemplate
        '
        Me.comboTemplate.CategoryControlName = Nothing
        Me.comboTemplate.CategoryFilterFieldID = Nothing
        Me.comboTemplate.EditEntriesDelegate = Nothing
        Me.comboTemplate.Location = New System.Drawing.Point(6, 19)
        Me.comboTemplate.MaxDropDownItems = 30
        Me.comboTemplate.Name = "comboTemplate"
        Me.comboTemplate.ShowAllColumnsInTextbox = False
        Me.comboTemplate.Size = New System.Drawing.Size(646, 21)
        Me.comboTemplate.TabIndex = 20
        Me.comboTemplate.Tag = "list,6L000,6L800,6L661,6L361,6L801|sort,6L802,6L800"
        Me.comboTemplate.UnselectEnabled = True
        Me.comboTemplate.ValidatorErrorMessage = Nothing
        Me.comboTemplate.ValidatorRegEx = Nothing
        Me.comboTemplate.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'filter_new_Created
        '
        Me.filter_new_Created.BackColor = System.Drawing.SystemColors.Window
        Me.filter_new_Created.Checked = True
        Me.filter_new_Created.Enabled = False
        Me.filter_new_Created.Location = New System.Drawing.Point(3, 4)
        Me.filter_new_Created.Name = "filter_new_Created"
        Me.filter_new_Created.Readonly = False
        Me.filter_new_Created.ShowCheckbox = False
        Me.filter_new_Created.Size = New System.Drawing.Size(158, 104)
        Me.filter_new_Created.TabIndex = 19
        Me.filter_new_Created.TabStop = False
        Me.filter_new_Created.Text = "Erfassung"
        '
        'cmdDeleteTransaction
        '
        Me.cmdDeleteTransaction.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteTransaction.Location = New System.Drawing.Point(1316, 40)
        Me.cmdDeleteTransaction.Name = "cmdDeleteTransaction"
        Me.cmdDeleteTransaction.Size = New System.Drawing.Size(120, 35)
        Me.cmdDeleteTransaction.TabIndex = 1
        Me.cmdDeleteTransaction.Text = "Buchung &Löschen"
        Me.cmdDeleteTransaction.UseVisualStyleBackColor = True
        '
        'cmdNewTransaction
        '
        Me.cmdNewTransaction.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNewTransaction.Location = New System.Drawing.Point(1316, 4)
        Me.cmdNewTransaction.Name = "cmdNewTransaction"
        Me.cmdNewTransaction.Size = New System.Drawing.Size(120, 35)
        Me.cmdNewTransaction.TabIndex = 0
        Me.cmdNewTransaction.Text = "&Neue Buchung"
        Me.cmdNewTransaction.UseVisualStyleBackColor = True
        '
        'tabEditDelete
        '
        Me.tabEditDelete.BackColor = System.Drawing.SystemColors.Window
        Me.tabEditDelete.Controls.Add(Me.cmdExchangeRate)
        Me.tabEditDelete.Controls.Add(Me.cmdNewTransaction2)
        Me.tabEditDelete.Controls.Add(Me.filter_edit_Transaction)
        Me.tabEditDelete.Controls.Add(Me.cmdDeleteTransaction2)
        Me.tabEditDelete.Controls.Add(Me.cmdStorno)
        Me.tabEditDelete.Controls.Add(Me.filter_edit_Account)
        Me.tabEditDelete.Controls.Add(Me.filter_edit_Created)
        Me.tabEditDelete.Controls.Add(Me.filter_edit_Description)
        Me.tabEditDelete.Controls.Add(Me.filter_edit_Journaled)
        Me.tabEditDelete.Controls.Add(Me.filter_edit_Contract)
        Me.tabEditDelete.Controls.Add(Me.filter_edit_DocumentDate)
        Me.tabEditDelete.Controls.Add(Me.filter_edit_ForeignCurrency)
        Me.tabEditDelete.Location = New System.Drawing.Point(4, 22)
        Me.tabEditDelete.Name = "tabEditDelete"
        Me.tabEditDelete.Padding = New System.Windows.Forms.Padding(3)
        Me.tabEditDelete.Size = New System.Drawing.Size(1439, 114)
        Me.tabEditDelete.TabIndex = 1
        Me.tabEditDelete.Text = "Suchen / Ändern"
        '
        'cmdExchangeRate
        '
        Me.cmdExchangeRate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdExchangeRate.Location = New System.Drawing.Point(1190, 4)
        Me.cmdExchangeRate.Name = "cmdExchangeRate"
        Me.cmdExchangeRate.Size = New System.Drawing.Size(120, 35)
        Me.cmdExchangeRate.TabIndex = 22
        Me.cmdExchangeRate.Text = "Fremdwährung bearbeiten"
        Me.cmdExchangeRate.UseVisualStyleBackColor = True
        '
        'cmdNewTransaction2
        '
        Me.cmdNewTransaction2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNewTransaction2.Location = New System.Drawing.Point(1316, 4)
        Me.cmdNewTransaction2.Name = "cmdNewTransaction2"
        Me.cmdNewTransaction2.Size = New System.Drawing.Size(120, 35)
        Me.cmdNewTransaction2.TabIndex = 17
        Me.cmdNewTransaction2.Text = "&Neue Buchung"
        Me.cmdNewTransaction2.UseVisualStyleBackColor = True
        '
        'filter_edit_Transaction
        '
        Me.filter_edit_Transaction.BackColor = System.Drawing.SystemColors.Window
        Me.filter_edit_Transaction.Checked = False
        Me.filter_edit_Transaction.Location = New System.Drawing.Point(167, 57)
        Me.filter_edit_Transaction.Name = "filter_edit_Transaction"
        Me.filter_edit_Transaction.Readonly = False
        Me.filter_edit_Transaction.ShowCheckbox = True
        Me.filter_edit_Transaction.Size = New System.Drawing.Size(158, 51)
        Me.filter_edit_Transaction.TabIndex = 16
        Me.filter_edit_Transaction.TabStop = False
        Me.filter_edit_Transaction.Text = "Transaktion"
        '
        'cmdDeleteTransaction2
        '
        Me.cmdDeleteTransaction2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteTransaction2.Location = New System.Drawing.Point(1316, 40)
        Me.cmdDeleteTransaction2.Name = "cmdDeleteTransaction2"
        Me.cmdDeleteTransaction2.Size = New System.Drawing.Size(120, 35)
        Me.cmdDeleteTransaction2.TabIndex = 19
        Me.cmdDeleteTransaction2.Text = "Buchung &Löschen"
        Me.cmdDeleteTransaction2.UseVisualStyleBackColor = True
        '
        'filter_edit_Account
        '
        Me.filter_edit_Account.BackColor = System.Drawing.SystemColors.Window
        Me.filter_edit_Account.Checked = False
        Me.filter_edit_Account.Location = New System.Drawing.Point(495, 4)
        Me.filter_edit_Account.Name = "filter_edit_Account"
        Me.filter_edit_Account.Readonly = False
        Me.filter_edit_Account.ShowCheckbox = True
        Me.filter_edit_Account.Size = New System.Drawing.Size(158, 104)
        Me.filter_edit_Account.TabIndex = 18
        Me.filter_edit_Account.TabStop = False
        Me.filter_edit_Account.Text = "Kontierung"
        '
        'filter_edit_Created
        '
        Me.filter_edit_Created.BackColor = System.Drawing.SystemColors.Window
        Me.filter_edit_Created.Checked = True
        Me.filter_edit_Created.Location = New System.Drawing.Point(3, 4)
        Me.filter_edit_Created.Name = "filter_edit_Created"
        Me.filter_edit_Created.Readonly = False
        Me.filter_edit_Created.ShowCheckbox = True
        Me.filter_edit_Created.Size = New System.Drawing.Size(158, 104)
        Me.filter_edit_Created.TabIndex = 17
        Me.filter_edit_Created.TabStop = False
        Me.filter_edit_Created.Text = "Erfassung"
        '
        'filter_edit_Description
        '
        Me.filter_edit_Description.BackColor = System.Drawing.SystemColors.Window
        Me.filter_edit_Description.Checked = False
        Me.filter_edit_Description.Location = New System.Drawing.Point(659, 4)
        Me.filter_edit_Description.Name = "filter_edit_Description"
        Me.filter_edit_Description.Readonly = False
        Me.filter_edit_Description.ShowCheckbox = True
        Me.filter_edit_Description.Size = New System.Drawing.Size(158, 104)
        Me.filter_edit_Description.TabIndex = 21
        Me.filter_edit_Description.TabStop = False
        Me.filter_edit_Description.Text = "Buchungstext"
        '
        'filter_edit_Contract
        '
        Me.filter_edit_Contract.BackColor = System.Drawing.SystemColors.Window
        Me.filter_edit_Contract.Checked = False
        Me.filter_edit_Contract.Location = New System.Drawing.Point(331, 4)
        Me.filter_edit_Contract.Name = "filter_edit_Contract"
        Me.filter_edit_Contract.Readonly = False
        Me.filter_edit_Contract.ShowCheckbox = True
        Me.filter_edit_Contract.Size = New System.Drawing.Size(158, 104)
        Me.filter_edit_Contract.TabIndex = 15
        Me.filter_edit_Contract.TabStop = False
        Me.filter_edit_Contract.Text = "Beteiligung/Vertrag"
        '
        'filter_edit_DocumentDate
        '
        Me.filter_edit_DocumentDate.BackColor = System.Drawing.SystemColors.Window
        Me.filter_edit_DocumentDate.Checked = False
        Me.filter_edit_DocumentDate.Location = New System.Drawing.Point(167, 4)
        Me.filter_edit_DocumentDate.Name = "filter_edit_DocumentDate"
        Me.filter_edit_DocumentDate.Readonly = False
        Me.filter_edit_DocumentDate.ShowCheckbox = True
        Me.filter_edit_DocumentDate.Size = New System.Drawing.Size(158, 50)
        Me.filter_edit_DocumentDate.TabIndex = 13
        Me.filter_edit_DocumentDate.TabStop = False
        Me.filter_edit_DocumentDate.Text = "Buchungsperiode"
        '
        'filter_edit_ForeignCurrency
        '
        Me.filter_edit_ForeignCurrency.BackColor = System.Drawing.SystemColors.Window
        Me.filter_edit_ForeignCurrency.Checked = False
        Me.filter_edit_ForeignCurrency.Location = New System.Drawing.Point(987, 3)
        Me.filter_edit_ForeignCurrency.Name = "filter_edit_ForeignCurrency"
        Me.filter_edit_ForeignCurrency.Readonly = False
        Me.filter_edit_ForeignCurrency.ShowCheckbox = True
        Me.filter_edit_ForeignCurrency.Size = New System.Drawing.Size(195, 104)
        Me.filter_edit_ForeignCurrency.TabIndex = 17
        Me.filter_edit_ForeignCurrency.TabStop = False
        Me.filter_edit_ForeignCurrency.Text = "Fremdwährung"
        '
        'tabJournal
        '
        Me.tabJournal.BackColor = System.Drawing.SystemColors.Window
        Me.tabJournal.Controls.Add(Me.cmdShowJournalHistory)
        Me.tabJournal.Controls.Add(Me.filter_journal_Journaled)
        Me.tabJournal.Controls.Add(Me.filter_journal_Account)
        Me.tabJournal.Controls.Add(Me.filter_journal_AccountType)
        Me.tabJournal.Controls.Add(Me.filter_journal_Created)
        Me.tabJournal.Controls.Add(Me.filter_journal_Transaction)
        Me.tabJournal.Controls.Add(Me.filter_journal_Contract)
        Me.tabJournal.Controls.Add(Me.filter_journal_DocumentDate)
        Me.tabJournal.Controls.Add(Me.cmdResetJournalingPeriod)
        Me.tabJournal.Controls.Add(Me.cmdSetJournalingPeriod)
        Me.tabJournal.Controls.Add(Me.cmdJournalTransactions)
        Me.tabJournal.Location = New System.Drawing.Point(4, 22)
        Me.tabJournal.Name = "tabJournal"
        Me.tabJournal.Size = New System.Drawing.Size(1439, 114)
        Me.tabJournal.TabIndex = 2
        Me.tabJournal.Text = "Buchungen festschreiben"
        '
        'cmdShowJournalHistory
        '
        Me.cmdShowJournalHistory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdShowJournalHistory.Location = New System.Drawing.Point(1283, 5)
        Me.cmdShowJournalHistory.Name = "cmdShowJournalHistory"
        Me.cmdShowJournalHistory.Size = New System.Drawing.Size(27, 23)
        Me.cmdShowJournalHistory.TabIndex = 25
        Me.cmdShowJournalHistory.UseVisualStyleBackColor = True
        '
        'filter_journal_Journaled
        '
        Me.filter_journal_Journaled.BackColor = System.Drawing.SystemColors.Window
        Me.filter_journal_Journaled.Checked = True
        Me.filter_journal_Journaled.Location = New System.Drawing.Point(823, 4)
        Me.filter_journal_Journaled.Name = "filter_journal_Journaled"
        Me.filter_journal_Journaled.Readonly = False
        Me.filter_journal_Journaled.ShowCheckbox = True
        Me.filter_journal_Journaled.Size = New System.Drawing.Size(158, 104)
        Me.filter_journal_Journaled.TabIndex = 24
        Me.filter_journal_Journaled.TabStop = False
        Me.filter_journal_Journaled.Text = "Festschreibung (unsichtbar)"
        Me.filter_journal_Journaled.Visible = False
        '
        'filter_journal_Account
        '
        Me.filter_journal_Account.BackColor = System.Drawing.SystemColors.Window
        Me.filter_journal_Account.Checked = False
        Me.filter_journal_Account.Location = New System.Drawing.Point(495, 4)
        Me.filter_journal_Account.Name = "filter_journal_Account"
        Me.filter_journal_Account.Readonly = False
        Me.filter_journal_Account.ShowCheckbox = True
        Me.filter_journal_Account.Size = New System.Drawing.Size(158, 104)
        Me.filter_journal_Account.TabIndex = 23
        Me.filter_journal_Account.TabStop = False
        Me.filter_journal_Account.Text = "Kontierung"
        '
        'filter_journal_AccountType
        '
        Me.filter_journal_AccountType.BackColor = System.Drawing.SystemColors.Window
        Me.filter_journal_AccountType.Checked = False
        Me.filter_journal_AccountType.Location = New System.Drawing.Point(659, 4)
        Me.filter_journal_AccountType.Name = "filter_journal_AccountType"
        Me.filter_journal_AccountType.Readonly = False
        Me.filter_journal_AccountType.ShowCheckbox = True
        Me.filter_journal_AccountType.Size = New System.Drawing.Size(158, 104)
        Me.filter_journal_AccountType.TabIndex = 24
        Me.filter_journal_AccountType.TabStop = False
        Me.filter_journal_AccountType.Text = "Konto-Typ"
        '
        'filter_journal_Created
        '
        Me.filter_journal_Created.BackColor = System.Drawing.SystemColors.Window
        Me.filter_journal_Created.Checked = False
        Me.filter_journal_Created.Location = New System.Drawing.Point(3, 4)
        Me.filter_journal_Created.Name = "filter_journal_Created"
        Me.filter_journal_Created.Readonly = False
        Me.filter_journal_Created.ShowCheckbox = True
        Me.filter_journal_Created.Size = New System.Drawing.Size(158, 104)
        Me.filter_journal_Created.TabIndex = 22
        Me.filter_journal_Created.TabStop = False
        Me.filter_journal_Created.Text = "Erfassung"
        '
        'filter_journal_Transaction
        '
        Me.filter_journal_Transaction.BackColor = System.Drawing.SystemColors.Window
        Me.filter_journal_Transaction.Checked = False
        Me.filter_journal_Transaction.Location = New System.Drawing.Point(167, 57)
        Me.filter_journal_Transaction.Name = "filter_journal_Transaction"
        Me.filter_journal_Transaction.Readonly = False
        Me.filter_journal_Transaction.ShowCheckbox = True
        Me.filter_journal_Transaction.Size = New System.Drawing.Size(158, 51)
        Me.filter_journal_Transaction.TabIndex = 21
        Me.filter_journal_Transaction.TabStop = False
        Me.filter_journal_Transaction.Text = "Transaktion"
        '
        'filter_journal_Contract
        '
        Me.filter_journal_Contract.BackColor = System.Drawing.SystemColors.Window
        Me.filter_journal_Contract.Checked = False
        Me.filter_journal_Contract.Location = New System.Drawing.Point(331, 4)
        Me.filter_journal_Contract.Name = "filter_journal_Contract"
        Me.filter_journal_Contract.Readonly = False
        Me.filter_journal_Contract.ShowCheckbox = True
        Me.filter_journal_Contract.Size = New System.Drawing.Size(158, 104)
        Me.filter_journal_Contract.TabIndex = 20
        Me.filter_journal_Contract.TabStop = False
        Me.filter_journal_Contract.Text = "Beteiligung/Vertrag"
        '
        'filter_journal_DocumentDate
        '
        Me.filter_journal_DocumentDate.BackColor = System.Drawing.SystemColors.Window
        Me.filter_journal_DocumentDate.Checked = False
        Me.filter_journal_DocumentDate.Location = New System.Drawing.Point(167, 4)
        Me.filter_journal_DocumentDate.Name = "filter_journal_DocumentDate"
        Me.filter_journal_DocumentDate.Readonly = False
        Me.filter_journal_DocumentDate.ShowCheckbox = True
        Me.filter_journal_DocumentDate.Size = New System.Drawing.Size(158, 50)
        Me.filter_journal_DocumentDate.TabIndex = 19
        Me.filter_journal_DocumentDate.TabStop = False
        Me.filter_journal_DocumentDate.Text = "Buchungsperiode"
        '
        'tabExport
        '
        Me.tabExport.BackColor = System.Drawing.SystemColors.Window
        Me.tabExport.Controls.Add(Me.filter_export_Created)
        Me.tabExport.Controls.Add(Me.filter_export_Exported)
        Me.tabExport.Controls.Add(Me.filter_export_AccountType)
        Me.tabExport.Controls.Add(Me.cmdExportTransactionsTest)
        Me.tabExport.Controls.Add(Me.cmdExportTransactions)
        Me.tabExport.Controls.Add(Me.filter_export_Contract)
        Me.tabExport.Controls.Add(Me.filter_export_Journaled)
        Me.tabExport.Controls.Add(Me.filter_export_DocumentDate)
        Me.tabExport.Controls.Add(Me.filter_export_Transaction)
        Me.tabExport.Controls.Add(Me.groupExportOptions)
        Me.tabExport.Location = New System.Drawing.Point(4, 22)
        Me.tabExport.Name = "tabExport"
        Me.tabExport.Padding = New System.Windows.Forms.Padding(3)
        Me.tabExport.Size = New System.Drawing.Size(1439, 114)
        Me.tabExport.TabIndex = 3
        Me.tabExport.Text = "Buchungen exportieren"
        '
        'filter_export_Created
        '
        Me.filter_export_Created.BackColor = System.Drawing.SystemColors.Window
        Me.filter_export_Created.Checked = False
        Me.filter_export_Created.Location = New System.Drawing.Point(3, 4)
        Me.filter_export_Created.Name = "filter_export_Created"
        Me.filter_export_Created.Readonly = False
        Me.filter_export_Created.ShowCheckbox = True
        Me.filter_export_Created.Size = New System.Drawing.Size(158, 104)
        Me.filter_export_Created.TabIndex = 22
        Me.filter_export_Created.TabStop = False
        Me.filter_export_Created.Text = "Erfassung"
        '
        'filter_export_Exported
        '
        Me.filter_export_Exported.BackColor = System.Drawing.SystemColors.Window
        Me.filter_export_Exported.Checked = True
        Me.filter_export_Exported.Location = New System.Drawing.Point(495, 4)
        Me.filter_export_Exported.Name = "filter_export_Exported"
        Me.filter_export_Exported.Readonly = False
        Me.filter_export_Exported.ShowCheckbox = True
        Me.filter_export_Exported.Size = New System.Drawing.Size(158, 104)
        Me.filter_export_Exported.TabIndex = 33
        Me.filter_export_Exported.TabStop = False
        Me.filter_export_Exported.Text = "Exportiert"
        '
        'filter_export_AccountType
        '
        Me.filter_export_AccountType.BackColor = System.Drawing.SystemColors.Window
        Me.filter_export_AccountType.Checked = True
        Me.filter_export_AccountType.Location = New System.Drawing.Point(659, 4)
        Me.filter_export_AccountType.Name = "filter_export_AccountType"
        Me.filter_export_AccountType.Readonly = False
        Me.filter_export_AccountType.ShowCheckbox = True
        Me.filter_export_AccountType.Size = New System.Drawing.Size(158, 104)
        Me.filter_export_AccountType.TabIndex = 34
        Me.filter_export_AccountType.TabStop = False
        Me.filter_export_AccountType.Text = "Konto-Typ"
        '
        'cmdExportTransactionsTest
        '
        Me.cmdExportTransactionsTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdExportTransactionsTest.Location = New System.Drawing.Point(1316, 40)
        Me.cmdExportTransactionsTest.Name = "cmdExportTransactionsTest"
        Me.cmdExportTransactionsTest.Size = New System.Drawing.Size(120, 35)
        Me.cmdExportTransactionsTest.TabIndex = 32
        Me.cmdExportTransactionsTest.Text = "Testexport"
        Me.cmdExportTransactionsTest.UseVisualStyleBackColor = True
        '
        'cmdExportTransactions
        '
        Me.cmdExportTransactions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdExportTransactions.Location = New System.Drawing.Point(1316, 4)
        Me.cmdExportTransactions.Name = "cmdExportTransactions"
        Me.cmdExportTransactions.Size = New System.Drawing.Size(120, 35)
        Me.cmdExportTransactions.TabIndex = 31
        Me.cmdExportTransactions.Text = "Export"
        Me.cmdExportTransactions.UseVisualStyleBackColor = True
        '
        'filter_export_Contract
        '
        Me.filter_export_Contract.BackColor = System.Drawing.SystemColors.Window
        Me.filter_export_Contract.Checked = False
        Me.filter_export_Contract.Location = New System.Drawing.Point(331, 4)
        Me.filter_export_Contract.Name = "filter_export_Contract"
        Me.filter_export_Contract.Readonly = False
        Me.filter_export_Contract.ShowCheckbox = True
        Me.filter_export_Contract.Size = New System.Drawing.Size(158, 104)
        Me.filter_export_Contract.TabIndex = 20
        Me.filter_export_Contract.TabStop = False
        Me.filter_export_Contract.Text = "Beteiligung/Vertrag"
        '
        'filter_export_Journaled
        '
        Me.filter_export_Journaled.BackColor = System.Drawing.SystemColors.Window
        Me.filter_export_Journaled.Checked = True
        Me.filter_export_Journaled.Location = New System.Drawing.Point(823, 4)
        Me.filter_export_Journaled.Name = "filter_export_Journaled"
        Me.filter_export_Journaled.Readonly = False
        Me.filter_export_Journaled.ShowCheckbox = True
        Me.filter_export_Journaled.Size = New System.Drawing.Size(158, 104)
        Me.filter_export_Journaled.TabIndex = 30
        Me.filter_export_Journaled.TabStop = False
        Me.filter_export_Journaled.Text = "Festschreibung"
        '
        'filter_export_DocumentDate
        '
        Me.filter_export_DocumentDate.BackColor = System.Drawing.SystemColors.Window
        Me.filter_export_DocumentDate.Checked = False
        Me.filter_export_DocumentDate.Location = New System.Drawing.Point(167, 4)
        Me.filter_export_DocumentDate.Name = "filter_export_DocumentDate"
        Me.filter_export_DocumentDate.Readonly = False
        Me.filter_export_DocumentDate.ShowCheckbox = True
        Me.filter_export_DocumentDate.Size = New System.Drawing.Size(158, 50)
        Me.filter_export_DocumentDate.TabIndex = 25
        Me.filter_export_DocumentDate.TabStop = False
        Me.filter_export_DocumentDate.Text = "Buchungsperiode"
        '
        'filter_export_Transaction
        '
        Me.filter_export_Transaction.BackColor = System.Drawing.SystemColors.Window
        Me.filter_export_Transaction.Checked = False
        Me.filter_export_Transaction.Location = New System.Drawing.Point(167, 57)
        Me.filter_export_Transaction.Name = "filter_export_Transaction"
        Me.filter_export_Transaction.Readonly = False
        Me.filter_export_Transaction.ShowCheckbox = True
        Me.filter_export_Transaction.Size = New System.Drawing.Size(158, 51)
        Me.filter_export_Transaction.TabIndex = 21
        Me.filter_export_Transaction.TabStop = False
        Me.filter_export_Transaction.Text = "Transaktion"
        '
        'groupExportOptions
        '
        Me.groupExportOptions.BackColor = System.Drawing.SystemColors.Window
        Me.groupExportOptions.Checked = True
        Me.groupExportOptions.Controls.Add(Me.radioFileDoubleLine)
        Me.groupExportOptions.Controls.Add(Me.radioFileSingleLine)
        Me.groupExportOptions.Controls.Add(Me.chkCreateExportReceipt)
        Me.groupExportOptions.Location = New System.Drawing.Point(988, 4)
        Me.groupExportOptions.Name = "groupExportOptions"
        Me.groupExportOptions.Readonly = False
        Me.groupExportOptions.ShowCheckbox = False
        Me.groupExportOptions.Size = New System.Drawing.Size(214, 104)
        Me.groupExportOptions.TabIndex = 36
        Me.groupExportOptions.TabStop = False
        Me.groupExportOptions.Text = "Exportoptionen"
        '
        'radioFileDoubleLine
        '
        Me.radioFileDoubleLine.AutoSize = True
        Me.radioFileDoubleLine.Caption = "Buchungssatz in zwei Zeilen (H+S)"
        Me.radioFileDoubleLine.ControlName = Nothing
        Me.radioFileDoubleLine.Data = CType(False, Object)
        Me.radioFileDoubleLine.Location = New System.Drawing.Point(6, 45)
        Me.radioFileDoubleLine.Name = "radioFileDoubleLine"
        Me.radioFileDoubleLine.Size = New System.Drawing.Size(189, 17)
        Me.radioFileDoubleLine.TabIndex = 35
        Me.radioFileDoubleLine.Text = "Buchungssatz in zwei Zeilen (H+S)"
        Me.radioFileDoubleLine.UseVisualStyleBackColor = True
        Me.radioFileDoubleLine.Value = False
        '
        'radioFileSingleLine
        '
        Me.radioFileSingleLine.AutoSize = True
        Me.radioFileSingleLine.Caption = "ein Buchungssatz je Zeile (Standard)"
        Me.radioFileSingleLine.Checked = True
        Me.radioFileSingleLine.ControlName = Nothing
        Me.radioFileSingleLine.Data = CType(True, Object)
        Me.radioFileSingleLine.Location = New System.Drawing.Point(6, 19)
        Me.radioFileSingleLine.Name = "radioFileSingleLine"
        Me.radioFileSingleLine.Size = New System.Drawing.Size(198, 17)
        Me.radioFileSingleLine.TabIndex = 35
        Me.radioFileSingleLine.TabStop = True
        Me.radioFileSingleLine.Text = "ein Buchungssatz je Zeile (Standard)"
        Me.radioFileSingleLine.UseVisualStyleBackColor = True
        Me.radioFileSingleLine.Value = True
        '
        'chkCreateExportReceipt
        '
        Me.chkCreateExportReceipt.AutoSize = True
        Me.chkCreateExportReceipt.Caption = "Begleitzettel erstellen"
        Me.chkCreateExportReceipt.Checked = True
        Me.chkCreateExportReceipt.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCreateExportReceipt.ControlName = Nothing
        Me.chkCreateExportReceipt.Data = CType(True, Object)
        Me.chkCreateExportReceipt.Location = New System.Drawing.Point(6, 72)
        Me.chkCreateExportReceipt.Name = "chkCreateExportReceipt"
        Me.chkCreateExportReceipt.Size = New System.Drawing.Size(125, 17)
        Me.chkCreateExportReceipt.TabIndex = 34
        Me.chkCreateExportReceipt.Text = "Begleitzettel erstellen"
        Me.chkCreateExportReceipt.UseVisualStyleBackColor = True
        Me.chkCreateExportReceipt.Value = True
        '
        'BindingNavigator
        '
        Me.BindingNavigator.AddNewItem = Nothing
        Me.BindingNavigator.CountItem = Me.BindingNavigatorCountItem
        Me.BindingNavigator.DeleteItem = Nothing
        Me.BindingNavigator.Dock = System.Windows.Forms.DockStyle.None
        Me.BindingNavigator.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BindingNavigatorMoveFirstItem, Me.BindingNavigatorMovePreviousItem, Me.BindingNavigatorSeparator, Me.BindingNavigatorPositionItem, Me.BindingNavigatorCountItem, Me.BindingNavigatorSeparator1, Me.BindingNavigatorMoveNextItem, Me.BindingNavigatorMoveLastItem})
        Me.BindingNavigator.Location = New System.Drawing.Point(677, 278)
        Me.BindingNavigator.MoveFirstItem = Me.BindingNavigatorMoveFirstItem
        Me.BindingNavigator.MoveLastItem = Me.BindingNavigatorMoveLastItem
        Me.BindingNavigator.MoveNextItem = Me.BindingNavigatorMoveNextItem
        Me.BindingNavigator.MovePreviousItem = Me.BindingNavigatorMovePreviousItem
        Me.BindingNavigator.Name = "BindingNavigator"
        Me.BindingNavigator.PositionItem = Me.BindingNavigatorPositionItem
        Me.BindingNavigator.Size = New System.Drawing.Size(203, 25)
        Me.BindingNavigator.TabIndex = 16
        Me.BindingNavigator.Text = "BindingNavigator1"
        '
        'BindingNavigatorCountItem
        '
        Me.BindingNavigatorCountItem.Name = "BindingNavigatorCountItem"
        Me.BindingNavigatorCountItem.Size = New System.Drawing.Size(35, 22)
        Me.BindingNavigatorCountItem.Text = "of {0}"
        Me.BindingNavigatorCountItem.ToolTipText = "Total number of items"
        '
        'BindingNavigatorMoveFirstItem
        '
        Me.BindingNavigatorMoveFirstItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BindingNavigatorMoveFirstItem.Name = "BindingNavigatorMoveFirstItem"
        Me.BindingNavigatorMoveFirstItem.RightToLeftAutoMirrorImage = True
        Me.BindingNavigatorMoveFirstItem.Size = New System.Drawing.Size(23, 22)
        Me.BindingNavigatorMoveFirstItem.Text = "Move first"
        '
        'BindingNavigatorMovePreviousItem
        '
        Me.BindingNavigatorMovePreviousItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BindingNavigatorMovePreviousItem.Name = "BindingNavigatorMovePreviousItem"
        Me.BindingNavigatorMovePreviousItem.RightToLeftAutoMirrorImage = True
        Me.BindingNavigatorMovePreviousItem.Size = New System.Drawing.Size(23, 22)
        Me.BindingNavigatorMovePreviousItem.Text = "Move previous"
        '
        'BindingNavigatorSeparator
        '
        Me.BindingNavigatorSeparator.Name = "BindingNavigatorSeparator"
        Me.BindingNavigatorSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'BindingNavigatorPositionItem
        '
        Me.BindingNavigatorPositionItem.AccessibleName = "Position"
        Me.BindingNavigatorPositionItem.AutoSize = False
        Me.BindingNavigatorPositionItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.BindingNavigatorPositionItem.Name = "BindingNavigatorPositionItem"
        Me.BindingNavigatorPositionItem.Size = New System.Drawing.Size(50, 21)
        Me.BindingNavigatorPositionItem.Text = "0"
        Me.BindingNavigatorPositionItem.ToolTipText = "Current position"
        '
        'BindingNavigatorSeparator1
        '
        Me.BindingNavigatorSeparator1.Name = "BindingNavigatorSeparator1"
        Me.BindingNavigatorSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'BindingNavigatorMoveNextItem
        '
        Me.BindingNavigatorMoveNextItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BindingNavigatorMoveNextItem.Name = "BindingNavigatorMoveNextItem"
        Me.BindingNavigatorMoveNextItem.RightToLeftAutoMirrorImage = True
        Me.BindingNavigatorMoveNextItem.Size = New System.Drawing.Size(23, 22)
        Me.BindingNavigatorMoveNextItem.Text = "Move next"
        '
        'BindingNavigatorMoveLastItem
        '
        Me.BindingNavigatorMoveLastItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BindingNavigatorMoveLastItem.Name = "BindingNavigatorMoveLastItem"
        Me.BindingNavigatorMoveLastItem.RightToLeftAutoMirrorImage = True
        Me.BindingNavigatorMoveLastItem.Size = New System.Drawing.Size(23, 22)
        Me.BindingNavigatorMoveLastItem.Text = "Move last"
        '
        'ctlForeignTrade
        '
        Me.ctlForeignTrade.BackColor = System.Drawing.SystemColors.Info
        Me.ctlForeignTrade.ControlName = Nothing
        Me.ctlForeignTrade.Data = Nothing
        Me.ctlForeignTrade.DateValue = Nothing
        Me.ctlForeignTrade.Location = New System.Drawing.Point(84, 61)
        Me.ctlForeignTrade.Name = "ctlForeignTrade"
        Me.ctlForeignTrade.Size = New System.Drawing.Size(98, 20)
        Me.ctlForeignTrade.TabIndex = 12
        Me.ctlForeignTrade.ValidatingType = GetType(Date)
        Me.ctlForeignTrade.Value = Nothing
        Me.ctlForeignTrade.WithTime = False
        '
        'ctlForeignValue
        '
        Me.ctlForeignValue.Alignment = 1
        Me.ctlForeignValue.BackColor = System.Drawing.SystemColors.Info
        Me.ctlForeignValue.ControlName = Nothing
        Me.ctlForeignValue.Data = ""
        Me.ctlForeignValue.Format = "N2"
        Me.ctlForeignValue.IconColor = System.Drawing.SystemColors.Window
        Me.ctlForeignValue.Location = New System.Drawing.Point(84, 17)
        Me.ctlForeignValue.Name = "ctlForeignValue"
        Me.ctlForeignValue.Size = New System.Drawing.Size(98, 20)
        Me.ctlForeignValue.TabIndex = 15
        Me.ctlForeignValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ctlForeignCurrency
        '
        Me.ctlForeignCurrency.BackColor = System.Drawing.SystemColors.Info
        Me.ctlForeignCurrency.CategoryControlName = Nothing
        Me.ctlForeignCurrency.CategoryFilterFieldID = Nothing
        Me.ctlForeignCurrency.EditEntriesDelegate = Nothing
        Me.ctlForeignCurrency.Location = New System.Drawing.Point(188, 17)
        Me.ctlForeignCurrency.MaxDropDownItems = 30
        Me.ctlForeignCurrency.Name = "ctlForeignCurrency"
        Me.ctlForeignCurrency.ShowAllColumnsInTextbox = False
        Me.ctlForeignCurrency.Size = New System.Drawing.Size(51, 21)
        Me.ctlForeignCurrency.TabIndex = 16
        Me.ctlForeignCurrency.Tag = "list,64000,64000,64800|filter,64000,!@24664"
        Me.ctlForeignCurrency.UnselectEnabled = True
        Me.ctlForeignCurrency.ValidatorErrorMessage = Nothing
        Me.ctlForeignCurrency.ValidatorRegEx = Nothing
        Me.ctlForeignCurrency.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'ctlForeignRate
        '
        Me.ctlForeignRate.Alignment = 1
        Me.ctlForeignRate.BackColor = System.Drawing.SystemColors.Info
        Me.ctlForeignRate.ControlName = Nothing
        Me.ctlForeignRate.Data = ""
        Me.ctlForeignRate.Format = "N6"
        Me.ctlForeignRate.IconColor = System.Drawing.SystemColors.Window
        Me.ctlForeignRate.Location = New System.Drawing.Point(84, 39)
        Me.ctlForeignRate.Name = "ctlForeignRate"
        Me.ctlForeignRate.Size = New System.Drawing.Size(98, 20)
        Me.ctlForeignRate.TabIndex = 18
        Me.ctlForeignRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkShowOnly1000
        '
        Me.chkShowOnly1000.AutoSize = True
        Me.chkShowOnly1000.Caption = "nur die ersten 1000 anzeigen"
        Me.chkShowOnly1000.Checked = True
        Me.chkShowOnly1000.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkShowOnly1000.ControlName = Nothing
        Me.chkShowOnly1000.Data = CType(True, Object)
        Me.chkShowOnly1000.Location = New System.Drawing.Point(677, 258)
        Me.chkShowOnly1000.Name = "chkShowOnly1000"
        Me.chkShowOnly1000.Size = New System.Drawing.Size(163, 17)
        Me.chkShowOnly1000.TabIndex = 17
        Me.chkShowOnly1000.Text = "nur die ersten 1000 anzeigen"
        Me.chkShowOnly1000.UseVisualStyleBackColor = True
        Me.chkShowOnly1000.Value = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Umrechnung"
        '
        'groupForeignCurrency
        '
        Me.groupForeignCurrency.BackColor = System.Drawing.SystemColors.Window
        Me.groupForeignCurrency.Checked = True
        Me.groupForeignCurrency.Controls.Add(Me.ctlForeignSource)
        Me.groupForeignCurrency.Controls.Add(Me.lblExchangeRateSource)
        Me.groupForeignCurrency.Controls.Add(Me.ctlIsForeignValue)
        Me.groupForeignCurrency.Controls.Add(Me.cmdGetExchangeRate)
        Me.groupForeignCurrency.Controls.Add(Me.Label3)
        Me.groupForeignCurrency.Controls.Add(Me.ctlForeignRate)
        Me.groupForeignCurrency.Controls.Add(Me.ctlForeignCurrency)
        Me.groupForeignCurrency.Controls.Add(Me.Label2)
        Me.groupForeignCurrency.Controls.Add(Me.ctlForeignValue)
        Me.groupForeignCurrency.Controls.Add(Me.Label1)
        Me.groupForeignCurrency.Controls.Add(Me.ctlForeignTrade)
        Me.groupForeignCurrency.Location = New System.Drawing.Point(666, 147)
        Me.groupForeignCurrency.Name = "groupForeignCurrency"
        Me.groupForeignCurrency.Readonly = False
        Me.groupForeignCurrency.ShowCheckbox = False
        Me.groupForeignCurrency.Size = New System.Drawing.Size(301, 109)
        Me.groupForeignCurrency.TabIndex = 18
        Me.groupForeignCurrency.TabStop = False
        Me.groupForeignCurrency.Text = "Fremdwährung"
        '
        'ctlForeignSource
        '
        Me.ctlForeignSource.BackColor = System.Drawing.SystemColors.Info
        Me.ctlForeignSource.CategoryControlName = Nothing
        Me.ctlForeignSource.CategoryFilterFieldID = Nothing
        Me.ctlForeignSource.EditEntriesDelegate = Nothing
        Me.ctlForeignSource.Location = New System.Drawing.Point(188, 61)
        Me.ctlForeignSource.MaxDropDownItems = 30
        Me.ctlForeignSource.Name = "ctlForeignSource"
        Me.ctlForeignSource.ShowAllColumnsInTextbox = False
        Me.ctlForeignSource.Size = New System.Drawing.Size(107, 21)
        Me.ctlForeignSource.TabIndex = 22
        Me.ctlForeignSource.Tag = "Lookup,ExchangeRateSource"
        Me.ctlForeignSource.UnselectEnabled = True
        Me.ctlForeignSource.ValidatorErrorMessage = Nothing
        Me.ctlForeignSource.ValidatorRegEx = Nothing
        Me.ctlForeignSource.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'lblExchangeRateSource
        '
        Me.lblExchangeRateSource.AutoSize = True
        Me.lblExchangeRateSource.Location = New System.Drawing.Point(185, 45)
        Me.lblExchangeRateSource.Name = "lblExchangeRateSource"
        Me.lblExchangeRateSource.Size = New System.Drawing.Size(100, 13)
        Me.lblExchangeRateSource.TabIndex = 21
        Me.lblExchangeRateSource.Text = "Wechselkursquelle:"
        '
        'ctlIsForeignValue
        '
        Me.ctlIsForeignValue.AutoSize = True
        Me.ctlIsForeignValue.Caption = "Wert in Fremdwährung"
        Me.ctlIsForeignValue.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ctlIsForeignValue.ControlName = Nothing
        Me.ctlIsForeignValue.Data = CType(False, Object)
        Me.ctlIsForeignValue.Location = New System.Drawing.Point(6, 85)
        Me.ctlIsForeignValue.Name = "ctlIsForeignValue"
        Me.ctlIsForeignValue.Size = New System.Drawing.Size(133, 17)
        Me.ctlIsForeignValue.TabIndex = 20
        Me.ctlIsForeignValue.Text = "Wert in Fremdwährung"
        Me.ctlIsForeignValue.UseVisualStyleBackColor = True
        Me.ctlIsForeignValue.Value = False
        '
        'cmdGetExchangeRate
        '
        Me.cmdGetExchangeRate.Location = New System.Drawing.Point(162, 84)
        Me.cmdGetExchangeRate.Name = "cmdGetExchangeRate"
        Me.cmdGetExchangeRate.Size = New System.Drawing.Size(134, 21)
        Me.cmdGetExchangeRate.TabIndex = 19
        Me.cmdGetExchangeRate.Text = "Wechselkurs abfragen"
        Me.cmdGetExchangeRate.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 42)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(69, 13)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Wechselkurs"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Betrag"
        '
        'frmStapelBuchung
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1458, 761)
        Me.Controls.Add(Me.groupForeignCurrency)
        Me.Controls.Add(Me.chkShowOnly1000)
        Me.Controls.Add(Me.BindingNavigator)
        Me.Controls.Add(Me.groupDetails2)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.gridTrans)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.groupDetails)
        Me.MinimumSize = New System.Drawing.Size(1365, 800)
        Me.Name = "frmStapelBuchung"
        CType(Me.gridTrans, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupDetails.ResumeLayout(False)
        Me.groupDetails.PerformLayout()
        Me.groupDetails2.ResumeLayout(False)
        Me.groupDetails2.PerformLayout()
        Me.tabMain.ResumeLayout(False)
        Me.tabCreate.ResumeLayout(False)
        Me.groupTemplate.ResumeLayout(False)
        Me.tabEditDelete.ResumeLayout(False)
        Me.tabJournal.ResumeLayout(False)
        Me.tabExport.ResumeLayout(False)
        Me.groupExportOptions.ResumeLayout(False)
        Me.groupExportOptions.PerformLayout()
        CType(Me.BindingNavigator, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BindingNavigator.ResumeLayout(False)
        Me.BindingNavigator.PerformLayout()
        Me.groupForeignCurrency.ResumeLayout(False)
        Me.groupForeignCurrency.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
