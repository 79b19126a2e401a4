<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucWiedervorlageSeitenleisteDropdownlist
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.btnDropDown = New eAgentur.MimevelControlsButton()
        Me.Panel = New System.Windows.Forms.Panel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'btnDropDown
        '
        Me.btnDropDown.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDropDown.Location = New System.Drawing.Point(143, 0)
        Me.btnDropDown.Margin = New System.Windows.Forms.Padding(2)
        Me.btnDropDown.Name = "btnDropDown"
        Me.btnDropDown.Size = New System.Drawing.Size(58, 58)
        Me.btnDropDown.TabIndex = 0
        Me.btnDropDown.Text = "\/"
        Me.btnDropDown.UseVisualStyleBackColor = True
        '
        'Panel
        '
        Me.Panel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel.Location = New System.Drawing.Point(0, 60)
        Me.Panel.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel.Name = "Panel"
        Me.Panel.Size = New System.Drawing.Size(233, 553)
        Me.Panel.TabIndex = 2
        '
        'ucWiedervorlageSeitenleisteDropdownlist
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel)
        Me.Controls.Add(Me.btnDropDown)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "ucWiedervorlageSeitenleisteDropdownlist"
        Me.Size = New System.Drawing.Size(233, 595)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnDropDown As MimevelControlsButton
    Friend WithEvents Panel As System.Windows.Forms.Panel
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

End Class
