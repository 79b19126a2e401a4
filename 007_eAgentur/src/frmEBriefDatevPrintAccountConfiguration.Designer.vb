<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEBriefDatevPrintAccountConfiguration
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

    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents txtPemFilePassword As ucCustomFormTextBox
    Friend WithEvents txtPemFile As ucCustomFormTextBox
    Friend WithEvents btnSelectFile As MimevelControlsButton

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnOK = New MimevelControlsButton()
        Me.btnCancel = New MimevelControlsButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtUsername = New ucCustomFormTextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPassword = New ucCustomFormTextBox()
        Me.chkUseTestBox = New ucCustomFormCheckBox()
        Me.btnTest = New MimevelControlsButton()
        Me.txtWeisszeile = New ucCustomFormTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtServer = New ucCustomFormTextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPemFilePassword = New ucCustomFormTextBox()
        Me.txtPemFile = New ucCustomFormTextBox()
        Me.btnSelectFile = New MimevelControlsButton()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(10, 294)
        Me.btnOK.Margin = New Padding(4, 3, 4, 3)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 27)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(570, 294)
        Me.btnCancel.Margin = New Padding(4, 3, 4, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 27)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 43)
        Me.Label1.Margin = New Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Benutzername"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(198, 39)
        Me.txtUsername.Margin = New Padding(4, 3, 4, 3)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(274, 23)
        Me.txtUsername.TabIndex = 0
        Me.txtUsername.Tag = ""
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 72)
        Me.Label3.Margin = New Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(54, 15)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Passwort"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(198, 68)
        Me.txtPassword.Margin = New Padding(4, 3, 4, 3)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(274, 23)
        Me.txtPassword.TabIndex = 1
        Me.txtPassword.Tag = ""
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'chkUseTestBox
        '
        Me.chkUseTestBox.Caption = "Im Testmodus hochladen"
        Me.chkUseTestBox.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkUseTestBox.ControlName = Nothing
        Me.chkUseTestBox.Data = CObj(False)
        Me.chkUseTestBox.Location = New System.Drawing.Point(10, 154)
        Me.chkUseTestBox.Margin = New Padding(4, 3, 4, 3)
        Me.chkUseTestBox.Name = "chkUseTestBox"
        Me.chkUseTestBox.Size = New System.Drawing.Size(204, 28)
        Me.chkUseTestBox.TabIndex = 8
        Me.chkUseTestBox.Text = "Im Testmodus hochladen"
        Me.chkUseTestBox.UseVisualStyleBackColor = True
        Me.chkUseTestBox.Value = False
        '
        'btnTest
        '
        Me.btnTest.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnTest.Location = New System.Drawing.Point(105, 294)
        Me.btnTest.Margin = New Padding(4, 3, 4, 3)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(88, 27)
        Me.btnTest.TabIndex = 9
        Me.btnTest.Text = "TEST"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'txtWeisszeile
        '
        Me.txtWeisszeile.Location = New System.Drawing.Point(198, 188)
        Me.txtWeisszeile.Margin = New Padding(4, 3, 4, 3)
        Me.txtWeisszeile.Multiline = True
        Me.txtWeisszeile.Name = "txtWeisszeile"
        Me.txtWeisszeile.Size = New System.Drawing.Size(459, 96)
        Me.txtWeisszeile.TabIndex = 10
        Me.txtWeisszeile.Tag = ""
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 192)
        Me.Label2.Margin = New Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 15)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Weißzeilenüberschreibungen"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 13)
        Me.Label4.Margin = New Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(39, 15)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Server"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(198, 9)
        Me.txtServer.Margin = New Padding(4, 3, 4, 3)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(274, 23)
        Me.txtServer.TabIndex = 12
        Me.txtServer.Tag = ""
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 98)
        Me.Label5.Margin = New Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(81, 15)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Schlüsseldatei"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 128)
        Me.Label6.Margin = New Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(151, 15)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Passwort der Schlüsseldatei"
        '
        'txtPemFilePassword
        '
        Me.txtPemFilePassword.Location = New System.Drawing.Point(198, 125)
        Me.txtPemFilePassword.Margin = New Padding(4, 3, 4, 3)
        Me.txtPemFilePassword.Name = "txtPemFilePassword"
        Me.txtPemFilePassword.Size = New System.Drawing.Size(274, 23)
        Me.txtPemFilePassword.TabIndex = 16
        Me.txtPemFilePassword.Tag = ""
        Me.txtPemFilePassword.UseSystemPasswordChar = True
        '
        'txtPemFile
        '
        Me.txtPemFile.Location = New System.Drawing.Point(198, 95)
        Me.txtPemFile.Margin = New Padding(4, 3, 4, 3)
        Me.txtPemFile.Name = "txtPemFile"
        Me.txtPemFile.Size = New System.Drawing.Size(274, 23)
        Me.txtPemFile.TabIndex = 15
        Me.txtPemFile.Tag = ""
        '
        'btnSelectFile
        '
        Me.btnSelectFile.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnSelectFile.Location = New System.Drawing.Point(480, 95)
        Me.btnSelectFile.Margin = New Padding(4, 3, 4, 3)
        Me.btnSelectFile.Name = "btnSelectFile"
        Me.btnSelectFile.Size = New System.Drawing.Size(48, 23)
        Me.btnSelectFile.TabIndex = 17
        Me.btnSelectFile.Text = "..."
        Me.btnSelectFile.UseVisualStyleBackColor = True
        '
        'frmEBriefDatevPrintAccountConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(676, 334)
        Me.Controls.Add(Me.btnSelectFile)
        Me.Controls.Add(Me.txtPemFilePassword)
        Me.Controls.Add(Me.txtPemFile)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.txtWeisszeile)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.chkUseTestBox)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Margin = New Padding(4, 3, 4, 3)
        Me.Name = "frmEBriefDatevPrintAccountConfiguration"
        Me.Text = "DATEV-Print-Account"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkUseTestBox As ucCustomFormCheckBox
    Friend WithEvents btnTest As MimevelControlsButton
    Friend WithEvents txtWeisszeile As ucCustomFormTextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents txtServer As ucCustomFormTextBox
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents Label1 As Label
    Friend WithEvents txtUsername As ucCustomFormTextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtPassword As ucCustomFormTextBox
End Class
