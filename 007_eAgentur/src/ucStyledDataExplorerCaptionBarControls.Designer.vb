<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucStyledDataExplorerCaptionBarControls
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        btnSave = New NoFocusSystemControlButton()
        btnMinimize = New NoFocusSystemControlButton()
        btnClose = New NoFocusSystemControlButton()
        btnRestore = New NoFocusSystemControlButton()
        btnMenuButton = New mimevelStyledMenuButton()
        SuspendLayout()
        ' 
        ' btnSave
        ' 
        btnSave.FlatAppearance.BorderSize = 0
        btnSave.FlatAppearance.MouseDownBackColor = Color.Blue
        btnSave.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(192), CByte(192), CByte(255))
        btnSave.FlatStyle = FlatStyle.Flat
        btnSave.Location = New Point(94, 12)
        btnSave.Margin = New Padding(6)
        btnSave.Name = "btnSave"
        btnSave.Size = New Size(44, 44)
        btnSave.TabIndex = 7
        btnSave.TabStop = False
        btnSave.Text = "Save"
        btnSave.UseVisualStyleBackColor = True
        ' 
        ' btnMinimize
        ' 
        btnMinimize.AccessibleDescription = "Minimize Window"
        btnMinimize.BackgroundImageLayout = ImageLayout.Zoom
        btnMinimize.Dock = DockStyle.Right
        btnMinimize.FlatAppearance.BorderSize = 0
        btnMinimize.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(128), CByte(128), CByte(255))
        btnMinimize.FlatStyle = FlatStyle.Flat
        btnMinimize.Font = New Font("Segoe UI Symbol", 10F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnMinimize.Location = New Point(666, 0)
        btnMinimize.Margin = New Padding(4)
        btnMinimize.Name = "btnMinimize"
        btnMinimize.Size = New Size(96, 88)
        btnMinimize.TabIndex = 5
        btnMinimize.TabStop = False
        btnMinimize.UseVisualStyleBackColor = True
        ' 
        ' btnClose
        ' 
        btnClose.AccessibleDescription = "Close Window"
        btnClose.BackgroundImageLayout = ImageLayout.Zoom
        btnClose.Dock = DockStyle.Right
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(128), CByte(128), CByte(255))
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.Font = New Font("Segoe UI Symbol", 10F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnClose.Location = New Point(858, 0)
        btnClose.Margin = New Padding(4)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(96, 88)
        btnClose.TabIndex = 9
        btnClose.TabStop = False
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' btnRestore
        ' 
        btnRestore.AccessibleDescription = "Restore Window Size and Position"
        btnRestore.BackgroundImageLayout = ImageLayout.Zoom
        btnRestore.Dock = DockStyle.Right
        btnRestore.FlatAppearance.BorderSize = 0
        btnRestore.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(128), CByte(128), CByte(255))
        btnRestore.FlatStyle = FlatStyle.Flat
        btnRestore.Font = New Font("Segoe UI Symbol", 10F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnRestore.Location = New Point(762, 0)
        btnRestore.Margin = New Padding(4)
        btnRestore.Name = "btnRestore"
        btnRestore.Size = New Size(96, 88)
        btnRestore.TabIndex = 10
        btnRestore.UseVisualStyleBackColor = True
        ' 
        ' btnMenuButton
        ' 
        btnMenuButton.BackColor = SystemColors.Control
        btnMenuButton.FlatAppearance.BorderSize = 0
        btnMenuButton.FlatStyle = FlatStyle.Flat
        btnMenuButton.Location = New Point(10, 10)
        btnMenuButton.Margin = New Padding(6)
        btnMenuButton.Name = "btnMenuButton"
        btnMenuButton.ImageAlign = ContentAlignment.MiddleCenter
        btnMenuButton.Size = New Size(60, 60)
        btnMenuButton.TabIndex = 6
        btnMenuButton.UseVisualStyleBackColor = False
        ' 
        ' ucStyledDataExplorerCaptionBarControls
        ' 
        AutoScaleDimensions = New SizeF(12F, 25F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(btnMinimize)
        Controls.Add(btnRestore)
        Controls.Add(btnClose)
        Controls.Add(btnSave)
        Controls.Add(btnMenuButton)
        Margin = New Padding(6)
        Name = "ucStyledDataExplorerCaptionBarControls"
        Size = New Size(954, 88)
        ResumeLayout(False)
    End Sub
    Friend WithEvents btnSave As NoFocusSystemControlButton
    Friend WithEvents btnMenuButton As mimevelStyledMenuButton
    Friend WithEvents btnMinimize As NoFocusSystemControlButton
    Friend WithEvents btnClose As NoFocusSystemControlButton
    Friend WithEvents btnRestore As NoFocusSystemControlButton
End Class
