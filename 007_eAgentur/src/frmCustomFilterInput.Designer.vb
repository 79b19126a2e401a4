<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomFilterInput
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblFilter = New Label()
        txtFilter = New TextBox()
        btnOK = New Button()
        btnCancel = New Button()
        SuspendLayout()
        ' 
        ' lblFilter
        ' 
        lblFilter.AutoSize = True
        lblFilter.Location = New Point(12, 12)
        lblFilter.Name = "lblFilter"
        lblFilter.TabIndex = 0
        ' 
        ' txtFilter
        ' 
        txtFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtFilter.Location = New Point(12, 32)
        txtFilter.Name = "txtFilter"
        txtFilter.Size = New Size(296, 20)
        txtFilter.TabIndex = 1
        ' 
        ' btnOK
        ' 
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(152, 64)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 2
        btnOK.Text = "OK"
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(233, 64)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 3
        btnCancel.Text = "Abbrechen"
        ' 
        ' frmCustomFilterInput
        ' 
        AcceptButton = btnOK
        CancelButton = btnCancel
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(320, 99)
        Controls.Add(lblFilter)
        Controls.Add(txtFilter)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmCustomFilterInput"
        StartPosition = FormStartPosition.CenterParent
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents lblFilter As Label
    Friend WithEvents txtFilter As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
