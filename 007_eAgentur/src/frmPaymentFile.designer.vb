<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPaymentFile
    Inherits frmManagedForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPaymentFile))
        Me.data = New eAgentur.ucDataGridView()
        Me.cmdSave = New eAgentur.MimevelControlsButton()
        Me.txtFileName = New eAgentur.ucCustomFormTextBox()
        Me.groupFileFormatLS = New eAgentur.ucGroupBox()
        Me.radioSEPALS = New eAgentur.frmPaymentFile.RadioButtonPaymentType()
        Me.radioCSVLS = New eAgentur.frmPaymentFile.RadioButtonPaymentType()
        Me.chkAddReport = New eAgentur.ucCustomFormCheckBox()
        Me.groupFileFormatZLG = New eAgentur.ucGroupBox()
        Me.radioSEPAZLG = New eAgentur.frmPaymentFile.RadioButtonPaymentType()
        Me.radioCSVZLG = New eAgentur.frmPaymentFile.RadioButtonPaymentType()
        Me.radioDTAZV = New eAgentur.frmPaymentFile.RadioButtonPaymentType()
        Me.PanelHeader = New System.Windows.Forms.Panel()
        Me.searchtextBoxWithClearAndTimout = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.cmdOpenDir = New eAgentur.MimevelControlsButton()
        Me.groupExecutionData = New eAgentur.ucGroupBox()
        Me.dateExecution = New eAgentur.ucCustomFormDateField()
        Me.lblBankWorkDays = New System.Windows.Forms.Label()
        Me.lblExecutionDate = New System.Windows.Forms.Label()
        Me.btCheckAllPay = New eAgentur.MimevelControlsButton()
        Me.btUncheckAllPay = New eAgentur.MimevelControlsButton()
        Me.cmdUpdateDescriptions = New eAgentur.MimevelControlsButton()
        CType(Me.data, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupFileFormatLS.SuspendLayout()
        Me.groupFileFormatZLG.SuspendLayout()
        Me.PanelHeader.SuspendLayout()
        Me.groupExecutionData.SuspendLayout()
        Me.SuspendLayout()
        '
        'data
        '
        Me.data.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.data.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.data.Location = New System.Drawing.Point(4, 108)
        Me.data.Name = "data"
        Me.data.Size = New System.Drawing.Size(1025, 380)
        Me.data.TabIndex = 0
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(892, 36)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(125, 38)
        Me.cmdSave.TabIndex = 1
        Me.cmdSave.Text = "Speichern"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'txtFileName
        '
        Me.txtFileName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFileName.Location = New System.Drawing.Point(234, 10)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(749, 20)
        Me.txtFileName.TabIndex = 2
        '
        'groupFileFormatLS
        '
        Me.groupFileFormatLS.Controls.Add(Me.radioSEPALS)
        Me.groupFileFormatLS.Controls.Add(Me.radioCSVLS)
        Me.groupFileFormatLS.Location = New System.Drawing.Point(0, 0)
        Me.groupFileFormatLS.Name = "groupFileFormatLS"
        Me.groupFileFormatLS.Size = New System.Drawing.Size(228, 101)
        Me.groupFileFormatLS.TabIndex = 3
        Me.groupFileFormatLS.TabStop = False
        Me.groupFileFormatLS.Text = "Lastschrift/Einzug"
        '
        'radioSEPALS
        '
        Me.radioSEPALS.AutoSize = True
        Me.radioSEPALS.Location = New System.Drawing.Point(9, 19)
        Me.radioSEPALS.Name = "radioSEPALS"
        Me.radioSEPALS.PaymentType = garveLin.Net.BankTools.mdBankToolGlobal.enZahlungsverkehrsart.SEPA_LASTSCHRIFT
        Me.radioSEPALS.Size = New System.Drawing.Size(53, 17)
        Me.radioSEPALS.TabIndex = 0
        Me.radioSEPALS.Text = "SEPA"
        Me.radioSEPALS.UseVisualStyleBackColor = True
        '
        'radioCSVLS
        '
        Me.radioCSVLS.AutoSize = True
        Me.radioCSVLS.Location = New System.Drawing.Point(9, 42)
        Me.radioCSVLS.Name = "radioCSVLS"
        Me.radioCSVLS.PaymentType = garveLin.Net.BankTools.mdBankToolGlobal.enZahlungsverkehrsart.CSV_LASTSCHRIFT
        Me.radioCSVLS.Size = New System.Drawing.Size(46, 17)
        Me.radioCSVLS.TabIndex = 0
        Me.radioCSVLS.Text = "CSV"
        Me.radioCSVLS.UseVisualStyleBackColor = True
        '
        'chkAddReport
        '
        Me.chkAddReport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAddReport.AutoSize = True
        Me.chkAddReport.Checked = True
        Me.chkAddReport.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAddReport.Location = New System.Drawing.Point(892, 80)
        Me.chkAddReport.Name = "chkAddReport"
        Me.chkAddReport.Size = New System.Drawing.Size(125, 17)
        Me.chkAddReport.TabIndex = 4
        Me.chkAddReport.Text = "Begleitzettel erstellen"
        Me.chkAddReport.UseVisualStyleBackColor = True
        '
        'groupFileFormatZLG
        '
        Me.groupFileFormatZLG.Controls.Add(Me.radioSEPAZLG)
        Me.groupFileFormatZLG.Controls.Add(Me.radioCSVZLG)
        Me.groupFileFormatZLG.Controls.Add(Me.radioDTAZV)
        Me.groupFileFormatZLG.Location = New System.Drawing.Point(0, 0)
        Me.groupFileFormatZLG.Name = "groupFileFormatZLG"
        Me.groupFileFormatZLG.Size = New System.Drawing.Size(228, 101)
        Me.groupFileFormatZLG.TabIndex = 3
        Me.groupFileFormatZLG.TabStop = False
        Me.groupFileFormatZLG.Text = "Überweisung"
        '
        'radioSEPAZLG
        '
        Me.radioSEPAZLG.AutoSize = True
        Me.radioSEPAZLG.Location = New System.Drawing.Point(9, 19)
        Me.radioSEPAZLG.Name = "radioSEPAZLG"
        Me.radioSEPAZLG.PaymentType = garveLin.Net.BankTools.mdBankToolGlobal.enZahlungsverkehrsart.SEPA_UEBERWEISUNG
        Me.radioSEPAZLG.Size = New System.Drawing.Size(53, 17)
        Me.radioSEPAZLG.TabIndex = 0
        Me.radioSEPAZLG.Text = "SEPA"
        Me.radioSEPAZLG.UseVisualStyleBackColor = True
        '
        'radioCSVZLG
        '
        Me.radioCSVZLG.AutoSize = True
        Me.radioCSVZLG.Location = New System.Drawing.Point(9, 65)
        Me.radioCSVZLG.Name = "radioCSVZLG"
        Me.radioCSVZLG.PaymentType = garveLin.Net.BankTools.mdBankToolGlobal.enZahlungsverkehrsart.CSV_UEBERWEISUNG
        Me.radioCSVZLG.Size = New System.Drawing.Size(46, 17)
        Me.radioCSVZLG.TabIndex = 0
        Me.radioCSVZLG.Text = "CSV"
        Me.radioCSVZLG.UseVisualStyleBackColor = True
        '
        'radioDTAZV
        '
        Me.radioDTAZV.AutoSize = True
        Me.radioDTAZV.Location = New System.Drawing.Point(9, 42)
        Me.radioDTAZV.Name = "radioDTAZV"
        Me.radioDTAZV.PaymentType = garveLin.Net.BankTools.mdBankToolGlobal.enZahlungsverkehrsart.DTAZV_UEBERWEISUNG
        Me.radioDTAZV.Size = New System.Drawing.Size(61, 17)
        Me.radioDTAZV.TabIndex = 0
        Me.radioDTAZV.Text = "DTAZV"
        Me.radioDTAZV.UseVisualStyleBackColor = True
        '
        'PanelHeader
        '
        Me.PanelHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelHeader.Controls.Add(Me.searchtextBoxWithClearAndTimout)
        Me.PanelHeader.Controls.Add(Me.cmdOpenDir)
        Me.PanelHeader.Controls.Add(Me.groupFileFormatZLG)
        Me.PanelHeader.Controls.Add(Me.chkAddReport)
        Me.PanelHeader.Controls.Add(Me.groupExecutionData)
        Me.PanelHeader.Controls.Add(Me.btCheckAllPay)
        Me.PanelHeader.Controls.Add(Me.btUncheckAllPay)
        Me.PanelHeader.Controls.Add(Me.txtFileName)
        Me.PanelHeader.Controls.Add(Me.cmdSave)
        Me.PanelHeader.Controls.Add(Me.groupFileFormatLS)
        Me.PanelHeader.Location = New System.Drawing.Point(3, 1)
        Me.PanelHeader.Name = "PanelHeader"
        Me.PanelHeader.Size = New System.Drawing.Size(1025, 104)
        Me.PanelHeader.TabIndex = 5
        '
        'searchtextBoxWithClearAndTimout
        '
        Me.searchtextBoxWithClearAndTimout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.searchtextBoxWithClearAndTimout.BackColor = System.Drawing.SystemColors.Window
        Me.searchtextBoxWithClearAndTimout.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.searchtextBoxWithClearAndTimout.Location = New System.Drawing.Point(471, 69)
        Me.searchtextBoxWithClearAndTimout.Margin = New System.Windows.Forms.Padding(0)
        Me.searchtextBoxWithClearAndTimout.MinimumSize = New System.Drawing.Size(4, 28)
        Me.searchtextBoxWithClearAndTimout.Name = "searchtextBoxWithClearAndTimout"
        Me.searchtextBoxWithClearAndTimout.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.searchtextBoxWithClearAndTimout.Size = New System.Drawing.Size(242, 28)
        Me.searchtextBoxWithClearAndTimout.TabIndex = 67
        '
        'cmdOpenDir
        '
        Me.cmdOpenDir.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOpenDir.Image = Global.mimevel.res.Instances.Image("folder_16")
        Me.cmdOpenDir.Location = New System.Drawing.Point(989, 10)
        Me.cmdOpenDir.Name = "cmdOpenDir"
        Me.cmdOpenDir.Size = New System.Drawing.Size(28, 21)
        Me.cmdOpenDir.TabIndex = 66
        Me.cmdOpenDir.UseVisualStyleBackColor = True
        '
        'groupExecutionData
        '
        Me.groupExecutionData.Controls.Add(Me.dateExecution)
        Me.groupExecutionData.Controls.Add(Me.lblBankWorkDays)
        Me.groupExecutionData.Controls.Add(Me.lblExecutionDate)
        Me.groupExecutionData.Location = New System.Drawing.Point(234, 37)
        Me.groupExecutionData.Name = "groupExecutionData"
        Me.groupExecutionData.Size = New System.Drawing.Size(231, 64)
        Me.groupExecutionData.TabIndex = 65
        Me.groupExecutionData.TabStop = False
        Me.groupExecutionData.Text = "Ausführungsoptionen"
        '
        'dateExecution
        '
        Me.dateExecution.ControlName = Nothing
        Me.dateExecution.Data = Nothing
        Me.dateExecution.DateValue = New Date?()
        Me.dateExecution.Location = New System.Drawing.Point(124, 17)
        Me.dateExecution.Name = "dateExecution"
        Me.dateExecution.Size = New System.Drawing.Size(95, 20)
        Me.dateExecution.TabIndex = 1
        Me.dateExecution.ValidatingType = GetType(Date)
        Me.dateExecution.Value = Nothing
        '
        'lblBankWorkDays
        '
        Me.lblBankWorkDays.Location = New System.Drawing.Point(6, 43)
        Me.lblBankWorkDays.Name = "lblBankWorkDays"
        Me.lblBankWorkDays.Size = New System.Drawing.Size(219, 17)
        Me.lblBankWorkDays.TabIndex = 0
        Me.lblBankWorkDays.Text = "Bankarbeitstage"
        '
        'lblExecutionDate
        '
        Me.lblExecutionDate.AutoSize = True
        Me.lblExecutionDate.Location = New System.Drawing.Point(6, 20)
        Me.lblExecutionDate.Name = "lblExecutionDate"
        Me.lblExecutionDate.Size = New System.Drawing.Size(95, 13)
        Me.lblExecutionDate.TabIndex = 0
        Me.lblExecutionDate.Text = "Ausführungsdatum"
        '
        'btCheckAllPay
        '
        Me.btCheckAllPay.BackColor = System.Drawing.SystemColors.Window
        Me.btCheckAllPay.Cursor = System.Windows.Forms.Cursors.Default
        Me.btCheckAllPay.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btCheckAllPay.Image = Global.mimevel.res.Instances.Image("check_checked_16")
        Me.btCheckAllPay.Location = New System.Drawing.Point(471, 41)
        Me.btCheckAllPay.Name = "btCheckAllPay"
        Me.btCheckAllPay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCheckAllPay.Size = New System.Drawing.Size(30, 25)
        Me.btCheckAllPay.TabIndex = 63
        Me.btCheckAllPay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btCheckAllPay.UseVisualStyleBackColor = False
        '
        'btUncheckAllPay
        '
        Me.btUncheckAllPay.BackColor = System.Drawing.SystemColors.Window
        Me.btUncheckAllPay.Cursor = System.Windows.Forms.Cursors.Default
        Me.btUncheckAllPay.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btUncheckAllPay.Image = Global.mimevel.res.Instances.Image("check_unchecked_16")
        Me.btUncheckAllPay.Location = New System.Drawing.Point(508, 41)
        Me.btUncheckAllPay.Name = "btUncheckAllPay"
        Me.btUncheckAllPay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btUncheckAllPay.Size = New System.Drawing.Size(30, 25)
        Me.btUncheckAllPay.TabIndex = 64
        Me.btUncheckAllPay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btUncheckAllPay.UseVisualStyleBackColor = False
        '
        'cmdUpdateDescriptions
        '
        Me.cmdUpdateDescriptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdUpdateDescriptions.Location = New System.Drawing.Point(903, 450)
        Me.cmdUpdateDescriptions.Name = "cmdUpdateDescriptions"
        Me.cmdUpdateDescriptions.Size = New System.Drawing.Size(125, 38)
        Me.cmdUpdateDescriptions.TabIndex = 68
        Me.cmdUpdateDescriptions.Text = "Buchungstexte aktualisieren"
        Me.cmdUpdateDescriptions.UseVisualStyleBackColor = True
        '
        'frmPaymentFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1032, 490)
        Me.Controls.Add(Me.cmdUpdateDescriptions)
        Me.Controls.Add(Me.PanelHeader)
        Me.Controls.Add(Me.data)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(721, 528)
        Me.Name = "frmPaymentFile"
        CType(Me.data, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupFileFormatLS.ResumeLayout(False)
        Me.groupFileFormatLS.PerformLayout()
        Me.groupFileFormatZLG.ResumeLayout(False)
        Me.groupFileFormatZLG.PerformLayout()
        Me.PanelHeader.ResumeLayout(False)
        Me.PanelHeader.PerformLayout()
        Me.groupExecutionData.ResumeLayout(False)
        Me.groupExecutionData.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents data As ucDataGridView
    Friend WithEvents cmdSave As MimevelControlsButton
    Friend WithEvents txtFileName As ucCustomFormTextBox
    Friend WithEvents groupFileFormatLS As ucGroupBox
    Friend WithEvents radioSEPALS As RadioButtonPaymentType
    Friend WithEvents chkAddReport As ucCustomFormCheckBox
    Friend WithEvents radioCSVLS As RadioButtonPaymentType
    Friend WithEvents groupFileFormatZLG As ucGroupBox
    Friend WithEvents radioSEPAZLG As RadioButtonPaymentType
    Friend WithEvents radioCSVZLG As RadioButtonPaymentType
    Friend WithEvents radioDTAZV As RadioButtonPaymentType
    Friend WithEvents PanelHeader As System.Windows.Forms.Panel
    Public WithEvents btCheckAllPay As MimevelControlsButton
    Public WithEvents btUncheckAllPay As MimevelControlsButton
    Friend WithEvents groupExecutionData As ucGroupBox
    Friend WithEvents dateExecution As ucCustomFormDateField
    Friend WithEvents lblExecutionDate As Label
    Friend WithEvents lblBankWorkDays As Label
    Friend WithEvents cmdOpenDir As MimevelControlsButton
    Friend WithEvents searchtextBoxWithClearAndTimout As ucTextBoxWithClearAndTimout
    Friend WithEvents cmdUpdateDescriptions As MimevelControlsButton
End Class
