<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmWiedervorlageHistoryViewer
	Inherits Global.eAgentur.frmManagedForm

	'Form remplaçant la méthode Dispose pour nettoyer la liste des composants.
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

	'Requise par le Concepteur Windows Form
	Private components As System.ComponentModel.IContainer

	'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
	'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
	'Ne la modifiez pas à l'aide de l'éditeur de code.
	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWiedervorlageHistoryViewer))
		Me.diagramDesigner = New Mimevel.WinForms.DiagramDesigner.ixbeRencessDesignerWinFormsUserControl()
		Me.btnClose = New eAgentur.MimevelControlsButton()
		Me.dgvProperties = New eAgentur.ucDataGridView()
		Me.dgvColumn_Name = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.dgvColumn_Wert = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
		Me.btnPrintHistory = New eAgentur.ucCustomFormPictureButton()
		CType(Me.dgvProperties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SplitContainer1.Panel1.SuspendLayout()
		Me.SplitContainer1.Panel2.SuspendLayout()
		Me.SplitContainer1.SuspendLayout()
		Me.SuspendLayout()
		'
		'diagramDesigner
		'
		Me.diagramDesigner.AutoSize = True
		Me.diagramDesigner.Dock = System.Windows.Forms.DockStyle.Fill
		Me.diagramDesigner.Location = New System.Drawing.Point(0, 0)
		Me.diagramDesigner.Name = "diagramDesigner"
		Me.diagramDesigner.Size = New System.Drawing.Size(307, 541)
		Me.diagramDesigner.TabIndex = 4
		Me.diagramDesigner.ViewerMode = True
		'
		'btnClose
		'
		Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnClose.Location = New System.Drawing.Point(538, 559)
		Me.btnClose.Name = "btnClose"
		Me.btnClose.Size = New System.Drawing.Size(75, 23)
		Me.btnClose.TabIndex = 5
		Me.btnClose.Text = "Schließen"
		Me.btnClose.UseVisualStyleBackColor = True
		'
		'dgvProperties
		'
		Me.dgvProperties.AllowUserToAddRows = False
		Me.dgvProperties.AllowUserToDeleteRows = False
		Me.dgvProperties.BackgroundColor = System.Drawing.SystemColors.Window
		Me.dgvProperties.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		Me.dgvProperties.ColumnHeadersVisible = False
		Me.dgvProperties.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgvColumn_Name, Me.dgvColumn_Wert})
		Me.dgvProperties.Dock = System.Windows.Forms.DockStyle.Fill
		Me.dgvProperties.Location = New System.Drawing.Point(0, 0)
		Me.dgvProperties.Name = "dgvProperties"
		Me.dgvProperties.ReadOnly = True
		Me.dgvProperties.RowHeadersVisible = False
		Me.dgvProperties.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
		Me.dgvProperties.ShowCellErrors = False
		Me.dgvProperties.ShowCellToolTips = False
		Me.dgvProperties.ShowEditingIcon = False
		Me.dgvProperties.ShowRowErrors = False
		Me.dgvProperties.Size = New System.Drawing.Size(290, 541)
		Me.dgvProperties.TabIndex = 7
		'
		'dgvColumn_Name
		'
		Me.dgvColumn_Name.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
		Me.dgvColumn_Name.HeaderText = ""
		Me.dgvColumn_Name.MinimumWidth = 20
		Me.dgvColumn_Name.Name = "dgvColumn_Name"
		Me.dgvColumn_Name.ReadOnly = True
		'
		'dgvColumn_Wert
		'
		Me.dgvColumn_Wert.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
		Me.dgvColumn_Wert.HeaderText = ""
		Me.dgvColumn_Wert.Name = "dgvColumn_Wert"
		Me.dgvColumn_Wert.ReadOnly = True
		'
		'SplitContainer1
		'
		Me.SplitContainer1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
		Me.SplitContainer1.Location = New System.Drawing.Point(12, 12)
		Me.SplitContainer1.Name = "SplitContainer1"
		'
		'SplitContainer1.Panel1
		'
		Me.SplitContainer1.Panel1.Controls.Add(Me.diagramDesigner)
		'
		'SplitContainer1.Panel2
		'
		Me.SplitContainer1.Panel2.Controls.Add(Me.dgvProperties)
		Me.SplitContainer1.Size = New System.Drawing.Size(601, 541)
		Me.SplitContainer1.SplitterDistance = 307
		Me.SplitContainer1.TabIndex = 8
		'
		'btnPrintHistory
		'
		Me.btnPrintHistory.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnPrintHistory.Caption = "Prozess-Historie"
		Me.btnPrintHistory.ControlName = Nothing
		Me.btnPrintHistory.Data = "Prozess-Historie"
		Me.btnPrintHistory.id = Nothing
		Me.btnPrintHistory.Location = New System.Drawing.Point(12, 559)
		Me.btnPrintHistory.Name = "btnPrintHistory"
		Me.btnPrintHistory.Picture = Nothing
		Me.btnPrintHistory.Size = New System.Drawing.Size(124, 23)
		Me.btnPrintHistory.TabIndex = 9
		Me.btnPrintHistory.Text = "Prozess-Historie"
		Me.btnPrintHistory.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.btnPrintHistory.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		Me.btnPrintHistory.UseVisualStyleBackColor = True
		'
		'frmWiedervorlageHistoryViewer
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.btnClose
		Me.ClientSize = New System.Drawing.Size(625, 594)
		Me.Controls.Add(Me.btnPrintHistory)
		Me.Controls.Add(Me.btnClose)
		Me.Controls.Add(Me.SplitContainer1)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "frmWiedervorlageHistoryViewer"
		CType(Me.dgvProperties, System.ComponentModel.ISupportInitialize).EndInit()
		Me.SplitContainer1.Panel1.ResumeLayout(False)
		Me.SplitContainer1.Panel1.PerformLayout()
		Me.SplitContainer1.Panel2.ResumeLayout(False)
		CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.SplitContainer1.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents diagramDesigner As Mimevel.WinForms.DiagramDesigner.ixbeRencessDesignerWinFormsUserControl
	Friend WithEvents btnClose As MimevelControlsButton
	Friend WithEvents dgvProperties As ucDataGridView
	Friend WithEvents SplitContainer1 As SplitContainer
	Friend WithEvents dgvColumn_Name As DataGridViewTextBoxColumn
	Friend WithEvents dgvColumn_Wert As DataGridViewTextBoxColumn
	Friend WithEvents btnPrintHistory As ucCustomFormPictureButton
End Class
