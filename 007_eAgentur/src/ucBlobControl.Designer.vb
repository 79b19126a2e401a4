<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucBlobControl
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
        Me.FileViewer = New DMS.ucFileViewer()
        Me.mnuBlob = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLoad = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClear = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBlob.SuspendLayout()
        Me.SuspendLayout()
        '
        'FileViewer
        '
        Me.FileViewer.ContextMenuStrip = Me.mnuBlob
        Me.FileViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FileViewer.Location = New System.Drawing.Point(0, 0)
        Me.FileViewer.Name = "FileViewer"
        Me.FileViewer.Size = New System.Drawing.Size(200, 150)
        Me.FileViewer.TabIndex = 0
        '
        'mnuBlob
        '
        Me.mnuBlob.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLoad, Me.mnuSave, Me.mnuClear})
        Me.mnuBlob.Name = "mnuBlob"
        Me.mnuBlob.Size = New System.Drawing.Size(160, 70)
        '
        'mnuLoad
        '
        Me.mnuLoad.Name = "mnuLoad"
        Me.mnuLoad.Size = New System.Drawing.Size(159, 22)
        Me.mnuLoad.Text = "Datei laden..."
        '
        'mnuSave
        '
        Me.mnuSave.Name = "mnuSave"
        Me.mnuSave.Size = New System.Drawing.Size(159, 22)
        Me.mnuSave.Text = "Speichern unter..."
        '
        'mnuClear
        '
        Me.mnuClear.Name = "mnuClear"
        Me.mnuClear.Size = New System.Drawing.Size(159, 22)
        Me.mnuClear.Text = "Entfernen"
        '
        'ucBlobControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ContextMenuStrip = Me.mnuBlob
        Me.Controls.Add(Me.FileViewer)
        Me.Name = "ucBlobControl"
        Me.Size = New System.Drawing.Size(200, 150)
        Me.mnuBlob.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents FileViewer As DMS.ucFileViewer
    Friend WithEvents mnuBlob As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLoad As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClear As System.Windows.Forms.ToolStripMenuItem

End Class
