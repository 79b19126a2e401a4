<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSearchProcessStateOrActionDialog
    Inherits System.Windows.Forms.Form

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
        optState = New RadioButton()
        optAction = New RadioButton()
        txtSearch = New TextBox()
        btnOK = New MimevelControlsButton()
        btnCancel = New MimevelControlsButton()
        SuspendLayout()
        ' 
        ' optState
        ' 
        optState.AutoSize = True
        optState.Checked = True
        optState.Location = New Point(12, 12)
        optState.Name = "optState"
        optState.TabIndex = 0
        optState.TabStop = True
        optState.Text = "Prozesszustand"
        ' 
        ' optAction
        ' 
        optAction.AutoSize = True
        optAction.Location = New Point(150, 12)
        optAction.Name = "optAction"
        optAction.TabIndex = 1
        optAction.Text = "Prozessaktion"
        ' 
        ' txtSearch
        ' 
        txtSearch.Location = New Point(12, 40)
        txtSearch.Name = "txtSearch"
        txtSearch.Size = New Size(300, 20)
        txtSearch.TabIndex = 2
        ' 
        ' btnOK
        ' 
        btnOK.DialogResult = DialogResult.OK
        btnOK.Enabled = False
        btnOK.Location = New Point(156, 72)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 3
        btnOK.Text = "Suchen"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(237, 72)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 4
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmSearchProcessStateOrActionDialog
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(324, 107)
        Controls.Add(optState)
        Controls.Add(optAction)
        Controls.Add(txtSearch)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmSearchProcessStateOrActionDialog"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Prozess suchen"
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents optState As RadioButton
    Friend WithEvents optAction As RadioButton
    Friend WithEvents txtSearch As TextBox
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
End Class
