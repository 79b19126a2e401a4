Partial Class frmTracerQueryAnalyzer
    Inherits frmManagedForm

    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ToolStrip1 As eAgentur.ucToolStrip
    Friend WithEvents comboSQL As eAgentur.ucToolStripComboBoxWithToolTip
    Friend WithEvents btnAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnClearHistory As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAddTraceWnd As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnInteractiveCode As System.Windows.Forms.ToolStripButton
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents btnSaveWorkspace As ToolStripButton
    Friend WithEvents btnLoadWorkspace As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents TabMainTracer As ucStylableTabControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Public Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTracerQueryAnalyzer))
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.TabMainTracer = New eAgentur.ucStylableTabControl()
        Me.ToolStrip1 = New eAgentur.ucToolStrip()
        Me.btnSaveWorkspace = New System.Windows.Forms.ToolStripButton()
        Me.btnLoadWorkspace = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnClearHistory = New System.Windows.Forms.ToolStripButton()
        Me.comboSQL = New eAgentur.ucToolStripComboBoxWithToolTip()
        Me.btnAdd = New System.Windows.Forms.ToolStripButton()
        Me.btnAddTraceWnd = New System.Windows.Forms.ToolStripButton()
        Me.btnInteractiveCode = New System.Windows.Forms.ToolStripButton()
        Me.btnDelete = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TabMainTracer)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(913, 400)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(913, 425)
        Me.ToolStripContainer1.TabIndex = 0
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip1)
        '
        'TabMainTracer
        '
        Me.TabMainTracer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabMainTracer.ItemSize = New System.Drawing.Size(100, 23)
        Me.TabMainTracer.Location = New System.Drawing.Point(0, 0)
        Me.TabMainTracer.Margin = New System.Windows.Forms.Padding(0)
        Me.TabMainTracer.Name = "TabMainTracer"
        Me.TabMainTracer.SelectedIndex = 0
        Me.TabMainTracer.Size = New System.Drawing.Size(913, 400)
        Me.TabMainTracer.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.TabMainTracer.TabIndex = 0
        Me.TabMainTracer.Closable = True
        '
        'ToolStrip1
        '
        Me.ToolStrip1.BackColor = System.Drawing.Color.White
        Me.ToolStrip1.CanOverflow = False
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnSaveWorkspace, Me.btnLoadWorkspace, Me.ToolStripSeparator1, Me.btnClearHistory, Me.comboSQL, Me.btnAdd, Me.btnAddTraceWnd, Me.btnInteractiveCode, Me.btnDelete})
        Me.ToolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ToolStrip1.Location = New System.Drawing.Point(3, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(672, 25)
        Me.ToolStrip1.TabIndex = 0
        '
        'btnSaveWorkspace
        '
        Me.btnSaveWorkspace.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnSaveWorkspace.Image = CType(resources.GetObject("btnSaveWorkspace.Image"), System.Drawing.Image)
        Me.btnSaveWorkspace.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSaveWorkspace.Name = "btnSaveWorkspace"
        Me.btnSaveWorkspace.Size = New System.Drawing.Size(23, 22)
        Me.btnSaveWorkspace.Text = "Arbeitsbereich speichern"
        Me.btnSaveWorkspace.ToolTipText = "Arbeitsbereich speichern"
        '
        'btnLoadWorkspace
        '
        Me.btnLoadWorkspace.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnLoadWorkspace.Image = CType(resources.GetObject("btnLoadWorkspace.Image"), System.Drawing.Image)
        Me.btnLoadWorkspace.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnLoadWorkspace.Name = "btnLoadWorkspace"
        Me.btnLoadWorkspace.Size = New System.Drawing.Size(23, 22)
        Me.btnLoadWorkspace.Text = "Load Workspace"
        Me.btnLoadWorkspace.ToolTipText = "Arbeitsbereich laden"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'btnClearHistory
        '
        Me.btnClearHistory.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnClearHistory.Image = CType(resources.GetObject("btnClearHistory.Image"), System.Drawing.Image)
        Me.btnClearHistory.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnClearHistory.Name = "btnClearHistory"
        Me.btnClearHistory.Size = New System.Drawing.Size(23, 22)
        Me.btnClearHistory.Text = "Liste löschen"
        '
        'comboSQL
        '
        Me.comboSQL.DropDownWidth = 800
        Me.comboSQL.Name = "comboSQL"
        Me.comboSQL.Size = New System.Drawing.Size(500, 25)
        '
        'btnAdd
        '
        Me.btnAdd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnAdd.Image = CType(resources.GetObject("btnAdd.Image"), System.Drawing.Image)
        Me.btnAdd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(23, 22)
        Me.btnAdd.Text = "neuer Queryanalyzer"
        '
        'btnAddTraceWnd
        '
        Me.btnAddTraceWnd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnAddTraceWnd.Image = CType(resources.GetObject("btnAddTraceWnd.Image"), System.Drawing.Image)
        Me.btnAddTraceWnd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAddTraceWnd.Name = "btnAddTraceWnd"
        Me.btnAddTraceWnd.Size = New System.Drawing.Size(23, 22)
        Me.btnAddTraceWnd.Text = "neues Tracewindow"
        '
        'btnInteractiveCode
        '
        Me.btnInteractiveCode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnInteractiveCode.Image = CType(resources.GetObject("btnInteractiveCode.Image"), System.Drawing.Image)
        Me.btnInteractiveCode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnInteractiveCode.Name = "btnInteractiveCode"
        Me.btnInteractiveCode.Size = New System.Drawing.Size(23, 22)
        Me.btnInteractiveCode.Text = "Console"
        '
        'btnDelete
        '
        Me.btnDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDelete.Image = CType(resources.GetObject("btnDelete.Image"), System.Drawing.Image)
        Me.btnDelete.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(23, 22)
        Me.btnDelete.Text = "Queryanalyzer schließen"
        '
        'frmTracerQueryAnalyzer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(913, 425)
        Me.CloseOnEscape = False
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.KeyPreview = True
        Me.Name = "frmTracerQueryAnalyzer"
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
