<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmWiedervorlageChangeRequest
    Inherits frmManagedForm


    Friend WithEvents ucRecordMerge As eAgentur.ucRecordMerge
    Friend WithEvents btnAcceptChanges As eAgentur.MimevelControlsButton
    Friend WithEvents btnClose As eAgentur.MimevelControlsButton

#Region " Windows Form Designer generated code "

    Private Sub InitializeComponent()
        Me.ucRecordMerge = New eAgentur.ucRecordMerge()
        Me.btnAcceptChanges = New eAgentur.MimevelControlsButton()
        Me.btnClose = New eAgentur.MimevelControlsButton()
        Me.SuspendLayout()
        '
        'ucRecordMerge
        '
        Me.ucRecordMerge.EditResultEnables = False
        Me.ucRecordMerge.Local = True
        Me.ucRecordMerge.LocalCaption = "lokale Daten"
        Me.ucRecordMerge.Location = New System.Drawing.Point(12, 12)
        Me.ucRecordMerge.Merge = False
        Me.ucRecordMerge.Name = "ucRecordMerge"
        Me.ucRecordMerge.SelectRecordButtonsVisible = False
        Me.ucRecordMerge.Server = False
        Me.ucRecordMerge.ServerCaption = "zentrale Daten"
        Me.ucRecordMerge.Size = New System.Drawing.Size(825, 525)
        Me.ucRecordMerge.TabIndex = 0
        '
        'btnAcceptChanges
        '
        Me.btnAcceptChanges.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnAcceptChanges.Location = New System.Drawing.Point(12, 543)
        Me.btnAcceptChanges.Name = "btnAcceptChanges"
        Me.btnAcceptChanges.Size = New System.Drawing.Size(146, 36)
        Me.btnAcceptChanges.TabIndex = 1
        Me.btnAcceptChanges.Text = "Änderung übernehmen"
        Me.btnAcceptChanges.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(687, 543)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(150, 36)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Schließen"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'frmWiedervorlageChangeRequest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(846, 591)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnAcceptChanges)
        Me.Controls.Add(Me.ucRecordMerge)
        Me.Name = "frmWiedervorlageChangeRequest"
        Me.Text = " Datenänderung übernehmen"
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
