<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSqlDesigner
    Inherits eAgentur.frmManagedForm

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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnCancel = New MimevelControlsButton()
        Me.btnContinue = New MimevelControlsButton()
        Me.NavigatorPanel = New System.Windows.Forms.Panel()
        Me.btnSave = New MimevelControlsButton()
        Me.TextBoxSave = New eAgentur.ucCustomFormTextBox()
        Me.btnLoad = New MimevelControlsButton()
        Me.lblName = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.BackColor = System.Drawing.Color.White
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.btnCancel.Location = New System.Drawing.Point(1104, 657)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(130, 35)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.TabStop = False
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnContinue
        '
        Me.btnContinue.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnContinue.BackColor = System.Drawing.Color.White
        Me.btnContinue.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.btnContinue.Location = New System.Drawing.Point(1240, 657)
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New System.Drawing.Size(130, 35)
        Me.btnContinue.TabIndex = 5
        Me.btnContinue.TabStop = False
        Me.btnContinue.Text = "Abfrage erstellen"
        Me.btnContinue.UseVisualStyleBackColor = False
        '
        'NavigatorPanel
        '
        Me.NavigatorPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.NavigatorPanel.Location = New System.Drawing.Point(12, 50)
        Me.NavigatorPanel.Name = "NavigatorPanel"
        Me.NavigatorPanel.Size = New System.Drawing.Size(1358, 601)
        Me.NavigatorPanel.TabIndex = 11
        '
        'btnSave
        '
        Me.btnSave.FlatAppearance.BorderSize = 0
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSave.Location = New System.Drawing.Point(238, 24)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(20, 20)
        Me.btnSave.TabIndex = 12
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'TextBoxSave
        '
        Me.TextBoxSave.Location = New System.Drawing.Point(12, 24)
        Me.TextBoxSave.Name = "TextBoxSave"
        Me.TextBoxSave.Size = New System.Drawing.Size(220, 20)
        Me.TextBoxSave.TabIndex = 13
        '
        'btnLoad
        '
        Me.btnLoad.FlatAppearance.BorderSize = 0
        Me.btnLoad.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnLoad.Location = New System.Drawing.Point(264, 24)
        Me.btnLoad.Name = "btnLoad"
        Me.btnLoad.Size = New System.Drawing.Size(20, 20)
        Me.btnLoad.TabIndex = 14
        Me.btnLoad.UseVisualStyleBackColor = True
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(12, 6)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(38, 13)
        Me.lblName.TabIndex = 15
        Me.lblName.Text = "Name:"
        '
        'frmSqlDesigner
        '
        Me.AcceptButton = Me.btnContinue
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1384, 704)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.btnLoad)
        Me.Controls.Add(Me.TextBoxSave)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.NavigatorPanel)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnContinue)
        Me.MinimumSize = New System.Drawing.Size(1400, 700)
        Me.Name = "frmSqlDesigner"
        Me.Text = "Abfrage Designer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents btnContinue As MimevelControlsButton
    Friend WithEvents NavigatorPanel As Panel
    Friend WithEvents btnSave As MimevelControlsButton
    Friend WithEvents TextBoxSave As ucCustomFormTextBox
    Friend WithEvents btnLoad As MimevelControlsButton
    Friend WithEvents lblName As Label
End Class
