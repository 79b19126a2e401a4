<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAskMimevelUserAndTicket
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSupportUser = New System.Windows.Forms.Label()
        Me.cboSupportUser = New System.Windows.Forms.ComboBox()
        Me.lblTicket = New System.Windows.Forms.Label()
        Me.txtTicket = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblSupportUser
        '
        Me.lblSupportUser.Location = New System.Drawing.Point(12, 15)
        Me.lblSupportUser.Name = "lblSupportUser"
        Me.lblSupportUser.Size = New System.Drawing.Size(100, 20)
        Me.lblSupportUser.TabIndex = 0
        Me.lblSupportUser.Text = "Benutzer"
        '
        'cboSupportUser
        '
        Me.cboSupportUser.Location = New System.Drawing.Point(118, 12)
        Me.cboSupportUser.Name = "cboSupportUser"
        Me.cboSupportUser.Size = New System.Drawing.Size(220, 21)
        Me.cboSupportUser.TabIndex = 1
        '
        'lblTicket
        '
        Me.lblTicket.Location = New System.Drawing.Point(12, 44)
        Me.lblTicket.Name = "lblTicket"
        Me.lblTicket.Size = New System.Drawing.Size(100, 20)
        Me.lblTicket.TabIndex = 2
        Me.lblTicket.Text = "Ticketnummer"
        '
        'txtTicket
        '
        Me.txtTicket.Location = New System.Drawing.Point(118, 41)
        Me.txtTicket.Name = "txtTicket"
        Me.txtTicket.Size = New System.Drawing.Size(220, 20)
        Me.txtTicket.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(182, 75)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(263, 75)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmAskMimevelUserAndTicket
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(350, 112)
        Me.Controls.Add(Me.lblSupportUser)
        Me.Controls.Add(Me.cboSupportUser)
        Me.Controls.Add(Me.lblTicket)
        Me.Controls.Add(Me.txtTicket)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAskMimevelUserAndTicket"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblSupportUser As System.Windows.Forms.Label
    Friend WithEvents cboSupportUser As System.Windows.Forms.ComboBox
    Friend WithEvents lblTicket As System.Windows.Forms.Label
    Friend WithEvents txtTicket As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
