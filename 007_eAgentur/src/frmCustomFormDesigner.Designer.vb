<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomFormDesigner
    Inherits frmCustomFormXmlEditor

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        splDesigner = New SplitContainer()
        pnlSurface = New Panel()
        ctrDesigner = New clCustomFormDesigner()
        splDesigner.Panel1.SuspendLayout()
        splDesigner.Panel2.SuspendLayout()
        splDesigner.SuspendLayout()
        SuspendLayout()
        ' 
        ' splDesigner
        ' 
        splDesigner.Dock = DockStyle.Fill
        splDesigner.Name = "splDesigner"
        splDesigner.Panel1.Controls.Add(pnlSurface)
        splDesigner.Panel2.Controls.Add(ctrDesigner.PropertyGrid)
        splDesigner.Panel2.Controls.Add(ctrDesigner.DesignerVerbs)
        splDesigner.Size = New Size(1067, 554)
        splDesigner.SplitterDistance = 760
        splDesigner.TabIndex = 0
        ' 
        ' pnlSurface
        ' 
        pnlSurface.AutoScroll = True
        pnlSurface.Dock = DockStyle.Fill
        pnlSurface.Name = "pnlSurface"
        ' 
        ' ctrDesigner
        ' 
        ctrDesigner.Name = "ctrDesigner"
        ctrDesigner.Visible = False
        ctrDesigner.PropertyGrid.Dock = DockStyle.Fill
        ctrDesigner.DesignerVerbs.Dock = DockStyle.Top
        ctrDesigner.DesignerVerbs.AutoSize = True
        ' 
        ' frmCustomFormDesigner
        ' 
        ctrCodeMax.Visible = False
        Controls.Add(splDesigner)
        Controls.Add(ctrDesigner)
        Name = "frmCustomFormDesigner"
        Text = "Designer"
        splDesigner.Panel1.ResumeLayout(False)
        splDesigner.Panel2.ResumeLayout(False)
        splDesigner.ResumeLayout(False)
        ResumeLayout(False)

    End Sub

    Friend WithEvents splDesigner As SplitContainer
    Friend WithEvents pnlSurface As Panel
    Friend WithEvents ctrDesigner As clCustomFormDesigner
End Class
