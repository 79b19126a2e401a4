Partial Class frmCampaign
    Inherits frmDataPaneForm

    Friend WithEvents chkArchiveSMS As ucCustomFormCheckBox
    Public WithEvents Frame1 As ucGroupBox
    Public WithEvents Label2 As Label
    Public WithEvents optTable0 As ucCustomFormRadioButton
    Public WithEvents optTable1 As ucCustomFormRadioButton
    Public WithEvents optTable2 As ucCustomFormRadioButton
    Public WithEvents optTable3 As ucCustomFormRadioButton
    Public WithEvents optTable4 As ucCustomFormRadioButton
    Public WithEvents optTable5 As ucCustomFormRadioButton
    Public WithEvents frPrint As ucCustomFormGroupBox
    Public WithEvents chkArchive As ucCustomFormCheckBox
    Public WithEvents cbReports1 As ucSearchBox
    Public WithEvents cbPrinters As ucCustomFormComboBox
    Friend WithEvents Progress As ucSpecialProgress
    Friend WithEvents frProv As ucCustomFormGroupBox
    Friend WithEvents txtExportDir As ucCustomFormTextBox
    Friend WithEvents lblExportDir As ucCustomFormLabel
    Friend WithEvents lblReports As Label
    Friend WithEvents lblOutput As Label
    Public WithEvents cbReports3 As ucSearchBox
    Public WithEvents cbReports2 As ucSearchBox
    Public WithEvents cbReports5 As ucSearchBox
    Public WithEvents cbReports4 As ucSearchBox
    Friend WithEvents gridRecipients As ucDataGridView
    Friend WithEvents ID As DataGridViewTextBoxColumn
    Friend WithEvents groupSelector As ucGroupBox
    Friend WithEvents txtPartialStop As ucCustomFormTextBox
    Friend WithEvents txtPartialStart As ucCustomFormTextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label3 As Label
    Public WithEvents btnCheckPartial As MimevelControlsButton
    Public WithEvents btCheckAll As MimevelControlsButton
    Public WithEvents btUncheckAll As MimevelControlsButton
    Friend WithEvents Label6 As Label
    Public WithEvents btnPartialSkip As MimevelControlsButton
    Friend WithEvents lblCount As Label
    Friend WithEvents ToolTip As ToolTip
    Public WithEvents btnPartialSkipBack As MimevelControlsButton
    Public WithEvents frSMS As ucCustomFormGroupBox
    Friend WithEvents txtSMS As ucCustomFormTextBox
    Friend WithEvents radioPredefinedQuery As ucCustomFormRadioButton
    Friend WithEvents radioQuery As ucCustomFormRadioButton
    Friend WithEvents searchReports As ucSearchBox
    Friend WithEvents groupData As ucGroupBox
    Friend WithEvents cmdEditQuery As MimevelControlsButton
    Friend WithEvents groupTables As ucGroupBox
    Friend WithEvents groupAction As ucGroupBox
    Public WithEvents chkOpenFiles As ucCustomFormCheckBox
    Friend WithEvents txtRecipientSource As ucCustomFormTextBox
    Friend WithEvents txtRecipientTable As ucCustomFormTextBox
    Friend WithEvents txtAction As ucCustomFormTextBox
    Friend WithEvents txtSQL As ucCustomFormTextBox

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        oLockUpdatePrintSpooledDocsSettingsXml = New clAutoLock()
        Initialized = True
    End Sub

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
        oLockUpdatePrintSpooledDocsSettingsXml = New clAutoLock()
        Initialized = True
    End Sub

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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cboTagType = New ucCustomFormComboBox()
        Me.txtTagComent = New ucCustomFormTextBox()
        Me.lblTagComent = New ucCustomFormLabel()
        Me.frCreateProperties = New ucCustomFormGroupBox()
        Me.lblPropertyGroup = New ucCustomFormLabel()
        Me.sbPropertyGroup = New ucSearchBox()
        Me.lblValue = New ucCustomFormLabel()
        Me.lblValidFrom = New ucCustomFormLabel()
        Me.lblDescription = New ucCustomFormLabel()
        Me.lblValidTo = New ucCustomFormLabel()
        Me.txtPropertyDescription = New ucCustomFormTextBox()
        Me.txtPropertyValidTo = New ucCustomFormDateField()
        Me.txtPropertyValidFrom = New ucCustomFormDateField()
        Me.sbPropertyType = New ucSearchBox()
        Me.lblPropertyType = New ucCustomFormLabel()
        Me.mtcPropertyValue = New ucCustomFormMultiTypeControl()
        Me.chkArchiveSMS = New ucCustomFormCheckBox()
        Me.Frame1 = New ucGroupBox()
        Me.Label2 = New Label()
        Me.optTable0 = New ucCustomFormRadioButton()
        Me.optTable1 = New ucCustomFormRadioButton()
        Me.optTable2 = New ucCustomFormRadioButton()
        Me.optTable3 = New ucCustomFormRadioButton()
        Me.optTable4 = New ucCustomFormRadioButton()
        Me.optTable5 = New ucCustomFormRadioButton()
        Me.frPrint = New ucCustomFormGroupBox()
        Me.chkArchive = New ucCustomFormCheckBox()
        Me.cbReports1 = New ucSearchBox()
        Me.cbPrinters = New ucCustomFormComboBox()
        Me.Progress = New ucSpecialProgress()
        Me.frProv = New ucCustomFormGroupBox()
        Me.txtExportDir = New ucCustomFormTextBox()
        Me.lblExportDir = New ucCustomFormLabel()
        Me.lblReports = New Label()
        Me.lblOutput = New Label()
        Me.cbReports3 = New ucSearchBox()
        Me.cbReports2 = New ucSearchBox()
        Me.cbReports5 = New ucSearchBox()
        Me.cbReports4 = New ucSearchBox()
        Me.gridRecipients = New ucDataGridView()
        Me.ID = New DataGridViewTextBoxColumn()
        Me.groupSelector = New ucGroupBox()
        Me.txtPartialStop = New ucCustomFormTextBox()
        Me.txtPartialStart = New ucCustomFormTextBox()
        Me.Label4 = New Label()
        Me.Label5 = New Label()
        Me.Label3 = New Label()
        Me.btnCheckPartial = New MimevelControlsButton()
        Me.btCheckAll = New MimevelControlsButton()
        Me.btUncheckAll = New MimevelControlsButton()
        Me.Label6 = New Label()
        Me.btnPartialSkip = New MimevelControlsButton()
        Me.lblCount = New Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnPartialSkipBack = New MimevelControlsButton()
        Me.frSMS = New ucCustomFormGroupBox()
        Me.txtSMS = New ucCustomFormTextBox()
        Me.radioPredefinedQuery = New ucCustomFormRadioButton()
        Me.radioQuery = New ucCustomFormRadioButton()
        Me.searchReports = New ucSearchBox()
        Me.groupData = New ucGroupBox()
        Me.cmdEditQuery = New MimevelControlsButton()
        Me.groupTables = New ucGroupBox()
        Me.groupAction = New ucGroupBox()
        Me.chkOpenFiles = New ucCustomFormCheckBox()
        Me.txtRecipientSource = New ucCustomFormTextBox()
        Me.txtRecipientTable = New ucCustomFormTextBox()
        Me.txtAction = New ucCustomFormTextBox()
        Me.txtSQL = New ucCustomFormTextBox()
        Me.btnReloadData = New MimevelControlsButton()
        Me.frEvent = New eAgentur.ucCustomFormGroupBox()
        Me.cfEventData = New eAgentur.ucCustomFormControl()
        Me.frCheckML = New eAgentur.ucCustomFormGroupBox()
        Me.cfCheckMLData = New eAgentur.ucCustomFormControl()
        Me.chkOpenMasterFile = New eAgentur.ucCustomFormCheckBox()
        Me.txtAllowedTables = New eAgentur.ucCustomFormTextBox()
        Me.frFileUpload = New eAgentur.ucCustomFormGroupBox()
        Me.chkReportsIdenticalForAllRecipient = New eAgentur.ucCustomFormCheckBox()
        Me.txtUploadFileName = New eAgentur.ucCustomFormTextBox()
        Me.btnDateiauswahl = New MimevelControlsButton()
        Me.txtUploadSettingsXml = New eAgentur.ucCustomFormTextBox()
        Me.Label8 = New Label()
        Me.Label7 = New Label()
        Me.txtBetreff = New eAgentur.ucCustomFormTextBox()
        Me.cbDmsEventType = New eAgentur.ucCustomFormComboBox()
        Me.groupCreateEvent = New eAgentur.ucCustomFormGroupBox()
        Me.chkFileUploadCreateEvent = New eAgentur.ucCustomFormCheckBox()
        Me.Label1 = New Label()
        Me.txtDmsEventDescription = New eAgentur.ucCustomFormTextBox()
        Me.Label9 = New Label()
        Me.frList = New eAgentur.ucCustomFormGroupBox()
        Me.frStartScript = New eAgentur.ucCustomFormGroupBox()
        Me.frStartProcess = New eAgentur.ucCustomFormGroupBox()
        Me.Label10 = New Label()
        Me.searchboxProcess = New eAgentur.ucSearchBox()
        Me.txtModulname = New eAgentur.ucCustomFormTextBox()
        Me.Label11 = New Label()
        Me.Label12 = New Label()
        Me.searchboxBearbeiter = New eAgentur.ucSearchBox()
        Me.txtMiscSettings = New eAgentur.ucCustomFormTextBox()
        Me.txtScriptname = New eAgentur.ucCustomFormTextBox()
        Me.lblMethode = New Label()
        Me.Label13 = New Label()
        Me.txtProcessAttributes = New eAgentur.ucCustomFormTextBox()
        Me.frKistam = New eAgentur.ucCustomFormGroupBox()
        Me.chkAnlassanfrage = New eAgentur.ucCustomFormCheckBox()
        Me.txtPrePostScript = New eAgentur.ucCustomFormTextBox()
        Me.lblPrePostScript = New Label()
        Me.btnEditAllowedTables = New MimevelControlsButton()
        Me.radioCSV = New eAgentur.ucCustomFormRadioButton()
        Me.txtData = New eAgentur.ucCustomFormTextBox()
        Me.cmdEditReport1 = New eAgentur.ucCustomFormPictureButton()
        Me.cmdEditReport5 = New eAgentur.ucCustomFormPictureButton()
        Me.cmdEditReport4 = New eAgentur.ucCustomFormPictureButton()
        Me.cmdEditReport3 = New eAgentur.ucCustomFormPictureButton()
        Me.cmdEditReport2 = New eAgentur.ucCustomFormPictureButton()
        Me.cmdEditCasyType = New eAgentur.ucCustomFormPictureButton()
        Me.btnRecipientDataDeleteSelectedRows = New MimevelControlsButton()
        Me.frPrintSpoolerDocuments = New eAgentur.ucCustomFormGroupBox()
        Me.chkPrintSpooledDocsCombineDocuments = New eAgentur.ucCustomFormCheckBox()
        Me.cboPrintSpoolerDocumentsPrinter = New eAgentur.ucPrinterCombo()
        Me.frCombine = New eAgentur.ucCustomFormGroupBox()
        Me.frA2A = New eAgentur.ucCustomFormGroupBox()
        Me.Label14 = New Label()
        Me.cboPrintSpoolerDocumentsPreLetterReport = New eAgentur.ucSearchBox()
        Me.Label15 = New Label()
        Me.cboAction = New ComboBox()
        Me.btnChangesParameters = New MimevelControlsButton()
        Me.cmdSelectExportDir = New eAgentur.ucCustomFormPictureButton()
        Me.frPrintTransaction = New eAgentur.ucCustomFormGroupBox()
        Me.cmdSelectExportDirTransactionPrint = New eAgentur.ucCustomFormPictureButton()
        Me.txtExportDirTransactionPrint = New eAgentur.ucCustomFormTextBox()
        Me.lblReportTransactionPrint = New Label()
        Me.lblPrinterTransactionPrint = New Label()
        Me.lblExportDirTransactionPrint = New eAgentur.ucCustomFormLabel()
        Me.chkOpenMasterFileTransactionPrint = New eAgentur.ucCustomFormCheckBox()
        Me.chkOpenFilesTransactionPrint = New eAgentur.ucCustomFormCheckBox()
        Me.chkArchiveTransactionPrint = New ucCustomFormCheckBox()
        Me.searchTransReport = New ucSearchBox()
        Me.cbTransPrinters = New ucCustomFormComboBox()
        Me.lblBerechnung = New ucCustomFormLabel()
        Me.lblCalcRun = New ucCustomFormLabel()
        Me.lblTransaktion = New ucCustomFormLabel()
        Me.lblTransReportInfo = New Label()
        Me.txtCalcRunItem = New ucCustomFormTextBox()
        Me.txtTransaction = New ucCustomFormTextBox()
        Me.txtCalcRun = New ucCustomFormTextBox()
        Me.cmdEditChargeReport = New eAgentur.ucCustomFormButton()
        Me.sbCaseType = New ucSearchBox()
        Me.lblCaseType = New ucCustomFormLabel()
        Me.cmdEditCaseType = New eAgentur.ucCustomFormPictureButton()
        Me.RecipientsSearchTextBox = New ucTextBoxWithClearAndTimout()
        Me.lblOnlinePublishDate = New ucCustomFormLabel()
        Me.txtOnlinePublishDate = New ucCustomFormDateField()
        Me.lblOnlinePublishDateTransactionPrint = New ucCustomFormLabel()
        Me.txtOnlinePublishDateTransactionPrint = New ucCustomFormDateField()
        Me.lblLetterReason = New eAgentur.ucCustomFormLabel()
        Me.cboLetterReason = New eAgentur.ucCustomFormComboBox()
        Me.lblLetterReasonTransactionPrint = New eAgentur.ucCustomFormLabel()
        Me.cboLetterReasonTransactionPrint = New eAgentur.ucCustomFormComboBox()
        Me.lblPrintSpoolerDocumentsLetterReason = New Label()
        Me.cboPrintSpoolerDocumentsLetterReason = New eAgentur.ucCustomFormComboBox()
        Me.cbSplitMasterFile = New eAgentur.ucCustomFormComboBox()
        Me.cbSplitMasterFileTransactionPrint = New eAgentur.ucCustomFormComboBox()
        Me.lblSplitMasterFileTransactionPrint = New eAgentur.ucCustomFormLabel()
        Me.lblSplitMasterFile = New eAgentur.ucCustomFormLabel()
        Me.frCreateTags = New eAgentur.ucCustomFormGroupBox()
        Me.lblTagType = New eAgentur.ucCustomFormLabel()
        Me.SuspendLayout()
        '
        'cboTagType
        '
        Me.cboTagType.Name = "cboTagType"
        Me.cboTagType.Location = New System.Drawing.Point(8, 20)
        Me.cboTagType.Size = New System.Drawing.Size(388, 22)
        Me.cboTagType.TabIndex = 0
        '
        'txtTagComent
        '
        Me.txtTagComent.Name = "txtTagComent"
        Me.txtTagComent.Location = New System.Drawing.Point(8, 46)
        Me.txtTagComent.Size = New System.Drawing.Size(388, 22)
        Me.txtTagComent.TabIndex = 1
        '
        'lblTagComent
        '
        Me.lblTagComent.Name = "lblTagComent"
        Me.lblTagComent.Location = New System.Drawing.Point(8, 72)
        Me.lblTagComent.Size = New System.Drawing.Size(388, 22)
        Me.lblTagComent.TabIndex = 2
        Me.lblTagComent.Text = "Kommentar:"
        '
        'frCreateProperties
        '
        Me.frCreateProperties.Name = "frCreateProperties"
        Me.frCreateProperties.Location = New System.Drawing.Point(8, 50)
        Me.frCreateProperties.Size = New System.Drawing.Size(404, 340)
        Me.frCreateProperties.TabIndex = 0
        Me.frCreateProperties.Text = "Eigenschaft anlegen"
        Me.frCreateProperties.Tag = "enCreateProperty"
        Me.frCreateProperties.Controls.Add(Me.lblPropertyGroup)
        Me.frCreateProperties.Controls.Add(Me.sbPropertyGroup)
        Me.frCreateProperties.Controls.Add(Me.lblValue)
        Me.frCreateProperties.Controls.Add(Me.lblValidFrom)
        Me.frCreateProperties.Controls.Add(Me.lblDescription)
        Me.frCreateProperties.Controls.Add(Me.lblValidTo)
        Me.frCreateProperties.Controls.Add(Me.txtPropertyDescription)
        Me.frCreateProperties.Controls.Add(Me.txtPropertyValidTo)
        Me.frCreateProperties.Controls.Add(Me.txtPropertyValidFrom)
        Me.frCreateProperties.Controls.Add(Me.sbPropertyType)
        Me.frCreateProperties.Controls.Add(Me.lblPropertyType)
        Me.frCreateProperties.Controls.Add(Me.mtcPropertyValue)
        '
        'lblPropertyGroup
        '
        Me.lblPropertyGroup.Name = "lblPropertyGroup"
        Me.lblPropertyGroup.Location = New System.Drawing.Point(8, 20)
        Me.lblPropertyGroup.Size = New System.Drawing.Size(388, 22)
        Me.lblPropertyGroup.TabIndex = 0
        Me.lblPropertyGroup.Text = "Gruppe:"
        '
        'sbPropertyGroup
        '
        Me.sbPropertyGroup.Name = "sbPropertyGroup"
        Me.sbPropertyGroup.Location = New System.Drawing.Point(8, 46)
        Me.sbPropertyGroup.Size = New System.Drawing.Size(388, 22)
        Me.sbPropertyGroup.TabIndex = 1
        '
        'lblValue
        '
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Location = New System.Drawing.Point(8, 72)
        Me.lblValue.Size = New System.Drawing.Size(388, 22)
        Me.lblValue.TabIndex = 2
        Me.lblValue.Text = "Wert:"
        '
        'lblValidFrom
        '
        Me.lblValidFrom.Name = "lblValidFrom"
        Me.lblValidFrom.Location = New System.Drawing.Point(8, 98)
        Me.lblValidFrom.Size = New System.Drawing.Size(388, 22)
        Me.lblValidFrom.TabIndex = 3
        Me.lblValidFrom.Text = "Gültig ab:"
        '
        'lblDescription
        '
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Location = New System.Drawing.Point(8, 124)
        Me.lblDescription.Size = New System.Drawing.Size(388, 22)
        Me.lblDescription.TabIndex = 4
        Me.lblDescription.Text = "Beschreibung:"
        '
        'lblValidTo
        '
        Me.lblValidTo.Name = "lblValidTo"
        Me.lblValidTo.Location = New System.Drawing.Point(8, 150)
        Me.lblValidTo.Size = New System.Drawing.Size(388, 22)
        Me.lblValidTo.TabIndex = 5
        Me.lblValidTo.Text = "Gültig bis:"
        '
        'txtPropertyDescription
        '
        Me.txtPropertyDescription.Name = "txtPropertyDescription"
        Me.txtPropertyDescription.Location = New System.Drawing.Point(8, 176)
        Me.txtPropertyDescription.Size = New System.Drawing.Size(388, 22)
        Me.txtPropertyDescription.TabIndex = 6
        '
        'txtPropertyValidTo
        '
        Me.txtPropertyValidTo.Name = "txtPropertyValidTo"
        Me.txtPropertyValidTo.Location = New System.Drawing.Point(8, 202)
        Me.txtPropertyValidTo.Size = New System.Drawing.Size(388, 22)
        Me.txtPropertyValidTo.TabIndex = 7
        '
        'txtPropertyValidFrom
        '
        Me.txtPropertyValidFrom.Name = "txtPropertyValidFrom"
        Me.txtPropertyValidFrom.Location = New System.Drawing.Point(8, 228)
        Me.txtPropertyValidFrom.Size = New System.Drawing.Size(388, 22)
        Me.txtPropertyValidFrom.TabIndex = 8
        '
        'sbPropertyType
        '
        Me.sbPropertyType.Name = "sbPropertyType"
        Me.sbPropertyType.Location = New System.Drawing.Point(8, 254)
        Me.sbPropertyType.Size = New System.Drawing.Size(388, 22)
        Me.sbPropertyType.TabIndex = 9
        '
        'lblPropertyType
        '
        Me.lblPropertyType.Name = "lblPropertyType"
        Me.lblPropertyType.Location = New System.Drawing.Point(8, 280)
        Me.lblPropertyType.Size = New System.Drawing.Size(388, 22)
        Me.lblPropertyType.TabIndex = 10
        Me.lblPropertyType.Text = "Eigenschaft:"
        '
        'mtcPropertyValue
        '
        Me.mtcPropertyValue.Name = "mtcPropertyValue"
        Me.mtcPropertyValue.Location = New System.Drawing.Point(8, 306)
        Me.mtcPropertyValue.Size = New System.Drawing.Size(388, 22)
        Me.mtcPropertyValue.TabIndex = 11
        '
        'chkArchiveSMS
        '
        Me.chkArchiveSMS.Name = "chkArchiveSMS"
        Me.chkArchiveSMS.Location = New System.Drawing.Point(8, 20)
        Me.chkArchiveSMS.Size = New System.Drawing.Size(388, 22)
        Me.chkArchiveSMS.TabIndex = 0
        Me.chkArchiveSMS.Text = "Archivieren"
        '
        'Frame1
        '
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Location = New System.Drawing.Point(8, 20)
        Me.Frame1.Size = New System.Drawing.Size(404, 210)
        Me.Frame1.TabIndex = 0
        Me.Frame1.Text = "Tabellen"
        Me.Frame1.Controls.Add(Me.Label2)
        Me.Frame1.Controls.Add(Me.optTable0)
        Me.Frame1.Controls.Add(Me.optTable1)
        Me.Frame1.Controls.Add(Me.optTable2)
        Me.Frame1.Controls.Add(Me.optTable3)
        Me.Frame1.Controls.Add(Me.optTable4)
        Me.Frame1.Controls.Add(Me.optTable5)
        '
        'Label2
        '
        Me.Label2.Name = "Label2"
        Me.Label2.Location = New System.Drawing.Point(8, 20)
        Me.Label2.Size = New System.Drawing.Size(388, 22)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Tabelle:"
        '
        'optTable0
        '
        Me.optTable0.Name = "optTable0"
        Me.optTable0.Location = New System.Drawing.Point(8, 46)
        Me.optTable0.Size = New System.Drawing.Size(388, 22)
        Me.optTable0.TabIndex = 1
        Me.optTable0.Text = "Table0"
        Me.optTable0.AutoSize = True
        '
        'optTable1
        '
        Me.optTable1.Name = "optTable1"
        Me.optTable1.Location = New System.Drawing.Point(8, 72)
        Me.optTable1.Size = New System.Drawing.Size(388, 22)
        Me.optTable1.TabIndex = 2
        Me.optTable1.Text = "Table1"
        Me.optTable1.AutoSize = True
        '
        'optTable2
        '
        Me.optTable2.Name = "optTable2"
        Me.optTable2.Location = New System.Drawing.Point(8, 98)
        Me.optTable2.Size = New System.Drawing.Size(388, 22)
        Me.optTable2.TabIndex = 3
        Me.optTable2.Text = "Table2"
        Me.optTable2.AutoSize = True
        '
        'optTable3
        '
        Me.optTable3.Name = "optTable3"
        Me.optTable3.Location = New System.Drawing.Point(8, 124)
        Me.optTable3.Size = New System.Drawing.Size(388, 22)
        Me.optTable3.TabIndex = 4
        Me.optTable3.Text = "Table3"
        Me.optTable3.AutoSize = True
        '
        'optTable4
        '
        Me.optTable4.Name = "optTable4"
        Me.optTable4.Location = New System.Drawing.Point(8, 150)
        Me.optTable4.Size = New System.Drawing.Size(388, 22)
        Me.optTable4.TabIndex = 5
        Me.optTable4.Text = "Table4"
        Me.optTable4.AutoSize = True
        '
        'optTable5
        '
        Me.optTable5.Name = "optTable5"
        Me.optTable5.Location = New System.Drawing.Point(8, 176)
        Me.optTable5.Size = New System.Drawing.Size(388, 22)
        Me.optTable5.TabIndex = 6
        Me.optTable5.Text = "Table5"
        Me.optTable5.AutoSize = True
        '
        'frPrint
        '
        Me.frPrint.Name = "frPrint"
        Me.frPrint.Location = New System.Drawing.Point(8, 50)
        Me.frPrint.Size = New System.Drawing.Size(404, 834)
        Me.frPrint.TabIndex = 1
        Me.frPrint.Text = "Berichte drucken"
        Me.frPrint.Tag = "enPrintReport"
        Me.frPrint.Controls.Add(Me.chkArchive)
        Me.frPrint.Controls.Add(Me.cbReports1)
        Me.frPrint.Controls.Add(Me.cbPrinters)
        Me.frPrint.Controls.Add(Me.txtExportDir)
        Me.frPrint.Controls.Add(Me.lblExportDir)
        Me.frPrint.Controls.Add(Me.lblReports)
        Me.frPrint.Controls.Add(Me.lblOutput)
        Me.frPrint.Controls.Add(Me.cbReports3)
        Me.frPrint.Controls.Add(Me.cbReports2)
        Me.frPrint.Controls.Add(Me.cbReports5)
        Me.frPrint.Controls.Add(Me.cbReports4)
        Me.frPrint.Controls.Add(Me.chkOpenFiles)
        Me.frPrint.Controls.Add(Me.chkOpenMasterFile)
        Me.frPrint.Controls.Add(Me.chkReportsIdenticalForAllRecipient)
        Me.frPrint.Controls.Add(Me.cmdEditReport1)
        Me.frPrint.Controls.Add(Me.cmdEditReport5)
        Me.frPrint.Controls.Add(Me.cmdEditReport4)
        Me.frPrint.Controls.Add(Me.cmdEditReport3)
        Me.frPrint.Controls.Add(Me.cmdEditReport2)
        Me.frPrint.Controls.Add(Me.cmdEditCasyType)
        Me.frPrint.Controls.Add(Me.btnChangesParameters)
        Me.frPrint.Controls.Add(Me.cmdSelectExportDir)
        Me.frPrint.Controls.Add(Me.sbCaseType)
        Me.frPrint.Controls.Add(Me.lblCaseType)
        Me.frPrint.Controls.Add(Me.cmdEditCaseType)
        Me.frPrint.Controls.Add(Me.lblOnlinePublishDate)
        Me.frPrint.Controls.Add(Me.txtOnlinePublishDate)
        Me.frPrint.Controls.Add(Me.lblLetterReason)
        Me.frPrint.Controls.Add(Me.cboLetterReason)
        Me.frPrint.Controls.Add(Me.cbSplitMasterFile)
        Me.frPrint.Controls.Add(Me.lblSplitMasterFile)
        '
        'chkArchive
        '
        Me.chkArchive.Name = "chkArchive"
        Me.chkArchive.Location = New System.Drawing.Point(8, 20)
        Me.chkArchive.Size = New System.Drawing.Size(388, 22)
        Me.chkArchive.TabIndex = 0
        Me.chkArchive.Text = "Archivieren"
        Me.chkArchive.Tag = "get,9E814|set,9E814"
        '
        'cbReports1
        '
        Me.cbReports1.Name = "cbReports1"
        Me.cbReports1.Location = New System.Drawing.Point(8, 46)
        Me.cbReports1.Size = New System.Drawing.Size(388, 22)
        Me.cbReports1.TabIndex = 1
        Me.cbReports1.Tag = "get,9E808|set,9E808|list,90000,90001"
        '
        'cbPrinters
        '
        Me.cbPrinters.Name = "cbPrinters"
        Me.cbPrinters.Location = New System.Drawing.Point(8, 72)
        Me.cbPrinters.Size = New System.Drawing.Size(388, 22)
        Me.cbPrinters.TabIndex = 2
        Me.cbPrinters.Tag = "get,9E813|set,9E813"
        '
        'Progress
        '
        Me.Progress.Name = "Progress"
        Me.Progress.Location = New System.Drawing.Point(8, 20)
        Me.Progress.Size = New System.Drawing.Size(544, 22)
        Me.Progress.TabIndex = 0
        '
        'frProv
        '
        Me.frProv.Name = "frProv"
        Me.frProv.Location = New System.Drawing.Point(8, 20)
        Me.frProv.Size = New System.Drawing.Size(404, 22)
        Me.frProv.TabIndex = 2
        Me.frProv.Text = "Provision"
        '
        'txtExportDir
        '
        Me.txtExportDir.Name = "txtExportDir"
        Me.txtExportDir.Location = New System.Drawing.Point(8, 98)
        Me.txtExportDir.Size = New System.Drawing.Size(388, 22)
        Me.txtExportDir.TabIndex = 3
        Me.txtExportDir.Tag = "get,9E816|set,9E816"
        '
        'lblExportDir
        '
        Me.lblExportDir.Name = "lblExportDir"
        Me.lblExportDir.Location = New System.Drawing.Point(8, 124)
        Me.lblExportDir.Size = New System.Drawing.Size(388, 22)
        Me.lblExportDir.TabIndex = 4
        Me.lblExportDir.Text = "Exportverzeichnis:"
        '
        'lblReports
        '
        Me.lblReports.Name = "lblReports"
        Me.lblReports.Location = New System.Drawing.Point(8, 150)
        Me.lblReports.Size = New System.Drawing.Size(388, 22)
        Me.lblReports.TabIndex = 5
        Me.lblReports.Text = "Berichte:"
        '
        'lblOutput
        '
        Me.lblOutput.Name = "lblOutput"
        Me.lblOutput.Location = New System.Drawing.Point(8, 176)
        Me.lblOutput.Size = New System.Drawing.Size(388, 22)
        Me.lblOutput.TabIndex = 6
        Me.lblOutput.Text = "Ausgabe:"
        '
        'cbReports3
        '
        Me.cbReports3.Name = "cbReports3"
        Me.cbReports3.Location = New System.Drawing.Point(8, 202)
        Me.cbReports3.Size = New System.Drawing.Size(388, 22)
        Me.cbReports3.TabIndex = 7
        Me.cbReports3.Tag = "get,9E810|set,9E810|list,90000,90001"
        '
        'cbReports2
        '
        Me.cbReports2.Name = "cbReports2"
        Me.cbReports2.Location = New System.Drawing.Point(8, 228)
        Me.cbReports2.Size = New System.Drawing.Size(388, 22)
        Me.cbReports2.TabIndex = 8
        Me.cbReports2.Tag = "get,9E809|set,9E809|list,90000,90001"
        '
        'cbReports5
        '
        Me.cbReports5.Name = "cbReports5"
        Me.cbReports5.Location = New System.Drawing.Point(8, 254)
        Me.cbReports5.Size = New System.Drawing.Size(388, 22)
        Me.cbReports5.TabIndex = 9
        Me.cbReports5.Tag = "get,9E812|set,9E812|list,90000,90001"
        '
        'cbReports4
        '
        Me.cbReports4.Name = "cbReports4"
        Me.cbReports4.Location = New System.Drawing.Point(8, 280)
        Me.cbReports4.Size = New System.Drawing.Size(388, 22)
        Me.cbReports4.TabIndex = 10
        Me.cbReports4.Tag = "get,9E811|set,9E811|list,90000,90001"
        '
        'gridRecipients
        '
        Me.gridRecipients.Name = "gridRecipients"
        Me.gridRecipients.Location = New System.Drawing.Point(8, 46)
        Me.gridRecipients.Size = New System.Drawing.Size(544, 320)
        Me.gridRecipients.TabIndex = 1
        Me.gridRecipients.Columns.Add(Me.ID)
        Me.gridRecipients.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        'ID
        '
        Me.ID.Name = "ID"
        Me.ID.Visible = False
        '
        'groupSelector
        '
        Me.groupSelector.Name = "groupSelector"
        Me.groupSelector.Location = New System.Drawing.Point(8, 370)
        Me.groupSelector.Size = New System.Drawing.Size(544, 340)
        Me.groupSelector.TabIndex = 2
        Me.groupSelector.Text = "Auswahl"
        Me.groupSelector.Controls.Add(Me.txtPartialStop)
        Me.groupSelector.Controls.Add(Me.txtPartialStart)
        Me.groupSelector.Controls.Add(Me.Label4)
        Me.groupSelector.Controls.Add(Me.Label5)
        Me.groupSelector.Controls.Add(Me.Label3)
        Me.groupSelector.Controls.Add(Me.btnCheckPartial)
        Me.groupSelector.Controls.Add(Me.btCheckAll)
        Me.groupSelector.Controls.Add(Me.btUncheckAll)
        Me.groupSelector.Controls.Add(Me.Label6)
        Me.groupSelector.Controls.Add(Me.btnPartialSkip)
        Me.groupSelector.Controls.Add(Me.lblCount)
        Me.groupSelector.Controls.Add(Me.btnPartialSkipBack)
        '
        'txtPartialStop
        '
        Me.txtPartialStop.Name = "txtPartialStop"
        Me.txtPartialStop.Location = New System.Drawing.Point(8, 20)
        Me.txtPartialStop.Size = New System.Drawing.Size(528, 22)
        Me.txtPartialStop.TabIndex = 0
        '
        'txtPartialStart
        '
        Me.txtPartialStart.Name = "txtPartialStart"
        Me.txtPartialStart.Location = New System.Drawing.Point(8, 46)
        Me.txtPartialStart.Size = New System.Drawing.Size(528, 22)
        Me.txtPartialStart.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.Name = "Label4"
        Me.Label4.Location = New System.Drawing.Point(8, 72)
        Me.Label4.Size = New System.Drawing.Size(528, 22)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Bis:"
        '
        'Label5
        '
        Me.Label5.Name = "Label5"
        Me.Label5.Location = New System.Drawing.Point(8, 98)
        Me.Label5.Size = New System.Drawing.Size(528, 22)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Ausgewählt:"
        '
        'Label3
        '
        Me.Label3.Name = "Label3"
        Me.Label3.Location = New System.Drawing.Point(8, 124)
        Me.Label3.Size = New System.Drawing.Size(528, 22)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Von:"
        '
        'btnCheckPartial
        '
        Me.btnCheckPartial.Name = "btnCheckPartial"
        Me.btnCheckPartial.Location = New System.Drawing.Point(8, 150)
        Me.btnCheckPartial.Size = New System.Drawing.Size(528, 22)
        Me.btnCheckPartial.TabIndex = 5
        Me.btnCheckPartial.Text = "Bereich"
        '
        'btCheckAll
        '
        Me.btCheckAll.Name = "btCheckAll"
        Me.btCheckAll.Location = New System.Drawing.Point(8, 176)
        Me.btCheckAll.Size = New System.Drawing.Size(528, 22)
        Me.btCheckAll.TabIndex = 6
        Me.btCheckAll.Text = "Alle"
        '
        'btUncheckAll
        '
        Me.btUncheckAll.Name = "btUncheckAll"
        Me.btUncheckAll.Location = New System.Drawing.Point(8, 202)
        Me.btUncheckAll.Size = New System.Drawing.Size(528, 22)
        Me.btUncheckAll.TabIndex = 7
        Me.btUncheckAll.Text = "Keine"
        '
        'Label6
        '
        Me.Label6.Name = "Label6"
        Me.Label6.Location = New System.Drawing.Point(8, 228)
        Me.Label6.Size = New System.Drawing.Size(528, 22)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Label6"
        '
        'btnPartialSkip
        '
        Me.btnPartialSkip.Name = "btnPartialSkip"
        Me.btnPartialSkip.Location = New System.Drawing.Point(8, 254)
        Me.btnPartialSkip.Size = New System.Drawing.Size(528, 22)
        Me.btnPartialSkip.TabIndex = 9
        Me.btnPartialSkip.Text = ">>"
        '
        'lblCount
        '
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Location = New System.Drawing.Point(8, 280)
        Me.lblCount.Size = New System.Drawing.Size(528, 22)
        Me.lblCount.TabIndex = 10
        Me.lblCount.Text = "Count"
        '
        'btnPartialSkipBack
        '
        Me.btnPartialSkipBack.Name = "btnPartialSkipBack"
        Me.btnPartialSkipBack.Location = New System.Drawing.Point(8, 306)
        Me.btnPartialSkipBack.Size = New System.Drawing.Size(528, 22)
        Me.btnPartialSkipBack.TabIndex = 11
        Me.btnPartialSkipBack.Text = "<<"
        '
        'frSMS
        '
        Me.frSMS.Name = "frSMS"
        Me.frSMS.Location = New System.Drawing.Point(8, 50)
        Me.frSMS.Size = New System.Drawing.Size(404, 118)
        Me.frSMS.TabIndex = 3
        Me.frSMS.Text = "SMS versenden"
        Me.frSMS.Tag = "enSendSMS"
        Me.frSMS.Controls.Add(Me.chkArchiveSMS)
        Me.frSMS.Controls.Add(Me.txtSMS)
        '
        'txtSMS
        '
        Me.txtSMS.Name = "txtSMS"
        Me.txtSMS.Location = New System.Drawing.Point(8, 46)
        Me.txtSMS.Size = New System.Drawing.Size(388, 60)
        Me.txtSMS.TabIndex = 1
        Me.txtSMS.Tag = "get,9E817|set,9E817"
        '
        'radioPredefinedQuery
        '
        Me.radioPredefinedQuery.Name = "radioPredefinedQuery"
        Me.radioPredefinedQuery.Location = New System.Drawing.Point(8, 20)
        Me.radioPredefinedQuery.Size = New System.Drawing.Size(404, 22)
        Me.radioPredefinedQuery.TabIndex = 0
        Me.radioPredefinedQuery.Text = "Gespeicherter Bericht"
        Me.radioPredefinedQuery.AutoSize = True
        '
        'radioQuery
        '
        Me.radioQuery.Name = "radioQuery"
        Me.radioQuery.Location = New System.Drawing.Point(8, 46)
        Me.radioQuery.Size = New System.Drawing.Size(404, 22)
        Me.radioQuery.TabIndex = 1
        Me.radioQuery.Text = "Abfrage"
        Me.radioQuery.AutoSize = True
        '
        'searchReports
        '
        Me.searchReports.Name = "searchReports"
        Me.searchReports.Location = New System.Drawing.Point(8, 72)
        Me.searchReports.Size = New System.Drawing.Size(404, 22)
        Me.searchReports.TabIndex = 2
        Me.searchReports.Tag = "get,9E804|set,9E804|list,90000,90001"
        '
        'groupData
        '
        Me.groupData.Name = "groupData"
        Me.groupData.Location = New System.Drawing.Point(8, 8)
        Me.groupData.Size = New System.Drawing.Size(420, 422)
        Me.groupData.TabIndex = 0
        Me.groupData.Text = "Empfänger"
        Me.groupData.Controls.Add(Me.radioPredefinedQuery)
        Me.groupData.Controls.Add(Me.radioQuery)
        Me.groupData.Controls.Add(Me.searchReports)
        Me.groupData.Controls.Add(Me.cmdEditQuery)
        Me.groupData.Controls.Add(Me.txtSQL)
        Me.groupData.Controls.Add(Me.btnReloadData)
        Me.groupData.Controls.Add(Me.txtPrePostScript)
        Me.groupData.Controls.Add(Me.lblPrePostScript)
        Me.groupData.Controls.Add(Me.radioCSV)
        Me.groupData.Controls.Add(Me.txtData)
        '
        'cmdEditQuery
        '
        Me.cmdEditQuery.Name = "cmdEditQuery"
        Me.cmdEditQuery.Location = New System.Drawing.Point(8, 98)
        Me.cmdEditQuery.Size = New System.Drawing.Size(404, 22)
        Me.cmdEditQuery.TabIndex = 3
        Me.cmdEditQuery.Text = "Abfrage bearbeiten"
        '
        'groupTables
        '
        Me.groupTables.Name = "groupTables"
        Me.groupTables.Location = New System.Drawing.Point(8, 436)
        Me.groupTables.Size = New System.Drawing.Size(420, 268)
        Me.groupTables.TabIndex = 1
        Me.groupTables.Text = "Empfängertabelle"
        Me.groupTables.Controls.Add(Me.Frame1)
        Me.groupTables.Controls.Add(Me.btnEditAllowedTables)
        '
        'groupAction
        '
        Me.groupAction.Name = "groupAction"
        Me.groupAction.Location = New System.Drawing.Point(8, 710)
        Me.groupAction.Size = New System.Drawing.Size(420, 892)
        Me.groupAction.TabIndex = 2
        Me.groupAction.Text = "Aktion"
        Me.groupAction.Controls.Add(Me.frCreateProperties)
        Me.groupAction.Controls.Add(Me.frPrint)
        Me.groupAction.Controls.Add(Me.frProv)
        Me.groupAction.Controls.Add(Me.frSMS)
        Me.groupAction.Controls.Add(Me.frEvent)
        Me.groupAction.Controls.Add(Me.frCheckML)
        Me.groupAction.Controls.Add(Me.frFileUpload)
        Me.groupAction.Controls.Add(Me.frStartScript)
        Me.groupAction.Controls.Add(Me.frStartProcess)
        Me.groupAction.Controls.Add(Me.frKistam)
        Me.groupAction.Controls.Add(Me.frPrintSpoolerDocuments)
        Me.groupAction.Controls.Add(Me.Label15)
        Me.groupAction.Controls.Add(Me.cboAction)
        Me.groupAction.Controls.Add(Me.frPrintTransaction)
        Me.groupAction.Controls.Add(Me.frCreateTags)
        '
        'chkOpenFiles
        '
        Me.chkOpenFiles.Name = "chkOpenFiles"
        Me.chkOpenFiles.Location = New System.Drawing.Point(8, 306)
        Me.chkOpenFiles.Size = New System.Drawing.Size(388, 22)
        Me.chkOpenFiles.TabIndex = 11
        Me.chkOpenFiles.Text = "Dateien öffnen"
        Me.chkOpenFiles.Tag = "get,9E815|set,9E815"
        '
        'txtRecipientSource
        '
        Me.txtRecipientSource.Name = "txtRecipientSource"
        Me.txtRecipientSource.Location = New System.Drawing.Point(0, 0)
        Me.txtRecipientSource.Size = New System.Drawing.Size(10, 10)
        Me.txtRecipientSource.TabIndex = 3
        Me.txtRecipientSource.Tag = "get,9E803|set,9E803"
        Me.txtRecipientSource.Visible = False
        '
        'txtRecipientTable
        '
        Me.txtRecipientTable.Name = "txtRecipientTable"
        Me.txtRecipientTable.Location = New System.Drawing.Point(0, 0)
        Me.txtRecipientTable.Size = New System.Drawing.Size(10, 10)
        Me.txtRecipientTable.TabIndex = 4
        Me.txtRecipientTable.Tag = "get,9E806|set,9E806"
        Me.txtRecipientTable.Visible = False
        '
        'txtAction
        '
        Me.txtAction.Name = "txtAction"
        Me.txtAction.Location = New System.Drawing.Point(0, 0)
        Me.txtAction.Size = New System.Drawing.Size(10, 10)
        Me.txtAction.TabIndex = 5
        Me.txtAction.Tag = "get,9E807|set,9E807"
        Me.txtAction.Visible = False
        '
        'txtSQL
        '
        Me.txtSQL.Name = "txtSQL"
        Me.txtSQL.Location = New System.Drawing.Point(8, 124)
        Me.txtSQL.Size = New System.Drawing.Size(404, 80)
        Me.txtSQL.TabIndex = 4
        Me.txtSQL.Tag = "get,9E805|set,9E805"
        '
        'btnReloadData
        '
        Me.btnReloadData.Name = "btnReloadData"
        Me.btnReloadData.Location = New System.Drawing.Point(8, 208)
        Me.btnReloadData.Size = New System.Drawing.Size(404, 22)
        Me.btnReloadData.TabIndex = 5
        Me.btnReloadData.Text = "Neu laden"
        '
        'frEvent
        '
        Me.frEvent.Name = "frEvent"
        Me.frEvent.Location = New System.Drawing.Point(8, 50)
        Me.frEvent.Size = New System.Drawing.Size(404, 192)
        Me.frEvent.TabIndex = 4
        Me.frEvent.Text = "Veranstaltung"
        Me.frEvent.Tag = "enAddPeopleToEvent"
        Me.frEvent.Controls.Add(Me.cfEventData)
        '
        'cfEventData
        '
        Me.cfEventData.Name = "cfEventData"
        Me.cfEventData.Location = New System.Drawing.Point(8, 20)
        Me.cfEventData.Size = New System.Drawing.Size(388, 160)
        Me.cfEventData.TabIndex = 0
        Me.cfEventData.Tag = "get,9E818|set,9E818"
        '
        'frCheckML
        '
        Me.frCheckML.Name = "frCheckML"
        Me.frCheckML.Location = New System.Drawing.Point(8, 50)
        Me.frCheckML.Size = New System.Drawing.Size(404, 192)
        Me.frCheckML.TabIndex = 5
        Me.frCheckML.Text = "Geldwäscheprüfung"
        Me.frCheckML.Tag = "enCheckML"
        Me.frCheckML.Controls.Add(Me.cfCheckMLData)
        '
        'cfCheckMLData
        '
        Me.cfCheckMLData.Name = "cfCheckMLData"
        Me.cfCheckMLData.Location = New System.Drawing.Point(8, 20)
        Me.cfCheckMLData.Size = New System.Drawing.Size(388, 160)
        Me.cfCheckMLData.TabIndex = 0
        '
        'chkOpenMasterFile
        '
        Me.chkOpenMasterFile.Name = "chkOpenMasterFile"
        Me.chkOpenMasterFile.Location = New System.Drawing.Point(8, 332)
        Me.chkOpenMasterFile.Size = New System.Drawing.Size(388, 22)
        Me.chkOpenMasterFile.TabIndex = 12
        Me.chkOpenMasterFile.Text = "Gesamtdatei öffnen"
        Me.chkOpenMasterFile.Tag = "get,9E819|set,9E819"
        '
        'txtAllowedTables
        '
        Me.txtAllowedTables.Name = "txtAllowedTables"
        Me.txtAllowedTables.Location = New System.Drawing.Point(0, 0)
        Me.txtAllowedTables.Size = New System.Drawing.Size(10, 10)
        Me.txtAllowedTables.TabIndex = 6
        Me.txtAllowedTables.Tag = "get,9E820|set,9E820"
        Me.txtAllowedTables.Visible = False
        '
        'frFileUpload
        '
        Me.frFileUpload.Name = "frFileUpload"
        Me.frFileUpload.Location = New System.Drawing.Point(8, 50)
        Me.frFileUpload.Size = New System.Drawing.Size(404, 320)
        Me.frFileUpload.TabIndex = 6
        Me.frFileUpload.Text = "Datei-Upload"
        Me.frFileUpload.Tag = "enFileUpload"
        Me.frFileUpload.Controls.Add(Me.txtUploadFileName)
        Me.frFileUpload.Controls.Add(Me.btnDateiauswahl)
        Me.frFileUpload.Controls.Add(Me.Label8)
        Me.frFileUpload.Controls.Add(Me.Label7)
        Me.frFileUpload.Controls.Add(Me.txtBetreff)
        Me.frFileUpload.Controls.Add(Me.groupCreateEvent)
        '
        'chkReportsIdenticalForAllRecipient
        '
        Me.chkReportsIdenticalForAllRecipient.Name = "chkReportsIdenticalForAllRecipient"
        Me.chkReportsIdenticalForAllRecipient.Location = New System.Drawing.Point(8, 358)
        Me.chkReportsIdenticalForAllRecipient.Size = New System.Drawing.Size(388, 22)
        Me.chkReportsIdenticalForAllRecipient.TabIndex = 13
        Me.chkReportsIdenticalForAllRecipient.Text = "Identisch für alle Empfänger"
        Me.chkReportsIdenticalForAllRecipient.Tag = "get,9E821|set,9E821"
        '
        'txtUploadFileName
        '
        Me.txtUploadFileName.Name = "txtUploadFileName"
        Me.txtUploadFileName.Location = New System.Drawing.Point(8, 20)
        Me.txtUploadFileName.Size = New System.Drawing.Size(388, 22)
        Me.txtUploadFileName.TabIndex = 0
        '
        'btnDateiauswahl
        '
        Me.btnDateiauswahl.Name = "btnDateiauswahl"
        Me.btnDateiauswahl.Location = New System.Drawing.Point(8, 46)
        Me.btnDateiauswahl.Size = New System.Drawing.Size(388, 22)
        Me.btnDateiauswahl.TabIndex = 1
        Me.btnDateiauswahl.Text = "Datei..."
        '
        'txtUploadSettingsXml
        '
        Me.txtUploadSettingsXml.Name = "txtUploadSettingsXml"
        Me.txtUploadSettingsXml.Location = New System.Drawing.Point(0, 0)
        Me.txtUploadSettingsXml.Size = New System.Drawing.Size(10, 10)
        Me.txtUploadSettingsXml.TabIndex = 7
        Me.txtUploadSettingsXml.Tag = "get,9E822|set,9E822"
        Me.txtUploadSettingsXml.Visible = False
        '
        'Label8
        '
        Me.Label8.Name = "Label8"
        Me.Label8.Location = New System.Drawing.Point(8, 72)
        Me.Label8.Size = New System.Drawing.Size(388, 22)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "Betreff:"
        '
        'Label7
        '
        Me.Label7.Name = "Label7"
        Me.Label7.Location = New System.Drawing.Point(8, 98)
        Me.Label7.Size = New System.Drawing.Size(388, 22)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = "Dateiname:"
        '
        'txtBetreff
        '
        Me.txtBetreff.Name = "txtBetreff"
        Me.txtBetreff.Location = New System.Drawing.Point(8, 124)
        Me.txtBetreff.Size = New System.Drawing.Size(388, 22)
        Me.txtBetreff.TabIndex = 4
        '
        'cbDmsEventType
        '
        Me.cbDmsEventType.Name = "cbDmsEventType"
        Me.cbDmsEventType.Location = New System.Drawing.Point(8, 20)
        Me.cbDmsEventType.Size = New System.Drawing.Size(372, 22)
        Me.cbDmsEventType.TabIndex = 0
        '
        'groupCreateEvent
        '
        Me.groupCreateEvent.Name = "groupCreateEvent"
        Me.groupCreateEvent.Location = New System.Drawing.Point(8, 150)
        Me.groupCreateEvent.Size = New System.Drawing.Size(388, 158)
        Me.groupCreateEvent.TabIndex = 5
        Me.groupCreateEvent.Text = "Ereignis anlegen"
        Me.groupCreateEvent.Controls.Add(Me.cbDmsEventType)
        Me.groupCreateEvent.Controls.Add(Me.chkFileUploadCreateEvent)
        Me.groupCreateEvent.Controls.Add(Me.Label1)
        Me.groupCreateEvent.Controls.Add(Me.txtDmsEventDescription)
        Me.groupCreateEvent.Controls.Add(Me.Label9)
        '
        'chkFileUploadCreateEvent
        '
        Me.chkFileUploadCreateEvent.Name = "chkFileUploadCreateEvent"
        Me.chkFileUploadCreateEvent.Location = New System.Drawing.Point(8, 46)
        Me.chkFileUploadCreateEvent.Size = New System.Drawing.Size(372, 22)
        Me.chkFileUploadCreateEvent.TabIndex = 1
        Me.chkFileUploadCreateEvent.Text = "Ereignis anlegen"
        '
        'Label1
        '
        Me.Label1.Name = "Label1"
        Me.Label1.Location = New System.Drawing.Point(8, 72)
        Me.Label1.Size = New System.Drawing.Size(372, 22)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Ereignistyp:"
        '
        'txtDmsEventDescription
        '
        Me.txtDmsEventDescription.Name = "txtDmsEventDescription"
        Me.txtDmsEventDescription.Location = New System.Drawing.Point(8, 98)
        Me.txtDmsEventDescription.Size = New System.Drawing.Size(372, 22)
        Me.txtDmsEventDescription.TabIndex = 3
        '
        'Label9
        '
        Me.Label9.Name = "Label9"
        Me.Label9.Location = New System.Drawing.Point(8, 124)
        Me.Label9.Size = New System.Drawing.Size(372, 22)
        Me.Label9.TabIndex = 4
        Me.Label9.Text = "Beschreibung:"
        '
        'frList
        '
        Me.frList.Name = "frList"
        Me.frList.Location = New System.Drawing.Point(436, 8)
        Me.frList.Size = New System.Drawing.Size(560, 1594)
        Me.frList.TabIndex = 8
        Me.frList.Text = "Empfängerliste"
        Me.frList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frList.Controls.Add(Me.Progress)
        Me.frList.Controls.Add(Me.gridRecipients)
        Me.frList.Controls.Add(Me.groupSelector)
        Me.frList.Controls.Add(Me.btnRecipientDataDeleteSelectedRows)
        Me.frList.Controls.Add(Me.RecipientsSearchTextBox)
        '
        'frStartScript
        '
        Me.frStartScript.Name = "frStartScript"
        Me.frStartScript.Location = New System.Drawing.Point(8, 50)
        Me.frStartScript.Size = New System.Drawing.Size(404, 132)
        Me.frStartScript.TabIndex = 7
        Me.frStartScript.Text = "Script ausführen"
        Me.frStartScript.Tag = "enExecuteScript"
        Me.frStartScript.Controls.Add(Me.Label10)
        Me.frStartScript.Controls.Add(Me.txtModulname)
        Me.frStartScript.Controls.Add(Me.txtScriptname)
        Me.frStartScript.Controls.Add(Me.lblMethode)
        '
        'frStartProcess
        '
        Me.frStartProcess.Name = "frStartProcess"
        Me.frStartProcess.Location = New System.Drawing.Point(8, 50)
        Me.frStartProcess.Size = New System.Drawing.Size(404, 202)
        Me.frStartProcess.TabIndex = 8
        Me.frStartProcess.Text = "Prozess starten"
        Me.frStartProcess.Tag = "enStartProcess"
        Me.frStartProcess.Controls.Add(Me.searchboxProcess)
        Me.frStartProcess.Controls.Add(Me.Label11)
        Me.frStartProcess.Controls.Add(Me.Label12)
        Me.frStartProcess.Controls.Add(Me.searchboxBearbeiter)
        Me.frStartProcess.Controls.Add(Me.Label13)
        Me.frStartProcess.Controls.Add(Me.txtProcessAttributes)
        '
        'Label10
        '
        Me.Label10.Name = "Label10"
        Me.Label10.Location = New System.Drawing.Point(8, 20)
        Me.Label10.Size = New System.Drawing.Size(388, 22)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Modul:"
        '
        'searchboxProcess
        '
        Me.searchboxProcess.Name = "searchboxProcess"
        Me.searchboxProcess.Location = New System.Drawing.Point(8, 20)
        Me.searchboxProcess.Size = New System.Drawing.Size(388, 22)
        Me.searchboxProcess.TabIndex = 0
        '
        'txtModulname
        '
        Me.txtModulname.Name = "txtModulname"
        Me.txtModulname.Location = New System.Drawing.Point(8, 46)
        Me.txtModulname.Size = New System.Drawing.Size(388, 22)
        Me.txtModulname.TabIndex = 1
        '
        'Label11
        '
        Me.Label11.Name = "Label11"
        Me.Label11.Location = New System.Drawing.Point(8, 46)
        Me.Label11.Size = New System.Drawing.Size(388, 22)
        Me.Label11.TabIndex = 1
        Me.Label11.Text = "Prozess:"
        '
        'Label12
        '
        Me.Label12.Name = "Label12"
        Me.Label12.Location = New System.Drawing.Point(8, 72)
        Me.Label12.Size = New System.Drawing.Size(388, 22)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "Bearbeiter:"
        '
        'searchboxBearbeiter
        '
        Me.searchboxBearbeiter.Name = "searchboxBearbeiter"
        Me.searchboxBearbeiter.Location = New System.Drawing.Point(8, 98)
        Me.searchboxBearbeiter.Size = New System.Drawing.Size(388, 22)
        Me.searchboxBearbeiter.TabIndex = 3
        '
        'txtMiscSettings
        '
        Me.txtMiscSettings.Name = "txtMiscSettings"
        Me.txtMiscSettings.Location = New System.Drawing.Point(0, 0)
        Me.txtMiscSettings.Size = New System.Drawing.Size(10, 10)
        Me.txtMiscSettings.TabIndex = 9
        Me.txtMiscSettings.Tag = "get,9E823|set,9E823"
        Me.txtMiscSettings.Visible = False
        '
        'txtScriptname
        '
        Me.txtScriptname.Name = "txtScriptname"
        Me.txtScriptname.Location = New System.Drawing.Point(8, 72)
        Me.txtScriptname.Size = New System.Drawing.Size(388, 22)
        Me.txtScriptname.TabIndex = 2
        '
        'lblMethode
        '
        Me.lblMethode.Name = "lblMethode"
        Me.lblMethode.Location = New System.Drawing.Point(8, 98)
        Me.lblMethode.Size = New System.Drawing.Size(388, 22)
        Me.lblMethode.TabIndex = 3
        Me.lblMethode.Text = "Methode:"
        '
        'Label13
        '
        Me.Label13.Name = "Label13"
        Me.Label13.Location = New System.Drawing.Point(8, 124)
        Me.Label13.Size = New System.Drawing.Size(388, 22)
        Me.Label13.TabIndex = 4
        Me.Label13.Text = "Prozessattribute:"
        '
        'txtProcessAttributes
        '
        Me.txtProcessAttributes.Name = "txtProcessAttributes"
        Me.txtProcessAttributes.Location = New System.Drawing.Point(8, 150)
        Me.txtProcessAttributes.Size = New System.Drawing.Size(388, 40)
        Me.txtProcessAttributes.TabIndex = 5
        '
        'frKistam
        '
        Me.frKistam.Name = "frKistam"
        Me.frKistam.Location = New System.Drawing.Point(8, 50)
        Me.frKistam.Size = New System.Drawing.Size(404, 54)
        Me.frKistam.TabIndex = 9
        Me.frKistam.Text = "KiStAM"
        Me.frKistam.Tag = "enAddContractsToKiStAMQuery"
        Me.frKistam.Controls.Add(Me.chkAnlassanfrage)
        '
        'chkAnlassanfrage
        '
        Me.chkAnlassanfrage.Name = "chkAnlassanfrage"
        Me.chkAnlassanfrage.Location = New System.Drawing.Point(8, 20)
        Me.chkAnlassanfrage.Size = New System.Drawing.Size(388, 22)
        Me.chkAnlassanfrage.TabIndex = 0
        Me.chkAnlassanfrage.Text = "Anlassanfrage"
        '
        'txtPrePostScript
        '
        Me.txtPrePostScript.Name = "txtPrePostScript"
        Me.txtPrePostScript.Location = New System.Drawing.Point(8, 234)
        Me.txtPrePostScript.Size = New System.Drawing.Size(404, 40)
        Me.txtPrePostScript.TabIndex = 6
        Me.txtPrePostScript.Tag = "get,9E824|set,9E824"
        '
        'lblPrePostScript
        '
        Me.lblPrePostScript.Name = "lblPrePostScript"
        Me.lblPrePostScript.Location = New System.Drawing.Point(8, 278)
        Me.lblPrePostScript.Size = New System.Drawing.Size(404, 22)
        Me.lblPrePostScript.TabIndex = 7
        Me.lblPrePostScript.Text = "Pre-/Post-Script:"
        '
        'btnEditAllowedTables
        '
        Me.btnEditAllowedTables.Name = "btnEditAllowedTables"
        Me.btnEditAllowedTables.Location = New System.Drawing.Point(8, 234)
        Me.btnEditAllowedTables.Size = New System.Drawing.Size(404, 22)
        Me.btnEditAllowedTables.TabIndex = 1
        Me.btnEditAllowedTables.Text = "Tabellen..."
        '
        'radioCSV
        '
        Me.radioCSV.Name = "radioCSV"
        Me.radioCSV.Location = New System.Drawing.Point(8, 304)
        Me.radioCSV.Size = New System.Drawing.Size(404, 22)
        Me.radioCSV.TabIndex = 8
        Me.radioCSV.Text = "Statische Liste"
        Me.radioCSV.AutoSize = True
        '
        'txtData
        '
        Me.txtData.Name = "txtData"
        Me.txtData.Location = New System.Drawing.Point(8, 330)
        Me.txtData.Size = New System.Drawing.Size(404, 80)
        Me.txtData.TabIndex = 9
        Me.txtData.Tag = "get,9E825|set,9E825"
        '
        'cmdEditReport1
        '
        Me.cmdEditReport1.Name = "cmdEditReport1"
        Me.cmdEditReport1.Location = New System.Drawing.Point(8, 384)
        Me.cmdEditReport1.Size = New System.Drawing.Size(388, 22)
        Me.cmdEditReport1.TabIndex = 14
        '
        'cmdEditReport5
        '
        Me.cmdEditReport5.Name = "cmdEditReport5"
        Me.cmdEditReport5.Location = New System.Drawing.Point(8, 410)
        Me.cmdEditReport5.Size = New System.Drawing.Size(388, 22)
        Me.cmdEditReport5.TabIndex = 15
        '
        'cmdEditReport4
        '
        Me.cmdEditReport4.Name = "cmdEditReport4"
        Me.cmdEditReport4.Location = New System.Drawing.Point(8, 436)
        Me.cmdEditReport4.Size = New System.Drawing.Size(388, 22)
        Me.cmdEditReport4.TabIndex = 16
        '
        'cmdEditReport3
        '
        Me.cmdEditReport3.Name = "cmdEditReport3"
        Me.cmdEditReport3.Location = New System.Drawing.Point(8, 462)
        Me.cmdEditReport3.Size = New System.Drawing.Size(388, 22)
        Me.cmdEditReport3.TabIndex = 17
        '
        'cmdEditReport2
        '
        Me.cmdEditReport2.Name = "cmdEditReport2"
        Me.cmdEditReport2.Location = New System.Drawing.Point(8, 488)
        Me.cmdEditReport2.Size = New System.Drawing.Size(388, 22)
        Me.cmdEditReport2.TabIndex = 18
        '
        'cmdEditCasyType
        '
        Me.cmdEditCasyType.Name = "cmdEditCasyType"
        Me.cmdEditCasyType.Location = New System.Drawing.Point(8, 514)
        Me.cmdEditCasyType.Size = New System.Drawing.Size(388, 22)
        Me.cmdEditCasyType.TabIndex = 19
        '
        'btnRecipientDataDeleteSelectedRows
        '
        Me.btnRecipientDataDeleteSelectedRows.Name = "btnRecipientDataDeleteSelectedRows"
        Me.btnRecipientDataDeleteSelectedRows.Location = New System.Drawing.Point(8, 714)
        Me.btnRecipientDataDeleteSelectedRows.Size = New System.Drawing.Size(544, 22)
        Me.btnRecipientDataDeleteSelectedRows.TabIndex = 3
        Me.btnRecipientDataDeleteSelectedRows.Text = "Zeilen löschen"
        '
        'frPrintSpoolerDocuments
        '
        Me.frPrintSpoolerDocuments.Name = "frPrintSpoolerDocuments"
        Me.frPrintSpoolerDocuments.Location = New System.Drawing.Point(8, 50)
        Me.frPrintSpoolerDocuments.Size = New System.Drawing.Size(404, 248)
        Me.frPrintSpoolerDocuments.TabIndex = 10
        Me.frPrintSpoolerDocuments.Text = "Gesammelte Dokumente drucken"
        Me.frPrintSpoolerDocuments.Tag = "enPrintEventDocuments"
        Me.frPrintSpoolerDocuments.Controls.Add(Me.frCombine)
        Me.frPrintSpoolerDocuments.Controls.Add(Me.frA2A)
        '
        'chkPrintSpooledDocsCombineDocuments
        '
        Me.chkPrintSpooledDocsCombineDocuments.Name = "chkPrintSpooledDocsCombineDocuments"
        Me.chkPrintSpooledDocsCombineDocuments.Location = New System.Drawing.Point(8, 20)
        Me.chkPrintSpooledDocsCombineDocuments.Size = New System.Drawing.Size(372, 22)
        Me.chkPrintSpooledDocsCombineDocuments.TabIndex = 0
        Me.chkPrintSpooledDocsCombineDocuments.Text = "Dokumente je Empfänger zusammenfassen"
        '
        'cboPrintSpoolerDocumentsPrinter
        '
        Me.cboPrintSpoolerDocumentsPrinter.Name = "cboPrintSpoolerDocumentsPrinter"
        Me.cboPrintSpoolerDocumentsPrinter.Location = New System.Drawing.Point(8, 20)
        Me.cboPrintSpoolerDocumentsPrinter.Size = New System.Drawing.Size(372, 22)
        Me.cboPrintSpoolerDocumentsPrinter.TabIndex = 0
        '
        'frCombine
        '
        Me.frCombine.Name = "frCombine"
        Me.frCombine.Location = New System.Drawing.Point(8, 20)
        Me.frCombine.Size = New System.Drawing.Size(388, 54)
        Me.frCombine.TabIndex = 0
        Me.frCombine.Text = "Zusammenfassen"
        Me.frCombine.Controls.Add(Me.chkPrintSpooledDocsCombineDocuments)
        '
        'frA2A
        '
        Me.frA2A.Name = "frA2A"
        Me.frA2A.Location = New System.Drawing.Point(8, 78)
        Me.frA2A.Size = New System.Drawing.Size(388, 158)
        Me.frA2A.TabIndex = 1
        Me.frA2A.Text = "Ausgabe"
        Me.frA2A.Controls.Add(Me.cboPrintSpoolerDocumentsPrinter)
        Me.frA2A.Controls.Add(Me.Label14)
        Me.frA2A.Controls.Add(Me.cboPrintSpoolerDocumentsPreLetterReport)
        Me.frA2A.Controls.Add(Me.lblPrintSpoolerDocumentsLetterReason)
        Me.frA2A.Controls.Add(Me.cboPrintSpoolerDocumentsLetterReason)
        '
        'Label14
        '
        Me.Label14.Name = "Label14"
        Me.Label14.Location = New System.Drawing.Point(8, 46)
        Me.Label14.Size = New System.Drawing.Size(372, 22)
        Me.Label14.TabIndex = 1
        Me.Label14.Text = "Drucker:"
        '
        'cboPrintSpoolerDocumentsPreLetterReport
        '
        Me.cboPrintSpoolerDocumentsPreLetterReport.Name = "cboPrintSpoolerDocumentsPreLetterReport"
        Me.cboPrintSpoolerDocumentsPreLetterReport.Location = New System.Drawing.Point(8, 72)
        Me.cboPrintSpoolerDocumentsPreLetterReport.Size = New System.Drawing.Size(372, 22)
        Me.cboPrintSpoolerDocumentsPreLetterReport.TabIndex = 2
        '
        'Label15
        '
        Me.Label15.Name = "Label15"
        Me.Label15.Location = New System.Drawing.Point(8, 46)
        Me.Label15.Size = New System.Drawing.Size(404, 22)
        Me.Label15.TabIndex = 11
        Me.Label15.Text = "Aktion:"
        '
        'cboAction
        '
        Me.cboAction.Name = "cboAction"
        Me.cboAction.Location = New System.Drawing.Point(8, 72)
        Me.cboAction.Size = New System.Drawing.Size(404, 22)
        Me.cboAction.TabIndex = 12
        '
        'btnChangesParameters
        '
        Me.btnChangesParameters.Name = "btnChangesParameters"
        Me.btnChangesParameters.Location = New System.Drawing.Point(8, 540)
        Me.btnChangesParameters.Size = New System.Drawing.Size(388, 22)
        Me.btnChangesParameters.TabIndex = 20
        Me.btnChangesParameters.Text = "Parameter ändern"
        '
        'cmdSelectExportDir
        '
        Me.cmdSelectExportDir.Name = "cmdSelectExportDir"
        Me.cmdSelectExportDir.Location = New System.Drawing.Point(8, 566)
        Me.cmdSelectExportDir.Size = New System.Drawing.Size(388, 22)
        Me.cmdSelectExportDir.TabIndex = 21
        '
        'frPrintTransaction
        '
        Me.frPrintTransaction.Name = "frPrintTransaction"
        Me.frPrintTransaction.Location = New System.Drawing.Point(8, 50)
        Me.frPrintTransaction.Size = New System.Drawing.Size(404, 652)
        Me.frPrintTransaction.TabIndex = 13
        Me.frPrintTransaction.Text = "Berechnungsschreiben"
        Me.frPrintTransaction.Tag = "enPrintTransaction"
        Me.frPrintTransaction.Controls.Add(Me.cmdSelectExportDirTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.txtExportDirTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.lblReportTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.lblPrinterTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.lblExportDirTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.chkOpenMasterFileTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.chkOpenFilesTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.chkArchiveTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.searchTransReport)
        Me.frPrintTransaction.Controls.Add(Me.cbTransPrinters)
        Me.frPrintTransaction.Controls.Add(Me.lblBerechnung)
        Me.frPrintTransaction.Controls.Add(Me.lblCalcRun)
        Me.frPrintTransaction.Controls.Add(Me.lblTransaktion)
        Me.frPrintTransaction.Controls.Add(Me.lblTransReportInfo)
        Me.frPrintTransaction.Controls.Add(Me.txtCalcRunItem)
        Me.frPrintTransaction.Controls.Add(Me.txtTransaction)
        Me.frPrintTransaction.Controls.Add(Me.txtCalcRun)
        Me.frPrintTransaction.Controls.Add(Me.cmdEditChargeReport)
        Me.frPrintTransaction.Controls.Add(Me.lblOnlinePublishDateTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.txtOnlinePublishDateTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.lblLetterReasonTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.cboLetterReasonTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.cbSplitMasterFileTransactionPrint)
        Me.frPrintTransaction.Controls.Add(Me.lblSplitMasterFileTransactionPrint)
        '
        'cmdSelectExportDirTransactionPrint
        '
        Me.cmdSelectExportDirTransactionPrint.Name = "cmdSelectExportDirTransactionPrint"
        Me.cmdSelectExportDirTransactionPrint.Location = New System.Drawing.Point(8, 20)
        Me.cmdSelectExportDirTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.cmdSelectExportDirTransactionPrint.TabIndex = 0
        '
        'txtExportDirTransactionPrint
        '
        Me.txtExportDirTransactionPrint.Name = "txtExportDirTransactionPrint"
        Me.txtExportDirTransactionPrint.Location = New System.Drawing.Point(8, 46)
        Me.txtExportDirTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.txtExportDirTransactionPrint.TabIndex = 1
        '
        'lblReportTransactionPrint
        '
        Me.lblReportTransactionPrint.Name = "lblReportTransactionPrint"
        Me.lblReportTransactionPrint.Location = New System.Drawing.Point(8, 72)
        Me.lblReportTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.lblReportTransactionPrint.TabIndex = 2
        Me.lblReportTransactionPrint.Text = "Bericht:"
        '
        'lblPrinterTransactionPrint
        '
        Me.lblPrinterTransactionPrint.Name = "lblPrinterTransactionPrint"
        Me.lblPrinterTransactionPrint.Location = New System.Drawing.Point(8, 98)
        Me.lblPrinterTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.lblPrinterTransactionPrint.TabIndex = 3
        Me.lblPrinterTransactionPrint.Text = "Ausgabe:"
        '
        'lblExportDirTransactionPrint
        '
        Me.lblExportDirTransactionPrint.Name = "lblExportDirTransactionPrint"
        Me.lblExportDirTransactionPrint.Location = New System.Drawing.Point(8, 124)
        Me.lblExportDirTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.lblExportDirTransactionPrint.TabIndex = 4
        Me.lblExportDirTransactionPrint.Text = "Exportverzeichnis:"
        '
        'chkOpenMasterFileTransactionPrint
        '
        Me.chkOpenMasterFileTransactionPrint.Name = "chkOpenMasterFileTransactionPrint"
        Me.chkOpenMasterFileTransactionPrint.Location = New System.Drawing.Point(8, 150)
        Me.chkOpenMasterFileTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.chkOpenMasterFileTransactionPrint.TabIndex = 5
        Me.chkOpenMasterFileTransactionPrint.Text = "Gesamtdatei öffnen"
        '
        'chkOpenFilesTransactionPrint
        '
        Me.chkOpenFilesTransactionPrint.Name = "chkOpenFilesTransactionPrint"
        Me.chkOpenFilesTransactionPrint.Location = New System.Drawing.Point(8, 176)
        Me.chkOpenFilesTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.chkOpenFilesTransactionPrint.TabIndex = 6
        Me.chkOpenFilesTransactionPrint.Text = "Dateien öffnen"
        '
        'chkArchiveTransactionPrint
        '
        Me.chkArchiveTransactionPrint.Name = "chkArchiveTransactionPrint"
        Me.chkArchiveTransactionPrint.Location = New System.Drawing.Point(8, 202)
        Me.chkArchiveTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.chkArchiveTransactionPrint.TabIndex = 7
        Me.chkArchiveTransactionPrint.Text = "Archivieren"
        '
        'searchTransReport
        '
        Me.searchTransReport.Name = "searchTransReport"
        Me.searchTransReport.Location = New System.Drawing.Point(8, 228)
        Me.searchTransReport.Size = New System.Drawing.Size(388, 22)
        Me.searchTransReport.TabIndex = 8
        '
        'cbTransPrinters
        '
        Me.cbTransPrinters.Name = "cbTransPrinters"
        Me.cbTransPrinters.Location = New System.Drawing.Point(8, 254)
        Me.cbTransPrinters.Size = New System.Drawing.Size(388, 22)
        Me.cbTransPrinters.TabIndex = 9
        '
        'lblBerechnung
        '
        Me.lblBerechnung.Name = "lblBerechnung"
        Me.lblBerechnung.Location = New System.Drawing.Point(8, 280)
        Me.lblBerechnung.Size = New System.Drawing.Size(388, 22)
        Me.lblBerechnung.TabIndex = 10
        Me.lblBerechnung.Text = "Berechnung:"
        '
        'lblCalcRun
        '
        Me.lblCalcRun.Name = "lblCalcRun"
        Me.lblCalcRun.Location = New System.Drawing.Point(8, 306)
        Me.lblCalcRun.Size = New System.Drawing.Size(388, 22)
        Me.lblCalcRun.TabIndex = 11
        Me.lblCalcRun.Text = "Berechnungslauf:"
        '
        'lblTransaktion
        '
        Me.lblTransaktion.Name = "lblTransaktion"
        Me.lblTransaktion.Location = New System.Drawing.Point(8, 332)
        Me.lblTransaktion.Size = New System.Drawing.Size(388, 22)
        Me.lblTransaktion.TabIndex = 12
        Me.lblTransaktion.Text = "Transaktion:"
        '
        'lblTransReportInfo
        '
        Me.lblTransReportInfo.Name = "lblTransReportInfo"
        Me.lblTransReportInfo.Location = New System.Drawing.Point(8, 358)
        Me.lblTransReportInfo.Size = New System.Drawing.Size(388, 22)
        Me.lblTransReportInfo.TabIndex = 13
        Me.lblTransReportInfo.Text = "TransReportInfo"
        '
        'txtCalcRunItem
        '
        Me.txtCalcRunItem.Name = "txtCalcRunItem"
        Me.txtCalcRunItem.Location = New System.Drawing.Point(8, 384)
        Me.txtCalcRunItem.Size = New System.Drawing.Size(388, 22)
        Me.txtCalcRunItem.TabIndex = 14
        '
        'txtTransaction
        '
        Me.txtTransaction.Name = "txtTransaction"
        Me.txtTransaction.Location = New System.Drawing.Point(8, 410)
        Me.txtTransaction.Size = New System.Drawing.Size(388, 22)
        Me.txtTransaction.TabIndex = 15
        '
        'txtCalcRun
        '
        Me.txtCalcRun.Name = "txtCalcRun"
        Me.txtCalcRun.Location = New System.Drawing.Point(8, 436)
        Me.txtCalcRun.Size = New System.Drawing.Size(388, 22)
        Me.txtCalcRun.TabIndex = 16
        '
        'cmdEditChargeReport
        '
        Me.cmdEditChargeReport.Name = "cmdEditChargeReport"
        Me.cmdEditChargeReport.Location = New System.Drawing.Point(8, 462)
        Me.cmdEditChargeReport.Size = New System.Drawing.Size(388, 22)
        Me.cmdEditChargeReport.TabIndex = 17
        Me.cmdEditChargeReport.Text = "..."
        '
        'sbCaseType
        '
        Me.sbCaseType.Name = "sbCaseType"
        Me.sbCaseType.Location = New System.Drawing.Point(8, 592)
        Me.sbCaseType.Size = New System.Drawing.Size(388, 22)
        Me.sbCaseType.TabIndex = 22
        '
        'lblCaseType
        '
        Me.lblCaseType.Name = "lblCaseType"
        Me.lblCaseType.Location = New System.Drawing.Point(8, 618)
        Me.lblCaseType.Size = New System.Drawing.Size(388, 22)
        Me.lblCaseType.TabIndex = 23
        Me.lblCaseType.Text = "Vorgangsart:"
        '
        'cmdEditCaseType
        '
        Me.cmdEditCaseType.Name = "cmdEditCaseType"
        Me.cmdEditCaseType.Location = New System.Drawing.Point(8, 644)
        Me.cmdEditCaseType.Size = New System.Drawing.Size(388, 22)
        Me.cmdEditCaseType.TabIndex = 24
        '
        'RecipientsSearchTextBox
        '
        Me.RecipientsSearchTextBox.Name = "RecipientsSearchTextBox"
        Me.RecipientsSearchTextBox.Location = New System.Drawing.Point(8, 740)
        Me.RecipientsSearchTextBox.Size = New System.Drawing.Size(544, 22)
        Me.RecipientsSearchTextBox.TabIndex = 4
        '
        'lblOnlinePublishDate
        '
        Me.lblOnlinePublishDate.Name = "lblOnlinePublishDate"
        Me.lblOnlinePublishDate.Location = New System.Drawing.Point(8, 670)
        Me.lblOnlinePublishDate.Size = New System.Drawing.Size(388, 22)
        Me.lblOnlinePublishDate.TabIndex = 25
        Me.lblOnlinePublishDate.Text = "Online-Veröffentlichung:"
        '
        'txtOnlinePublishDate
        '
        Me.txtOnlinePublishDate.Name = "txtOnlinePublishDate"
        Me.txtOnlinePublishDate.Location = New System.Drawing.Point(8, 696)
        Me.txtOnlinePublishDate.Size = New System.Drawing.Size(388, 22)
        Me.txtOnlinePublishDate.TabIndex = 26
        '
        'lblOnlinePublishDateTransactionPrint
        '
        Me.lblOnlinePublishDateTransactionPrint.Name = "lblOnlinePublishDateTransactionPrint"
        Me.lblOnlinePublishDateTransactionPrint.Location = New System.Drawing.Point(8, 488)
        Me.lblOnlinePublishDateTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.lblOnlinePublishDateTransactionPrint.TabIndex = 18
        Me.lblOnlinePublishDateTransactionPrint.Text = "Online-Veröffentlichung:"
        '
        'txtOnlinePublishDateTransactionPrint
        '
        Me.txtOnlinePublishDateTransactionPrint.Name = "txtOnlinePublishDateTransactionPrint"
        Me.txtOnlinePublishDateTransactionPrint.Location = New System.Drawing.Point(8, 514)
        Me.txtOnlinePublishDateTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.txtOnlinePublishDateTransactionPrint.TabIndex = 19
        '
        'lblLetterReason
        '
        Me.lblLetterReason.Name = "lblLetterReason"
        Me.lblLetterReason.Location = New System.Drawing.Point(8, 722)
        Me.lblLetterReason.Size = New System.Drawing.Size(388, 22)
        Me.lblLetterReason.TabIndex = 27
        Me.lblLetterReason.Text = "Sachbegriff:"
        '
        'cboLetterReason
        '
        Me.cboLetterReason.Name = "cboLetterReason"
        Me.cboLetterReason.Location = New System.Drawing.Point(8, 748)
        Me.cboLetterReason.Size = New System.Drawing.Size(388, 22)
        Me.cboLetterReason.TabIndex = 28
        '
        'lblLetterReasonTransactionPrint
        '
        Me.lblLetterReasonTransactionPrint.Name = "lblLetterReasonTransactionPrint"
        Me.lblLetterReasonTransactionPrint.Location = New System.Drawing.Point(8, 540)
        Me.lblLetterReasonTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.lblLetterReasonTransactionPrint.TabIndex = 20
        Me.lblLetterReasonTransactionPrint.Text = "Sachbegriff:"
        '
        'cboLetterReasonTransactionPrint
        '
        Me.cboLetterReasonTransactionPrint.Name = "cboLetterReasonTransactionPrint"
        Me.cboLetterReasonTransactionPrint.Location = New System.Drawing.Point(8, 566)
        Me.cboLetterReasonTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.cboLetterReasonTransactionPrint.TabIndex = 21
        '
        'lblPrintSpoolerDocumentsLetterReason
        '
        Me.lblPrintSpoolerDocumentsLetterReason.Name = "lblPrintSpoolerDocumentsLetterReason"
        Me.lblPrintSpoolerDocumentsLetterReason.Location = New System.Drawing.Point(8, 98)
        Me.lblPrintSpoolerDocumentsLetterReason.Size = New System.Drawing.Size(372, 22)
        Me.lblPrintSpoolerDocumentsLetterReason.TabIndex = 3
        Me.lblPrintSpoolerDocumentsLetterReason.Text = "Sachbegriff:"
        '
        'cboPrintSpoolerDocumentsLetterReason
        '
        Me.cboPrintSpoolerDocumentsLetterReason.Name = "cboPrintSpoolerDocumentsLetterReason"
        Me.cboPrintSpoolerDocumentsLetterReason.Location = New System.Drawing.Point(8, 124)
        Me.cboPrintSpoolerDocumentsLetterReason.Size = New System.Drawing.Size(372, 22)
        Me.cboPrintSpoolerDocumentsLetterReason.TabIndex = 4
        '
        'cbSplitMasterFile
        '
        Me.cbSplitMasterFile.Name = "cbSplitMasterFile"
        Me.cbSplitMasterFile.Location = New System.Drawing.Point(8, 774)
        Me.cbSplitMasterFile.Size = New System.Drawing.Size(388, 22)
        Me.cbSplitMasterFile.TabIndex = 29
        '
        'cbSplitMasterFileTransactionPrint
        '
        Me.cbSplitMasterFileTransactionPrint.Name = "cbSplitMasterFileTransactionPrint"
        Me.cbSplitMasterFileTransactionPrint.Location = New System.Drawing.Point(8, 592)
        Me.cbSplitMasterFileTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.cbSplitMasterFileTransactionPrint.TabIndex = 22
        '
        'lblSplitMasterFileTransactionPrint
        '
        Me.lblSplitMasterFileTransactionPrint.Name = "lblSplitMasterFileTransactionPrint"
        Me.lblSplitMasterFileTransactionPrint.Location = New System.Drawing.Point(8, 618)
        Me.lblSplitMasterFileTransactionPrint.Size = New System.Drawing.Size(388, 22)
        Me.lblSplitMasterFileTransactionPrint.TabIndex = 23
        Me.lblSplitMasterFileTransactionPrint.Text = "Gesamtdatei teilen:"
        '
        'lblSplitMasterFile
        '
        Me.lblSplitMasterFile.Name = "lblSplitMasterFile"
        Me.lblSplitMasterFile.Location = New System.Drawing.Point(8, 800)
        Me.lblSplitMasterFile.Size = New System.Drawing.Size(388, 22)
        Me.lblSplitMasterFile.TabIndex = 30
        Me.lblSplitMasterFile.Text = "Gesamtdatei teilen:"
        '
        'frCreateTags
        '
        Me.frCreateTags.Name = "frCreateTags"
        Me.frCreateTags.Location = New System.Drawing.Point(8, 50)
        Me.frCreateTags.Size = New System.Drawing.Size(404, 132)
        Me.frCreateTags.TabIndex = 14
        Me.frCreateTags.Text = "Tag zuordnen"
        Me.frCreateTags.Tag = "enCreateTag"
        Me.frCreateTags.Controls.Add(Me.cboTagType)
        Me.frCreateTags.Controls.Add(Me.txtTagComent)
        Me.frCreateTags.Controls.Add(Me.lblTagComent)
        Me.frCreateTags.Controls.Add(Me.lblTagType)
        '
        'lblTagType
        '
        Me.lblTagType.Name = "lblTagType"
        Me.lblTagType.Location = New System.Drawing.Point(8, 98)
        Me.lblTagType.Size = New System.Drawing.Size(388, 22)
        Me.lblTagType.TabIndex = 3
        Me.lblTagType.Text = "Tag:"
        '
        'frmCampaign
        '
        Me.ClientSize = New System.Drawing.Size(1004, 1610)
        Me.Controls.Add(Me.groupData)
        Me.Controls.Add(Me.groupTables)
        Me.Controls.Add(Me.groupAction)
        Me.Controls.Add(Me.txtRecipientSource)
        Me.Controls.Add(Me.txtRecipientTable)
        Me.Controls.Add(Me.txtAction)
        Me.Controls.Add(Me.txtAllowedTables)
        Me.Controls.Add(Me.txtUploadSettingsXml)
        Me.Controls.Add(Me.frList)
        Me.Controls.Add(Me.txtMiscSettings)
        Me.Name = "frmCampaign"
        Me.Text = "Kampagne"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
