Partial Class ucDataPane
    Inherits ucManagedControl

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If

        If moTabLevel IsNot Nothing Then
            moTabLevel.Dispose()
        End If
        moTabLevel = Nothing
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Public WithEvents tabData As ucStylableTabControl
    Public WithEvents btnExpand As MimevelControlsButton
    Public WithEvents pnlHeader As System.Windows.Forms.Panel
    Public WithEvents btnTag As MimevelControlsButton

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlHeader = New System.Windows.Forms.Panel
        Me.btnExpand = New MimevelControlsButton
        Me.btnTag = New MimevelControlsButton

        Me.tabData = New ucStylableTabControl
        Me.SuspendLayout()
        '
        'pnlHeader
        '
        Me.pnlHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlHeader.Location = New System.Drawing.Point(15, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.pnlHeader.Size = New System.Drawing.Size(485, 50)
        Me.pnlHeader.TabIndex = 2
        '
        'btnExpand
        '
        Me.btnExpand.AutoSize = True
        Me.btnExpand.Location = New System.Drawing.Point(0, 0)
        Me.btnExpand.Name = "btnExpand"
        Me.btnExpand.Size = New System.Drawing.Size(23, 50)
        Me.btnExpand.TabIndex = 0
        Me.btnExpand.Image = mimevel.res.Instances.Image("chevronright_16")
        Me.btnExpand.Text = ">"
        Me.btnExpand.Visible = False
        '
        'btnTag
        '
        Me.btnTag.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTag.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTag.ForeColor = Me.btnTag.BackColor
        Me.btnTag.Location = New System.Drawing.Point(235, 0)
        Me.btnTag.Name = "btnTag"
        Me.btnTag.Size = New System.Drawing.Size(50, 50)
        Me.btnTag.TabIndex = 0
        Me.btnTag.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnTag.Visible = False
        '
        'tabData
        '
        Me.tabData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabData.Location = New System.Drawing.Point(0, 50)
        Me.tabData.Name = "tabData"
        Me.tabData.SelectedIndex = 0
        Me.tabData.Size = New System.Drawing.Size(500, 450)
        Me.tabData.TabIndex = 1

        '
        'ucDataPane
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnExpand)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.tabData)
        Me.Controls.Add(Me.btnTag)
        Me.Name = "ucDataPane"
        Me.Size = New System.Drawing.Size(500, 500)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
