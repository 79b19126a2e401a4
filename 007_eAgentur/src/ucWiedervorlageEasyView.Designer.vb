<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucWiedervorlageEasyView
    Inherits ucManagedControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        picIcon = New PictureBox()
        lblName = New Label()
        lblReason = New Label()
        lblTarget = New Label()
        btnEdit = New MimevelControlsButton()
        btnQuickAction = New MimevelControlsButton()
        btnClose = New MimevelControlsButton()
        CType(picIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' picIcon
        ' 
        picIcon.Location = New Point(4, 4)
        picIcon.Name = "picIcon"
        picIcon.Size = New Size(16, 16)
        picIcon.TabStop = False
        ' 
        ' lblName
        ' 
        lblName.AutoEllipsis = True
        lblName.Font = New Font(Font, FontStyle.Bold)
        lblName.Location = New Point(24, 4)
        lblName.Name = "lblName"
        lblName.Size = New Size(190, 16)
        ' 
        ' lblReason
        ' 
        lblReason.AutoEllipsis = True
        lblReason.Location = New Point(24, 22)
        lblReason.Name = "lblReason"
        lblReason.Size = New Size(214, 16)
        ' 
        ' lblTarget
        ' 
        lblTarget.AutoEllipsis = True
        lblTarget.Location = New Point(24, 40)
        lblTarget.Name = "lblTarget"
        lblTarget.Size = New Size(214, 16)
        ' 
        ' btnEdit
        ' 
        btnEdit.Location = New Point(24, 60)
        btnEdit.Name = "btnEdit"
        btnEdit.Size = New Size(90, 23)
        btnEdit.TabIndex = 0
        btnEdit.Text = "Bearbeiten"
        btnEdit.UseVisualStyleBackColor = True
        ' 
        ' btnQuickAction
        ' 
        btnQuickAction.Location = New Point(120, 60)
        btnQuickAction.Name = "btnQuickAction"
        btnQuickAction.Size = New Size(90, 23)
        btnQuickAction.TabIndex = 1
        btnQuickAction.Text = "Erledigen"
        btnQuickAction.UseVisualStyleBackColor = True
        ' 
        ' btnClose
        ' 
        btnClose.Location = New Point(216, 2)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(22, 20)
        btnClose.TabIndex = 2
        btnClose.Text = "×"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' ucWiedervorlageEasyView
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BorderStyle = BorderStyle.FixedSingle
        Controls.Add(picIcon)
        Controls.Add(lblName)
        Controls.Add(lblReason)
        Controls.Add(lblTarget)
        Controls.Add(btnEdit)
        Controls.Add(btnQuickAction)
        Controls.Add(btnClose)
        Name = "ucWiedervorlageEasyView"
        Size = New Size(242, 88)
        CType(picIcon, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)

    End Sub

    Friend WithEvents picIcon As PictureBox
    Friend WithEvents lblName As Label
    Friend WithEvents lblReason As Label
    Friend WithEvents lblTarget As Label
    Friend WithEvents btnEdit As MimevelControlsButton
    Friend WithEvents btnQuickAction As MimevelControlsButton
    Friend WithEvents btnClose As MimevelControlsButton
End Class
