Partial Class frmFrameCustomForms

    Friend WithEvents txtErrors As ucCustomFormTextBox

    Private Sub InitializeComponent()
        Me.txtErrors = New ucCustomFormTextBox
        Me.SuspendLayout()
        '
        'txtErrors
        '
        Me.txtErrors.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtErrors.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtErrors.Location = New System.Drawing.Point(332, 386)
        Me.txtErrors.Multiline = True
        Me.txtErrors.Name = "txtErrors"
        Me.txtErrors.Size = New System.Drawing.Size(270, 51)
        Me.txtErrors.TabIndex = 3
        Me.txtErrors.IsVisible = False
        '
        'frmFrameCustomForms
        '
        Me.ClientSize = New System.Drawing.Size(614, 449)
        Me.Controls.Add(Me.txtErrors)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Name = "frmFrameCustomForms"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
