<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewReport
    Inherits eAgentur.frmManagedForm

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
        Me.components = New System.ComponentModel.Container()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblCategory = New System.Windows.Forms.Label()
        Me.cboCategory = New System.Windows.Forms.ComboBox()
        Me.txtNewCategory = New System.Windows.Forms.TextBox()
        Me.chkNewCategory = New System.Windows.Forms.CheckBox()
        Me.tcOptions = New eAgentur.ucStylableTabControl()
        Me.tpNewReport = New System.Windows.Forms.TabPage()
        Me.groupType = New eAgentur.ucGroupBox()
        Me.groupQuery = New eAgentur.ucGroupBox()
        Me.radioActiveReport = New System.Windows.Forms.RadioButton()
        Me.radioWord = New System.Windows.Forms.RadioButton()
        Me.radioQuery = New System.Windows.Forms.RadioButton()
        Me.radioPDF = New System.Windows.Forms.RadioButton()
        Me.radioHTML = New System.Windows.Forms.RadioButton()
        Me.radioMetareport = New System.Windows.Forms.RadioButton()
        Me.radioSimpleRtfOrDocx = New System.Windows.Forms.RadioButton()
        Me.radioCustomer = New System.Windows.Forms.RadioButton()
        Me.radioContract = New System.Windows.Forms.RadioButton()
        Me.radioCarer = New System.Windows.Forms.RadioButton()
        Me.radioProspect = New System.Windows.Forms.RadioButton()
        Me.radioOther = New System.Windows.Forms.RadioButton()
        Me.tpDownload = New System.Windows.Forms.TabPage()
        Me.cmdDownloadList = New eAgentur.MimevelControlsButton()
        Me.ucGridSearchTextbox = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.gridReports = New eAgentur.ucDataGridView()
        Me.colIcon = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCategory = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.tcOptions.SuspendLayout()
        Me.tpNewReport.SuspendLayout()
        Me.groupType.SuspendLayout()
        Me.groupQuery.SuspendLayout()
        Me.tpDownload.SuspendLayout()
        CType(Me.gridReports, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(18, 76)
        Me.lblName.Name = "lblName"
        Me.lblName.Text = "Name des neuen Berichts:"
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(182, 73)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(332, 20)
        Me.txtName.TabIndex = 0
        '
        'lblCategory
        '
        Me.lblCategory.AutoSize = True
        Me.lblCategory.Location = New System.Drawing.Point(18, 104)
        Me.lblCategory.Name = "lblCategory"
        Me.lblCategory.Text = "Kategorie:"
        '
        'cboCategory
        '
        Me.cboCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCategory.Location = New System.Drawing.Point(182, 101)
        Me.cboCategory.Name = "cboCategory"
        Me.cboCategory.Size = New System.Drawing.Size(220, 21)
        Me.cboCategory.TabIndex = 1
        '
        'txtNewCategory
        '
        Me.txtNewCategory.Location = New System.Drawing.Point(182, 101)
        Me.txtNewCategory.Name = "txtNewCategory"
        Me.txtNewCategory.Size = New System.Drawing.Size(220, 20)
        Me.txtNewCategory.TabIndex = 2
        Me.txtNewCategory.Visible = False
        '
        'chkNewCategory
        '
        Me.chkNewCategory.AutoSize = True
        Me.chkNewCategory.Location = New System.Drawing.Point(410, 103)
        Me.chkNewCategory.Name = "chkNewCategory"
        Me.chkNewCategory.TabIndex = 3
        Me.chkNewCategory.Text = "neue Kategorie"
        Me.chkNewCategory.UseVisualStyleBackColor = True
        '
        'tcOptions
        '
        Me.tcOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOptions.Controls.Add(Me.tpNewReport)
        Me.tcOptions.Controls.Add(Me.tpDownload)
        Me.tcOptions.Location = New System.Drawing.Point(21, 135)
        Me.tcOptions.Name = "tcOptions"
        Me.tcOptions.SelectedIndex = 0
        Me.tcOptions.Size = New System.Drawing.Size(497, 365)
        Me.tcOptions.TabIndex = 4
        '
        'tpNewReport
        '
        Me.tpNewReport.Controls.Add(Me.groupType)
        Me.tpNewReport.Controls.Add(Me.groupQuery)
        Me.tpNewReport.Location = New System.Drawing.Point(4, 22)
        Me.tpNewReport.Name = "tpNewReport"
        Me.tpNewReport.Padding = New System.Windows.Forms.Padding(3)
        Me.tpNewReport.Size = New System.Drawing.Size(489, 339)
        Me.tpNewReport.TabIndex = 0
        Me.tpNewReport.Text = "Neuer Bericht"
        Me.tpNewReport.UseVisualStyleBackColor = True
        '
        'groupType
        '
        Me.groupType.Checked = True
        Me.groupType.Controls.Add(Me.radioActiveReport)
        Me.groupType.Controls.Add(Me.radioWord)
        Me.groupType.Controls.Add(Me.radioQuery)
        Me.groupType.Controls.Add(Me.radioPDF)
        Me.groupType.Controls.Add(Me.radioHTML)
        Me.groupType.Controls.Add(Me.radioMetareport)
        Me.groupType.Controls.Add(Me.radioSimpleRtfOrDocx)
        Me.groupType.Location = New System.Drawing.Point(6, 6)
        Me.groupType.Name = "groupType"
        Me.groupType.Readonly = False
        Me.groupType.ShowCheckbox = False
        Me.groupType.Size = New System.Drawing.Size(230, 191)
        Me.groupType.TabStop = False
        Me.groupType.Text = "Typ des Berichts"
        '
        'radioActiveReport
        '
        Me.radioActiveReport.AutoSize = True
        Me.radioActiveReport.Checked = True
        Me.radioActiveReport.Location = New System.Drawing.Point(10, 20)
        Me.radioActiveReport.Name = "radioActiveReport"
        Me.radioActiveReport.TabIndex = 0
        Me.radioActiveReport.Text = "Report (sektionsbasiert)"
        Me.radioActiveReport.UseVisualStyleBackColor = True
        '
        'radioWord
        '
        Me.radioWord.AutoSize = True
        Me.radioWord.Location = New System.Drawing.Point(10, 43)
        Me.radioWord.Name = "radioWord"
        Me.radioWord.TabIndex = 1
        Me.radioWord.Text = "Integriertes Word"
        Me.radioWord.UseVisualStyleBackColor = True
        '
        'radioQuery
        '
        Me.radioQuery.AutoSize = True
        Me.radioQuery.Location = New System.Drawing.Point(10, 66)
        Me.radioQuery.Name = "radioQuery"
        Me.radioQuery.TabIndex = 2
        Me.radioQuery.Text = "Datentabelle"
        Me.radioQuery.UseVisualStyleBackColor = True
        '
        'radioPDF
        '
        Me.radioPDF.AutoSize = True
        Me.radioPDF.Location = New System.Drawing.Point(10, 89)
        Me.radioPDF.Name = "radioPDF"
        Me.radioPDF.TabIndex = 3
        Me.radioPDF.Text = "PDF Formular"
        Me.radioPDF.UseVisualStyleBackColor = True
        '
        'radioHTML
        '
        Me.radioHTML.AutoSize = True
        Me.radioHTML.Location = New System.Drawing.Point(10, 112)
        Me.radioHTML.Name = "radioHTML"
        Me.radioHTML.TabIndex = 4
        Me.radioHTML.Text = "HTML"
        Me.radioHTML.UseVisualStyleBackColor = True
        '
        'radioMetareport
        '
        Me.radioMetareport.AutoSize = True
        Me.radioMetareport.Location = New System.Drawing.Point(10, 135)
        Me.radioMetareport.Name = "radioMetareport"
        Me.radioMetareport.TabIndex = 5
        Me.radioMetareport.Text = "Kombi-Dokument"
        Me.radioMetareport.UseVisualStyleBackColor = True
        '
        'radioSimpleRtfOrDocx
        '
        Me.radioSimpleRtfOrDocx.AutoSize = True
        Me.radioSimpleRtfOrDocx.Location = New System.Drawing.Point(10, 158)
        Me.radioSimpleRtfOrDocx.Name = "radioSimpleRtfOrDocx"
        Me.radioSimpleRtfOrDocx.TabIndex = 6
        Me.radioSimpleRtfOrDocx.Text = "Externe Word-Vorlage"
        Me.radioSimpleRtfOrDocx.UseVisualStyleBackColor = True
        '
        'groupQuery
        '
        Me.groupQuery.Checked = True
        Me.groupQuery.Controls.Add(Me.radioCustomer)
        Me.groupQuery.Controls.Add(Me.radioContract)
        Me.groupQuery.Controls.Add(Me.radioCarer)
        Me.groupQuery.Controls.Add(Me.radioProspect)
        Me.groupQuery.Controls.Add(Me.radioOther)
        Me.groupQuery.Location = New System.Drawing.Point(248, 6)
        Me.groupQuery.Name = "groupQuery"
        Me.groupQuery.Readonly = False
        Me.groupQuery.ShowCheckbox = False
        Me.groupQuery.Size = New System.Drawing.Size(230, 145)
        Me.groupQuery.TabStop = False
        Me.groupQuery.Text = "Bericht für"
        '
        'radioCustomer
        '
        Me.radioCustomer.AutoSize = True
        Me.radioCustomer.Checked = True
        Me.radioCustomer.Location = New System.Drawing.Point(10, 20)
        Me.radioCustomer.Name = "radioCustomer"
        Me.radioCustomer.TabIndex = 0
        Me.radioCustomer.Text = "Kunde"
        Me.radioCustomer.UseVisualStyleBackColor = True
        '
        'radioContract
        '
        Me.radioContract.AutoSize = True
        Me.radioContract.Location = New System.Drawing.Point(10, 43)
        Me.radioContract.Name = "radioContract"
        Me.radioContract.TabIndex = 1
        Me.radioContract.Text = "Vertrag"
        Me.radioContract.UseVisualStyleBackColor = True
        '
        'radioCarer
        '
        Me.radioCarer.AutoSize = True
        Me.radioCarer.Location = New System.Drawing.Point(10, 66)
        Me.radioCarer.Name = "radioCarer"
        Me.radioCarer.TabIndex = 2
        Me.radioCarer.Text = "Mitarbeiter"
        Me.radioCarer.UseVisualStyleBackColor = True
        '
        'radioProspect
        '
        Me.radioProspect.AutoSize = True
        Me.radioProspect.Location = New System.Drawing.Point(10, 89)
        Me.radioProspect.Name = "radioProspect"
        Me.radioProspect.TabIndex = 3
        Me.radioProspect.Text = "Interessent"
        Me.radioProspect.UseVisualStyleBackColor = True
        '
        'radioOther
        '
        Me.radioOther.AutoSize = True
        Me.radioOther.Location = New System.Drawing.Point(10, 112)
        Me.radioOther.Name = "radioOther"
        Me.radioOther.TabIndex = 4
        Me.radioOther.Text = "Allgemein"
        Me.radioOther.UseVisualStyleBackColor = True
        '
        'tpDownload
        '
        Me.tpDownload.Controls.Add(Me.cmdDownloadList)
        Me.tpDownload.Controls.Add(Me.ucGridSearchTextbox)
        Me.tpDownload.Controls.Add(Me.gridReports)
        Me.tpDownload.Location = New System.Drawing.Point(4, 22)
        Me.tpDownload.Name = "tpDownload"
        Me.tpDownload.Padding = New System.Windows.Forms.Padding(3)
        Me.tpDownload.Size = New System.Drawing.Size(489, 339)
        Me.tpDownload.TabIndex = 1
        Me.tpDownload.Text = "Vorlagen"
        Me.tpDownload.UseVisualStyleBackColor = True
        '
        'cmdDownloadList
        '
        Me.cmdDownloadList.Location = New System.Drawing.Point(6, 3)
        Me.cmdDownloadList.Name = "cmdDownloadList"
        Me.cmdDownloadList.Size = New System.Drawing.Size(109, 28)
        Me.cmdDownloadList.TabIndex = 0
        Me.cmdDownloadList.Text = "Liste herunterladen"
        Me.cmdDownloadList.UseVisualStyleBackColor = True
        '
        'ucGridSearchTextbox
        '
        Me.ucGridSearchTextbox.Location = New System.Drawing.Point(295, 10)
        Me.ucGridSearchTextbox.Name = "ucGridSearchTextbox"
        Me.ucGridSearchTextbox.Size = New System.Drawing.Size(188, 21)
        Me.ucGridSearchTextbox.TabIndex = 1
        '
        'gridReports
        '
        Me.gridReports.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gridReports.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridReports.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colIcon, Me.colName, Me.colCategory})
        Me.gridReports.Location = New System.Drawing.Point(6, 34)
        Me.gridReports.MultiSelect = False
        Me.gridReports.Name = "gridReports"
        Me.gridReports.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.gridReports.Size = New System.Drawing.Size(477, 299)
        Me.gridReports.TabIndex = 2
        '
        'colIcon
        '
        Me.colIcon.HeaderText = ""
        Me.colIcon.Name = "colIcon"
        Me.colIcon.ReadOnly = True
        Me.colIcon.Width = 30
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        '
        'colCategory
        '
        Me.colCategory.HeaderText = "Kategorie"
        Me.colCategory.Name = "colCategory"
        Me.colCategory.ReadOnly = True
        Me.colCategory.Width = 150
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(279, 510)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(409, 510)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 30)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.lblHeader)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(530, 61)
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(21, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(49, 50)
        Me.PictureBox1.TabStop = False
        '
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(70, 20)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Text = "Bericht erstellen"
        '
        'frmNewReport
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(530, 548)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblCategory)
        Me.Controls.Add(Me.cboCategory)
        Me.Controls.Add(Me.txtNewCategory)
        Me.Controls.Add(Me.chkNewCategory)
        Me.Controls.Add(Me.tcOptions)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewReport"
        Me.tcOptions.ResumeLayout(False)
        Me.tpNewReport.ResumeLayout(False)
        Me.groupType.ResumeLayout(False)
        Me.groupType.PerformLayout()
        Me.groupQuery.ResumeLayout(False)
        Me.groupQuery.PerformLayout()
        Me.tpDownload.ResumeLayout(False)
        CType(Me.gridReports, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtName As TextBox
    Friend WithEvents lblName As Label
    Friend WithEvents lblCategory As Label
    Friend WithEvents cboCategory As ComboBox
    Friend WithEvents txtNewCategory As TextBox
    Friend WithEvents chkNewCategory As CheckBox
    Friend WithEvents tcOptions As ucStylableTabControl
    Friend WithEvents tpNewReport As TabPage
    Friend WithEvents groupType As ucGroupBox
    Friend WithEvents groupQuery As ucGroupBox
    Friend WithEvents radioActiveReport As RadioButton
    Friend WithEvents radioWord As RadioButton
    Friend WithEvents radioQuery As RadioButton
    Friend WithEvents radioPDF As RadioButton
    Friend WithEvents radioHTML As RadioButton
    Friend WithEvents radioMetareport As RadioButton
    Friend WithEvents radioSimpleRtfOrDocx As RadioButton
    Friend WithEvents radioCustomer As RadioButton
    Friend WithEvents radioContract As RadioButton
    Friend WithEvents radioCarer As RadioButton
    Friend WithEvents radioProspect As RadioButton
    Friend WithEvents radioOther As RadioButton
    Friend WithEvents tpDownload As TabPage
    Friend WithEvents cmdDownloadList As MimevelControlsButton
    Friend WithEvents ucGridSearchTextbox As ucTextBoxWithClearAndTimout
    Friend WithEvents gridReports As ucDataGridView
    Friend WithEvents colIcon As DataGridViewImageColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colCategory As DataGridViewTextBoxColumn
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents lblHeader As Label
End Class
