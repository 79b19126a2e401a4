<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewRecord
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblMessage = New Label()
        txtKey = New TextBox()
        lblOwner = New Label()
        cboOwner = New ucSftCombo()
        btnOpen = New MimevelControlsButton()
        btnOK = New MimevelControlsButton()
        btnCancel = New MimevelControlsButton()
        SuspendLayout()
        ' 
        ' lblMessage
        ' 
        lblMessage.AutoSize = True
        lblMessage.Location = New Point(12, 12)
        lblMessage.Name = "lblMessage"
        lblMessage.TabIndex = 0
        ' 
        ' txtKey
        ' 
        txtKey.Location = New Point(12, 32)
        txtKey.Name = "txtKey"
        txtKey.Size = New Size(330, 20)
        txtKey.TabIndex = 1
        ' 
        ' lblOwner
        ' 
        lblOwner.AutoSize = True
        lblOwner.Location = New Point(12, 62)
        lblOwner.Name = "lblOwner"
        lblOwner.TabIndex = 2
        ' 
        ' cboOwner
        ' 
        cboOwner.Location = New Point(12, 80)
        cboOwner.Name = "cboOwner"
        cboOwner.Size = New Size(330, 21)
        cboOwner.TabIndex = 3
        ' 
        ' btnOpen
        ' 
        btnOpen.DialogResult = DialogResult.Retry
        btnOpen.Location = New Point(12, 114)
        btnOpen.Name = "btnOpen"
        btnOpen.Size = New Size(120, 23)
        btnOpen.TabIndex = 4
        btnOpen.Text = "Vorhandenen öffnen"
        btnOpen.UseVisualStyleBackColor = True
        btnOpen.Visible = False
        ' 
        ' btnOK
        ' 
        btnOK.Location = New Point(186, 114)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 5
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(267, 114)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 6
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmNewRecord
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(354, 149)
        Controls.Add(lblMessage)
        Controls.Add(txtKey)
        Controls.Add(lblOwner)
        Controls.Add(cboOwner)
        Controls.Add(btnOpen)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmNewRecord"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents lblMessage As Label
    Friend WithEvents txtKey As TextBox
    Friend WithEvents lblOwner As Label
    Friend WithEvents cboOwner As ucSftCombo
    Friend WithEvents btnOpen As MimevelControlsButton
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
End Class
