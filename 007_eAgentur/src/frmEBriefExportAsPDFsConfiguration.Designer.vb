<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEBriefExportAsPDFsConfiguration
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents lblExportPath As System.Windows.Forms.Label
    Friend WithEvents txtExportPath As ucCustomFormTextBox
    Friend WithEvents btnSelectFolder As MimevelControlsButton
    Friend WithEvents chkExportBatchID As ucCustomFormCheckBox

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnOK = New MimevelControlsButton()
        Me.btnCancel = New MimevelControlsButton()
        Me.lblExportPath = New System.Windows.Forms.Label()
        Me.txtExportPath = New ucCustomFormTextBox()
        Me.btnSelectFolder = New MimevelControlsButton()
        Me.chkExportBatchID = New ucCustomFormCheckBox()
        Me.SuspendLayout()
        '
        'lblExportPath
        '
        Me.lblExportPath.AutoSize = True
        Me.lblExportPath.Location = New System.Drawing.Point(10, 18)
        Me.lblExportPath.Name = "lblExportPath"
        Me.lblExportPath.Text = "Zielordner"
        '
        'txtExportPath
        '
        Me.txtExportPath.Location = New System.Drawing.Point(150, 14)
        Me.txtExportPath.Name = "txtExportPath"
        Me.txtExportPath.Size = New System.Drawing.Size(274, 23)
        Me.txtExportPath.TabIndex = 0
        '
        'btnSelectFolder
        '
        Me.btnSelectFolder.Location = New System.Drawing.Point(396, 14)
        Me.btnSelectFolder.Name = "btnSelectFolder"
        Me.btnSelectFolder.Size = New System.Drawing.Size(28, 23)
        Me.btnSelectFolder.TabIndex = 1
        Me.btnSelectFolder.Text = "..."
        Me.txtExportPath.Size = New System.Drawing.Size(240, 23)
        '
        'chkExportBatchID
        '
        Me.chkExportBatchID.Location = New System.Drawing.Point(10, 43)
        Me.chkExportBatchID.Name = "chkExportBatchID"
        Me.chkExportBatchID.Size = New System.Drawing.Size(414, 24)
        Me.chkExportBatchID.TabIndex = 2
        Me.chkExportBatchID.Text = "Auftragsnummer vor den Dateinamen setzen"
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(10, 84)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 27)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(336, 84)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 27)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmEBriefExportAsPDFsConfiguration
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(436, 123)
        Me.Controls.Add(Me.lblExportPath)
        Me.Controls.Add(Me.txtExportPath)
        Me.Controls.Add(Me.btnSelectFolder)
        Me.Controls.Add(Me.chkExportBatchID)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEBriefExportAsPDFsConfiguration"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "PDF-Export-Ordner"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
