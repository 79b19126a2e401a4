<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewCustomForm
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
        Me.txtName = New eAgentur.ucCustomFormTextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.tpCopy = New System.Windows.Forms.TabPage()
        Me.lblForms = New System.Windows.Forms.Label()
        Me.cboForms = New eAgentur.ucSearchBox()
        Me.tpEmptyReport = New System.Windows.Forms.TabPage()
        Me.groupQuery = New eAgentur.ucGroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbCustomFormType = New System.Windows.Forms.ComboBox()
        Me.chkWithScript = New eAgentur.ucCustomFormCheckBox()
        Me.tcOptions = New eAgentur.ucStylableTabControl()
        Me.tpDownload = New System.Windows.Forms.TabPage()
        Me.ucGridSearchTextbox = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.gridReports = New eAgentur.ucDataGridView()
        Me.colIcon = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.lblChoice = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.tpCopy.SuspendLayout()
        Me.tpEmptyReport.SuspendLayout()
        Me.groupQuery.SuspendLayout()
        Me.tcOptions.SuspendLayout()
        Me.tpDownload.SuspendLayout()
        CType(Me.gridReports, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Alignment = HorizontalAlignment.Left
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.ControlName = Nothing
        Me.txtName.Data = ""
        Me.txtName.Format = ""
        Me.txtName.IconColor = System.Drawing.SystemColors.Window
        Me.txtName.Location = New System.Drawing.Point(205, 73)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(309, 20)
        Me.txtName.TabIndex = 0
        Me.txtName.ValidatorType = eAgentur.clControlValidatorType.enCustomScript
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(18, 76)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(135, 13)
        Me.lblName.TabIndex = 1
        Me.lblName.Text = "Name für neue Oberfläche:"
        '
        'tpCopy
        '
        Me.tpCopy.Controls.Add(Me.lblForms)
        Me.tpCopy.Controls.Add(Me.cboForms)
        Me.tpCopy.Location = New System.Drawing.Point(4, 22)
        Me.tpCopy.Name = "tpCopy"
        Me.tpCopy.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCopy.Size = New System.Drawing.Size(489, 339)
        Me.tpCopy.TabIndex = 1
        Me.tpCopy.Text = "Kopie einer bestehenden Oberfläche"
        Me.tpCopy.UseVisualStyleBackColor = True
        '
        'lblForms
        '
        Me.lblForms.AutoSize = True
        Me.lblForms.Location = New System.Drawing.Point(30, 52)
        Me.lblForms.Name = "lblForms"
        Me.lblForms.Size = New System.Drawing.Size(227, 13)
        Me.lblForms.TabIndex = 2
        Me.lblForms.Text = "Wählen Sie die zu kopierende Oberfläche aus:"
        '
        'cboForms
        '
        Me.cboForms.Alignment = HorizontalAlignment.Left
        Me.cboForms.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboForms.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.cboForms.CategoryControlName = Nothing
        Me.cboForms.CategoryFilterFieldID = Nothing
        Me.cboForms.ControlName = Nothing
        Me.cboForms.Data = Nothing
        Me.cboForms.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboForms.GroupByField = False
        Me.cboForms.Location = New System.Drawing.Point(33, 78)
        Me.cboForms.MaxDropDownItems = 30
        Me.cboForms.MouseHovering = False
        Me.cboForms.Name = "cboForms"
        Me.cboForms.SelectedKey = Nothing
        Me.cboForms.ShowAllColumnsInTextbox = False
        Me.cboForms.Size = New System.Drawing.Size(342, 20)
        Me.cboForms.TabIndex = 0
        Me.cboForms.Tag = "list,91000"
        Me.cboForms.UnselectEnabled = False
        Me.cboForms.ValidatorErrorMessage = Nothing
        Me.cboForms.ValidatorRegEx = Nothing
        Me.cboForms.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'tpEmptyReport
        '
        Me.tpEmptyReport.Controls.Add(Me.groupQuery)
        Me.tpEmptyReport.Location = New System.Drawing.Point(4, 22)
        Me.tpEmptyReport.Name = "tpEmptyReport"
        Me.tpEmptyReport.Padding = New System.Windows.Forms.Padding(3)
        Me.tpEmptyReport.Size = New System.Drawing.Size(489, 339)
        Me.tpEmptyReport.TabIndex = 0
        Me.tpEmptyReport.Text = "leere Oberfläche"
        Me.tpEmptyReport.UseVisualStyleBackColor = True
        '
        'groupQuery
        '
        Me.groupQuery.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.groupQuery.Controls.Add(Me.Label1)
        Me.groupQuery.Controls.Add(Me.cbCustomFormType)
        Me.groupQuery.Controls.Add(Me.chkWithScript)
        Me.groupQuery.Location = New System.Drawing.Point(32, 19)
        Me.groupQuery.Name = "groupQuery"
        Me.groupQuery.Size = New System.Drawing.Size(383, 113)
        Me.groupQuery.TabIndex = 5
        Me.groupQuery.TabStop = False
        Me.groupQuery.Text = "Optionen für neue Oberfläche:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(25, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Typ"
        '
        'cbCustomFormType
        '
        Me.cbCustomFormType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbCustomFormType.FormattingEnabled = True
        Me.cbCustomFormType.Location = New System.Drawing.Point(57, 19)
        Me.cbCustomFormType.Name = "cbCustomFormType"
        Me.cbCustomFormType.Size = New System.Drawing.Size(205, 21)
        Me.cbCustomFormType.TabIndex = 7
        '
        'chkWithScript
        '
        Me.chkWithScript.AutoSize = True
        Me.chkWithScript.Checked = True
        Me.chkWithScript.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWithScript.Location = New System.Drawing.Point(16, 47)
        Me.chkWithScript.Name = "chkWithScript"
        Me.chkWithScript.Size = New System.Drawing.Size(157, 17)
        Me.chkWithScript.TabIndex = 6
        Me.chkWithScript.Text = "Script automatisch einfügen"
        Me.chkWithScript.UseVisualStyleBackColor = True
        '
        'tcOptions
        '
        Me.tcOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOptions.Controls.Add(Me.tpEmptyReport)
        Me.tcOptions.Controls.Add(Me.tpCopy)
        Me.tcOptions.Controls.Add(Me.tpDownload)
        Me.tcOptions.Location = New System.Drawing.Point(21, 143)
        Me.tcOptions.Name = "tcOptions"
        Me.tcOptions.SelectedIndex = 0
        Me.tcOptions.Size = New System.Drawing.Size(497, 365)
        Me.tcOptions.TabIndex = 2
        '
        'tpDownload
        '
        Me.tpDownload.Controls.Add(Me.ucGridSearchTextbox)
        Me.tpDownload.Controls.Add(Me.gridReports)
        Me.tpDownload.Location = New System.Drawing.Point(4, 22)
        Me.tpDownload.Name = "tpDownload"
        Me.tpDownload.Padding = New System.Windows.Forms.Padding(3)
        Me.tpDownload.Size = New System.Drawing.Size(489, 339)
        Me.tpDownload.TabIndex = 3
        Me.tpDownload.Text = "mimevel Vorlagen"
        Me.tpDownload.UseVisualStyleBackColor = True
        '
        'ucGridSearchTextbox
        '
        Me.ucGridSearchTextbox.BackColor = System.Drawing.SystemColors.Window
        Me.ucGridSearchTextbox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ucGridSearchTextbox.ControlName = Nothing
        Me.ucGridSearchTextbox.Data = ""
        Me.ucGridSearchTextbox.Location = New System.Drawing.Point(295, 10)
        Me.ucGridSearchTextbox.Margin = New System.Windows.Forms.Padding(0)
        Me.ucGridSearchTextbox.MinimumSize = New System.Drawing.Size(4, 21)
        Me.ucGridSearchTextbox.Name = "ucGridSearchTextbox"
        Me.ucGridSearchTextbox.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.ucGridSearchTextbox.Size = New System.Drawing.Size(188, 21)
        Me.ucGridSearchTextbox.TabIndex = 2
        '
        'gridReports
        '
        Me.gridReports.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gridReports.CheckedRows = CType(0, Long)
        Me.gridReports.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridReports.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colIcon, Me.colName})
        Me.gridReports.Location = New System.Drawing.Point(6, 34)
        Me.gridReports.Name = "gridReports"
        Me.gridReports.Size = New System.Drawing.Size(477, 299)
        Me.gridReports.TabIndex = 1
        '
        'colIcon
        '
        Me.colIcon.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colIcon.DataPropertyName = "Icon"
        Me.colIcon.FillWeight = 30.0!
        Me.colIcon.HeaderText = ""
        Me.colIcon.Name = "colIcon"
        Me.colIcon.ReadOnly = True
        Me.colIcon.Width = 30
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colName.DataPropertyName = "CF_ID"
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(279, 514)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(409, 514)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 30)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblChoice
        '
        Me.lblChoice.AutoSize = True
        Me.lblChoice.Location = New System.Drawing.Point(18, 114)
        Me.lblChoice.Name = "lblChoice"
        Me.lblChoice.Size = New System.Drawing.Size(220, 13)
        Me.lblChoice.TabIndex = 1
        Me.lblChoice.Text = "Wie soll die neue Oberfläche erstellt werden?"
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
        Me.Panel1.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(21, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(49, 50)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(70, 20)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(205, 25)
        Me.lblHeader.TabIndex = 1
        Me.lblHeader.Text = "Oberfläche erstellen"
        '
        'frmNewCustomForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(530, 552)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.lblChoice)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tcOptions)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewCustomForm"
        Me.tpCopy.ResumeLayout(False)
        Me.tpCopy.PerformLayout()
        Me.tpEmptyReport.ResumeLayout(False)
        Me.groupQuery.ResumeLayout(False)
        Me.groupQuery.PerformLayout()
        Me.tcOptions.ResumeLayout(False)
        Me.tpDownload.ResumeLayout(False)
        CType(Me.gridReports, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtName As eAgentur.ucCustomFormTextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents tpCopy As System.Windows.Forms.TabPage
    Friend WithEvents tpEmptyReport As System.Windows.Forms.TabPage
    Friend WithEvents tcOptions As eAgentur.ucStylableTabControl
    Friend WithEvents cmdOK As eAgentur.MimevelControlsButton
    Friend WithEvents cmdCancel As eAgentur.MimevelControlsButton
    Friend WithEvents lblChoice As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As eAgentur.ucMimevelPictureBox
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents cboForms As eAgentur.ucSearchBox
    Friend WithEvents lblForms As System.Windows.Forms.Label
    Friend WithEvents tpDownload As System.Windows.Forms.TabPage
    Friend WithEvents gridReports As eAgentur.ucDataGridView
    Friend WithEvents chkWithScript As eAgentur.ucCustomFormCheckBox
    Friend WithEvents groupQuery As eAgentur.ucGroupBox
    Friend WithEvents ucGridSearchTextbox As eAgentur.ucTextBoxWithClearAndTimout
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIcon As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbCustomFormType As System.Windows.Forms.ComboBox
End Class
