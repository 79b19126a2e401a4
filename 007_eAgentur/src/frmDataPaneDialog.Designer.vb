Partial Class frmDataPaneDialog
    Inherits frmManagedForm

    Friend WithEvents moDataPaneForm As ucDataPane

    Private Sub InitializeComponent(ByVal bShowOKCancel As Boolean)

        Me.Name = "frmDataPaneDialog"


        Me.AutoScaleDimensions = New System.Drawing.SizeF(6, 13)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font


        moDataPaneForm = New eAgentur.ucDataPane(moPageDescriptor, Me.DataBlock, moDE)
        moDataPaneForm.Location = New System.Drawing.Point(0, 0)
        moDataPaneForm.TabIndex = 0
        moDataPaneForm.Visible = True
        moDataPaneForm.LoadAsSubControl(Me, False)
        moDataPaneForm.ShowHeader = False
        moDataPaneForm.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        If bShowOKCancel Then
            Dim oOK As New Button
            oOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            oOK.DialogResult = DialogResult.OK
            oOK.Text = "OK"

            Dim oCancel As New Button
            oCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            oCancel.DialogResult = DialogResult.Cancel
            oCancel.Text = "Abbrechen"

            oOK.Top = Me.ClientSize.Height - 32
            oOK.Left = Me.ClientSize.Width - 180

            oCancel.Top = Me.ClientSize.Height - 32
            oCancel.Left = Me.ClientSize.Width - 100

            Me.CancelButton = oCancel

            Me.Controls.AddRange({oOK, oCancel})
            moDataPaneForm.SetBounds(0, 0, Max(moDataPaneForm.MinimumSize.Width, Me.ClientSize.Width), Max(moDataPaneForm.MinimumSize.Height, oOK.Top - 4))
        Else
            moDataPaneForm.SetBounds(0, 0, Max(moDataPaneForm.MinimumSize.Width, Me.ClientSize.Width), Max(moDataPaneForm.MinimumSize.Height, Me.ClientSize.Height))
        End If

        TranslateControl(Me)

    End Sub

End Class
