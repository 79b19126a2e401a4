Partial Class ucBreadcrumb
    Inherits System.Windows.Forms.UserControl

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        pbBottomBorder = New ucMimevelPictureBox()
        CType(pbBottomBorder, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' pbBottomBorder
        pbBottomBorder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        pbBottomBorder.Image = Nothing
        pbBottomBorder.Location = New System.Drawing.Point(0, 85)
        pbBottomBorder.Margin = New System.Windows.Forms.Padding(6)
        pbBottomBorder.Name = "pbBottomBorder"
        pbBottomBorder.Size = New System.Drawing.Size(292, 6)
        pbBottomBorder.TabIndex = 0
        pbBottomBorder.TabStop = False
        ' ucBreadcrumb
        AutoScaleDimensions = New System.Drawing.SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Controls.Add(pbBottomBorder)
        Font = New System.Drawing.Font("Segoe UI", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        Margin = New System.Windows.Forms.Padding(0)
        Name = "ucBreadcrumb"
        Size = New System.Drawing.Size(292, 92)
        CType(pbBottomBorder, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents pbBottomBorder As ucMimevelPictureBox
End Class
