<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits eAgentur.frmStyledDataExplorerForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tmIdle = New System.Windows.Forms.Timer(Me.components)
        Me.tsContainer = New System.Windows.Forms.ToolStripContainer()
        Me.ucAnimation = New eAgentur.ucAnimation()
        Me.sbStatusbar.SuspendLayout()
        Me.tsContainer.BottomToolStripPanel.SuspendLayout()
        Me.tsContainer.SuspendLayout()
        Me.SuspendLayout()
        '
        'tmIdle
        '
        Me.tmIdle.Interval = 500
        '
        'tsContainer
        '
        Me.tsContainer.BottomToolStripPanel.Controls.Add(Me.sbStatusbar)
        Me.tsContainer.ContentPanel.AutoScroll = True
        Me.tsContainer.ContentPanel.Size = New System.Drawing.Size(1024, 782)
        Me.tsContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tsContainer.LeftToolStripPanelVisible = False
        Me.tsContainer.Location = New System.Drawing.Point(0, 0)
        Me.tsContainer.Name = "tsContainer"
        Me.tsContainer.Size = New System.Drawing.Size(1024, 831)
        Me.tsContainer.TabIndex = 10
        Me.tsContainer.Text = "ToolStripContainer1"
        '
        'ucAnimation
        '
        Me.ucAnimation.Location = New System.Drawing.Point(957, 2)
        Me.ucAnimation.Name = "ucAnimation"
        Me.ucAnimation.Size = New System.Drawing.Size(25, 25)
        Me.ucAnimation.TabIndex = 10
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1024, 831)
        Me.CloseOnEscape = False
        Me.Controls.Add(Me.tsContainer)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(11, 57)
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.sbStatusbar.ResumeLayout(False)
        Me.sbStatusbar.PerformLayout()
        Me.tsContainer.BottomToolStripPanel.ResumeLayout(False)
        Me.tsContainer.BottomToolStripPanel.PerformLayout()
        Me.tsContainer.ResumeLayout(False)
        Me.tsContainer.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents tmIdle As System.Windows.Forms.Timer
    Public WithEvents ucAnimation As ucAnimation
    Private WithEvents tsContainer As System.Windows.Forms.ToolStripContainer
End Class
