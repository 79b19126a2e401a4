<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSearch
    Inherits frmManagedForm

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tabTables = New System.Windows.Forms.TabControl()
        Me.SuspendLayout()
        '
        'tabTables
        '
        Me.tabTables.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabTables.Location = New System.Drawing.Point(0, 0)
        Me.tabTables.Name = "tabTables"
        Me.tabTables.SelectedIndex = 0
        Me.tabTables.Size = New System.Drawing.Size(784, 561)
        Me.tabTables.TabIndex = 0
        '
        'frmSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.tabTables)
        Me.MinimizeBox = False
        Me.Name = "frmSearch"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Suchen"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tabTables As System.Windows.Forms.TabControl
End Class
