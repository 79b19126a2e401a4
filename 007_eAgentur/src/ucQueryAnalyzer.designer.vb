Partial Class ucQueryAnalyzer
	Inherits eAgentur.ucManagedControl

	'UserControl overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)


		Try
			If moCommand IsNot Nothing Then moCommand.Dispose()
		Catch ex As Exception
			mdLogger.SilentlyIgnoreException(ex)
		End Try

		CloseConnection()
	End Sub

	Private components As System.ComponentModel.Container

	Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
	Friend WithEvents StatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents StatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents SplitContainer As System.Windows.Forms.SplitContainer
	Friend WithEvents StatusLabel3 As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
	Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
	Public WithEvents btnCampaign As MimevelControlsButton
	Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
	Friend WithEvents searchTextBoxWithClearAndTimout As ucTextBoxWithClearAndTimout
	Friend WithEvents chkShowMultiLine As eAgentur.ucCustomFormCheckBox
	Friend WithEvents CSVContextMenu As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents CSVExportierenUndÖffnenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents CSVSpeichernUnterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents chkShowSyntaxErrors As eAgentur.ucCustomFormCheckBox

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
		Me.Timer = New System.Windows.Forms.Timer(components)
		Me.ToolTip = New System.Windows.Forms.ToolTip(components)
		Me.btnCampaign = New MimevelControlsButton()
		Me.btnExcel = New MimevelControlsButton()
		Me.btnSQL = New MimevelControlsButton()
		Me.btnCSV = New eAgentur.ucSplitButtonWithContextMenu()
		Me.CSVContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.CSVExportierenUndÖffnenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.CSVSpeichernUnterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.SplitContainer = New System.Windows.Forms.SplitContainer()
		Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
		Me.ctrCodeEditor = New ucCodeMax()
		Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
		Me.searchTextBoxWithClearAndTimout = New ucTextBoxWithClearAndTimout()
		Me.btnRunQuery = New MimevelControlsButton()
		Me.ctrDataGrid = New eAgentur.ucDataGridView()
		Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
		Me.StatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
		Me.StatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
		Me.StatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
		Me.chkShowMultiLine = New eAgentur.ucCustomFormCheckBox()
		Me.chkShowSyntaxErrors = New eAgentur.ucCustomFormCheckBox()
		Me.CSVContextMenu.SuspendLayout()
		CType(Me.SplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SplitContainer.Panel1.SuspendLayout()
		Me.SplitContainer.Panel2.SuspendLayout()
		Me.SplitContainer.SuspendLayout()
		Me.TableLayoutPanel2.SuspendLayout()
		Me.TableLayoutPanel1.SuspendLayout()
		CType(Me.ctrDataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.StatusStrip1.SuspendLayout()
		Me.SuspendLayout()
		'
		'btnCampaign
		'
		Me.btnCampaign.Dock = System.Windows.Forms.DockStyle.Fill
		Me.btnCampaign.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnCampaign.Location = New System.Drawing.Point(117, 115)
		Me.btnCampaign.Margin = New System.Windows.Forms.Padding(1)
		Me.btnCampaign.Name = "btnCampaign"
		Me.btnCampaign.Size = New System.Drawing.Size(115, 26)
		Me.btnCampaign.TabIndex = 7
		Me.btnCampaign.Text = "Kampagne"
		'
		'btnExcel
		'
		Me.btnExcel.Dock = System.Windows.Forms.DockStyle.Fill
		Me.btnExcel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnExcel.Location = New System.Drawing.Point(1, 115)
		Me.btnExcel.Margin = New System.Windows.Forms.Padding(1)
		Me.btnExcel.Name = "btnExcel"
		Me.btnExcel.Size = New System.Drawing.Size(114, 26)
		Me.btnExcel.TabIndex = 4
		Me.btnExcel.Text = "Excel"
		'
		'btnSQL
		'
		Me.btnSQL.Dock = System.Windows.Forms.DockStyle.Fill
		Me.btnSQL.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnSQL.Location = New System.Drawing.Point(117, 87)
		Me.btnSQL.Margin = New System.Windows.Forms.Padding(1)
		Me.btnSQL.Name = "btnSQL"
		Me.btnSQL.Size = New System.Drawing.Size(115, 26)
		Me.btnSQL.TabIndex = 6
		Me.btnSQL.Text = "SQL"
		'
		'btnCSV
		'
		Me.btnCSV.Dock = System.Windows.Forms.DockStyle.Fill
		Me.btnCSV.DropdownMenu = Me.CSVContextMenu
		Me.btnCSV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnCSV.Location = New System.Drawing.Point(1, 87)
		Me.btnCSV.Margin = New System.Windows.Forms.Padding(1)
		Me.btnCSV.Name = "btnCSV"
		Me.btnCSV.Size = New System.Drawing.Size(114, 26)
		Me.btnCSV.TabIndex = 3
		Me.btnCSV.Text = "CSV"
		'
		'CSVContextMenu
		'
		Me.CSVContextMenu.ImageScalingSize = New System.Drawing.Size(32, 32)
		Me.CSVContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CSVExportierenUndÖffnenToolStripMenuItem, Me.CSVSpeichernUnterToolStripMenuItem})
		Me.CSVContextMenu.Name = "CSVContextMenu"
		Me.CSVContextMenu.Size = New System.Drawing.Size(221, 48)
		'
		'CSVExportierenUndÖffnenToolStripMenuItem
		'
		Me.CSVExportierenUndÖffnenToolStripMenuItem.Name = "CSVExportierenUndÖffnenToolStripMenuItem"
		Me.CSVExportierenUndÖffnenToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
		Me.CSVExportierenUndÖffnenToolStripMenuItem.Text = "CSV exportieren und öffnen"
		'
		'CSVSpeichernUnterToolStripMenuItem
		'
		Me.CSVSpeichernUnterToolStripMenuItem.Name = "CSVSpeichernUnterToolStripMenuItem"
		Me.CSVSpeichernUnterToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
		Me.CSVSpeichernUnterToolStripMenuItem.Text = "CSV speichern unter ..."
		'
		'SplitContainer
		'
		Me.SplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
		Me.SplitContainer.Location = New System.Drawing.Point(0, 0)
		Me.SplitContainer.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.SplitContainer.Name = "SplitContainer"
		Me.SplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
		'
		'SplitContainer.Panel1
		'
		Me.SplitContainer.Panel1.Controls.Add(Me.TableLayoutPanel2)
		Me.SplitContainer.Panel1MinSize = 150
		'
		'SplitContainer.Panel2
		'
		Me.SplitContainer.Panel2.Controls.Add(Me.ctrDataGrid)
		Me.SplitContainer.Size = New System.Drawing.Size(873, 554)
		Me.SplitContainer.SplitterDistance = 150
		Me.SplitContainer.TabIndex = 0
		'
		'TableLayoutPanel2
		'
		Me.TableLayoutPanel2.ColumnCount = 2
		Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
		Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
		Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
		Me.TableLayoutPanel2.Controls.Add(Me.ctrCodeEditor, 0, 0)
		Me.TableLayoutPanel2.Controls.Add(Me.TableLayoutPanel1, 1, 0)
		'
		'ctrCodeEditor
		'
		Me.ctrCodeEditor.ControlName = "ctrCodeEditor"
		Me.ctrCodeEditor.Dock = System.Windows.Forms.DockStyle.Fill
		Me.ctrCodeEditor.Language = "SQL"
		Me.ctrCodeEditor.Location = New System.Drawing.Point(0, 0)
		Me.ctrCodeEditor.Modified = False
		Me.ctrCodeEditor.Name = "ctrCodeEditor"
		Me.ctrCodeEditor.ReadOnly = False
		Me.ctrCodeEditor.Size = New System.Drawing.Size(548, 150)
		Me.ctrCodeEditor.TabIndex = 0
		'
		'TableLayoutPanel1
		'
		Me.TableLayoutPanel1.ColumnCount = 2
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.TableLayoutPanel1.Controls.Add(Me.searchTextBoxWithClearAndTimout, 0, 3)
		Me.TableLayoutPanel1.Controls.Add(Me.btnCampaign, 1, 2)
		Me.TableLayoutPanel1.Controls.Add(Me.btnExcel, 0, 2)
		Me.TableLayoutPanel1.Controls.Add(Me.btnSQL, 1, 1)
		Me.TableLayoutPanel1.Controls.Add(Me.btnCSV, 0, 1)
		Me.TableLayoutPanel1.Controls.Add(Me.btnRunQuery, 0, 0)
		Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Right
		Me.TableLayoutPanel1.Location = New System.Drawing.Point(640, 0)
		Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
		Me.TableLayoutPanel1.RowCount = 4
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
		Me.TableLayoutPanel1.Size = New System.Drawing.Size(233, 174)
		Me.TableLayoutPanel1.TabIndex = 3
		'
		'searchTextBoxWithClearAndTimout
		'
		Me.searchTextBoxWithClearAndTimout.BackColor = System.Drawing.SystemColors.Window
		Me.searchTextBoxWithClearAndTimout.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.TableLayoutPanel1.SetColumnSpan(Me.searchTextBoxWithClearAndTimout, 2)
		Me.searchTextBoxWithClearAndTimout.ControlName = Nothing
		Me.searchTextBoxWithClearAndTimout.Dock = System.Windows.Forms.DockStyle.Fill
		Me.searchTextBoxWithClearAndTimout.Location = New System.Drawing.Point(1, 113)
		Me.searchTextBoxWithClearAndTimout.Margin = New System.Windows.Forms.Padding(1)
		Me.searchTextBoxWithClearAndTimout.MinimumSize = New System.Drawing.Size(40, 22)
		Me.searchTextBoxWithClearAndTimout.Name = "searchTextBoxWithClearAndTimout"
		Me.searchTextBoxWithClearAndTimout.Padding = New System.Windows.Forms.Padding(0, 0, 6, 0)
		Me.searchTextBoxWithClearAndTimout.Size = New System.Drawing.Size(231, 30)
		Me.searchTextBoxWithClearAndTimout.TabIndex = 1
		'
		'btnRunQuery
		'
		Me.TableLayoutPanel1.SetColumnSpan(Me.btnRunQuery, 2)
		Me.btnRunQuery.Dock = System.Windows.Forms.DockStyle.Top
		Me.btnRunQuery.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnRunQuery.Location = New System.Drawing.Point(1, 1)
		Me.btnRunQuery.Margin = New System.Windows.Forms.Padding(1)
		Me.btnRunQuery.MaximumSize = New System.Drawing.Size(233, 1607)
		Me.btnRunQuery.MinimumSize = New System.Drawing.Size(23, 22)
		Me.btnRunQuery.Name = "btnRunQuery"
		Me.btnRunQuery.Size = New System.Drawing.Size(231, 84)
		Me.btnRunQuery.TabIndex = 2
		Me.btnRunQuery.Text = "..."
		'
		'ctrDataGrid
		'
		Me.ctrDataGrid.AllowUserToAddRows = True
		Me.ctrDataGrid.AllowUserToDeleteRows = True
		Me.ctrDataGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.ctrDataGrid.BackgroundColor = System.Drawing.SystemColors.Window
		Me.ctrDataGrid.ColumnHeadersHeight = 24
		Me.ctrDataGrid.ColumnHeaderTextStyle = False
		Me.ctrDataGrid.ColumnsName = Nothing
		Me.ctrDataGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnKeystrokeOrF2
		Me.ctrDataGrid.Location = New System.Drawing.Point(0, 0)
		Me.ctrDataGrid.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.ctrDataGrid.MultiSelect = True
		Me.ctrDataGrid.Name = "ctrDataGrid"
		Me.ctrDataGrid.SearchedFields = ""
		Me.ctrDataGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.RowHeaderSelect
		Me.ctrDataGrid.Size = New System.Drawing.Size(872, 375)
		Me.ctrDataGrid.TabIndex = 0
		'
		'StatusStrip1
		'
		Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(32, 32)
		Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel1, Me.StatusLabel2, Me.StatusLabel3})
		Me.StatusStrip1.Location = New System.Drawing.Point(0, 554)
		Me.StatusStrip1.Name = "StatusStrip1"
		Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 16, 0)
		Me.StatusStrip1.Size = New System.Drawing.Size(873, 22)
		Me.StatusStrip1.TabIndex = 1
		Me.StatusStrip1.Text = "StatusStrip1"
		'
		'StatusLabel1
		'
		Me.StatusLabel1.AutoSize = False
		Me.StatusLabel1.DoubleClickEnabled = True
		Me.StatusLabel1.Name = "StatusLabel1"
		Me.StatusLabel1.Size = New System.Drawing.Size(350, 17)
		Me.StatusLabel1.TextAlign = System.Drawing.ContentAlignment.TopLeft
		'
		'StatusLabel2
		'
		Me.StatusLabel2.AutoSize = False
		Me.StatusLabel2.DoubleClickEnabled = True
		Me.StatusLabel2.Name = "StatusLabel2"
		Me.StatusLabel2.Size = New System.Drawing.Size(100, 17)
		Me.StatusLabel2.TextAlign = System.Drawing.ContentAlignment.TopLeft
		'
		'StatusLabel3
		'
		Me.StatusLabel3.AutoSize = False
		Me.StatusLabel3.DoubleClickEnabled = True
		Me.StatusLabel3.Name = "StatusLabel3"
		Me.StatusLabel3.Size = New System.Drawing.Size(111, 17)
		Me.StatusLabel3.TextAlign = System.Drawing.ContentAlignment.TopLeft
		'
		'chkShowMultiLine
		'
		Me.chkShowMultiLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.chkShowMultiLine.AutoSize = True
		Me.chkShowMultiLine.Caption = "Mehrzeilig anzeigen"
		Me.chkShowMultiLine.ControlName = Nothing
		Me.chkShowMultiLine.Data = False
		Me.chkShowMultiLine.Location = New System.Drawing.Point(714, 556)
		Me.chkShowMultiLine.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.chkShowMultiLine.Name = "chkShowMultiLine"
		Me.chkShowMultiLine.Size = New System.Drawing.Size(131, 19)
		Me.chkShowMultiLine.TabIndex = 1
		Me.chkShowMultiLine.Text = "Mehrzeilig anzeigen"
		Me.chkShowMultiLine.UseVisualStyleBackColor = True
		Me.chkShowMultiLine.Value = False
		'
		'chkShowSyntaxErrors
		'
		Me.chkShowSyntaxErrors.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.chkShowSyntaxErrors.AutoSize = True
		Me.chkShowSyntaxErrors.Caption = "Fehler anzeigen"
		Me.chkShowSyntaxErrors.Checked = True
		Me.chkShowSyntaxErrors.CheckState = System.Windows.Forms.CheckState.Checked
		Me.chkShowSyntaxErrors.ControlName = Nothing
		Me.chkShowSyntaxErrors.Data = True
		Me.chkShowSyntaxErrors.Location = New System.Drawing.Point(575, 556)
		Me.chkShowSyntaxErrors.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.chkShowSyntaxErrors.Name = "chkShowSyntaxErrors"
		Me.chkShowSyntaxErrors.Size = New System.Drawing.Size(108, 19)
		Me.chkShowSyntaxErrors.TabIndex = 2
		Me.chkShowSyntaxErrors.Text = "Fehler anzeigen"
		Me.chkShowSyntaxErrors.UseVisualStyleBackColor = True
		Me.chkShowSyntaxErrors.Value = True
		'
		'ucQueryAnalyzer
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.chkShowSyntaxErrors)
		Me.Controls.Add(Me.chkShowMultiLine)
		Me.Controls.Add(Me.SplitContainer)
		Me.Controls.Add(Me.StatusStrip1)
		Me.Location = New System.Drawing.Point(4, 30)
		Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
		Me.Name = "ucQueryAnalyzer"
		Me.Size = New System.Drawing.Size(873, 576)
		Me.CSVContextMenu.ResumeLayout(False)
		Me.SplitContainer.Panel1.ResumeLayout(False)
		Me.SplitContainer.Panel2.ResumeLayout(False)
		CType(Me.SplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
		Me.SplitContainer.ResumeLayout(False)
		Me.TableLayoutPanel1.ResumeLayout(False)
		Me.TableLayoutPanel2.ResumeLayout(False)
		CType(Me.ctrDataGrid, System.ComponentModel.ISupportInitialize).EndInit()
		Me.StatusStrip1.ResumeLayout(False)
		Me.StatusStrip1.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

	Public WithEvents btnExcel As MimevelControlsButton
	Public WithEvents btnSQL As MimevelControlsButton
	Public WithEvents btnCSV As eAgentur.ucSplitButtonWithContextMenu
	Public WithEvents btnRunQuery As MimevelControlsButton
	Public WithEvents ctrDataGrid As eAgentur.ucDataGridView
	Public WithEvents Timer As System.Windows.Forms.Timer
	Public WithEvents ctrCodeEditor As eAgentur.ucCodeMax
End Class
