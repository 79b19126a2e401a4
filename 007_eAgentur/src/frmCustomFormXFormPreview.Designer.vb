<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomFormXFormPreview
    Inherits frmDataPaneForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        pnlPreview = New Panel()
        SuspendLayout()
        ' 
        ' pnlPreview
        ' 
        pnlPreview.Dock = DockStyle.Fill
        pnlPreview.Name = "pnlPreview"
        pnlPreview.TabIndex = 0
        ' 
        ' frmCustomFormXFormPreview
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1067, 554)
        Controls.Add(pnlPreview)
        Name = "frmCustomFormXFormPreview"
        Text = "Vorschau"
        ResumeLayout(False)

    End Sub

    Friend WithEvents pnlPreview As Panel
End Class
