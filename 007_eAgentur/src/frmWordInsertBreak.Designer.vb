<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmWordInsertBreak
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
    Friend WithEvents rdoPageBreak As System.Windows.Forms.RadioButton
    Friend WithEvents rdoLineBreak As System.Windows.Forms.RadioButton

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnOK = New MimevelControlsButton()
        Me.btnCancel = New MimevelControlsButton()
        Me.rdoPageBreak = New System.Windows.Forms.RadioButton()
        Me.rdoLineBreak = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'rdoPageBreak
        '
        Me.rdoPageBreak.Location = New System.Drawing.Point(10, 14)
        Me.rdoPageBreak.Size = New System.Drawing.Size(360, 23)
        Me.rdoPageBreak.TabIndex = 0
        Me.rdoPageBreak.Name = "rdoPageBreak"
        Me.rdoPageBreak.Text = "Seitenumbruch"
        Me.rdoPageBreak.Checked = True
        '
        'rdoLineBreak
        '
        Me.rdoLineBreak.Location = New System.Drawing.Point(10, 43)
        Me.rdoLineBreak.Size = New System.Drawing.Size(360, 23)
        Me.rdoLineBreak.TabIndex = 1
        Me.rdoLineBreak.Name = "rdoLineBreak"
        Me.rdoLineBreak.Text = "Zeilenumbruch"
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(10, 84)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 27)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(282, 84)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 27)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmWordInsertBreak
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(380, 123)
        Me.Controls.Add(Me.rdoPageBreak)
        Me.Controls.Add(Me.rdoLineBreak)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmWordInsertBreak"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Umbruch einfügen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
