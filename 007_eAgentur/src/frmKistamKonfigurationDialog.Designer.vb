<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmKistamKonfigurationDialog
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblAccountID = New System.Windows.Forms.Label()
        Me.txtAccountID = New System.Windows.Forms.TextBox()
        Me.lblBZStNr = New System.Windows.Forms.Label()
        Me.txtBZStNr = New System.Windows.Forms.TextBox()
        Me.lblZulassungsnummer = New System.Windows.Forms.Label()
        Me.txtZulassungsnummer = New System.Windows.Forms.TextBox()
        Me.lblZulassungsname = New System.Windows.Forms.Label()
        Me.txtZulassungsname = New System.Windows.Forms.TextBox()
        Me.lblZugangsart = New System.Windows.Forms.Label()
        Me.cboZugangsart = New System.Windows.Forms.ComboBox()
        Me.lblPemFile = New System.Windows.Forms.Label()
        Me.txtPemFile = New System.Windows.Forms.TextBox()
        Me.btnSelectPemFile = New System.Windows.Forms.Button()
        Me.lblPemPasswort = New System.Windows.Forms.Label()
        Me.txtPemPasswort = New System.Windows.Forms.TextBox()
        Me.chkUseTestSystem = New System.Windows.Forms.CheckBox()
        Me.chkUseElsterLogin = New System.Windows.Forms.CheckBox()
        Me.chkSeparateRequest = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblAccountID
        '
        Me.lblAccountID.AutoSize = True
        Me.lblAccountID.Location = New System.Drawing.Point(12, 15)
        Me.lblAccountID.Text = "Account-ID"
        Me.lblAccountID.Name = "lblAccountID"
        Me.lblAccountID.TabIndex = 0
        '
        'txtAccountID
        '
        Me.txtAccountID.Location = New System.Drawing.Point(180, 12)
        Me.txtAccountID.Size = New System.Drawing.Size(340, 23)
        Me.txtAccountID.Name = "txtAccountID"
        Me.txtAccountID.TabIndex = 1
        '
        'lblBZStNr
        '
        Me.lblBZStNr.AutoSize = True
        Me.lblBZStNr.Location = New System.Drawing.Point(12, 45)
        Me.lblBZStNr.Text = "BZSt-Nummer"
        Me.lblBZStNr.Name = "lblBZStNr"
        Me.lblBZStNr.TabIndex = 2
        '
        'txtBZStNr
        '
        Me.txtBZStNr.Location = New System.Drawing.Point(180, 42)
        Me.txtBZStNr.Size = New System.Drawing.Size(340, 23)
        Me.txtBZStNr.Name = "txtBZStNr"
        Me.txtBZStNr.TabIndex = 3
        '
        'lblZulassungsnummer
        '
        Me.lblZulassungsnummer.AutoSize = True
        Me.lblZulassungsnummer.Location = New System.Drawing.Point(12, 75)
        Me.lblZulassungsnummer.Text = "Zulassungsnummer"
        Me.lblZulassungsnummer.Name = "lblZulassungsnummer"
        Me.lblZulassungsnummer.TabIndex = 4
        '
        'txtZulassungsnummer
        '
        Me.txtZulassungsnummer.Location = New System.Drawing.Point(180, 72)
        Me.txtZulassungsnummer.Size = New System.Drawing.Size(340, 23)
        Me.txtZulassungsnummer.Name = "txtZulassungsnummer"
        Me.txtZulassungsnummer.TabIndex = 5
        '
        'lblZulassungsname
        '
        Me.lblZulassungsname.AutoSize = True
        Me.lblZulassungsname.Location = New System.Drawing.Point(12, 105)
        Me.lblZulassungsname.Text = "Zulassungsname"
        Me.lblZulassungsname.Name = "lblZulassungsname"
        Me.lblZulassungsname.TabIndex = 6
        '
        'txtZulassungsname
        '
        Me.txtZulassungsname.Location = New System.Drawing.Point(180, 102)
        Me.txtZulassungsname.Size = New System.Drawing.Size(340, 23)
        Me.txtZulassungsname.Name = "txtZulassungsname"
        Me.txtZulassungsname.TabIndex = 7
        '
        'lblZugangsart
        '
        Me.lblZugangsart.AutoSize = True
        Me.lblZugangsart.Location = New System.Drawing.Point(12, 135)
        Me.lblZugangsart.Text = "Zugangsart"
        Me.lblZugangsart.Name = "lblZugangsart"
        Me.lblZugangsart.TabIndex = 8
        '
        'cboZugangsart
        '
        Me.cboZugangsart.Location = New System.Drawing.Point(180, 132)
        Me.cboZugangsart.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboZugangsart.Size = New System.Drawing.Size(340, 23)
        Me.cboZugangsart.Name = "cboZugangsart"
        Me.cboZugangsart.TabIndex = 9
        '
        'lblPemFile
        '
        Me.lblPemFile.AutoSize = True
        Me.lblPemFile.Location = New System.Drawing.Point(12, 165)
        Me.lblPemFile.Text = "PEM-Datei"
        Me.lblPemFile.Name = "lblPemFile"
        Me.lblPemFile.TabIndex = 10
        '
        'txtPemFile
        '
        Me.txtPemFile.Location = New System.Drawing.Point(180, 162)
        Me.txtPemFile.Size = New System.Drawing.Size(340, 23)
        Me.txtPemFile.Name = "txtPemFile"
        Me.txtPemFile.ReadOnly = True
        Me.txtPemFile.TabIndex = 11
        '
        'btnSelectPemFile
        '
        Me.btnSelectPemFile.Location = New System.Drawing.Point(180, 192)
        Me.btnSelectPemFile.Text = "Datei wählen..."
        Me.btnSelectPemFile.Size = New System.Drawing.Size(200, 23)
        Me.btnSelectPemFile.Name = "btnSelectPemFile"
        Me.btnSelectPemFile.TabIndex = 12
        '
        'lblPemPasswort
        '
        Me.lblPemPasswort.AutoSize = True
        Me.lblPemPasswort.Location = New System.Drawing.Point(12, 225)
        Me.lblPemPasswort.Text = "PEM-Passwort"
        Me.lblPemPasswort.Name = "lblPemPasswort"
        Me.lblPemPasswort.TabIndex = 13
        '
        'txtPemPasswort
        '
        Me.txtPemPasswort.Location = New System.Drawing.Point(180, 222)
        Me.txtPemPasswort.Size = New System.Drawing.Size(340, 23)
        Me.txtPemPasswort.Name = "txtPemPasswort"
        Me.txtPemPasswort.UseSystemPasswordChar = True
        Me.txtPemPasswort.TabIndex = 14
        '
        'chkUseTestSystem
        '
        Me.chkUseTestSystem.Location = New System.Drawing.Point(12, 252)
        Me.chkUseTestSystem.Text = "Testsystem verwenden"
        Me.chkUseTestSystem.Size = New System.Drawing.Size(510, 23)
        Me.chkUseTestSystem.Name = "chkUseTestSystem"
        Me.chkUseTestSystem.TabIndex = 15
        '
        'chkUseElsterLogin
        '
        Me.chkUseElsterLogin.Location = New System.Drawing.Point(12, 282)
        Me.chkUseElsterLogin.Text = "ELMA5 mit ELSTER-Login"
        Me.chkUseElsterLogin.Size = New System.Drawing.Size(510, 23)
        Me.chkUseElsterLogin.Name = "chkUseElsterLogin"
        Me.chkUseElsterLogin.TabIndex = 16
        '
        'chkSeparateRequest
        '
        Me.chkSeparateRequest.Location = New System.Drawing.Point(12, 312)
        Me.chkSeparateRequest.Text = "Eine Anfrage je Gesellschaft"
        Me.chkSeparateRequest.Size = New System.Drawing.Size(510, 23)
        Me.chkSeparateRequest.Name = "chkSeparateRequest"
        Me.chkSeparateRequest.TabIndex = 17
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(12, 350)
        Me.btnOK.Size = New System.Drawing.Size(120, 27)
        Me.btnOK.Text = "OK"
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 18
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(142, 350)
        Me.btnCancel.Size = New System.Drawing.Size(120, 27)
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 19
        '
        'frmKistamKonfigurationDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(540, 390)
        Me.Controls.Add(Me.lblAccountID)
        Me.Controls.Add(Me.txtAccountID)
        Me.Controls.Add(Me.lblBZStNr)
        Me.Controls.Add(Me.txtBZStNr)
        Me.Controls.Add(Me.lblZulassungsnummer)
        Me.Controls.Add(Me.txtZulassungsnummer)
        Me.Controls.Add(Me.lblZulassungsname)
        Me.Controls.Add(Me.txtZulassungsname)
        Me.Controls.Add(Me.lblZugangsart)
        Me.Controls.Add(Me.cboZugangsart)
        Me.Controls.Add(Me.lblPemFile)
        Me.Controls.Add(Me.txtPemFile)
        Me.Controls.Add(Me.btnSelectPemFile)
        Me.Controls.Add(Me.lblPemPasswort)
        Me.Controls.Add(Me.txtPemPasswort)
        Me.Controls.Add(Me.chkUseTestSystem)
        Me.Controls.Add(Me.chkUseElsterLogin)
        Me.Controls.Add(Me.chkSeparateRequest)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmKistamKonfigurationDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblAccountID As System.Windows.Forms.Label
    Friend WithEvents txtAccountID As System.Windows.Forms.TextBox
    Friend WithEvents lblBZStNr As System.Windows.Forms.Label
    Friend WithEvents txtBZStNr As System.Windows.Forms.TextBox
    Friend WithEvents lblZulassungsnummer As System.Windows.Forms.Label
    Friend WithEvents txtZulassungsnummer As System.Windows.Forms.TextBox
    Friend WithEvents lblZulassungsname As System.Windows.Forms.Label
    Friend WithEvents txtZulassungsname As System.Windows.Forms.TextBox
    Friend WithEvents lblZugangsart As System.Windows.Forms.Label
    Friend WithEvents cboZugangsart As System.Windows.Forms.ComboBox
    Friend WithEvents lblPemFile As System.Windows.Forms.Label
    Friend WithEvents txtPemFile As System.Windows.Forms.TextBox
    Friend WithEvents btnSelectPemFile As System.Windows.Forms.Button
    Friend WithEvents lblPemPasswort As System.Windows.Forms.Label
    Friend WithEvents txtPemPasswort As System.Windows.Forms.TextBox
    Friend WithEvents chkUseTestSystem As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseElsterLogin As System.Windows.Forms.CheckBox
    Friend WithEvents chkSeparateRequest As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
