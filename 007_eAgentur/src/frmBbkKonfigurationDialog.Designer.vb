<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmBbkKonfigurationDialog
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblAccountID = New System.Windows.Forms.Label()
        Me.txtAccountID = New System.Windows.Forms.TextBox()
        Me.lblPasswort = New System.Windows.Forms.Label()
        Me.txtPasswort = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblAccountID
        '
        Me.lblAccountID.AutoSize = True
        Me.lblAccountID.Location = New System.Drawing.Point(12, 15)
        Me.lblAccountID.Text = "Kennung"
        Me.lblAccountID.Name = "lblAccountID"
        Me.lblAccountID.TabIndex = 0
        '
        'txtAccountID
        '
        Me.txtAccountID.Location = New System.Drawing.Point(180, 12)
        Me.txtAccountID.Size = New System.Drawing.Size(340, 23)
        Me.txtAccountID.Name = "txtAccountID"
        Me.txtAccountID.TabIndex = 1
        '
        'lblPasswort
        '
        Me.lblPasswort.AutoSize = True
        Me.lblPasswort.Location = New System.Drawing.Point(12, 45)
        Me.lblPasswort.Text = "Passwort"
        Me.lblPasswort.Name = "lblPasswort"
        Me.lblPasswort.TabIndex = 2
        '
        'txtPasswort
        '
        Me.txtPasswort.Location = New System.Drawing.Point(180, 42)
        Me.txtPasswort.Size = New System.Drawing.Size(340, 23)
        Me.txtPasswort.Name = "txtPasswort"
        Me.txtPasswort.UseSystemPasswordChar = True
        Me.txtPasswort.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(12, 80)
        Me.btnOK.Size = New System.Drawing.Size(120, 27)
        Me.btnOK.Text = "OK"
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 4
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(142, 80)
        Me.btnCancel.Size = New System.Drawing.Size(120, 27)
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 5
        '
        'frmBbkKonfigurationDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(540, 120)
        Me.Controls.Add(Me.lblAccountID)
        Me.Controls.Add(Me.txtAccountID)
        Me.Controls.Add(Me.lblPasswort)
        Me.Controls.Add(Me.txtPasswort)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBbkKonfigurationDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblAccountID As System.Windows.Forms.Label
    Friend WithEvents txtAccountID As System.Windows.Forms.TextBox
    Friend WithEvents lblPasswort As System.Windows.Forms.Label
    Friend WithEvents txtPasswort As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
