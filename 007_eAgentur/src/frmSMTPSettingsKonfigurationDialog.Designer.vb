<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSMTPSettingsKonfigurationDialog
    Inherits frmManagedForm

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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblFrom = New System.Windows.Forms.Label()
        Me.txtFrom = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblErrorsAddress = New System.Windows.Forms.Label()
        Me.txtErrorsAddress = New System.Windows.Forms.TextBox()
        Me.lblIndividual = New System.Windows.Forms.Label()
        Me.grdIndividual = New System.Windows.Forms.DataGridView()
        Me.cmdTest = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(12, 15)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(110, 20)
        Me.lblServer.TabIndex = 0
        Me.lblServer.Text = "Server:"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(130, 12)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(330, 20)
        Me.txtServer.TabIndex = 1
        '
        'lblUsername
        '
        Me.lblUsername.Location = New System.Drawing.Point(12, 41)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(110, 20)
        Me.lblUsername.TabIndex = 2
        Me.lblUsername.Text = "Benutzer:"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(130, 38)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(330, 20)
        Me.txtUsername.TabIndex = 3
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(12, 67)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(110, 20)
        Me.lblPassword.TabIndex = 4
        Me.lblPassword.Text = "Kennwort:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(130, 64)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(330, 20)
        Me.txtPassword.TabIndex = 5
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'lblFrom
        '
        Me.lblFrom.Location = New System.Drawing.Point(12, 93)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Size = New System.Drawing.Size(110, 20)
        Me.lblFrom.TabIndex = 6
        Me.lblFrom.Text = "Absender:"
        '
        'txtFrom
        '
        Me.txtFrom.Location = New System.Drawing.Point(130, 90)
        Me.txtFrom.Name = "txtFrom"
        Me.txtFrom.Size = New System.Drawing.Size(330, 20)
        Me.txtFrom.TabIndex = 7
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(12, 119)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(110, 20)
        Me.lblName.TabIndex = 8
        Me.lblName.Text = "Absendername:"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(130, 116)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(330, 20)
        Me.txtName.TabIndex = 9
        '
        'lblErrorsAddress
        '
        Me.lblErrorsAddress.Location = New System.Drawing.Point(12, 145)
        Me.lblErrorsAddress.Name = "lblErrorsAddress"
        Me.lblErrorsAddress.Size = New System.Drawing.Size(110, 20)
        Me.lblErrorsAddress.TabIndex = 10
        Me.lblErrorsAddress.Text = "Fehleradresse:"
        '
        'txtErrorsAddress
        '
        Me.txtErrorsAddress.Location = New System.Drawing.Point(130, 142)
        Me.txtErrorsAddress.Name = "txtErrorsAddress"
        Me.txtErrorsAddress.Size = New System.Drawing.Size(330, 20)
        Me.txtErrorsAddress.TabIndex = 11
        '
        'lblIndividual
        '
        Me.lblIndividual.Location = New System.Drawing.Point(12, 172)
        Me.lblIndividual.Name = "lblIndividual"
        Me.lblIndividual.Size = New System.Drawing.Size(300, 20)
        Me.lblIndividual.TabIndex = 12
        Me.lblIndividual.Text = "Abweichende Server je Absender:"
        '
        'grdIndividual
        '
        Me.grdIndividual.Location = New System.Drawing.Point(12, 194)
        Me.grdIndividual.Name = "grdIndividual"
        Me.grdIndividual.Size = New System.Drawing.Size(448, 150)
        Me.grdIndividual.TabIndex = 13
        '
        'cmdTest
        '
        Me.cmdTest.Location = New System.Drawing.Point(12, 354)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(120, 23)
        Me.cmdTest.TabIndex = 14
        Me.cmdTest.Text = "Testmail senden"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(304, 354)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 15
        Me.cmdOK.Text = "OK"
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(385, 354)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 16
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'frmSMTPSettingsKonfigurationDialog
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(472, 389)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblFrom)
        Me.Controls.Add(Me.txtFrom)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblErrorsAddress)
        Me.Controls.Add(Me.txtErrorsAddress)
        Me.Controls.Add(Me.lblIndividual)
        Me.Controls.Add(Me.grdIndividual)
        Me.Controls.Add(Me.cmdTest)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Name = "frmSMTPSettingsKonfigurationDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Einstellungen für den Mailversand"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblFrom As System.Windows.Forms.Label
    Friend WithEvents txtFrom As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblErrorsAddress As System.Windows.Forms.Label
    Friend WithEvents txtErrorsAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblIndividual As System.Windows.Forms.Label
    Friend WithEvents grdIndividual As System.Windows.Forms.DataGridView
    Friend WithEvents cmdTest As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
