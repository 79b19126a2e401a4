<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInsertProvision
	Inherits frmManagedForm
	
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		lvInsert.LargeImageList = Nothing
		lvInsert.SmallImageList = Nothing
		MyBase.Dispose(Disposing)
	End Sub
	
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents tbSteps As ucCustomFormTextBox
	Public WithEvents Image1_0 As ucMimevelPictureBox
	Public WithEvents Picture1 As System.Windows.Forms.Panel
	Public WithEvents chkAllContracts As ucCustomFormCheckBox
	Public WithEvents chkChangedVerkaufer As ucCustomFormCheckBox
	Public WithEvents chkOhneProv As ucCustomFormCheckBox
	Public WithEvents Frame1 As ucGroupBox
	Public WithEvents pbProgressBar As System.Windows.Forms.ProgressBar
	Public WithEvents btnCancel As MimevelControlsButton
	Public WithEvents btCheckAllProv As MimevelControlsButton
	Public WithEvents btUnCheckAllProv As MimevelControlsButton
	Public WithEvents btnRun As MimevelControlsButton
	Public WithEvents lvInsert_ColumnHeader_1 As System.Windows.Forms.ColumnHeader
	Public WithEvents lvInsert_ColumnHeader_2 As System.Windows.Forms.ColumnHeader
	Public WithEvents lvInsert_ColumnHeader_3 As System.Windows.Forms.ColumnHeader
	Public WithEvents lvInsert_ColumnHeader_4 As System.Windows.Forms.ColumnHeader
	Public WithEvents lvInsert As System.Windows.Forms.ListView
	Public WithEvents asTabs_1 As System.Windows.Forms.Panel
	Public WithEvents ActiveSizer1 As System.Windows.Forms.Panel
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInsertProvision))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.ActiveSizer1 = New System.Windows.Forms.Panel
		Me.Picture1 = New System.Windows.Forms.Panel
		Me.tbSteps = New eAgentur.ucCustomFormTextBox
		Me.Image1_0 = New ucMimevelPictureBox
		Me.asTabs_1 = New System.Windows.Forms.Panel
		Me.Frame1 = New eAgentur.ucGroupBox
		Me.chkAllContracts = New eAgentur.ucCustomFormCheckBox
		Me.chkChangedVerkaufer = New eAgentur.ucCustomFormCheckBox
		Me.chkOhneProv = New eAgentur.ucCustomFormCheckBox
		Me.pbProgressBar = New System.Windows.Forms.ProgressBar
		Me.btnCancel = New eAgentur.MimevelControlsButton
		Me.btCheckAllProv = New eAgentur.MimevelControlsButton
		Me.btUnCheckAllProv = New eAgentur.MimevelControlsButton
		Me.btnRun = New eAgentur.MimevelControlsButton
		Me.lvInsert = New System.Windows.Forms.ListView
		Me.lvInsert_ColumnHeader_1 = New System.Windows.Forms.ColumnHeader
		Me.lvInsert_ColumnHeader_2 = New System.Windows.Forms.ColumnHeader
		Me.lvInsert_ColumnHeader_3 = New System.Windows.Forms.ColumnHeader
		Me.lvInsert_ColumnHeader_4 = New System.Windows.Forms.ColumnHeader
		Me.ActiveSizer1.SuspendLayout()
		Me.Picture1.SuspendLayout()
		CType(Me.Image1_0, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.asTabs_1.SuspendLayout()
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		'
		'ActiveSizer1
		'
		Me.ActiveSizer1.AutoSize = True
		Me.ActiveSizer1.BackColor = System.Drawing.SystemColors.Window
		Me.ActiveSizer1.Controls.Add(Me.Picture1)
		Me.ActiveSizer1.Controls.Add(Me.asTabs_1)
		Me.ActiveSizer1.Location = New System.Drawing.Point(0, 0)
		Me.ActiveSizer1.Name = "ActiveSizer1"
		Me.ActiveSizer1.Size = New System.Drawing.Size(797, 819)
		Me.ActiveSizer1.TabIndex = 0
		'
		'Picture1
		'
		Me.Picture1.BackColor = System.Drawing.SystemColors.Window
		Me.Picture1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.Picture1.Controls.Add(Me.tbSteps)
		Me.Picture1.Controls.Add(Me.Image1_0)
		Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Picture1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Picture1.Location = New System.Drawing.Point(1, 1)
		Me.Picture1.Name = "Picture1"
		Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Picture1.Size = New System.Drawing.Size(793, 55)
		Me.Picture1.TabIndex = 1
		Me.Picture1.TabStop = True
		'
		'tbSteps
		'
		Me.tbSteps.AcceptsReturn = True
		Me.tbSteps.BackColor = System.Drawing.SystemColors.Window
		Me.tbSteps.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.tbSteps.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbSteps.Enabled = False
		Me.tbSteps.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbSteps.Location = New System.Drawing.Point(80, 8)
		Me.tbSteps.MaxLength = 0
		Me.tbSteps.Name = "tbSteps"
		Me.tbSteps.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbSteps.Size = New System.Drawing.Size(513, 27)
		Me.tbSteps.TabIndex = 2
		Me.tbSteps.Text = "Provisionen einfügen"
		Me.tbSteps.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Image1_0
		'
		Me.Image1_0.Cursor = System.Windows.Forms.Cursors.Default
		Me.Image1_0.ImageAutoDispose = CType(resources.GetObject("Image1_0.Image"), System.Drawing.Image)
		Me.Image1_0.Location = New System.Drawing.Point(0, 0)
		Me.Image1_0.Name = "Image1_0"
		Me.Image1_0.Size = New System.Drawing.Size(50, 50)
		Me.Image1_0.TabIndex = 3
		Me.Image1_0.TabStop = False
		'
		'asTabs_1
		'
		Me.asTabs_1.AutoSize = True
		Me.asTabs_1.BackColor = System.Drawing.SystemColors.Window
		Me.asTabs_1.Controls.Add(Me.Frame1)
		Me.asTabs_1.Controls.Add(Me.pbProgressBar)
		Me.asTabs_1.Controls.Add(Me.btnCancel)
		Me.asTabs_1.Controls.Add(Me.btCheckAllProv)
		Me.asTabs_1.Controls.Add(Me.btUnCheckAllProv)
		Me.asTabs_1.Controls.Add(Me.btnRun)
		Me.asTabs_1.Controls.Add(Me.lvInsert)
		Me.asTabs_1.Location = New System.Drawing.Point(1, 55)
		Me.asTabs_1.Name = "asTabs_1"
		Me.asTabs_1.Size = New System.Drawing.Size(793, 761)
		Me.asTabs_1.TabIndex = 2
		'
		'Frame1
		'
		Me.Frame1.BackColor = System.Drawing.SystemColors.Window
		Me.Frame1.Controls.Add(Me.chkAllContracts)
		Me.Frame1.Controls.Add(Me.chkChangedVerkaufer)
		Me.Frame1.Controls.Add(Me.chkOhneProv)
		Me.Frame1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Frame1.Location = New System.Drawing.Point(108, 1)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(649, 35)
		Me.Frame1.TabIndex = 10
		Me.Frame1.TabStop = False
		Me.Frame1.Text = "Verträge anzeigen:"
		'
		'chkAllContracts
		'
		Me.chkAllContracts.BackColor = System.Drawing.SystemColors.Window
		Me.chkAllContracts.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkAllContracts.ForeColor = System.Drawing.SystemColors.WindowText
		Me.chkAllContracts.Location = New System.Drawing.Point(512, 16)
		Me.chkAllContracts.Name = "chkAllContracts"
		Me.chkAllContracts.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkAllContracts.Size = New System.Drawing.Size(337, 17)
		Me.chkAllContracts.TabIndex = 13
		Me.chkAllContracts.Text = "alle Verträge"
		Me.chkAllContracts.UseVisualStyleBackColor = False
		'
		'chkChangedVerkaufer
		'
		Me.chkChangedVerkaufer.BackColor = System.Drawing.SystemColors.Window
		Me.chkChangedVerkaufer.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkChangedVerkaufer.ForeColor = System.Drawing.SystemColors.WindowText
		Me.chkChangedVerkaufer.Location = New System.Drawing.Point(224, 16)
		Me.chkChangedVerkaufer.Name = "chkChangedVerkaufer"
		Me.chkChangedVerkaufer.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkChangedVerkaufer.Size = New System.Drawing.Size(337, 17)
		Me.chkChangedVerkaufer.TabIndex = 12
		Me.chkChangedVerkaufer.Text = "Verträge mit Provision aber geändertem Verkäufer"
		Me.chkChangedVerkaufer.UseVisualStyleBackColor = False
		'
		'chkOhneProv
		'
		Me.chkOhneProv.BackColor = System.Drawing.SystemColors.Window
		Me.chkOhneProv.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkOhneProv.ForeColor = System.Drawing.SystemColors.WindowText
		Me.chkOhneProv.Location = New System.Drawing.Point(16, 16)
		Me.chkOhneProv.Name = "chkOhneProv"
		Me.chkOhneProv.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkOhneProv.Size = New System.Drawing.Size(201, 17)
		Me.chkOhneProv.TabIndex = 11
		Me.chkOhneProv.Text = "Verträge ohne eingefügte Provision"
		Me.chkOhneProv.UseVisualStyleBackColor = False
		'
		'pbProgressBar
		'
		Me.pbProgressBar.Location = New System.Drawing.Point(23, 684)
		Me.pbProgressBar.Name = "pbProgressBar"
		Me.pbProgressBar.Size = New System.Drawing.Size(478, 34)
		Me.pbProgressBar.TabIndex = 9
		'
		'btnCancel
		'
		Me.btnCancel.BackColor = System.Drawing.SystemColors.Window
		Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnCancel.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btnCancel.Location = New System.Drawing.Point(506, 684)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnCancel.Size = New System.Drawing.Size(122, 34)
		Me.btnCancel.TabIndex = 7
		Me.btnCancel.Text = "Schliessen"
		Me.btnCancel.UseVisualStyleBackColor = False
		'
		'btCheckAllProv
		'
		Me.btCheckAllProv.BackColor = System.Drawing.SystemColors.Window
		Me.btCheckAllProv.Cursor = System.Windows.Forms.Cursors.Default
		Me.btCheckAllProv.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btCheckAllProv.Image = CType(resources.GetObject("btCheckAllProv.Image"), System.Drawing.Image)
		Me.btCheckAllProv.Location = New System.Drawing.Point(23, 1)
		Me.btCheckAllProv.Name = "btCheckAllProv"
		Me.btCheckAllProv.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCheckAllProv.Size = New System.Drawing.Size(39, 35)
		Me.btCheckAllProv.TabIndex = 6
		Me.btCheckAllProv.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.btCheckAllProv.UseVisualStyleBackColor = False
		'
		'btUnCheckAllProv
		'
		Me.btUnCheckAllProv.BackColor = System.Drawing.SystemColors.Window
		Me.btUnCheckAllProv.Cursor = System.Windows.Forms.Cursors.Default
		Me.btUnCheckAllProv.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btUnCheckAllProv.Image = CType(resources.GetObject("btUnCheckAllProv.Image"), System.Drawing.Image)
		Me.btUnCheckAllProv.Location = New System.Drawing.Point(65, 1)
		Me.btUnCheckAllProv.Name = "btUnCheckAllProv"
		Me.btUnCheckAllProv.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btUnCheckAllProv.Size = New System.Drawing.Size(39, 35)
		Me.btUnCheckAllProv.TabIndex = 5
		Me.btUnCheckAllProv.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.btUnCheckAllProv.UseVisualStyleBackColor = False
		'
		'btnRun
		'
		Me.btnRun.BackColor = System.Drawing.SystemColors.Window
		Me.btnRun.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnRun.ForeColor = System.Drawing.SystemColors.WindowText
		Me.btnRun.Location = New System.Drawing.Point(631, 684)
		Me.btnRun.Name = "btnRun"
		Me.btnRun.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnRun.Size = New System.Drawing.Size(126, 34)
		Me.btnRun.TabIndex = 4
		Me.btnRun.Text = "Provision einfügen"
		Me.btnRun.UseVisualStyleBackColor = False
		'
		'lvInsert
		'
		Me.lvInsert.BackColor = System.Drawing.SystemColors.Window
		Me.lvInsert.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.lvInsert_ColumnHeader_1, Me.lvInsert_ColumnHeader_2, Me.lvInsert_ColumnHeader_3, Me.lvInsert_ColumnHeader_4})
		Me.lvInsert.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lvInsert.FullRowSelect = True
		Me.lvInsert.GridLines = True
		Me.lvInsert.HideSelection = False
		Me.lvInsert.Location = New System.Drawing.Point(23, 39)
		Me.lvInsert.Name = "lvInsert"
		Me.lvInsert.Size = New System.Drawing.Size(734, 630)
		Me.lvInsert.TabIndex = 8
		Me.lvInsert.UseCompatibleStateImageBehavior = False
		Me.lvInsert.View = System.Windows.Forms.View.Details
		'
		'lvInsert_ColumnHeader_1
		'
		Me.lvInsert_ColumnHeader_1.Text = "Vertrag"
		Me.lvInsert_ColumnHeader_1.Width = 353
		'
		'lvInsert_ColumnHeader_2
		'
		Me.lvInsert_ColumnHeader_2.Text = "Produkt"
		Me.lvInsert_ColumnHeader_2.Width = 294
		'
		'lvInsert_ColumnHeader_3
		'
		Me.lvInsert_ColumnHeader_3.Text = "BetreuerNr"
		Me.lvInsert_ColumnHeader_3.Width = 236
		'
		'lvInsert_ColumnHeader_4
		'
		Me.lvInsert_ColumnHeader_4.Text = "Status"
		Me.lvInsert_ColumnHeader_4.Width = 353
		'
		'frmInsertProvision
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(793, 816)
		Me.Controls.Add(Me.ActiveSizer1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmInsertProvision"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation
		Me.ActiveSizer1.ResumeLayout(False)
		Me.ActiveSizer1.PerformLayout()
		Me.Picture1.ResumeLayout(False)
		CType(Me.Image1_0, System.ComponentModel.ISupportInitialize).EndInit()
		Me.asTabs_1.ResumeLayout(False)
		Me.Frame1.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
End Class
