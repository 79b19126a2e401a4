<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmElsterKonfigurationDialog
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
        Me.lblCertFile = New System.Windows.Forms.Label()
        Me.txtCertFile = New System.Windows.Forms.TextBox()
        Me.btnSelectCertFile = New System.Windows.Forms.Button()
        Me.lblPin = New System.Windows.Forms.Label()
        Me.txtPin = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblCertFile
        '
        Me.lblCertFile.AutoSize = True
        Me.lblCertFile.Location = New System.Drawing.Point(12, 15)
        Me.lblCertFile.Text = "Zertifikatsdatei"
        Me.lblCertFile.Name = "lblCertFile"
        Me.lblCertFile.TabIndex = 0
        '
        'txtCertFile
        '
        Me.txtCertFile.Location = New System.Drawing.Point(180, 12)
        Me.txtCertFile.Size = New System.Drawing.Size(340, 23)
        Me.txtCertFile.Name = "txtCertFile"
        Me.txtCertFile.ReadOnly = True
        Me.txtCertFile.TabIndex = 1
        '
        'btnSelectCertFile
        '
        Me.btnSelectCertFile.Location = New System.Drawing.Point(180, 42)
        Me.btnSelectCertFile.Text = "Datei wählen..."
        Me.btnSelectCertFile.Size = New System.Drawing.Size(200, 23)
        Me.btnSelectCertFile.Name = "btnSelectCertFile"
        Me.btnSelectCertFile.TabIndex = 2
        '
        'lblPin
        '
        Me.lblPin.AutoSize = True
        Me.lblPin.Location = New System.Drawing.Point(12, 75)
        Me.lblPin.Text = "PIN"
        Me.lblPin.Name = "lblPin"
        Me.lblPin.TabIndex = 3
        '
        'txtPin
        '
        Me.txtPin.Location = New System.Drawing.Point(180, 72)
        Me.txtPin.Size = New System.Drawing.Size(340, 23)
        Me.txtPin.Name = "txtPin"
        Me.txtPin.UseSystemPasswordChar = True
        Me.txtPin.TabIndex = 4
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(12, 110)
        Me.btnOK.Size = New System.Drawing.Size(120, 27)
        Me.btnOK.Text = "OK"
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 5
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(142, 110)
        Me.btnCancel.Size = New System.Drawing.Size(120, 27)
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 6
        '
        'frmElsterKonfigurationDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(540, 150)
        Me.Controls.Add(Me.lblCertFile)
        Me.Controls.Add(Me.txtCertFile)
        Me.Controls.Add(Me.btnSelectCertFile)
        Me.Controls.Add(Me.lblPin)
        Me.Controls.Add(Me.txtPin)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmElsterKonfigurationDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblCertFile As System.Windows.Forms.Label
    Friend WithEvents txtCertFile As System.Windows.Forms.TextBox
    Friend WithEvents btnSelectCertFile As System.Windows.Forms.Button
    Friend WithEvents lblPin As System.Windows.Forms.Label
    Friend WithEvents txtPin As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
