<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewCampaign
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
        Me.lblCampaigns = New System.Windows.Forms.Label()
        Me.cboCampaigns = New eAgentur.ucSearchBox()
        Me.tpNewCampaign = New System.Windows.Forms.TabPage()
        Me.groupQuery = New eAgentur.ucGroupBox()
        Me.cboCampaignType = New System.Windows.Forms.ComboBox()
        Me.tcOptions = New eAgentur.ucStylableTabControl()
        Me.tpDownload = New System.Windows.Forms.TabPage()
        Me.cmdDownloadList = New eAgentur.MimevelControlsButton()
        Me.ucGridSearchTextbox = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.gridCampaigns = New eAgentur.ucDataGridView()
        Me.colIcon = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.lblChoice = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.tpCopy.SuspendLayout()
        Me.tpNewCampaign.SuspendLayout()
        Me.groupQuery.SuspendLayout()
        Me.tcOptions.SuspendLayout()
        Me.tpDownload.SuspendLayout()
        CType(Me.gridCampaigns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Alignment = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.ControlName = Nothing
        Me.txtName.Data = ""
        Me.txtName.Format = ""
        Me.txtName.IconColor = System.Drawing.SystemColors.Window
        Me.txtName.Location = New System.Drawing.Point(182, 73)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(332, 20)
        Me.txtName.TabIndex = 0
        Me.txtName.ValidatorType = eAgentur.clControlValidatorType.enCustomScript
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(18, 76)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(134, 13)
        Me.lblName.TabIndex = 1
        Me.lblName.Text = "Name für neue Kampagne:"
        '
        'tpCopy
        '
        Me.tpCopy.Controls.Add(Me.lblCampaigns)
        Me.tpCopy.Controls.Add(Me.cboCampaigns)
        Me.tpCopy.Location = New System.Drawing.Point(4, 22)
        Me.tpCopy.Name = "tpCopy"
        Me.tpCopy.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCopy.Size = New System.Drawing.Size(489, 339)
        Me.tpCopy.TabIndex = 1
        Me.tpCopy.Text = "Kopie einer bestehenden Kampagne"
        Me.tpCopy.UseVisualStyleBackColor = True
        '
        'lblCampaigns
        '
        Me.lblCampaigns.AutoSize = True
        Me.lblCampaigns.Location = New System.Drawing.Point(30, 52)
        Me.lblCampaigns.Name = "lblCampaigns"
        Me.lblCampaigns.Size = New System.Drawing.Size(226, 13)
        Me.lblCampaigns.TabIndex = 2
        Me.lblCampaigns.Text = "Wählen Sie die zu kopierende Kampagne aus:"
        '
        'cboCampaigns
        '
        Me.cboCampaigns.Alignment = System.Windows.Forms.HorizontalAlignment.Left
        Me.cboCampaigns.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboCampaigns.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.cboCampaigns.CategoryControlName = Nothing
        Me.cboCampaigns.CategoryFilterFieldID = Nothing
        Me.cboCampaigns.ControlName = Nothing
        Me.cboCampaigns.Data = Nothing
        Me.cboCampaigns.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboCampaigns.GroupByField = False
        Me.cboCampaigns.Location = New System.Drawing.Point(33, 78)
        Me.cboCampaigns.MaxDropDownItems = 30
        Me.cboCampaigns.MouseHovering = False
        Me.cboCampaigns.Name = "cboCampaigns"
        Me.cboCampaigns.SelectedKey = Nothing
        Me.cboCampaigns.ShowAllColumnsInTextbox = False
        Me.cboCampaigns.Size = New System.Drawing.Size(342, 20)
        Me.cboCampaigns.TabIndex = 0
        Me.cboCampaigns.Tag = "list,9E000,9E800"
        Me.cboCampaigns.UnselectEnabled = False
        Me.cboCampaigns.ValidatorErrorMessage = Nothing
        Me.cboCampaigns.ValidatorRegEx = Nothing
        Me.cboCampaigns.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'tpNewCampaign
        '
        Me.tpNewCampaign.Controls.Add(Me.groupQuery)
        Me.tpNewCampaign.Location = New System.Drawing.Point(4, 22)
        Me.tpNewCampaign.Name = "tpNewCampaign"
        Me.tpNewCampaign.Padding = New System.Windows.Forms.Padding(3)
        Me.tpNewCampaign.Size = New System.Drawing.Size(489, 339)
        Me.tpNewCampaign.TabIndex = 0
        Me.tpNewCampaign.Text = "Neue Kampagne"
        Me.tpNewCampaign.UseVisualStyleBackColor = True
        '
        'groupQuery
        '
        Me.groupQuery.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.groupQuery.Checked = True
        Me.groupQuery.Controls.Add(Me.cboCampaignType)
        Me.groupQuery.Location = New System.Drawing.Point(6, 6)
        Me.groupQuery.Name = "groupQuery"
        Me.groupQuery.Readonly = False
        Me.groupQuery.ShowCheckbox = False
        Me.groupQuery.Size = New System.Drawing.Size(268, 65)
        Me.groupQuery.TabIndex = 5
        Me.groupQuery.TabStop = False
        Me.groupQuery.Text = "Typ der neuen Kampagne"
        '
        'cboCampaignType
        '
        Me.cboCampaignType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCampaignType.FormattingEnabled = True
        Me.cboCampaignType.Location = New System.Drawing.Point(6, 19)
        Me.cboCampaignType.Name = "cboCampaignType"
        Me.cboCampaignType.Size = New System.Drawing.Size(256, 21)
        Me.cboCampaignType.TabIndex = 0
        '
        'tcOptions
        '
        Me.tcOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOptions.Controls.Add(Me.tpNewCampaign)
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
        Me.tpDownload.Controls.Add(Me.cmdDownloadList)
        Me.tpDownload.Controls.Add(Me.ucGridSearchTextbox)
        Me.tpDownload.Controls.Add(Me.gridCampaigns)
        Me.tpDownload.Location = New System.Drawing.Point(4, 22)
        Me.tpDownload.Name = "tpDownload"
        Me.tpDownload.Padding = New System.Windows.Forms.Padding(3)
        Me.tpDownload.Size = New System.Drawing.Size(489, 339)
        Me.tpDownload.TabIndex = 3
        Me.tpDownload.Text = "mimevel Vorlagen"
        Me.tpDownload.UseVisualStyleBackColor = True
        '
        'cmdDownloadList
        '
        Me.cmdDownloadList.Location = New System.Drawing.Point(6, 3)
        Me.cmdDownloadList.Name = "cmdDownloadList"
        Me.cmdDownloadList.Size = New System.Drawing.Size(109, 28)
        Me.cmdDownloadList.TabIndex = 3
        Me.cmdDownloadList.Text = "Liste herunterladen"
        Me.cmdDownloadList.UseVisualStyleBackColor = True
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
        'gridCampaigns
        '
        Me.gridCampaigns.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gridCampaigns.CheckedRows = 0
        Me.gridCampaigns.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridCampaigns.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colIcon, Me.colName})
        Me.gridCampaigns.Location = New System.Drawing.Point(6, 34)
        Me.gridCampaigns.Name = "gridCampaigns"
        Me.gridCampaigns.Size = New System.Drawing.Size(477, 299)
        Me.gridCampaigns.TabIndex = 1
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
        Me.lblChoice.Size = New System.Drawing.Size(219, 13)
        Me.lblChoice.TabIndex = 1
        Me.lblChoice.Text = "Wie soll die neue Kampagne erstellt werden?"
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
        Me.lblHeader.Size = New System.Drawing.Size(203, 25)
        Me.lblHeader.TabIndex = 1
        Me.lblHeader.Text = "Kampagne erstellen"
        '
        'frmNewCampaign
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
        Me.Name = "frmNewCampaign"
        Me.tpCopy.ResumeLayout(False)
        Me.tpCopy.PerformLayout()
        Me.tpNewCampaign.ResumeLayout(False)
        Me.groupQuery.ResumeLayout(False)
        Me.tcOptions.ResumeLayout(False)
        Me.tpDownload.ResumeLayout(False)
        CType(Me.gridCampaigns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents tpCopy As TabPage
    Friend WithEvents tpNewCampaign As TabPage
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents lblChoice As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents lblHeader As Label
    Friend WithEvents cboCampaigns As ucSearchBox
    Friend WithEvents lblCampaigns As Label
    Friend WithEvents tpDownload As TabPage
    Friend WithEvents gridCampaigns As ucDataGridView
    Friend WithEvents ucGridSearchTextbox As ucTextBoxWithClearAndTimout
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colIcon As DataGridViewImageColumn
    Friend WithEvents cboCampaignType As ComboBox
    Friend WithEvents cmdDownloadList As MimevelControlsButton
    Friend WithEvents tcOptions As ucStylableTabControl
    Friend WithEvents groupQuery As ucGroupBox
End Class
