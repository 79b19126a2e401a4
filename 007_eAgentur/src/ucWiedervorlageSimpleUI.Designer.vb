<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucWiedervorlageSimpleUI
    Inherits ucManagedControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        lblStep = New Label()
        txtReason = New TextBox()
        pnlActions = New FlowLayoutPanel()
        btnClose = New MimevelControlsButton()
        SuspendLayout()
        ' 
        ' lblStep
        ' 
        lblStep.AutoSize = True
        lblStep.Dock = DockStyle.Top
        lblStep.Name = "lblStep"
        lblStep.Padding = New Padding(4)
        lblStep.TabIndex = 0
        ' 
        ' txtReason
        ' 
        txtReason.Dock = DockStyle.Fill
        txtReason.Multiline = True
        txtReason.Name = "txtReason"
        txtReason.ReadOnly = True
        txtReason.TabIndex = 1
        ' 
        ' pnlActions
        ' 
        pnlActions.AutoSize = True
        pnlActions.Controls.Add(btnClose)
        pnlActions.Dock = DockStyle.Bottom
        pnlActions.Name = "pnlActions"
        pnlActions.TabIndex = 2
        ' 
        ' btnClose
        ' 
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(90, 23)
        btnClose.TabIndex = 0
        btnClose.Text = "Schließen"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' ucWiedervorlageSimpleUI
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(txtReason)
        Controls.Add(lblStep)
        Controls.Add(pnlActions)
        Name = "ucWiedervorlageSimpleUI"
        Size = New Size(300, 200)
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents lblStep As Label
    Friend WithEvents txtReason As TextBox
    Friend WithEvents pnlActions As FlowLayoutPanel
    Friend WithEvents btnClose As MimevelControlsButton
End Class
