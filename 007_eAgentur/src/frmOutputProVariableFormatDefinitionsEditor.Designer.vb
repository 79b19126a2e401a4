<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOutputProVariableFormatDefinitionsEditor
    Inherits frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        frmFormatDefinition = New ucCustomFormGroupBox()
        txtSufix = New ucCustomFormTextBox()
        lblSufix = New ucCustomFormLabel()
        txtDescription = New ucCustomFormTextBox()
        lblDescription = New ucCustomFormLabel()
        txtKey = New ucCustomFormTextBox()
        lblKey = New ucCustomFormLabel()
        txtFormat = New ucCustomFormTextBox()
        lblFormat = New ucCustomFormLabel()
        frmDefinition = New ucCustomFormGroupBox()
        btnDeleteDefinition = New ucCustomFormPictureButton()
        btnAddDefinition = New ucCustomFormPictureButton()
        dgvDefinitions = New ucDataGridView()
        btnOk = New ucCustomFormPictureButton()
        btnCancel = New ucCustomFormPictureButton()
        frmFormatDefinition.SuspendLayout()
        frmDefinition.SuspendLayout()
        CType(dgvDefinitions, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' frmFormatDefinition
        ' 
        frmFormatDefinition.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        frmFormatDefinition.BackColor = SystemColors.Window
        frmFormatDefinition.Caption = "Format"
        frmFormatDefinition.Checked = True
        frmFormatDefinition.ControlName = Nothing
        frmFormatDefinition.Controls.Add(txtSufix)
        frmFormatDefinition.Controls.Add(lblSufix)
        frmFormatDefinition.Controls.Add(txtDescription)
        frmFormatDefinition.Controls.Add(lblDescription)
        frmFormatDefinition.Controls.Add(txtKey)
        frmFormatDefinition.Controls.Add(lblKey)
        frmFormatDefinition.Controls.Add(txtFormat)
        frmFormatDefinition.Controls.Add(lblFormat)
        frmFormatDefinition.Data = True
        frmFormatDefinition.Location = New Point(43, 19)
        frmFormatDefinition.Name = "frmFormatDefinition"
        frmFormatDefinition.Readonly = False
        frmFormatDefinition.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        frmFormatDefinition.ShowCheckbox = False
        frmFormatDefinition.Size = New Size(661, 85)
        frmFormatDefinition.TabIndex = 5
        frmFormatDefinition.TabStop = False
        frmFormatDefinition.Text = "Format"
        ' 
        ' txtSufix
        ' 
        txtSufix.Location = New Point(391, 51)
        txtSufix.Name = "txtSufix"
        txtSufix.Size = New Size(264, 23)
        txtSufix.TabIndex = 19
        ' 
        ' lblSufix
        ' 
        lblSufix.BackColor = SystemColors.Window
        lblSufix.Caption = "Suffix"
        lblSufix.ControlName = Nothing
        lblSufix.Data = "Suffix"
        lblSufix.Location = New Point(307, 51)
        lblSufix.Name = "lblSufix"
        lblSufix.Size = New Size(78, 23)
        lblSufix.TabIndex = 18
        lblSufix.Text = "Suffix"
        ' 
        ' txtDescription
        ' 
        txtDescription.Location = New Point(391, 22)
        txtDescription.Name = "txtDescription"
        txtDescription.Size = New Size(264, 23)
        txtDescription.TabIndex = 17
        ' 
        ' lblDescription
        ' 
        lblDescription.BackColor = SystemColors.Window
        lblDescription.Caption = "Beschreibung"
        lblDescription.ControlName = Nothing
        lblDescription.Data = "Beschreibung"
        lblDescription.Location = New Point(307, 22)
        lblDescription.Name = "lblDescription"
        lblDescription.Size = New Size(78, 23)
        lblDescription.TabIndex = 16
        lblDescription.Text = "Beschreibung"
        ' 
        ' txtKey
        ' 
        txtKey.Location = New Point(90, 22)
        txtKey.Name = "txtKey"
        txtKey.Size = New Size(200, 23)
        txtKey.TabIndex = 15
        ' 
        ' lblKey
        ' 
        lblKey.BackColor = SystemColors.Window
        lblKey.Caption = "Key"
        lblKey.ControlName = Nothing
        lblKey.Data = "Key"
        lblKey.Location = New Point(6, 22)
        lblKey.Name = "lblKey"
        lblKey.Size = New Size(78, 23)
        lblKey.TabIndex = 14
        lblKey.Text = "Key"
        ' 
        ' txtFormat
        ' 
        txtFormat.Location = New Point(90, 51)
        txtFormat.Name = "txtFormat"
        txtFormat.Size = New Size(200, 23)
        txtFormat.TabIndex = 13
        ' 
        ' lblFormat
        ' 
        lblFormat.BackColor = SystemColors.Window
        lblFormat.Caption = "Format"
        lblFormat.ControlName = Nothing
        lblFormat.Data = "Format"
        lblFormat.Location = New Point(6, 51)
        lblFormat.Name = "lblFormat"
        lblFormat.Size = New Size(78, 23)
        lblFormat.TabIndex = 12
        lblFormat.Text = "Format"
        ' 
        ' frmDefinition
        ' 
        frmDefinition.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        frmDefinition.BackColor = SystemColors.Window
        frmDefinition.Caption = "Formatdefinitionen"
        frmDefinition.Checked = True
        frmDefinition.ControlName = Nothing
        frmDefinition.Controls.Add(btnDeleteDefinition)
        frmDefinition.Controls.Add(btnAddDefinition)
        frmDefinition.Controls.Add(frmFormatDefinition)
        frmDefinition.Controls.Add(dgvDefinitions)
        frmDefinition.Data = True
        frmDefinition.Location = New Point(12, 12)
        frmDefinition.Name = "frmDefinition"
        frmDefinition.Readonly = False
        frmDefinition.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        frmDefinition.ShowCheckbox = False
        frmDefinition.Size = New Size(710, 308)
        frmDefinition.TabIndex = 6
        frmDefinition.TabStop = False
        frmDefinition.Text = "Formatdefinitionen"
        ' 
        ' btnDeleteDefinition
        ' 
        btnDeleteDefinition.Caption = ""
        btnDeleteDefinition.ControlName = Nothing
        btnDeleteDefinition.id = Nothing
        btnDeleteDefinition.Location = New Point(8, 51)
        btnDeleteDefinition.Name = "btnDeleteDefinition"
        btnDeleteDefinition.Picture = "delete,16"
        btnDeleteDefinition.Size = New Size(29, 23)
        btnDeleteDefinition.TabIndex = 6
        btnDeleteDefinition.TextImageRelation = TextImageRelation.ImageBeforeText
        btnDeleteDefinition.UseCustomPainting = True
        btnDeleteDefinition.UseVisualStyleBackColor = True
        ' 
        ' btnAddDefinition
        ' 
        btnAddDefinition.Caption = ""
        btnAddDefinition.ControlName = Nothing
        btnAddDefinition.id = Nothing
        btnAddDefinition.Location = New Point(8, 22)
        btnAddDefinition.Name = "btnAddDefinition"
        btnAddDefinition.Picture = "add,16"
        btnAddDefinition.Size = New Size(29, 23)
        btnAddDefinition.TabIndex = 1
        btnAddDefinition.TextImageRelation = TextImageRelation.ImageBeforeText
        btnAddDefinition.UseCustomPainting = True
        btnAddDefinition.UseVisualStyleBackColor = True
        ' 
        ' dgvDefinitions
        ' 
        dgvDefinitions.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvDefinitions.ColumnHeadersHeight = 24
        dgvDefinitions.ColumnHeaderTextStyle = False
        dgvDefinitions.Location = New Point(8, 110)
        dgvDefinitions.Name = "dgvDefinitions"
        dgvDefinitions.Size = New Size(696, 192)
        dgvDefinitions.TabIndex = 0
        ' 
        ' btnOk
        ' 
        btnOk.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOk.DialogResult = DialogResult.OK
        btnOk.Location = New Point(566, 326)
        btnOk.Name = "btnOk"
        btnOk.Size = New Size(75, 23)
        btnOk.TabIndex = 7
        btnOk.Text = "OK"
        btnOk.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(647, 326)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 8
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmOutputProVariableFormatDefinitionsEditor
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(734, 361)
        Controls.Add(btnCancel)
        Controls.Add(btnOk)
        Controls.Add(frmDefinition)
        MinimumSize = New Size(750, 400)
        Name = "frmOutputProVariableFormatDefinitionsEditor"
        StartPosition = FormStartPosition.CenterParent
        Text = "OutputProVariableFormatDefinitionsEditor"
        frmFormatDefinition.ResumeLayout(False)
        frmFormatDefinition.PerformLayout()
        frmDefinition.ResumeLayout(False)
        CType(dgvDefinitions, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)

    End Sub

    Friend WithEvents frmFormatDefinition As ucCustomFormGroupBox
    Friend WithEvents frmDefinition As ucCustomFormGroupBox
    Friend WithEvents btnAddDefinition As ucCustomFormPictureButton
    Friend WithEvents dgvDefinitions As ucDataGridView
    Friend WithEvents btnDeleteDefinition As ucCustomFormPictureButton
    Friend WithEvents txtKey As ucCustomFormTextBox
    Friend WithEvents lblKey As ucCustomFormLabel
    Friend WithEvents txtFormat As ucCustomFormTextBox
    Friend WithEvents lblFormat As ucCustomFormLabel
    Friend WithEvents btnOk As ucCustomFormPictureButton
    Friend WithEvents btnCancel As ucCustomFormPictureButton
    Friend WithEvents txtSufix As ucCustomFormTextBox
    Friend WithEvents lblSufix As ucCustomFormLabel
    Friend WithEvents lblDescription As ucCustomFormLabel
    Friend WithEvents txtDescription As ucCustomFormTextBox
End Class
