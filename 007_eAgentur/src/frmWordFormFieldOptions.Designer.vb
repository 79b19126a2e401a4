<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmWordFormFieldOptions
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
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents lblDefault As System.Windows.Forms.Label
    Friend WithEvents txtDefault As ucCustomFormTextBox
    Friend WithEvents lblFormula As System.Windows.Forms.Label
    Friend WithEvents txtFormula As ucCustomFormTextBox

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnOK = New MimevelControlsButton()
        Me.btnCancel = New MimevelControlsButton()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New ucCustomFormTextBox()
        Me.lblDefault = New System.Windows.Forms.Label()
        Me.txtDefault = New ucCustomFormTextBox()
        Me.lblFormula = New System.Windows.Forms.Label()
        Me.txtFormula = New ucCustomFormTextBox()
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(10, 18)
        Me.lblName.Name = "lblName"
        Me.lblName.Text = "Feldname"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(150, 14)
        Me.txtName.Size = New System.Drawing.Size(300, 23)
        Me.txtName.TabIndex = 0
        Me.txtName.Name = "txtName"
        '
        'lblDefault
        '
        Me.lblDefault.AutoSize = True
        Me.lblDefault.Location = New System.Drawing.Point(10, 47)
        Me.lblDefault.Name = "lblDefault"
        Me.lblDefault.Text = "Angezeigter Text"
        '
        'txtDefault
        '
        Me.txtDefault.Location = New System.Drawing.Point(150, 43)
        Me.txtDefault.Size = New System.Drawing.Size(300, 23)
        Me.txtDefault.TabIndex = 1
        Me.txtDefault.Name = "txtDefault"
        '
        'lblFormula
        '
        Me.lblFormula.AutoSize = True
        Me.lblFormula.Location = New System.Drawing.Point(10, 76)
        Me.lblFormula.Name = "lblFormula"
        Me.lblFormula.Text = "Formel"
        '
        'txtFormula
        '
        Me.txtFormula.Location = New System.Drawing.Point(150, 72)
        Me.txtFormula.Size = New System.Drawing.Size(300, 23)
        Me.txtFormula.TabIndex = 2
        Me.txtFormula.Name = "txtFormula"
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(10, 113)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 27)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(362, 113)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 27)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmWordFormFieldOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(460, 152)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblDefault)
        Me.Controls.Add(Me.txtDefault)
        Me.Controls.Add(Me.lblFormula)
        Me.Controls.Add(Me.txtFormula)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmWordFormFieldOptions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Feldeigenschaften"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
