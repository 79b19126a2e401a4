<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWizard
    Inherits frmManagedForm

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.PictureBox = New ucMimevelPictureBox()
        Me.BreadCrumbPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.TabManager = New eAgentur.ucTabManager()
        Me.pnlMain0 = New eAgentur.ucTabManagerPanel()
        Me.pnlText = New System.Windows.Forms.Panel()
        Me.lblDescription = New System.Windows.Forms.Label()
        CType(Me.PictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlText.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlHeader
        '
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlHeader.Size = New System.Drawing.Size(984, 61)
        Me.pnlHeader.TabIndex = 0
        '
        'PictureBox
        '
        Me.PictureBox.Location = New System.Drawing.Point(12, 6)
        Me.PictureBox.Name = "PictureBox"
        Me.PictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox.Size = New System.Drawing.Size(16, 16)
        Me.PictureBox.TabIndex = 2
        Me.PictureBox.TabStop = False
        '
        'BreadCrumbPanel
        '
        Me.BreadCrumbPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.BreadCrumbPanel.Location = New System.Drawing.Point(0, 61)
        Me.BreadCrumbPanel.Name = "BreadCrumbPanel"
        Me.BreadCrumbPanel.Size = New System.Drawing.Size(984, 53)
        Me.BreadCrumbPanel.TabIndex = 2
        Me.BreadCrumbPanel.WrapContents = False
        '
        'TabManager
        '
        Me.TabManager.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabManager.Location = New System.Drawing.Point(0, 139)
        Me.TabManager.Name = "TabManager"
        Me.TabManager.Size = New System.Drawing.Size(984, 522)
        Me.TabManager.TabIndex = 3
        '
        'pnlMain0
        '
        Me.pnlMain0.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain0.Name = "pnlMain0"
        Me.pnlMain0.Size = New System.Drawing.Size(984, 483)
        Me.pnlMain0.Style = eAgentur.ucTabManager.enTabStyle.enFirst
        '
        'pnlText
        '
        Me.pnlText.AutoSize = True
        Me.pnlText.Controls.Add(Me.PictureBox)
        Me.pnlText.Controls.Add(Me.lblDescription)
        Me.pnlText.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlText.Location = New System.Drawing.Point(0, 114)
        Me.pnlText.Name = "pnlText"
        Me.pnlText.Size = New System.Drawing.Size(984, 25)
        Me.pnlText.TabIndex = 3
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.lblDescription.Location = New System.Drawing.Point(40, 7)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(0, 17)
        Me.lblDescription.TabIndex = 4
        '
        'frmWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 661)
        Me.Controls.Add(Me.TabManager)
        Me.Controls.Add(Me.pnlText)
        Me.Controls.Add(Me.BreadCrumbPanel)
        Me.Controls.Add(Me.pnlHeader)
        Me.Name = "frmWizard"
        CType(Me.PictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlText.ResumeLayout(False)
        Me.pnlText.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TabManager As ucTabManager
    Friend WithEvents pnlMain0 As ucTabManagerPanel
    Private WithEvents PictureBox As ucMimevelPictureBox
    Private WithEvents lblDescription As Label
    Private WithEvents pnlHeader As Panel
    Private WithEvents BreadCrumbPanel As FlowLayoutPanel
    Private WithEvents pnlText As Panel
    Friend WithEvents pnlMainLast As eAgentur.ucTabManagerPanel
End Class
