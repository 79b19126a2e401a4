<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmScanManager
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
        Me.lblInbox = New System.Windows.Forms.Label()
        Me.txtInbox = New System.Windows.Forms.TextBox()
        Me.grdJobs = New System.Windows.Forms.DataGridView()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.cmdFetchMails = New System.Windows.Forms.Button()
        Me.cmdProcess = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblInbox
        '
        Me.lblInbox.Location = New System.Drawing.Point(12, 15)
        Me.lblInbox.Name = "lblInbox"
        Me.lblInbox.Size = New System.Drawing.Size(120, 20)
        Me.lblInbox.TabIndex = 0
        Me.lblInbox.Text = "Eingangsverzeichnis:"
        '
        'txtInbox
        '
        Me.txtInbox.Location = New System.Drawing.Point(140, 12)
        Me.txtInbox.Name = "txtInbox"
        Me.txtInbox.Size = New System.Drawing.Size(436, 20)
        Me.txtInbox.TabIndex = 1
        '
        'grdJobs
        '
        Me.grdJobs.Location = New System.Drawing.Point(12, 40)
        Me.grdJobs.Name = "grdJobs"
        Me.grdJobs.Size = New System.Drawing.Size(564, 330)
        Me.grdJobs.TabIndex = 2
        Me.grdJobs.ReadOnly = True
        Me.grdJobs.AllowUserToAddRows = False
        Me.grdJobs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Location = New System.Drawing.Point(12, 380)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(100, 23)
        Me.cmdRefresh.TabIndex = 3
        Me.cmdRefresh.Text = "Aktualisieren"
        Me.cmdRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        '
        'cmdFetchMails
        '
        Me.cmdFetchMails.Location = New System.Drawing.Point(118, 380)
        Me.cmdFetchMails.Name = "cmdFetchMails"
        Me.cmdFetchMails.Size = New System.Drawing.Size(110, 23)
        Me.cmdFetchMails.TabIndex = 4
        Me.cmdFetchMails.Text = "E-Mails abholen"
        Me.cmdFetchMails.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        '
        'cmdProcess
        '
        Me.cmdProcess.Location = New System.Drawing.Point(396, 380)
        Me.cmdProcess.Name = "cmdProcess"
        Me.cmdProcess.Size = New System.Drawing.Size(90, 23)
        Me.cmdProcess.TabIndex = 5
        Me.cmdProcess.Text = "Verarbeiten"
        Me.cmdProcess.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(492, 380)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(84, 23)
        Me.cmdClose.TabIndex = 6
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        'frmScanManager
        '
        Me.ClientSize = New System.Drawing.Size(588, 415)
        Me.Controls.Add(Me.lblInbox)
        Me.Controls.Add(Me.txtInbox)
        Me.Controls.Add(Me.grdJobs)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Controls.Add(Me.cmdFetchMails)
        Me.Controls.Add(Me.cmdProcess)
        Me.Controls.Add(Me.cmdClose)
        Me.Name = "frmScanManager"
        Me.Text = "Scan-Manager"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblInbox As System.Windows.Forms.Label
    Friend WithEvents txtInbox As System.Windows.Forms.TextBox
    Friend WithEvents grdJobs As System.Windows.Forms.DataGridView
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents cmdFetchMails As System.Windows.Forms.Button
    Friend WithEvents cmdProcess As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
