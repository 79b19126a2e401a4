<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFrameProzesse
    Inherits frmDataExplorerForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer
    Public WithEvents _staMain_Panel1 As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents staMain As System.Windows.Forms.StatusStrip
    Public WithEvents _tlbMain_Button1 As System.Windows.Forms.ToolStripButton
    Public WithEvents _tlbMain_Button2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents _tlbMain_Button3 As System.Windows.Forms.ToolStripButton
    Public WithEvents _tlbMain_Button4 As System.Windows.Forms.ToolStripButton
    Public WithEvents _tlbMain_Button5 As System.Windows.Forms.ToolStripButton
    Public WithEvents _tlbMain_Button6 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents _tlbMain_Button7 As System.Windows.Forms.ToolStripButton
    Public WithEvents tlbMain As eAgentur.ucToolStrip
    Public WithEvents ctrDataExplorer As eAgentur.ucDataExplorer
    Public WithEvents asMain As System.Windows.Forms.Panel
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFrameProzesse))
        Me.staMain = New System.Windows.Forms.StatusStrip()
        Me._staMain_Panel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tlbMain = New eAgentur.ucToolStrip()
        Me._tlbMain_Button1 = New System.Windows.Forms.ToolStripButton()
        Me._tlbMain_Button2 = New System.Windows.Forms.ToolStripSeparator()
        Me._tlbMain_Button3 = New System.Windows.Forms.ToolStripButton()
        Me._tlbMain_Button4 = New System.Windows.Forms.ToolStripButton()
        Me._tlbMain_Button5 = New System.Windows.Forms.ToolStripButton()
        Me._tlbMain_Button6 = New System.Windows.Forms.ToolStripSeparator()
        Me._tlbMain_Button7 = New System.Windows.Forms.ToolStripButton()
        Me.asMain = New System.Windows.Forms.Panel()
        Me.ctrDataExplorer = New eAgentur.ucDataExplorer()
        Me.staMain.SuspendLayout()
        Me.tlbMain.SuspendLayout()
        Me.asMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'staMain
        '
        Me.staMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._staMain_Panel1})
        Me.staMain.Location = New System.Drawing.Point(0, 682)
        Me.staMain.Name = "staMain"
        Me.staMain.Size = New System.Drawing.Size(992, 17)
        Me.staMain.TabIndex = 3
        '
        '_staMain_Panel1
        '
        Me._staMain_Panel1.AutoSize = False
        Me._staMain_Panel1.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me._staMain_Panel1.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me._staMain_Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me._staMain_Panel1.Name = "_staMain_Panel1"
        Me._staMain_Panel1.Size = New System.Drawing.Size(96, 17)
        Me._staMain_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tlbMain
        '
        Me.tlbMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._tlbMain_Button1, Me._tlbMain_Button2, Me._tlbMain_Button3, Me._tlbMain_Button4, Me._tlbMain_Button5, Me._tlbMain_Button6, Me._tlbMain_Button7})
        Me.tlbMain.Location = New System.Drawing.Point(2, 2)
        Me.tlbMain.Name = "tlbMain"
        Me.tlbMain.Size = New System.Drawing.Size(984, 22)
        Me.tlbMain.TabIndex = 1
        '
        '_tlbMain_Button1
        '
        Me._tlbMain_Button1.AutoSize = False
        Me._tlbMain_Button1.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me._tlbMain_Button1.Name = "_tlbMain_Button1"
        Me._tlbMain_Button1.Size = New System.Drawing.Size(24, 22)
        Me._tlbMain_Button1.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me._tlbMain_Button1.ToolTipText = "Fenster schließen"
        '
        '_tlbMain_Button2
        '
        Me._tlbMain_Button2.AutoSize = False
        Me._tlbMain_Button2.Name = "_tlbMain_Button2"
        Me._tlbMain_Button2.Size = New System.Drawing.Size(24, 22)
        '
        '_tlbMain_Button3
        '
        Me._tlbMain_Button3.AutoSize = False
        Me._tlbMain_Button3.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me._tlbMain_Button3.Name = "_tlbMain_Button3"
        Me._tlbMain_Button3.Size = New System.Drawing.Size(24, 22)
        Me._tlbMain_Button3.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me._tlbMain_Button3.ToolTipText = "neuen Prozess anlegen"
        '
        '_tlbMain_Button4
        '
        Me._tlbMain_Button4.AutoSize = False
        Me._tlbMain_Button4.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me._tlbMain_Button4.Name = "_tlbMain_Button4"
        Me._tlbMain_Button4.Size = New System.Drawing.Size(24, 22)
        Me._tlbMain_Button4.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me._tlbMain_Button4.ToolTipText = "neuen Schritt anlegen"
        '
        '_tlbMain_Button5
        '
        Me._tlbMain_Button5.AutoSize = False
        Me._tlbMain_Button5.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me._tlbMain_Button5.Name = "_tlbMain_Button5"
        Me._tlbMain_Button5.Size = New System.Drawing.Size(24, 22)
        Me._tlbMain_Button5.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me._tlbMain_Button5.ToolTipText = "speichern"
        '
        '_tlbMain_Button6
        '
        Me._tlbMain_Button6.AutoSize = False
        Me._tlbMain_Button6.Name = "_tlbMain_Button6"
        Me._tlbMain_Button6.Size = New System.Drawing.Size(24, 22)
        '
        '_tlbMain_Button7
        '
        Me._tlbMain_Button7.AutoSize = False
        Me._tlbMain_Button7.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me._tlbMain_Button7.Name = "_tlbMain_Button7"
        Me._tlbMain_Button7.Size = New System.Drawing.Size(24, 22)
        Me._tlbMain_Button7.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me._tlbMain_Button7.ToolTipText = "Datensatz löschen"
        '
        'asMain
        '
        Me.asMain.AutoSize = True
        Me.asMain.BackColor = System.Drawing.SystemColors.Window
        Me.asMain.Controls.Add(Me.ctrDataExplorer)
        Me.asMain.Location = New System.Drawing.Point(0, 26)
        Me.asMain.Name = "asMain"
        Me.asMain.Size = New System.Drawing.Size(992, 656)
        Me.asMain.TabIndex = 2
        '
        'ctrDataExplorer
        '
        Me.ctrDataExplorer.ActiveTab = Nothing
        Me.ctrDataExplorer.Dirty = False
        Me.ctrDataExplorer.Location = New System.Drawing.Point(1, 1)
        Me.ctrDataExplorer.Name = "ctrDataExplorer"
        Me.ctrDataExplorer.Size = New System.Drawing.Size(984, 648)
        Me.ctrDataExplorer.SplitterPos = 403
        Me.ctrDataExplorer.TabIndex = 4
        '
        'frmFrameProzesse
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(992, 699)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 30)
        Me.Name = "frmFrameProzesse"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.staMain.ResumeLayout(False)
        Me.staMain.PerformLayout()
        Me.tlbMain.ResumeLayout(False)
        Me.tlbMain.PerformLayout()
        Me.asMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
