<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSync
    Inherits eAgentur.frmManagedForm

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
        Me.lvTasks = New System.Windows.Forms.ListView()
        Me.colTable = New System.Windows.Forms.ColumnHeader()
        Me.colOwner = New System.Windows.Forms.ColumnHeader()
        Me.colAction = New System.Windows.Forms.ColumnHeader()
        Me.colStatus = New System.Windows.Forms.ColumnHeader()
        Me.prgSync = New System.Windows.Forms.ProgressBar()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lvTasks
        '
        Me.lvTasks.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvTasks.CheckBoxes = True
        Me.lvTasks.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colTable, Me.colOwner, Me.colAction, Me.colStatus})
        Me.lvTasks.FullRowSelect = True
        Me.lvTasks.Location = New System.Drawing.Point(12, 12)
        Me.lvTasks.Name = "lvTasks"
        Me.lvTasks.Size = New System.Drawing.Size(660, 280)
        Me.lvTasks.TabIndex = 0
        Me.lvTasks.View = System.Windows.Forms.View.Details
        '
        'colTable
        '
        Me.colTable.Text = "Tabelle"
        Me.colTable.Width = 180
        '
        'colOwner
        '
        Me.colOwner.Text = "Besitzer"
        Me.colOwner.Width = 120
        '
        'colAction
        '
        Me.colAction.Text = "Aktion"
        Me.colAction.Width = 110
        '
        'colStatus
        '
        Me.colStatus.Text = "Status"
        Me.colStatus.Width = 230
        '
        'prgSync
        '
        Me.prgSync.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgSync.Location = New System.Drawing.Point(12, 298)
        Me.prgSync.Name = "prgSync"
        Me.prgSync.Size = New System.Drawing.Size(660, 18)
        Me.prgSync.TabIndex = 1
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.Location = New System.Drawing.Point(12, 322)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(660, 100)
        Me.txtLog.TabIndex = 2
        '
        'btnStart
        '
        Me.btnStart.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStart.Location = New System.Drawing.Point(466, 428)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(100, 25)
        Me.btnStart.TabIndex = 3
        Me.btnStart.Text = "Starten"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(572, 428)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(100, 25)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = "Schließen"
        '
        'frmSync
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(684, 465)
        Me.Controls.Add(Me.lvTasks)
        Me.Controls.Add(Me.prgSync)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "frmSync"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lvTasks As System.Windows.Forms.ListView
    Friend WithEvents colTable As System.Windows.Forms.ColumnHeader
    Friend WithEvents colOwner As System.Windows.Forms.ColumnHeader
    Friend WithEvents colAction As System.Windows.Forms.ColumnHeader
    Friend WithEvents colStatus As System.Windows.Forms.ColumnHeader
    Friend WithEvents prgSync As System.Windows.Forms.ProgressBar
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
