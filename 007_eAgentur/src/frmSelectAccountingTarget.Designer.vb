<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectAccountingTarget
    Inherits eAgentur.frmManagedForm

    'Form overrides dispose to clean up the component list.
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
        Me.radioAccountingMandator = New ucCustomFormRadioButton()
        Me.radioAccountingTarget = New ucCustomFormRadioButton()
        Me.filterTreeTarget = New ucFilterTree()
        Me.cmdOK = New MimevelControlsButton()
        Me.cmdCancel = New MimevelControlsButton()
        Me.cmdSetCurrent = New MimevelControlsButton()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'radioAccountingMandator
        '
        Me.radioAccountingMandator.AutoSize = True
        Me.radioAccountingMandator.Location = New System.Drawing.Point(12, 12)
        Me.radioAccountingMandator.Name = "radioAccountingMandator"
        Me.radioAccountingMandator.Size = New System.Drawing.Size(115, 17)
        Me.radioAccountingMandator.TabIndex = 0
        Me.radioAccountingMandator.TabStop = True
        Me.radioAccountingMandator.Text = "Buchung für Buchhaltungsmandant"
        Me.radioAccountingMandator.UseVisualStyleBackColor = True
        '
        'radioAccountingTarget
        '
        Me.radioAccountingTarget.AutoSize = True
        Me.radioAccountingTarget.Location = New System.Drawing.Point(12, 35)
        Me.radioAccountingTarget.Name = "radioAccountingTarget"
        Me.radioAccountingTarget.Size = New System.Drawing.Size(170, 17)
        Me.radioAccountingTarget.TabIndex = 0
        Me.radioAccountingTarget.TabStop = True
        Me.radioAccountingTarget.Text = "Buchung für Buchhaltungsziel"
        Me.radioAccountingTarget.UseVisualStyleBackColor = True
        '
        'filterTreeTarget
        '
        Me.filterTreeTarget.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.filterTreeTarget.InitialSearchCount = 100
        Me.filterTreeTarget.Location = New System.Drawing.Point(29, 58)
        Me.filterTreeTarget.Name = "filterTreeTarget"
        Me.filterTreeTarget.Size = New System.Drawing.Size(425, 385)
        Me.filterTreeTarget.TabIndex = 1
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(221, 449)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(112, 33)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(339, 449)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(112, 33)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdSetCurrent
        '
        Me.cmdSetCurrent.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSetCurrent.Location = New System.Drawing.Point(339, 31)
        Me.cmdSetCurrent.Name = "cmdSetCurrent"
        Me.cmdSetCurrent.Size = New System.Drawing.Size(112, 24)
        Me.cmdSetCurrent.TabIndex = 2
        Me.cmdSetCurrent.Text = "aktuelles Ziel"
        Me.cmdSetCurrent.UseVisualStyleBackColor = True
        '
        'frmSelectAccountingTarget
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(459, 490)
        Me.Controls.Add(Me.cmdSetCurrent)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.filterTreeTarget)
        Me.Controls.Add(Me.radioAccountingTarget)
        Me.Controls.Add(Me.radioAccountingMandator)
        Me.Name = "frmSelectAccountingTarget"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents radioAccountingMandator As ucCustomFormRadioButton
    Friend WithEvents radioAccountingTarget As ucCustomFormRadioButton
    Friend WithEvents filterTreeTarget As ucFilterTree
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents cmdSetCurrent As MimevelControlsButton
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
End Class
