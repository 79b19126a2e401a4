<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSQLDesignerSubSelect
    Inherits frmManagedForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        pnlDesigner = New Panel()
        pnlButtons = New FlowLayoutPanel()
        btnCreate = New Button()
        btnCancel = New Button()
        pnlButtons.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlDesigner
        ' 
        pnlDesigner.Dock = DockStyle.Fill
        pnlDesigner.Name = "pnlDesigner"
        ' 
        ' pnlButtons
        ' 
        pnlButtons.Controls.Add(btnCancel)
        pnlButtons.Controls.Add(btnCreate)
        pnlButtons.Dock = DockStyle.Bottom
        pnlButtons.FlowDirection = FlowDirection.RightToLeft
        pnlButtons.Height = 35
        pnlButtons.Name = "pnlButtons"
        ' 
        ' btnCreate
        ' 
        btnCreate.Name = "btnCreate"
        btnCreate.Size = New Size(90, 25)
        btnCreate.Text = "Übernehmen"
        ' 
        ' btnCancel
        ' 
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(90, 25)
        btnCancel.Text = "Abbrechen"
        ' 
        ' frmSQLDesignerSubSelect
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1000, 600)
        Controls.Add(pnlDesigner)
        Controls.Add(pnlButtons)
        Name = "frmSQLDesignerSubSelect"
        Text = "Unterabfrage"
        pnlButtons.ResumeLayout(False)
        ResumeLayout(False)

    End Sub

    Friend WithEvents pnlDesigner As Panel
    Friend WithEvents pnlButtons As FlowLayoutPanel
    Public WithEvents btnCreate As Button
    Friend WithEvents btnCancel As Button
End Class
