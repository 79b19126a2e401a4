<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProcessDesigner
    Inherits frmDataPaneForm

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
        lblSelection = New Label()
        pnlDesigner = New Panel()
        SuspendLayout()
        ' 
        ' lblSelection
        ' 
        lblSelection.AutoSize = True
        lblSelection.Dock = DockStyle.Top
        lblSelection.Name = "lblSelection"
        lblSelection.Padding = New Padding(4)
        lblSelection.TabIndex = 0
        ' 
        ' pnlDesigner
        ' 
        pnlDesigner.Dock = DockStyle.Fill
        pnlDesigner.Name = "pnlDesigner"
        pnlDesigner.TabIndex = 1
        ' 
        ' frmProcessDesigner
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 600)
        Controls.Add(pnlDesigner)
        Controls.Add(lblSelection)
        Name = "frmProcessDesigner"
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents lblSelection As Label
    Friend WithEvents pnlDesigner As Panel
End Class
