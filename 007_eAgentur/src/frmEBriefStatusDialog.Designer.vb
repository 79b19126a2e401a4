<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEBriefStatusDialog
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
    Friend WithEvents tabLocal As System.Windows.Forms.TabPage
    Friend WithEvents tabActive As System.Windows.Forms.TabPage
    Friend WithEvents tabFinished As System.Windows.Forms.TabPage
    Friend WithEvents splitLists As System.Windows.Forms.SplitContainer
    Friend WithEvents grdBatches As System.Windows.Forms.DataGridView
    Friend WithEvents grdDocuments As System.Windows.Forms.DataGridView
    Friend WithEvents btnRefresh As MimevelControlsButton
    Friend WithEvents btnSubmit As MimevelControlsButton
    Friend WithEvents btnCancelBatch As MimevelControlsButton
    Friend WithEvents btnClose As MimevelControlsButton

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tabOrders = New System.Windows.Forms.TabControl()
        Me.tabLocal = New System.Windows.Forms.TabPage()
        Me.tabActive = New System.Windows.Forms.TabPage()
        Me.tabFinished = New System.Windows.Forms.TabPage()
        Me.splitLists = New System.Windows.Forms.SplitContainer()
        Me.grdBatches = New System.Windows.Forms.DataGridView()
        Me.grdDocuments = New System.Windows.Forms.DataGridView()
        Me.btnRefresh = New MimevelControlsButton()
        Me.btnSubmit = New MimevelControlsButton()
        Me.btnCancelBatch = New MimevelControlsButton()
        Me.btnClose = New MimevelControlsButton()
        Me.tabOrders.SuspendLayout()
        Me.splitLists.Panel1.SuspendLayout()
        Me.splitLists.Panel2.SuspendLayout()
        Me.splitLists.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabOrders
        '
        Me.tabOrders.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabOrders.Controls.Add(Me.tabLocal)
        Me.tabOrders.Controls.Add(Me.tabActive)
        Me.tabOrders.Controls.Add(Me.tabFinished)
        Me.tabOrders.Location = New System.Drawing.Point(10, 10)
        Me.tabOrders.Name = "tabOrders"
        Me.tabOrders.SelectedIndex = 0
        Me.tabOrders.Size = New System.Drawing.Size(760, 480)
        Me.tabOrders.TabIndex = 0
        '
        'tabLocal
        '
        Me.tabLocal.Controls.Add(Me.splitLists)
        Me.tabLocal.Name = "tabLocal"
        Me.tabLocal.Text = "Lokale Warteschlange"
        '
        'tabActive
        '
        Me.tabActive.Name = "tabActive"
        Me.tabActive.Text = "Aktive Aufträge"
        '
        'tabFinished
        '
        Me.tabFinished.Name = "tabFinished"
        Me.tabFinished.Text = "Abgeschlossene Aufträge"
        '
        'splitLists
        '
        Me.splitLists.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitLists.Name = "splitLists"
        Me.splitLists.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.splitLists.Panel1.Controls.Add(Me.grdBatches)
        Me.splitLists.Panel2.Controls.Add(Me.grdDocuments)
        Me.splitLists.SplitterDistance = 200
        '
        'grdBatches
        '
        Me.grdBatches.AllowUserToAddRows = False
        Me.grdBatches.AllowUserToDeleteRows = False
        Me.grdBatches.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdBatches.Name = "grdBatches"
        Me.grdBatches.ReadOnly = True
        Me.grdBatches.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'grdDocuments
        '
        Me.grdDocuments.AllowUserToAddRows = False
        Me.grdDocuments.AllowUserToDeleteRows = False
        Me.grdDocuments.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdDocuments.Name = "grdDocuments"
        Me.grdDocuments.ReadOnly = True
        Me.grdDocuments.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnRefresh.Location = New System.Drawing.Point(10, 500)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(130, 27)
        Me.btnRefresh.TabIndex = 1
        Me.btnRefresh.Text = "Aktualisieren"
        '
        'btnSubmit
        '
        Me.btnSubmit.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnSubmit.Location = New System.Drawing.Point(150, 500)
        Me.btnSubmit.Name = "btnSubmit"
        Me.btnSubmit.Size = New System.Drawing.Size(130, 27)
        Me.btnSubmit.TabIndex = 2
        Me.btnSubmit.Text = "Auftrag absenden"
        '
        'btnCancelBatch
        '
        Me.btnCancelBatch.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnCancelBatch.Location = New System.Drawing.Point(290, 500)
        Me.btnCancelBatch.Name = "btnCancelBatch"
        Me.btnCancelBatch.Size = New System.Drawing.Size(130, 27)
        Me.btnCancelBatch.TabIndex = 3
        Me.btnCancelBatch.Text = "Auftrag stornieren"
        '
        'btnClose
        '
        Me.btnClose.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(682, 500)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(88, 27)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = "Schließen"
        '
        'frmEBriefStatusDialog
        '
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(780, 537)
        Me.Controls.Add(Me.tabOrders)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.btnSubmit)
        Me.Controls.Add(Me.btnCancelBatch)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "frmEBriefStatusDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "E-Brief-Status"
        Me.tabOrders.ResumeLayout(False)
        Me.splitLists.Panel1.ResumeLayout(False)
        Me.splitLists.Panel2.ResumeLayout(False)
        Me.splitLists.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
