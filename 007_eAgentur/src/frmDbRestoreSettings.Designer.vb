<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDbRestoreSettings
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.btnTakeVersion = New System.Windows.Forms.Button()
        Me.pgSettings = New System.Windows.Forms.PropertyGrid()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(12, 9)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(430, 56)
        Me.lblVersion.TabIndex = 0
        '
        'btnTakeVersion
        '
        Me.btnTakeVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTakeVersion.Location = New System.Drawing.Point(448, 9)
        Me.btnTakeVersion.Name = "btnTakeVersion"
        Me.btnTakeVersion.Size = New System.Drawing.Size(124, 25)
        Me.btnTakeVersion.TabIndex = 1
        Me.btnTakeVersion.Text = "Version übernehmen"
        '
        'pgSettings
        '
        Me.pgSettings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pgSettings.Location = New System.Drawing.Point(12, 71)
        Me.pgSettings.Name = "pgSettings"
        Me.pgSettings.Size = New System.Drawing.Size(560, 440)
        Me.pgSettings.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(472, 520)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(100, 25)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'frmDbRestoreSettings
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 557)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.btnTakeVersion)
        Me.Controls.Add(Me.pgSettings)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "frmDbRestoreSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents btnTakeVersion As System.Windows.Forms.Button
    Friend WithEvents pgSettings As System.Windows.Forms.PropertyGrid
    Friend WithEvents btnOK As System.Windows.Forms.Button
End Class
