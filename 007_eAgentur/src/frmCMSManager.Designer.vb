<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCMSManager
    Inherits frmDataPaneForm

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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.pTableNotComplete = New System.Windows.Forms.Panel()
        Me.gwMissingLanguages = New ucCustomDataGridView()
        Me.panelLabel2 = New System.Windows.Forms.Panel()
        Me.lNotComplete = New System.Windows.Forms.Label()
        Me.pTableMissing = New System.Windows.Forms.Panel()
        Me.gwMissingFiles = New ucCustomDataGridView()
        Me.paneLabel1 = New System.Windows.Forms.Panel()
        Me.lMissing = New System.Windows.Forms.Label()
        Me.fileViewer = New garveLin.DMS.ucFileViewer()
        Me.mdCMSEntries = New ucMasterDetail()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Splitter2 = New System.Windows.Forms.Splitter()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Splitter3 = New System.Windows.Forms.Splitter()
        Me.pTableNotComplete.SuspendLayout()
        CType(Me.gwMissingLanguages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panelLabel2.SuspendLayout()
        Me.pTableMissing.SuspendLayout()
        CType(Me.gwMissingFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.paneLabel1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pTableNotComplete
        '
        Me.pTableNotComplete.Controls.Add(Me.gwMissingLanguages)
        Me.pTableNotComplete.Controls.Add(Me.panelLabel2)
        Me.pTableNotComplete.Cursor = System.Windows.Forms.Cursors.Default
        Me.pTableNotComplete.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pTableNotComplete.Location = New System.Drawing.Point(0, 0)
        Me.pTableNotComplete.Name = "pTableNotComplete"
        Me.pTableNotComplete.Size = New System.Drawing.Size(732, 200)
        Me.pTableNotComplete.TabIndex = 1
        '
        'gwMissingLanguages
        '
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.DimGray
        Me.gwMissingLanguages.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.gwMissingLanguages.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.gwMissingLanguages.CheckedRows = 0
        Me.gwMissingLanguages.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gwMissingLanguages.ControlName = Nothing
        Me.gwMissingLanguages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gwMissingLanguages.Location = New System.Drawing.Point(0, 20)
        Me.gwMissingLanguages.Name = "gwMissingLanguages"
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Yellow
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Silver
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True
        Me.gwMissingLanguages.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.Yellow
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Yellow
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.DimGray
        Me.gwMissingLanguages.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.gwMissingLanguages.Size = New System.Drawing.Size(732, 180)
        Me.gwMissingLanguages.TabIndex = 4
        '
        'panelLabel2
        '
        Me.panelLabel2.Controls.Add(Me.lNotComplete)
        Me.panelLabel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.panelLabel2.Location = New System.Drawing.Point(0, 0)
        Me.panelLabel2.Name = "panelLabel2"
        Me.panelLabel2.Size = New System.Drawing.Size(732, 20)
        Me.panelLabel2.TabIndex = 3
        '
        'lNotComplete
        '
        Me.lNotComplete.AutoSize = True
        Me.lNotComplete.Location = New System.Drawing.Point(3, 4)
        Me.lNotComplete.Name = "lNotComplete"
        Me.lNotComplete.Size = New System.Drawing.Size(100, 13)
        Me.lNotComplete.TabIndex = 1
        Me.lNotComplete.Text = "Fehlende Sprachen"
        '
        'pTableMissing
        '
        Me.pTableMissing.Controls.Add(Me.gwMissingFiles)
        Me.pTableMissing.Controls.Add(Me.paneLabel1)
        Me.pTableMissing.Cursor = System.Windows.Forms.Cursors.Default
        Me.pTableMissing.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pTableMissing.Location = New System.Drawing.Point(0, 0)
        Me.pTableMissing.Name = "pTableMissing"
        Me.pTableMissing.Size = New System.Drawing.Size(715, 200)
        Me.pTableMissing.TabIndex = 0
        '
        'gwMissingFiles
        '
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.gwMissingFiles.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.gwMissingFiles.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.gwMissingFiles.CheckedRows = 0
        Me.gwMissingFiles.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gwMissingFiles.ControlName = Nothing
        Me.gwMissingFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gwMissingFiles.Location = New System.Drawing.Point(0, 20)
        Me.gwMissingFiles.Name = "gwMissingFiles"
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.Silver
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.True
        Me.gwMissingFiles.RowHeadersDefaultCellStyle = DataGridViewCellStyle5
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.Red
        Me.gwMissingFiles.RowsDefaultCellStyle = DataGridViewCellStyle6
        Me.gwMissingFiles.Size = New System.Drawing.Size(715, 180)
        Me.gwMissingFiles.TabIndex = 4
        '
        'paneLabel1
        '
        Me.paneLabel1.Controls.Add(Me.lMissing)
        Me.paneLabel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.paneLabel1.Location = New System.Drawing.Point(0, 0)
        Me.paneLabel1.Name = "paneLabel1"
        Me.paneLabel1.Size = New System.Drawing.Size(715, 20)
        Me.paneLabel1.TabIndex = 3
        '
        'lMissing
        '
        Me.lMissing.AutoSize = True
        Me.lMissing.Location = New System.Drawing.Point(3, 4)
        Me.lMissing.Name = "lMissing"
        Me.lMissing.Size = New System.Drawing.Size(91, 13)
        Me.lMissing.TabIndex = 1
        Me.lMissing.Text = "Fehlende Dateien"
        '
        'fileViewer
        '
        Me.fileViewer.DisplayFormularFields = False
        Me.fileViewer.DisplaySignatureFields = False
        Me.fileViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fileViewer.FileName = Nothing
        Me.fileViewer.FormularFieldFilter = Nothing
        Me.fileViewer.Location = New System.Drawing.Point(960, 0)
        Me.fileViewer.Name = "fileViewer"
        Me.fileViewer.ReadOnly = False
        Me.fileViewer.ShowDisplayFormularFieldsButton = False
        Me.fileViewer.ShowDisplaySignatureFieldsButton = False
        Me.fileViewer.ShowPrintButton = False
        Me.fileViewer.SignatureFieldFilter = Nothing
        Me.fileViewer.Size = New System.Drawing.Size(492, 605)
        Me.fileViewer.TabIndex = 1
        '
        'mdCMSEntries
        '
        Me.mdCMSEntries.ControlName = Nothing
        Me.mdCMSEntries.Data = Nothing
        Me.mdCMSEntries.Dock = System.Windows.Forms.DockStyle.Left
        Me.mdCMSEntries.FilterOptions = Nothing
        Me.mdCMSEntries.GroupBoxText = Nothing
        Me.mdCMSEntries.Location = New System.Drawing.Point(0, 0)
        Me.mdCMSEntries.MinimumSize = New System.Drawing.Size(0, 40)
        Me.mdCMSEntries.Mode = ucMasterDetail.enMasterDetailMode.enCombo
        Me.mdCMSEntries.Name = "mdCMSEntries"
        Me.mdCMSEntries.ReadOnly = False
        Me.mdCMSEntries.SearchTextBox = Nothing
        Me.mdCMSEntries.Size = New System.Drawing.Size(960, 605)
        Me.mdCMSEntries.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Top
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.pTableMissing)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.pTableNotComplete)
        Me.SplitContainer1.Size = New System.Drawing.Size(1452, 200)
        Me.SplitContainer1.SplitterDistance = 715
        Me.SplitContainer1.SplitterWidth = 5
        Me.SplitContainer1.TabIndex = 6
        '
        'Splitter2
        '
        Me.Splitter2.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter2.Location = New System.Drawing.Point(0, 200)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(1452, 5)
        Me.Splitter2.TabIndex = 7
        Me.Splitter2.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Splitter3)
        Me.Panel1.Controls.Add(Me.fileViewer)
        Me.Panel1.Controls.Add(Me.mdCMSEntries)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 205)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1452, 605)
        Me.Panel1.TabIndex = 8
        '
        'Splitter3
        '
        Me.Splitter3.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.Splitter3.Location = New System.Drawing.Point(960, 0)
        Me.Splitter3.Name = "Splitter3"
        Me.Splitter3.Size = New System.Drawing.Size(5, 605)
        Me.Splitter3.TabIndex = 1
        Me.Splitter3.TabStop = False
        '
        'frmCMSManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1452, 810)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Splitter2)
        Me.Controls.Add(Me.SplitContainer1)
        Me.MinimumSize = New System.Drawing.Size(100, 100)
        Me.Name = "frmCMSManager"
        Me.Text = "frmCMSDesigner"
        Me.pTableNotComplete.ResumeLayout(False)
        CType(Me.gwMissingLanguages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panelLabel2.ResumeLayout(False)
        Me.panelLabel2.PerformLayout()
        Me.pTableMissing.ResumeLayout(False)
        CType(Me.gwMissingFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.paneLabel1.ResumeLayout(False)
        Me.paneLabel1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pTableNotComplete As System.Windows.Forms.Panel
    Friend WithEvents gwMissingLanguages As ucCustomDataGridView
    Friend WithEvents panelLabel2 As System.Windows.Forms.Panel
    Friend WithEvents pTableMissing As System.Windows.Forms.Panel
    Friend WithEvents gwMissingFiles As ucCustomDataGridView
    Friend WithEvents lMissing As System.Windows.Forms.Label
    Friend WithEvents paneLabel1 As System.Windows.Forms.Panel
    Friend WithEvents lNotComplete As System.Windows.Forms.Label
    Friend WithEvents mdCMSEntries As ucMasterDetail
    Public WithEvents fileViewer As DMS.ucFileViewer
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Splitter3 As System.Windows.Forms.Splitter
End Class
