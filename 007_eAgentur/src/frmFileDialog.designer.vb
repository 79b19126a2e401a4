<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFileDialog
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
        components = New ComponentModel.Container
        dgvFiles = New ucDataGridView
        Checked = New DataGridViewCheckBoxColumn
        oStatus = New DataGridViewImageColumn
        strName = New DataGridViewTextBoxColumn
        strFilePath = New DataGridViewTextBoxColumn
        oFile = New DataGridViewTextBoxColumn
        btnSave = New ucCustomFormPictureButton
        btnMail = New ucCustomFormPictureButton
        btnOpenFile = New ucCustomFormPictureButton
        btnSelectAll = New ucCustomFormPictureButton
        btnUnselectAll = New ucCustomFormPictureButton
        CType(dgvFiles, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' dgvFiles
        ' 
        dgvFiles.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvFiles.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvFiles.ColumnHeaderTextStyle = False
        dgvFiles.Columns.AddRange(New DataGridViewColumn() {Checked, oStatus, strName, strFilePath, oFile})
        dgvFiles.Location = New Point(14, 48)
        dgvFiles.Margin = New Padding(4, 3, 4, 3)
        dgvFiles.Name = "dgvFiles"
        dgvFiles.Size = New Size(864, 479)
        dgvFiles.TabIndex = 0
        ' 
        ' Checked
        ' 
        Checked.HeaderText = _T("Auswahl")
        Checked.Name = "Checked"
        Checked.ValueType = GetType(Boolean)
        ' 
        ' oStatus
        ' 
        oStatus.HeaderText = _T("Status")
        oStatus.Name = "oStatus"
        ' 
        ' strName
        ' 
        strName.HeaderText = _T("Bezeichnung")
        strName.Name = "strName"
        ' 
        ' strFilePath
        ' 
        strFilePath.HeaderText = _T("Dateipfad")
        strFilePath.Name = "strFilePath"
        strFilePath.Resizable = DataGridViewTriState.True
        ' 
        ' oFile
        ' 
        oFile.HeaderText = _T("Datei")
        oFile.Name = "oFile"
        oFile.Visible = False
        ' 
        ' btnSave
        ' 
        btnSave.Caption = _T("Speichern unter")
        btnSave.ControlName = Nothing
        btnSave.Data = _T("Speichern unter")
        btnSave.id = Nothing
        btnSave.Location = New Point(156, 14)
        btnSave.Margin = New Padding(4, 3, 4, 3)
        btnSave.Name = "btnSave"
        btnSave.Picture = "save,16"
        btnSave.Size = New Size(135, 28)
        btnSave.TabIndex = 1
        btnSave.Text = _T("Speichern unter")
        btnSave.TextAlign = ContentAlignment.MiddleRight
        btnSave.TextImageRelation = TextImageRelation.ImageBeforeText
        btnSave.UseCustomPainting = True
        btnSave.UseVisualStyleBackColor = True
        ' 
        ' btnMail
        ' 
        btnMail.Caption = _T("Weiterleiten")
        btnMail.ControlName = Nothing
        btnMail.Data = _T("Weiterleiten")
        btnMail.id = Nothing
        btnMail.Location = New Point(299, 14)
        btnMail.Margin = New Padding(4, 3, 4, 3)
        btnMail.Name = "btnMail"
        btnMail.Picture = "mail_unread,16"
        btnMail.Size = New Size(135, 28)
        btnMail.TabIndex = 5
        btnMail.Text = _T("Weiterleiten")
        btnMail.TextAlign = ContentAlignment.MiddleRight
        btnMail.TextImageRelation = TextImageRelation.ImageBeforeText
        btnMail.UseCustomPainting = True
        btnMail.UseVisualStyleBackColor = True
        ' 
        ' btnOpenFile
        ' 
        btnOpenFile.Caption = _T("Öffnen")
        btnOpenFile.ControlName = Nothing
        btnOpenFile.Data = _T("Öffnen")
        btnOpenFile.id = Nothing
        btnOpenFile.Location = New Point(14, 14)
        btnOpenFile.Margin = New Padding(4, 3, 4, 3)
        btnOpenFile.Name = "btnOpenFile"
        btnOpenFile.Picture = "open,16"
        btnOpenFile.Size = New Size(135, 28)
        btnOpenFile.TabIndex = 6
        btnOpenFile.Text = _T("Öffnen")
        btnOpenFile.TextAlign = ContentAlignment.MiddleRight
        btnOpenFile.TextImageRelation = TextImageRelation.ImageBeforeText
        btnOpenFile.UseCustomPainting = True
        btnOpenFile.UseVisualStyleBackColor = True
        ' 
        ' btnSelectAll
        ' 
        btnSelectAll.Caption = ""
        btnSelectAll.ControlName = Nothing
        btnSelectAll.id = Nothing
        btnSelectAll.Location = New Point(824, 14)
        btnSelectAll.Name = "btnSelectAll"
        btnSelectAll.Picture = "check_checked,16"
        btnSelectAll.Size = New Size(24, 28)
        btnSelectAll.TabIndex = 7
        btnSelectAll.TextImageRelation = TextImageRelation.ImageBeforeText
        btnSelectAll.UseCustomPainting = True
        btnSelectAll.UseVisualStyleBackColor = True
        ' 
        ' btnUnselectAll
        ' 
        btnUnselectAll.Caption = ""
        btnUnselectAll.ControlName = Nothing
        btnUnselectAll.id = Nothing
        btnUnselectAll.Location = New Point(854, 14)
        btnUnselectAll.Name = "btnUnselectAll"
        btnUnselectAll.Picture = "check_unchecked,16"
        btnUnselectAll.Size = New Size(24, 28)
        btnUnselectAll.TabIndex = 8
        btnUnselectAll.TextImageRelation = TextImageRelation.ImageBeforeText
        btnUnselectAll.UseCustomPainting = True
        btnUnselectAll.UseVisualStyleBackColor = True
        ' 
        ' frmFileDialog
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(892, 542)
        Controls.Add(btnUnselectAll)
        Controls.Add(btnSelectAll)
        Controls.Add(btnOpenFile)
        Controls.Add(btnMail)
        Controls.Add(btnSave)
        Controls.Add(dgvFiles)
        Margin = New Padding(4, 3, 4, 3)
        Name = "frmFileDialog"
        Text = _T("Datei/en")
        CType(dgvFiles, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents dgvFiles As eAgentur.ucDataGridView
    Friend WithEvents btnSave As eAgentur.ucCustomFormPictureButton
    Friend WithEvents btnMail As ucCustomFormPictureButton
    Friend WithEvents btnOpenFile As ucCustomFormPictureButton
    Friend WithEvents Checked As DataGridViewCheckBoxColumn
    Friend WithEvents oStatus As DataGridViewImageColumn
    Friend WithEvents strName As DataGridViewTextBoxColumn
    Friend WithEvents strFilePath As DataGridViewTextBoxColumn
    Friend WithEvents oFile As DataGridViewTextBoxColumn
    Friend WithEvents btnSelectAll As ucCustomFormPictureButton
    Friend WithEvents btnUnselectAll As ucCustomFormPictureButton
End Class
