<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCodeCenter
    Inherits frmManagedForm

    'Form overrides dispose to clean up the component List.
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
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCodeCenter))
        Me.TSContainer = New System.Windows.Forms.ToolStripContainer()
        Me.SplitContainer1 = New garveLin.FontScalingAwareSplitContainer()
        Me.TextSearch = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.CodeBrowser = New ucDataGridView()
        Me.TabMain = New ucTabControl()
        Me.Toolbar = New ucToolStrip()
        Me.btnFileSave = New System.Windows.Forms.ToolStripButton()
        Me.btnNewScript = New System.Windows.Forms.ToolStripButton()
        Me.btnDeleteData = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnFindSymbol = New System.Windows.Forms.ToolStripButton()
        Me.btnCheckCode = New System.Windows.Forms.ToolStripButton()
        Me.btnCheckAllCode = New System.Windows.Forms.ToolStripButton()
        Me.btnExpand = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnInsertDefault = New System.Windows.Forms.ToolStripButton()
        Me.tbtnShowReport = New System.Windows.Forms.ToolStripButton()
        Me.tbtnShowCustomForm = New System.Windows.Forms.ToolStripButton()
        Me.StatusBar = New System.Windows.Forms.StatusStrip()
        Me.TSContainer.ContentPanel.SuspendLayout()
        Me.TSContainer.TopToolStripPanel.SuspendLayout()
        Me.TSContainer.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.CodeBrowser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Toolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'TSContainer
        '
        '
        'TSContainer.ContentPanel
        '
        Me.TSContainer.ContentPanel.Controls.Add(Me.SplitContainer1)
        Me.TSContainer.ContentPanel.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TSContainer.ContentPanel.Size = New System.Drawing.Size(1254, 739)
        Me.TSContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TSContainer.Location = New System.Drawing.Point(0, 0)
        Me.TSContainer.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TSContainer.Name = "TSContainer"
        Me.TSContainer.Size = New System.Drawing.Size(1254, 764)
        Me.TSContainer.TabIndex = 0
        Me.TSContainer.Text = "Container"
        '
        'TSContainer.TopToolStripPanel
        '
        Me.TSContainer.TopToolStripPanel.Controls.Add(Me.Toolbar)
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TextSearch)
        Me.SplitContainer1.Panel1.Controls.Add(Me.CodeBrowser)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TabMain)
        Me.SplitContainer1.Size = New System.Drawing.Size(1254, 739)
        Me.SplitContainer1.SplitterDistance = 415
        Me.SplitContainer1.SplitterWidth = 5
        Me.SplitContainer1.TabIndex = 1
        '
        'TextSearch
        '
        Me.TextSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextSearch.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TextSearch.BackColor = System.Drawing.SystemColors.Window
        Me.TextSearch.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.TextSearch.ControlName = Nothing
        Me.TextSearch.Location = New System.Drawing.Point(4, 4)
        Me.TextSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.TextSearch.MinimumSize = New System.Drawing.Size(40, 22)
        Me.TextSearch.Name = "TextSearch"
        Me.TextSearch.Size = New System.Drawing.Size(407, 34)
        Me.TextSearch.TabIndex = 2
        '
        'CodeBrowser
        '
        Me.CodeBrowser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CodeBrowser.BackgroundColor = System.Drawing.SystemColors.Window
        Me.CodeBrowser.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.CodeBrowser.ColumnHeaderTextStyle = False
        Me.CodeBrowser.Location = New System.Drawing.Point(0, 46)
        Me.CodeBrowser.Margin = New System.Windows.Forms.Padding(4)
        Me.CodeBrowser.Name = "CodeBrowser"
        Me.CodeBrowser.ReadOnly = True
        Me.CodeBrowser.Size = New System.Drawing.Size(411, 690)
        Me.CodeBrowser.TabIndex = 1
        '
        'TabMain
        '
        Me.TabMain.Closable = True
        Me.TabMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabMain.Location = New System.Drawing.Point(0, 0)
        Me.TabMain.Margin = New System.Windows.Forms.Padding(4)
        Me.TabMain.Name = "TabMain"
        Me.TabMain.SelectedIndex = 0
        Me.TabMain.Size = New System.Drawing.Size(834, 739)
        Me.TabMain.TabIndex = 0
        '
        'Toolbar
        '
        Me.Toolbar.BackColor = System.Drawing.Color.White
        Me.Toolbar.CanOverflow = False
        Me.Toolbar.Dock = System.Windows.Forms.DockStyle.None
        Me.Toolbar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.Toolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnFileSave, Me.btnNewScript, Me.btnDeleteData, Me.ToolStripSeparator1, Me.btnFindSymbol, Me.btnCheckCode, Me.btnCheckAllCode, Me.btnExpand, Me.ToolStripSeparator2, Me.btnInsertDefault, Me.tbtnShowReport, Me.tbtnShowCustomForm})
        Me.Toolbar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.Toolbar.Location = New System.Drawing.Point(3, 0)
        Me.Toolbar.Name = "Toolbar"
        Me.Toolbar.Size = New System.Drawing.Size(245, 25)
        Me.Toolbar.TabIndex = 0
        '
        'btnFileSave
        '
        Me.btnFileSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFileSave.Enabled = False
        Me.btnFileSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnFileSave.Name = "btnFileSave"
        Me.btnFileSave.Size = New System.Drawing.Size(23, 22)
        Me.btnFileSave.Text = "Modul speichern (Ctrl + S)"
        '
        'btnNewScript
        '
        Me.btnNewScript.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnNewScript.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnNewScript.Name = "btnNewScript"
        Me.btnNewScript.Size = New System.Drawing.Size(23, 22)
        Me.btnNewScript.Text = "neues Modul anlegen"
        '
        'btnDeleteData
        '
        Me.btnDeleteData.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDeleteData.Enabled = False
        Me.btnDeleteData.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDeleteData.Name = "btnDeleteData"
        Me.btnDeleteData.Size = New System.Drawing.Size(23, 22)
        Me.btnDeleteData.Text = "Modul löschen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'btnFindSymbol
        '
        Me.btnFindSymbol.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFindSymbol.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnFindSymbol.Name = "btnFindSymbol"
        Me.btnFindSymbol.Size = New System.Drawing.Size(23, 22)
        Me.btnFindSymbol.Text = "Text innerhalb der Module finden"
        '
        'btnCheckCode
        '
        Me.btnCheckCode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnCheckCode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCheckCode.Name = "btnCheckCode"
        Me.btnCheckCode.Size = New System.Drawing.Size(23, 22)
        Me.btnCheckCode.Text = "Code compilieren/checken (Ctrl + T)"
        '
        'btnCheckAllCode
        '
        Me.btnCheckAllCode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnCheckAllCode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCheckAllCode.Name = "btnCheckAllCode"
        Me.btnCheckAllCode.Size = New System.Drawing.Size(23, 22)
        Me.btnCheckAllCode.Text = "Ganzen Code compilieren/checken"
        '
        'btnExpand
        '
        Me.btnExpand.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnExpand.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnExpand.Name = "btnExpand"
        Me.btnExpand.Size = New System.Drawing.Size(23, 22)
        Me.btnExpand.ToolTipText = "Modulliste verstecken/anzeigen"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'btnInsertDefault
        '
        Me.btnInsertDefault.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnInsertDefault.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnInsertDefault.Name = "btnInsertDefault"
        Me.btnInsertDefault.Size = New System.Drawing.Size(23, 22)
        Me.btnInsertDefault.Text = "Standardscript einfügen"
        '
        'tbtnShowReport
        '
        Me.tbtnShowReport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbtnShowReport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbtnShowReport.Name = "tbtnShowReport"
        Me.tbtnShowReport.Size = New System.Drawing.Size(23, 22)
        Me.tbtnShowReport.Text = "Berichtseditor öffnen"
        Me.tbtnShowReport.ToolTipText = "Bericht im Editor aufrufen"
        '
        'tbtnShowCustomForm
        '
        Me.tbtnShowCustomForm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbtnShowCustomForm.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbtnShowCustomForm.Name = "tbtnShowCustomForm"
        Me.tbtnShowCustomForm.Size = New System.Drawing.Size(23, 22)
        Me.tbtnShowCustomForm.Text = "Oberflächendesigner öffnen"
        Me.tbtnShowCustomForm.ToolTipText = "Oberfläche im Designer aufrufen"
        '
        'StatusBar
        '
        Me.StatusBar.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusBar.Location = New System.Drawing.Point(0, 764)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Padding = New System.Windows.Forms.Padding(1, 0, 16, 0)
        Me.StatusBar.Size = New System.Drawing.Size(1254, 22)
        Me.StatusBar.TabIndex = 1
        Me.StatusBar.Text = "StatusStrip1"
        '
        'frmCodeCenter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1254, 786)
        Me.CloseOnEscape = False
        Me.Controls.Add(Me.TSContainer)
        Me.Controls.Add(Me.StatusBar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "frmCodeCenter"
        Me.TSContainer.ContentPanel.ResumeLayout(False)
        Me.TSContainer.TopToolStripPanel.ResumeLayout(False)
        Me.TSContainer.TopToolStripPanel.PerformLayout()
        Me.TSContainer.ResumeLayout(False)
        Me.TSContainer.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.CodeBrowser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Toolbar.ResumeLayout(False)
        Me.Toolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

End Sub
    Friend WithEvents TSContainer As System.Windows.Forms.ToolStripContainer
    Friend WithEvents Toolbar As eAgentur.ucToolStrip
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents SplitContainer1 As garveLin.FontScalingAwareSplitContainer
    Friend WithEvents CodeBrowser As eAgentur.ucDataGridView
    Friend WithEvents TextSearch As eAgentur.ucTextBoxWithClearAndTimout
    Friend WithEvents TabMain As eAgentur.ucTabControl
    Friend WithEvents btnFileSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnNewScript As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDeleteData As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnFindSymbol As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCheckCode As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCheckAllCode As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnExpand As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnInsertDefault As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbtnShowReport As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbtnShowCustomForm As System.Windows.Forms.ToolStripButton
End Class
