<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEMailSpoolerDialog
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

    Friend WithEvents tabStatus As System.Windows.Forms.TabControl
    Friend WithEvents tabAcceptancePending As System.Windows.Forms.TabPage
    Friend WithEvents tabLocal As System.Windows.Forms.TabPage
    Friend WithEvents tabError As System.Windows.Forms.TabPage
    Friend WithEvents tabFinished As System.Windows.Forms.TabPage
    Friend WithEvents grdEntries As System.Windows.Forms.DataGridView
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnRefresh As MimevelControlsButton
    Friend WithEvents btnApprove As MimevelControlsButton
    Friend WithEvents btnSend As MimevelControlsButton
    Friend WithEvents btnClose As MimevelControlsButton

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tabStatus = New System.Windows.Forms.TabControl()
        Me.tabAcceptancePending = New System.Windows.Forms.TabPage()
        Me.tabLocal = New System.Windows.Forms.TabPage()
        Me.tabError = New System.Windows.Forms.TabPage()
        Me.tabFinished = New System.Windows.Forms.TabPage()
        Me.grdEntries = New System.Windows.Forms.DataGridView()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnRefresh = New MimevelControlsButton()
        Me.btnApprove = New MimevelControlsButton()
        Me.btnSend = New MimevelControlsButton()
        Me.btnClose = New MimevelControlsButton()
        Me.tabStatus.SuspendLayout()
        CType(Me.grdEntries, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tabStatus
        '
        Me.tabStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabStatus.Controls.Add(Me.tabAcceptancePending)
        Me.tabStatus.Controls.Add(Me.tabLocal)
        Me.tabStatus.Controls.Add(Me.tabError)
        Me.tabStatus.Controls.Add(Me.tabFinished)
        Me.tabStatus.Location = New System.Drawing.Point(12, 12)
        Me.tabStatus.Name = "tabStatus"
        Me.tabStatus.SelectedIndex = 0
        Me.tabStatus.Size = New System.Drawing.Size(660, 380)
        Me.tabStatus.TabIndex = 0
        '
        'tabAcceptancePending
        '
        Me.tabAcceptancePending.Controls.Add(Me.grdEntries)
        Me.tabAcceptancePending.Name = "tabAcceptancePending"
        Me.tabAcceptancePending.Text = "Freigabe erforderlich"
        '
        'tabLocal
        '
        Me.tabLocal.Name = "tabLocal"
        Me.tabLocal.Text = "Bereit zum Senden"
        '
        'tabError
        '
        Me.tabError.Name = "tabError"
        Me.tabError.Text = "Fehler"
        '
        'tabFinished
        '
        Me.tabFinished.Name = "tabFinished"
        Me.tabFinished.Text = "Abgeschlossen"
        '
        'grdEntries
        '
        Me.grdEntries.AllowUserToAddRows = False
        Me.grdEntries.AllowUserToDeleteRows = False
        Me.grdEntries.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdEntries.Name = "grdEntries"
        Me.grdEntries.ReadOnly = True
        Me.grdEntries.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdEntries.TabIndex = 0
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 408)
        Me.lblStatus.Name = "lblStatus"
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefresh.Location = New System.Drawing.Point(276, 402)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(90, 26)
        Me.btnRefresh.TabIndex = 1
        Me.btnRefresh.Text = "Aktualisieren"
        '
        'btnApprove
        '
        Me.btnApprove.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnApprove.Location = New System.Drawing.Point(372, 402)
        Me.btnApprove.Name = "btnApprove"
        Me.btnApprove.Size = New System.Drawing.Size(90, 26)
        Me.btnApprove.TabIndex = 2
        Me.btnApprove.Text = "Freigeben"
        '
        'btnSend
        '
        Me.btnSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSend.Location = New System.Drawing.Point(468, 402)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(90, 26)
        Me.btnSend.TabIndex = 3
        Me.btnSend.Text = "Senden"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(582, 402)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(90, 26)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = "Schließen"
        '
        'frmEMailSpoolerDialog
        '
        Me.ClientSize = New System.Drawing.Size(684, 440)
        Me.Controls.Add(Me.tabStatus)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.btnApprove)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "frmEMailSpoolerDialog"
        Me.Text = "E-Mail-Spooler"
        Me.tabStatus.ResumeLayout(False)
        CType(Me.grdEntries, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
