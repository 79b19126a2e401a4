<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmBerichtEBriefBCMiscSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents lblAttachment As System.Windows.Forms.Label
    Friend WithEvents lstAttachment As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblPaper As System.Windows.Forms.Label
    Friend WithEvents cboPaper As System.Windows.Forms.ComboBox
    Friend WithEvents lblEnvelope As System.Windows.Forms.Label
    Friend WithEvents cboEnvelope As System.Windows.Forms.ComboBox
    Friend WithEvents lblPublishDate As System.Windows.Forms.Label
    Friend WithEvents dtpPublishDate As System.Windows.Forms.DateTimePicker

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnOK = New MimevelControlsButton()
        Me.btnCancel = New MimevelControlsButton()
        Me.lblAttachment = New System.Windows.Forms.Label()
        Me.lstAttachment = New System.Windows.Forms.CheckedListBox()
        Me.lblPaper = New System.Windows.Forms.Label()
        Me.cboPaper = New System.Windows.Forms.ComboBox()
        Me.lblEnvelope = New System.Windows.Forms.Label()
        Me.cboEnvelope = New System.Windows.Forms.ComboBox()
        Me.lblPublishDate = New System.Windows.Forms.Label()
        Me.dtpPublishDate = New System.Windows.Forms.DateTimePicker()
        Me.SuspendLayout()
        '
        'lblPaper
        '
        Me.lblPaper.AutoSize = True
        Me.lblPaper.Location = New System.Drawing.Point(10, 18)
        Me.lblPaper.Name = "lblPaper"
        Me.lblPaper.Text = "Papier"
        '
        'cboPaper
        '
        Me.cboPaper.Location = New System.Drawing.Point(150, 14)
        Me.cboPaper.Size = New System.Drawing.Size(300, 23)
        Me.cboPaper.TabIndex = 0
        Me.cboPaper.Name = "cboPaper"
        Me.cboPaper.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lblEnvelope
        '
        Me.lblEnvelope.AutoSize = True
        Me.lblEnvelope.Location = New System.Drawing.Point(10, 47)
        Me.lblEnvelope.Name = "lblEnvelope"
        Me.lblEnvelope.Text = "Kuvert"
        '
        'cboEnvelope
        '
        Me.cboEnvelope.Location = New System.Drawing.Point(150, 43)
        Me.cboEnvelope.Size = New System.Drawing.Size(300, 23)
        Me.cboEnvelope.TabIndex = 1
        Me.cboEnvelope.Name = "cboEnvelope"
        Me.cboEnvelope.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lblPublishDate
        '
        Me.lblPublishDate.AutoSize = True
        Me.lblPublishDate.Location = New System.Drawing.Point(10, 76)
        Me.lblPublishDate.Name = "lblPublishDate"
        Me.lblPublishDate.Text = "Versanddatum"
        '
        'dtpPublishDate
        '
        Me.dtpPublishDate.Location = New System.Drawing.Point(150, 72)
        Me.dtpPublishDate.Size = New System.Drawing.Size(300, 23)
        Me.dtpPublishDate.TabIndex = 2
        Me.dtpPublishDate.Name = "dtpPublishDate"
        Me.dtpPublishDate.ShowCheckBox = True
        Me.dtpPublishDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        '
        'lblAttachment
        '
        Me.lblAttachment.AutoSize = True
        Me.lblAttachment.Location = New System.Drawing.Point(10, 105)
        Me.lblAttachment.Name = "lblAttachment"
        Me.lblAttachment.Text = "Anlagen"
        '
        'lstAttachment
        '
        Me.lstAttachment.CheckOnClick = True
        Me.lstAttachment.DisplayMember = "Value"
        Me.lstAttachment.Location = New System.Drawing.Point(150, 101)
        Me.lstAttachment.Name = "lstAttachment"
        Me.lstAttachment.Size = New System.Drawing.Size(300, 120)
        Me.lstAttachment.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(10, 233)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 27)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(362, 233)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 27)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmBerichtEBriefBCMiscSettings
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(460, 272)
        Me.Controls.Add(Me.lblAttachment)
        Me.Controls.Add(Me.lstAttachment)
        Me.Controls.Add(Me.lblPaper)
        Me.Controls.Add(Me.cboPaper)
        Me.Controls.Add(Me.lblEnvelope)
        Me.Controls.Add(Me.cboEnvelope)
        Me.Controls.Add(Me.lblPublishDate)
        Me.Controls.Add(Me.dtpPublishDate)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBerichtEBriefBCMiscSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Druckdienstleister: Zusatzeinstellungen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
