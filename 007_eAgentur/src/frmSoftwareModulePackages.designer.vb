<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSoftwareModulePackages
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSoftwareModulePackages))
        Me.dgvPackages = New eAgentur.ucDataGridView()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colInstalliert = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.dgcolModuleName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmdDownloadList = New eAgentur.MimevelControlsButton()
        Me.btnInstall = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        CType(Me.dgvPackages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvPackages
        '
        Me.dgvPackages.AllowUserToAddRows = False
        Me.dgvPackages.AllowUserToDeleteRows = False
        Me.dgvPackages.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvPackages.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvPackages.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvPackages.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colName, Me.colDescription, Me.colInstalliert, Me.dgcolModuleName})
        Me.dgvPackages.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvPackages.Location = New System.Drawing.Point(6, 101)
        Me.dgvPackages.MultiSelect = False
        Me.dgvPackages.Name = "dgvPackages"
        Me.dgvPackages.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvPackages.Size = New System.Drawing.Size(512, 458)
        Me.dgvPackages.TabIndex = 1
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.Width = 60
        '
        'colDescription
        '
        Me.colDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDescription.HeaderText = "Beschreibung"
        Me.colDescription.Name = "colDescription"
        '
        'colInstalliert
        '
        Me.colInstalliert.HeaderText = "Installiert"
        Me.colInstalliert.Name = "colInstalliert"
        Me.colInstalliert.ReadOnly = True
        Me.colInstalliert.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colInstalliert.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'dgcolModuleName
        '
        Me.dgcolModuleName.HeaderText = "_Path"
        Me.dgcolModuleName.Name = "dgcolModuleName"
        Me.dgcolModuleName.Visible = False
        '
        'cmdDownloadList
        '
        Me.cmdDownloadList.Location = New System.Drawing.Point(6, 67)
        Me.cmdDownloadList.Name = "cmdDownloadList"
        Me.cmdDownloadList.Size = New System.Drawing.Size(115, 30)
        Me.cmdDownloadList.TabIndex = 0
        Me.cmdDownloadList.Text = "Liste herunterladen"
        Me.cmdDownloadList.UseVisualStyleBackColor = True
        '
        'btnInstall
        '
        Me.btnInstall.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInstall.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnInstall.Location = New System.Drawing.Point(294, 565)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(109, 30)
        Me.btnInstall.TabIndex = 6
        Me.btnInstall.Text = "Installieren"
        Me.btnInstall.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(409, 565)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 30)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Schließen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(530, 61)
        Me.Panel1.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.ImageAutoDispose = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(6, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(49, 50)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(70, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(250, 30)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Zusatzmodule installieren"
        '
        'frmSoftwareModulePackages
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(530, 603)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.dgvPackages)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdDownloadList)
        Me.Controls.Add(Me.btnInstall)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmSoftwareModulePackages"
        CType(Me.dgvPackages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnInstall As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents Label5 As Label
    Friend WithEvents cmdDownloadList As MimevelControlsButton
    Friend WithEvents dgvPackages As ucDataGridView
    Friend WithEvents colModuleName As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colDescription As DataGridViewTextBoxColumn
    Friend WithEvents colInstalliert As DataGridViewCheckBoxColumn
    Friend WithEvents dgcolModuleName As DataGridViewTextBoxColumn
End Class
