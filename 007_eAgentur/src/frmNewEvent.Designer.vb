<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewEvent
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
        optDefault = New RadioButton()
        optWizard = New RadioButton()
        cboTemplate = New ucSftCombo()
        dtpDate = New DateTimePicker()
        btnOK = New MimevelControlsButton()
        btnCancel = New MimevelControlsButton()
        SuspendLayout()
        ' 
        ' optDefault
        ' 
        optDefault.AutoSize = True
        optDefault.Checked = True
        optDefault.Location = New Point(12, 12)
        optDefault.Name = "optDefault"
        optDefault.TabIndex = 0
        optDefault.TabStop = True
        optDefault.Text = "Neue leere Veranstaltung"
        ' 
        ' optWizard
        ' 
        optWizard.AutoSize = True
        optWizard.Location = New Point(12, 38)
        optWizard.Name = "optWizard"
        optWizard.TabIndex = 1
        optWizard.Text = "Kopie einer Veranstaltung (Assistent)"
        ' 
        ' cboTemplate
        ' 
        cboTemplate.Location = New Point(30, 62)
        cboTemplate.Name = "cboTemplate"
        cboTemplate.Size = New Size(312, 21)
        cboTemplate.TabIndex = 2
        ' 
        ' dtpDate
        ' 
        dtpDate.Format = DateTimePickerFormat.Short
        dtpDate.Location = New Point(30, 90)
        dtpDate.Name = "dtpDate"
        dtpDate.Size = New Size(120, 20)
        dtpDate.TabIndex = 3
        ' 
        ' btnOK
        ' 
        btnOK.Location = New Point(186, 124)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 4
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(267, 124)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 5
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmNewEvent
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(354, 159)
        Controls.Add(optDefault)
        Controls.Add(optWizard)
        Controls.Add(cboTemplate)
        Controls.Add(dtpDate)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmNewEvent"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents optDefault As RadioButton
    Friend WithEvents optWizard As RadioButton
    Friend WithEvents cboTemplate As ucSftCombo
    Friend WithEvents dtpDate As DateTimePicker
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
End Class
