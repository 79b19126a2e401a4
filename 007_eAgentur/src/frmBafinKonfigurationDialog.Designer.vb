<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmBafinKonfigurationDialog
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
        Me.lblHaftungsgeberId = New System.Windows.Forms.Label()
        Me.txtHaftungsgeberId = New System.Windows.Forms.TextBox()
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
        'lblHaftungsgeberId
        '
        Me.lblHaftungsgeberId.AutoSize = True
        Me.lblHaftungsgeberId.Location = New System.Drawing.Point(12, 75)
        Me.lblHaftungsgeberId.Text = "Haftungsgeber-ID"
        Me.lblHaftungsgeberId.Name = "lblHaftungsgeberId"
        Me.lblHaftungsgeberId.TabIndex = 4
        '
        'txtHaftungsgeberId
        '
        Me.txtHaftungsgeberId.Location = New System.Drawing.Point(180, 72)
        Me.txtHaftungsgeberId.Size = New System.Drawing.Size(340, 23)
        Me.txtHaftungsgeberId.Name = "txtHaftungsgeberId"
        Me.txtHaftungsgeberId.TabIndex = 5
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(12, 110)
        Me.btnOK.Size = New System.Drawing.Size(120, 27)
        Me.btnOK.Text = "OK"
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 6
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(142, 110)
        Me.btnCancel.Size = New System.Drawing.Size(120, 27)
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 7
        '
        'frmBafinKonfigurationDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(540, 150)
        Me.Controls.Add(Me.lblAccountID)
        Me.Controls.Add(Me.txtAccountID)
        Me.Controls.Add(Me.lblPasswort)
        Me.Controls.Add(Me.txtPasswort)
        Me.Controls.Add(Me.lblHaftungsgeberId)
        Me.Controls.Add(Me.txtHaftungsgeberId)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBafinKonfigurationDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblAccountID As System.Windows.Forms.Label
    Friend WithEvents txtAccountID As System.Windows.Forms.TextBox
    Friend WithEvents lblPasswort As System.Windows.Forms.Label
    Friend WithEvents txtPasswort As System.Windows.Forms.TextBox
    Friend WithEvents lblHaftungsgeberId As System.Windows.Forms.Label
    Friend WithEvents txtHaftungsgeberId As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
