<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProcessStep
    Inherits frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblTransition = New Label()
        lblRecipient = New Label()
        cboRecipient = New ucSftCombo()
        lblSchedule = New Label()
        dtpSchedule = New DateTimePicker()
        lblDescription = New Label()
        txtDescription = New TextBox()
        btnOK = New MimevelControlsButton()
        btnCancel = New MimevelControlsButton()
        SuspendLayout()
        ' 
        ' lblTransition
        ' 
        lblTransition.AutoSize = True
        lblTransition.Location = New Point(12, 12)
        lblTransition.Name = "lblTransition"
        lblTransition.TabIndex = 0
        ' 
        ' lblRecipient
        ' 
        lblRecipient.AutoSize = True
        lblRecipient.Location = New Point(12, 42)
        lblRecipient.Name = "lblRecipient"
        lblRecipient.TabIndex = 1
        lblRecipient.Text = "Bearbeiter:"
        ' 
        ' cboRecipient
        ' 
        cboRecipient.Location = New Point(110, 39)
        cboRecipient.Name = "cboRecipient"
        cboRecipient.Size = New Size(232, 21)
        cboRecipient.TabIndex = 2
        ' 
        ' lblSchedule
        ' 
        lblSchedule.AutoSize = True
        lblSchedule.Location = New Point(12, 70)
        lblSchedule.Name = "lblSchedule"
        lblSchedule.TabIndex = 3
        lblSchedule.Text = "Wiedervorlage:"
        ' 
        ' dtpSchedule
        ' 
        dtpSchedule.Format = DateTimePickerFormat.Short
        dtpSchedule.Location = New Point(110, 67)
        dtpSchedule.Name = "dtpSchedule"
        dtpSchedule.Size = New Size(120, 20)
        dtpSchedule.TabIndex = 4
        ' 
        ' lblDescription
        ' 
        lblDescription.AutoSize = True
        lblDescription.Location = New Point(12, 98)
        lblDescription.Name = "lblDescription"
        lblDescription.TabIndex = 5
        lblDescription.Text = "Beschreibung:"
        ' 
        ' txtDescription
        ' 
        txtDescription.Location = New Point(12, 116)
        txtDescription.Multiline = True
        txtDescription.Name = "txtDescription"
        txtDescription.Size = New Size(330, 80)
        txtDescription.TabIndex = 6
        ' 
        ' btnOK
        ' 
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(186, 206)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 7
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(267, 206)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 8
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmProcessStep
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(354, 241)
        Controls.Add(lblTransition)
        Controls.Add(lblRecipient)
        Controls.Add(cboRecipient)
        Controls.Add(lblSchedule)
        Controls.Add(dtpSchedule)
        Controls.Add(lblDescription)
        Controls.Add(txtDescription)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmProcessStep"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents lblTransition As Label
    Friend WithEvents lblRecipient As Label
    Friend WithEvents cboRecipient As ucSftCombo
    Friend WithEvents lblSchedule As Label
    Friend WithEvents dtpSchedule As DateTimePicker
    Friend WithEvents lblDescription As Label
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
End Class
