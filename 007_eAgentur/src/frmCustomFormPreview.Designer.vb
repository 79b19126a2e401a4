<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomFormPreview
    Inherits frmDataPaneForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        pnlPreview = New Panel()
        SuspendLayout()
        ' 
        ' pnlPreview
        ' 
        pnlPreview.AutoScroll = True
        pnlPreview.Dock = DockStyle.Fill
        pnlPreview.Name = "pnlPreview"
        pnlPreview.TabIndex = 0
        ' 
        ' frmCustomFormPreview
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1067, 554)
        Controls.Add(pnlPreview)
        Name = "frmCustomFormPreview"
        Text = "Vorschau"
        ResumeLayout(False)

    End Sub

    Friend WithEvents pnlPreview As Panel
End Class
