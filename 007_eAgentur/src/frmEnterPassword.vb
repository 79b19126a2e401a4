''' <summary>Asks for a password under the given prompt.</summary>
Public Class frmEnterPassword
    Inherits Form

    Friend WithEvents lblPrompt As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    Public Sub New(strPrompt As String)
        InitializeComponent()
        Text = SoftwareName
        lblPrompt.Text = strPrompt
    End Sub

    ''' <summary>
    ''' Read after ShowDialog; OK and Cancel both close the dialog through their DialogResult, so
    ''' only that result tells whether the text counts.
    ''' </summary>
    Public Function GetPassword() As String
        Return txtPassword.Text
    End Function

    Private Sub InitializeComponent()
        Me.lblPrompt = New Label()
        Me.txtPassword = New TextBox()
        Me.btnOK = New Button()
        Me.btnCancel = New Button()
        Me.SuspendLayout()
        '
        'lblPrompt
        '
        Me.lblPrompt.Location = New Point(12, 12)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New Size(320, 30)
        '
        'txtPassword
        '
        Me.txtPassword.Location = New Point(12, 46)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New Size(320, 20)
        Me.txtPassword.TabIndex = 0
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = DialogResult.OK
        Me.btnOK.Location = New Point(176, 78)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New Size(75, 25)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = DialogResult.Cancel
        Me.btnCancel.Location = New Point(257, 78)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New Size(75, 25)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmEnterPassword
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(344, 115)
        Me.Controls.Add(Me.lblPrompt)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEnterPassword"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
