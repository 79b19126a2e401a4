<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmWebServerKonfigurationDialog
    Inherits frmManagedForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        gridSettings = New DataGridView()
        colCategory = New DataGridViewTextBoxColumn()
        colName = New DataGridViewTextBoxColumn()
        colKey = New DataGridViewTextBoxColumn()
        colValue = New DataGridViewTextBoxColumn()
        btnOK = New Button()
        btnCancel = New Button()
        CType(gridSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' gridSettings
        ' 
        gridSettings.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridSettings.Columns.AddRange(New DataGridViewColumn() {colCategory, colName, colKey, colValue})
        gridSettings.Location = New Point(12, 12)
        gridSettings.Name = "gridSettings"
        gridSettings.Size = New Size(600, 340)
        gridSettings.TabIndex = 0
        ' 
        ' colCategory
        ' 
        colCategory.HeaderText = "Kategorie"
        colCategory.Name = "colCategory"
        ' 
        ' colName
        ' 
        colName.HeaderText = "Name"
        colName.Name = "colName"
        ' 
        ' colKey
        ' 
        colKey.HeaderText = "Parameter"
        colKey.Name = "colKey"
        ' 
        ' colValue
        ' 
        colValue.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        colValue.HeaderText = "Wert"
        colValue.Name = "colValue"
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOK.Location = New Point(456, 362)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 1
        btnOK.Text = "OK"
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(537, 362)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 2
        btnCancel.Text = "Abbrechen"
        ' 
        ' frmWebServerKonfigurationDialog
        ' 
        AcceptButton = btnOK
        CancelButton = btnCancel
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(624, 397)
        Controls.Add(gridSettings)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        Name = "frmWebServerKonfigurationDialog"
        StartPosition = FormStartPosition.CenterParent
        CType(gridSettings, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)

    End Sub

    Friend WithEvents gridSettings As DataGridView
    Friend WithEvents colCategory As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colKey As DataGridViewTextBoxColumn
    Friend WithEvents colValue As DataGridViewTextBoxColumn
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
