Partial Class ucMasterDetail

    Private tbSub As ToolStrip

    Private WithEvents ctrCustomForm As ucCustomForm

    Public Overrides Sub InitializeComponent()

        ctrCustomForm = New ucCustomForm
        ctrCustomForm.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ctrCustomForm.BackColor = System.Drawing.Color.Transparent
        ctrCustomForm.Code = Nothing
        ctrCustomForm.Location = New System.Drawing.Point(29, 0)
        ctrCustomForm.Name = "ctrCustomForm"
        ctrCustomForm.Size = New System.Drawing.Size(324, 168)
        ctrCustomForm.TabIndex = 2
        Me.Controls.Add(ctrCustomForm)

        tbSub = New ToolStrip
        tbSub.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        tbSub.Dock = DockStyle.None
        tbSub.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow
        tbSub.Location = New System.Drawing.Point(0, 0)
        tbSub.Name = "tbSub"
        tbSub.Size = New System.Drawing.Size(26, 111)
        tbSub.ImageScalingSize = tbSub.ImageScalingSize
        tbSub.TabIndex = 0
        Me.Controls.Add(tbSub)

        Me.Name = "ucMasterDetail"
        ctrCustomForm.ParentControl = Me

    End Sub

End Class
