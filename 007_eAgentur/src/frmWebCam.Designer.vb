Partial Class frmWebCam
    Inherits frmManagedForm

    Friend WithEvents livestream As ucMimevelPictureBox
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents lblStatus As Label

    Private Sub InitializeComponent()
        Me.livestream = New ucMimevelPictureBox()
        Me.btnCancel = New MimevelControlsButton()
        Me.lblStatus = New Label()
        CType(Me.livestream, ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'livestream
        '
        Me.livestream.Location = New Point(1, 1)
        Me.livestream.Name = "livestream"
        Me.livestream.Size = New Size(640, 480)
        Me.livestream.TabIndex = 1
        Me.livestream.TabStop = False
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = DialogResult.Cancel
        Me.btnCancel.Location = New Point(532, 487)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New Size(109, 27)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.ForeColor = SystemColors.ButtonShadow
        Me.lblStatus.Location = New Point(12, 494)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New Size(398, 17)
        Me.lblStatus.TabIndex = 2
        '
        'frmWebCam
        '
        Me.AutoScaleDimensions = New SizeF(6F, 13F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(643, 515)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.livestream)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Name = "frmWebCam"
        CType(Me.livestream, ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
