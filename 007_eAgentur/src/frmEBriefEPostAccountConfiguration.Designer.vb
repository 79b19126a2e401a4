<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEBriefEPostAccountConfiguration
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
    Friend WithEvents btnTest As MimevelControlsButton
    Friend WithEvents lblEKP As System.Windows.Forms.Label
    Friend WithEvents txtEKP As ucCustomFormTextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As ucCustomFormTextBox
    Friend WithEvents lblSecret As System.Windows.Forms.Label
    Friend WithEvents txtSecret As ucCustomFormTextBox

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnOK = New MimevelControlsButton()
        Me.btnCancel = New MimevelControlsButton()
        Me.btnTest = New MimevelControlsButton()
        Me.lblEKP = New System.Windows.Forms.Label()
        Me.txtEKP = New ucCustomFormTextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New ucCustomFormTextBox()
        Me.lblSecret = New System.Windows.Forms.Label()
        Me.txtSecret = New ucCustomFormTextBox()
        Me.SuspendLayout()
        '
        'lblEKP
        '
        Me.lblEKP.AutoSize = True
        Me.lblEKP.Location = New System.Drawing.Point(10, 18)
        Me.lblEKP.Name = "lblEKP"
        Me.lblEKP.Text = "EKP-Nummer"
        '
        'txtEKP
        '
        Me.txtEKP.Location = New System.Drawing.Point(150, 14)
        Me.txtEKP.Name = "txtEKP"
        Me.txtEKP.Size = New System.Drawing.Size(274, 23)
        Me.txtEKP.TabIndex = 0
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(10, 47)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Text = "Passwort"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(150, 43)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(274, 23)
        Me.txtPassword.TabIndex = 1
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'lblSecret
        '
        Me.lblSecret.AutoSize = True
        Me.lblSecret.Location = New System.Drawing.Point(10, 76)
        Me.lblSecret.Name = "lblSecret"
        Me.lblSecret.Text = "Secret"
        '
        'txtSecret
        '
        Me.txtSecret.Location = New System.Drawing.Point(150, 72)
        Me.txtSecret.Name = "txtSecret"
        Me.txtSecret.Size = New System.Drawing.Size(274, 23)
        Me.txtSecret.TabIndex = 2
        Me.txtSecret.UseSystemPasswordChar = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(10, 113)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 27)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        '
        'btnTest
        '
        Me.btnTest.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnTest.Location = New System.Drawing.Point(105, 113)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(88, 27)
        Me.btnTest.TabIndex = 6
        Me.btnTest.Text = "TEST"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(336, 113)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 27)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmEBriefEPostAccountConfiguration
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(436, 152)
        Me.Controls.Add(Me.lblEKP)
        Me.Controls.Add(Me.txtEKP)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblSecret)
        Me.Controls.Add(Me.txtSecret)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnTest)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEBriefEPostAccountConfiguration"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "E-POST-Account"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
