<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFieldMappingDialog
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
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer1LeftPanel = New System.Windows.Forms.Panel()
        Me.Tables = New eAgentur.ucCustomFormComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.textSearchAvailableFields = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.dgvAvailableFields = New eAgentur.ucCustomDataGridView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SplitContainer1RightPanel = New System.Windows.Forms.Panel()
        Me.btnCancel = New MimevelControlsButton()
        Me.btnOK = New MimevelControlsButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dgvFieldMappings = New eAgentur.ucCustomDataGridView()
        Me.FieldID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldMapping = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldRemove = New System.Windows.Forms.DataGridViewImageColumn()
        Me.btnDelete = New MimevelControlsButton()
        Me.btnInsertAfter = New MimevelControlsButton()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer1LeftPanel.SuspendLayout()
        CType(Me.dgvAvailableFields, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1RightPanel.SuspendLayout()
        CType(Me.dgvFieldMappings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer1LeftPanel)
        Me.SplitContainer1.Panel1MinSize = 100
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer1RightPanel)
        Me.SplitContainer1.Panel2MinSize = 100
        Me.SplitContainer1.Size = New System.Drawing.Size(945, 724)
        Me.SplitContainer1.SplitterDistance = 417
        Me.SplitContainer1.TabIndex = 7
        '
        'SplitContainer1LeftPanel
        '
        Me.SplitContainer1LeftPanel.Controls.Add(Me.Tables)
        Me.SplitContainer1LeftPanel.Controls.Add(Me.Label3)
        Me.SplitContainer1LeftPanel.Controls.Add(Me.textSearchAvailableFields)
        Me.SplitContainer1LeftPanel.Controls.Add(Me.dgvAvailableFields)
        Me.SplitContainer1LeftPanel.Controls.Add(Me.Label1)
        Me.SplitContainer1LeftPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1LeftPanel.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1LeftPanel.Name = "SplitContainer1LeftPanel"
        Me.SplitContainer1LeftPanel.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.SplitContainer1LeftPanel.Size = New System.Drawing.Size(417, 724)
        Me.SplitContainer1LeftPanel.TabIndex = 4
        '
        'Tables
        '
        Me.Tables.EditEntriesDelegate = Nothing
        Me.Tables.Location = New System.Drawing.Point(143, 11)
        Me.Tables.MaxDropDownItems = 30
        Me.Tables.Name = "Tables"
        Me.Tables.ShowAllColumnsInTextbox = False
        Me.Tables.Size = New System.Drawing.Size(271, 21)
        Me.Tables.TabIndex = 5
        Me.Tables.UnselectEnabled = False
        Me.Tables.ValidatorErrorMessage = Nothing
        Me.Tables.ValidatorRegEx = Nothing
        Me.Tables.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(24, 11)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(42, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Tabelle"
        '
        'textSearchAvailableFields
        '
        Me.textSearchAvailableFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.textSearchAvailableFields.BackColor = System.Drawing.SystemColors.Window
        Me.textSearchAvailableFields.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.textSearchAvailableFields.Location = New System.Drawing.Point(143, 36)
        Me.textSearchAvailableFields.Margin = New System.Windows.Forms.Padding(0)
        Me.textSearchAvailableFields.MinimumSize = New System.Drawing.Size(4, 28)
        Me.textSearchAvailableFields.Name = "textSearchAvailableFields"
        Me.textSearchAvailableFields.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.textSearchAvailableFields.Size = New System.Drawing.Size(271, 28)
        Me.textSearchAvailableFields.TabIndex = 3
        '
        'dgvAvailableFields
        '
        Me.dgvAvailableFields.AllowUserToResizeRows = False
        Me.dgvAvailableFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvAvailableFields.ColumnHeadersHeight = 20
        Me.dgvAvailableFields.ControlName = Nothing
        Me.dgvAvailableFields.Cursor = System.Windows.Forms.Cursors.Default
        Me.dgvAvailableFields.Location = New System.Drawing.Point(12, 67)
        Me.dgvAvailableFields.Name = "dgvAvailableFields"
        Me.dgvAvailableFields.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.dgvAvailableFields.RowHeadersVisible = False
        Me.dgvAvailableFields.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvAvailableFields.Size = New System.Drawing.Size(402, 652)
        Me.dgvAvailableFields.TabIndex = 2
        Me.dgvAvailableFields.Tag = "list,91"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(91, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Verfügbare Felder"
        '
        'SplitContainer1RightPanel
        '
        Me.SplitContainer1RightPanel.Controls.Add(Me.btnCancel)
        Me.SplitContainer1RightPanel.Controls.Add(Me.btnOK)
        Me.SplitContainer1RightPanel.Controls.Add(Me.Label2)
        Me.SplitContainer1RightPanel.Controls.Add(Me.dgvFieldMappings)
        Me.SplitContainer1RightPanel.Controls.Add(Me.btnDelete)
        Me.SplitContainer1RightPanel.Controls.Add(Me.btnInsertAfter)
        Me.SplitContainer1RightPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1RightPanel.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1RightPanel.Name = "SplitContainer1RightPanel"
        Me.SplitContainer1RightPanel.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.SplitContainer1RightPanel.Size = New System.Drawing.Size(524, 724)
        Me.SplitContainer1RightPanel.TabIndex = 9
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(416, 696)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(101, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(302, 696)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(108, 23)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(37, 11)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Feld-Mappings"
        '
        'dgvFieldMappings
        '
        Me.dgvFieldMappings.AllowUserToOrderColumns = True
        Me.dgvFieldMappings.AllowUserToResizeRows = False
        Me.dgvFieldMappings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvFieldMappings.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFieldMappings.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.FieldID, Me.FieldName, Me.FieldMapping, Me.FieldRemove})
        Me.dgvFieldMappings.ControlName = Nothing
        Me.dgvFieldMappings.Location = New System.Drawing.Point(40, 36)
        Me.dgvFieldMappings.Name = "dgvFieldMappings"
        Me.dgvFieldMappings.RowHeadersVisible = False
        Me.dgvFieldMappings.Size = New System.Drawing.Size(481, 647)
        Me.dgvFieldMappings.TabIndex = 4
        '
        'FieldID
        '
        Me.FieldID.HeaderText = "Field Key"
        Me.FieldID.Name = "FieldID"
        Me.FieldID.ReadOnly = True
        '
        'FieldName
        '
        Me.FieldName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.FieldName.FillWeight = 150.0!
        Me.FieldName.HeaderText = "Field Name"
        Me.FieldName.Name = "FieldName"
        Me.FieldName.ReadOnly = True
        '
        'FieldMapping
        '
        Me.FieldMapping.FillWeight = 1.0!
        Me.FieldMapping.HeaderText = "Field Mapping"
        Me.FieldMapping.Name = "FieldMapping"
        Me.FieldMapping.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FieldMapping.Width = 200
        '
        'FieldRemove
        '
        Me.FieldRemove.FillWeight = 1.0!
        Me.FieldRemove.HeaderText = ""
        Me.FieldRemove.Name = "FieldRemove"
        Me.FieldRemove.ReadOnly = True
        Me.FieldRemove.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FieldRemove.ToolTipText = "Bericht entfernen"
        Me.FieldRemove.Width = 30
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(7, 63)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(27, 23)
        Me.btnDelete.TabIndex = 3
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnInsertAfter
        '
        Me.btnInsertAfter.Location = New System.Drawing.Point(7, 34)
        Me.btnInsertAfter.Name = "btnInsertAfter"
        Me.btnInsertAfter.Size = New System.Drawing.Size(27, 23)
        Me.btnInsertAfter.TabIndex = 3
        Me.btnInsertAfter.UseVisualStyleBackColor = True
        '
        'frmFieldMappingDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(945, 724)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "frmFieldMappingDialog"
        Me.Text = "frmFieldMappingDialog"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer1LeftPanel.ResumeLayout(False)
        Me.SplitContainer1LeftPanel.PerformLayout()
        CType(Me.dgvAvailableFields, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1RightPanel.ResumeLayout(False)
        Me.SplitContainer1RightPanel.PerformLayout()
        CType(Me.dgvFieldMappings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer1LeftPanel As System.Windows.Forms.Panel
    Friend WithEvents textSearchAvailableFields As eAgentur.ucTextBoxWithClearAndTimout
    Public WithEvents dgvAvailableFields As eAgentur.ucCustomDataGridView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1RightPanel As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dgvFieldMappings As eAgentur.ucCustomDataGridView
    Friend WithEvents FieldID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldMapping As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldRemove As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents btnDelete As MimevelControlsButton
    Friend WithEvents btnInsertAfter As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Tables As eAgentur.ucCustomFormComboBox
End Class
