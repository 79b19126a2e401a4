<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEBriefWIVABriefdruckzentrumStatusDialog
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

    Friend WithEvents tabOrders As System.Windows.Forms.TabControl
    Friend WithEvents tabActive As System.Windows.Forms.TabPage
    Friend WithEvents tabWithError As System.Windows.Forms.TabPage
    Friend WithEvents grdOrders As System.Windows.Forms.DataGridView
    Friend WithEvents lblBalance As System.Windows.Forms.Label
    Friend WithEvents btnRefresh As MimevelControlsButton
    Friend WithEvents btnClose As MimevelControlsButton

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tabOrders = New System.Windows.Forms.TabControl()
        Me.tabActive = New System.Windows.Forms.TabPage()
        Me.tabWithError = New System.Windows.Forms.TabPage()
        Me.grdOrders = New System.Windows.Forms.DataGridView()
        Me.lblBalance = New System.Windows.Forms.Label()
        Me.btnRefresh = New MimevelControlsButton()
        Me.btnClose = New MimevelControlsButton()
        Me.tabOrders.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabOrders
        '
        Me.tabOrders.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabOrders.Controls.Add(Me.tabActive)
        Me.tabOrders.Controls.Add(Me.tabWithError)
        Me.tabOrders.Location = New System.Drawing.Point(10, 10)
        Me.tabOrders.Name = "tabOrders"
        Me.tabOrders.SelectedIndex = 0
        Me.tabOrders.Size = New System.Drawing.Size(660, 380)
        Me.tabOrders.TabIndex = 0
        '
        'tabActive
        '
        Me.tabActive.Controls.Add(Me.grdOrders)
        Me.tabActive.Name = "tabActive"
        Me.tabActive.Text = "Aktive Aufträge"
        '
        'tabWithError
        '
        Me.tabWithError.Name = "tabWithError"
        Me.tabWithError.Text = "Fehlerhafte Aufträge"
        '
        'grdOrders
        '
        Me.grdOrders.AllowUserToAddRows = False
        Me.grdOrders.AllowUserToDeleteRows = False
        Me.grdOrders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdOrders.Name = "grdOrders"
        Me.grdOrders.ReadOnly = True
        '
        'lblBalance
        '
        Me.lblBalance.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.lblBalance.AutoSize = True
        Me.lblBalance.Location = New System.Drawing.Point(110, 406)
        Me.lblBalance.Name = "lblBalance"
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnRefresh.Location = New System.Drawing.Point(10, 400)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(88, 27)
        Me.btnRefresh.TabIndex = 1
        Me.btnRefresh.Text = "Aktualisieren"
        '
        'btnClose
        '
        Me.btnClose.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(582, 400)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(88, 27)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Schließen"
        '
        'frmEBriefWIVABriefdruckzentrumStatusDialog
        '
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(680, 437)
        Me.Controls.Add(Me.tabOrders)
        Me.Controls.Add(Me.lblBalance)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "frmEBriefWIVABriefdruckzentrumStatusDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WIVA Briefdruckzentrum"
        Me.tabOrders.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
