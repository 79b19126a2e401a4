<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrintPreview
    Inherits frmManagedForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents StatusBar1_Panel1 As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents StatusBar1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ctlWinWord As ucWinWord
    Friend WithEvents ctlWinWord2007Preview As ucWinWord2007Preview
    Friend WithEvents ctlMhtml As ucMHTML
    Friend WithEvents ctlQuery As ucDataGridView
    Friend WithEvents ctlPdfViewer As ucPdfViewer
    Friend ctlSimpleRtfOrDocDummyViewer As ucSimpeRtfOrDocXViewerDummyViewer
    Friend ctlA2AViewer As ucSimpeRtfOrDocXViewerDummyViewer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrintPreview))
        Me.StatusBar1 = New System.Windows.Forms.StatusStrip()
        Me.StatusBar1_Panel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btnReportEdit = New System.Windows.Forms.ToolStripButton()
        Me.btnReportShow = New System.Windows.Forms.ToolStripButton()
        Me.cboPrinters = New System.Windows.Forms.ToolStripComboBox()
        Me.btnPrintReport = New System.Windows.Forms.ToolStripButton()
        Me.btnArchiveReport = New System.Windows.Forms.ToolStripButton()
        Me.btnReportFavourite = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripContainer = New System.Windows.Forms.ToolStripContainer()
        Me.pnlFilterFieldIDs = New System.Windows.Forms.Panel()
        Me.LabelProduktauswahl = New System.Windows.Forms.Label()
        Me.cbProdukt = New eAgentur.ucCustomFormComboBox()
        Me.lblFilterFieldId1 = New System.Windows.Forms.Label()
        Me.ucSearchBoxFilterFieldId1 = New eAgentur.ucSearchBox()
        Me.chkFilterFieldId1 = New eAgentur.ucCustomFormCheckBox()
        Me.pnlViewer = New System.Windows.Forms.Panel()
        Me.tsMenu = New eAgentur.ucToolStrip()
        Me.cbReportGroups = New System.Windows.Forms.ToolStripComboBox()
        Me.SearchBoxContainer = New eAgentur.ucSearchBox.ucSearchBoxForToolbar()
        Me.btnShowWithStationary = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnShowFilterFieldIDs = New System.Windows.Forms.ToolStripButton()
        Me.ctlInfoToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ctlWarningToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusBar1.SuspendLayout()
        Me.ToolStripContainer.BottomToolStripPanel.SuspendLayout()
        Me.ToolStripContainer.ContentPanel.SuspendLayout()
        Me.ToolStripContainer.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer.SuspendLayout()
        Me.pnlFilterFieldIDs.SuspendLayout()
        Me.tsMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusBar1
        '
        Me.StatusBar1.Dock = System.Windows.Forms.DockStyle.None
        Me.StatusBar1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusBar1_Panel1})
        Me.StatusBar1.Location = New System.Drawing.Point(0, 0)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.Size = New System.Drawing.Size(1101, 22)
        Me.StatusBar1.TabIndex = 7
        '
        'StatusBar1_Panel1
        '
        Me.StatusBar1_Panel1.AutoSize = False
        Me.StatusBar1_Panel1.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.StatusBar1_Panel1.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.StatusBar1_Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.StatusBar1_Panel1.Name = "StatusBar1_Panel1"
        Me.StatusBar1_Panel1.Size = New System.Drawing.Size(96, 22)
        Me.StatusBar1_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnReportEdit
        '
        Me.btnReportEdit.Name = "btnReportEdit"
        Me.btnReportEdit.Size = New System.Drawing.Size(23, 22)
        Me.btnReportEdit.Tag = "mnuReportEdit"
        Me.btnReportEdit.ToolTipText = "Bericht bearbeiten"
        '
        'btnReportShow
        '
        Me.btnReportShow.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnReportShow.Name = "btnReportShow"
        Me.btnReportShow.Size = New System.Drawing.Size(23, 22)
        Me.btnReportShow.Text = "Druckvorschau / Seitenansicht"
        '
        'cboPrinters
        '
        Me.cboPrinters.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cboPrinters.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cboPrinters.DropDownHeight = 250
        Me.cboPrinters.IntegralHeight = False
        Me.cboPrinters.MaxDropDownItems = 15
        Me.cboPrinters.MergeAction = System.Windows.Forms.MergeAction.MatchOnly
        Me.cboPrinters.Name = "cboPrinters"
        Me.cboPrinters.Size = New System.Drawing.Size(400, 25)
        Me.cboPrinters.Sorted = True
        '
        'btnPrintReport
        '
        Me.btnPrintReport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPrintReport.Name = "btnPrintReport"
        Me.btnPrintReport.Size = New System.Drawing.Size(23, 22)
        Me.btnPrintReport.Text = "Bericht in Datei exportieren oder drucken"
        '
        'btnArchiveReport
        '
        Me.btnArchiveReport.CheckOnClick = True
        Me.btnArchiveReport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnArchiveReport.Name = "btnArchiveReport"
        Me.btnArchiveReport.Size = New System.Drawing.Size(23, 22)
        Me.btnArchiveReport.Text = "Dokumente archivieren ein/aus"
        '
        'btnReportFavourite
        '
        Me.btnReportFavourite.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnReportFavourite.Name = "btnReportFavourite"
        Me.btnReportFavourite.Size = New System.Drawing.Size(23, 22)
        Me.btnReportFavourite.Text = "Berichtsfavorit"
        '
        'ToolStripContainer
        '
        '
        'ToolStripContainer.BottomToolStripPanel
        '
        Me.ToolStripContainer.BottomToolStripPanel.Controls.Add(Me.StatusBar1)
        '
        'ToolStripContainer.ContentPanel
        '
        Me.ToolStripContainer.ContentPanel.Controls.Add(Me.pnlFilterFieldIDs)
        Me.ToolStripContainer.ContentPanel.Controls.Add(Me.pnlViewer)
        Me.ToolStripContainer.ContentPanel.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ToolStripContainer.ContentPanel.Size = New System.Drawing.Size(1101, 667)
        Me.ToolStripContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ToolStripContainer.Name = "ToolStripContainer"
        Me.ToolStripContainer.Size = New System.Drawing.Size(1101, 714)
        Me.ToolStripContainer.TabIndex = 1
        Me.ToolStripContainer.Text = "ToolStripContainer1"
        '
        'ToolStripContainer.TopToolStripPanel
        '
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.tsMenu)
        '
        'pnlFilterFieldIDs
        '
        Me.pnlFilterFieldIDs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlFilterFieldIDs.Controls.Add(Me.LabelProduktauswahl)
        Me.pnlFilterFieldIDs.Controls.Add(Me.cbProdukt)
        Me.pnlFilterFieldIDs.Controls.Add(Me.lblFilterFieldId1)
        Me.pnlFilterFieldIDs.Controls.Add(Me.ucSearchBoxFilterFieldId1)
        Me.pnlFilterFieldIDs.Controls.Add(Me.chkFilterFieldId1)
        Me.pnlFilterFieldIDs.Location = New System.Drawing.Point(4, 3)
        Me.pnlFilterFieldIDs.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.pnlFilterFieldIDs.Name = "pnlFilterFieldIDs"
        Me.pnlFilterFieldIDs.Size = New System.Drawing.Size(1094, 31)
        Me.pnlFilterFieldIDs.TabIndex = 0
        Me.pnlFilterFieldIDs.Tag = "pnlReportPreviewFilterFieldIDs"
        Me.pnlFilterFieldIDs.Visible = False
        '
        'LabelProduktauswahl
        '
        Me.LabelProduktauswahl.AutoSize = True
        Me.LabelProduktauswahl.Location = New System.Drawing.Point(391, 8)
        Me.LabelProduktauswahl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LabelProduktauswahl.Name = "LabelProduktauswahl"
        Me.LabelProduktauswahl.Size = New System.Drawing.Size(52, 15)
        Me.LabelProduktauswahl.TabIndex = 4
        Me.LabelProduktauswahl.Text = "Produkt:"
        '
        'cbProdukt
        '
        Me.cbProdukt.CategoryControlName = Nothing
        Me.cbProdukt.CategoryFilterFieldID = Nothing
        Me.cbProdukt.EditEntriesDelegate = Nothing
        Me.cbProdukt.ItemHeight = 19
        Me.cbProdukt.Location = New System.Drawing.Point(453, 3)
        Me.cbProdukt.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbProdukt.MaxDropDownItems = 30
        Me.cbProdukt.Name = "cbProdukt"
        Me.cbProdukt.ShowAllColumnsInTextbox = False
        Me.cbProdukt.Size = New System.Drawing.Size(216, 25)
        Me.cbProdukt.TabIndex = 3
        Me.cbProdukt.Tag = "list,21999,21999"
        Me.cbProdukt.UnselectEnabled = False
        Me.cbProdukt.ValidatorErrorMessage = Nothing
        Me.cbProdukt.ValidatorRegEx = Nothing
        Me.cbProdukt.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'lblFilterFieldId1
        '
        Me.lblFilterFieldId1.AutoSize = True
        Me.lblFilterFieldId1.Location = New System.Drawing.Point(4, 7)
        Me.lblFilterFieldId1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFilterFieldId1.Name = "lblFilterFieldId1"
        Me.lblFilterFieldId1.Size = New System.Drawing.Size(37, 15)
        Me.lblFilterFieldId1.TabIndex = 2
        Me.lblFilterFieldId1.Text = "00000"
        '
        'ucSearchBoxFilterFieldId1
        '
        Me.ucSearchBoxFilterFieldId1.Alignment = HorizontalAlignment.Left
        Me.ucSearchBoxFilterFieldId1.CategoryControlName = Nothing
        Me.ucSearchBoxFilterFieldId1.CategoryFilterFieldID = Nothing
        Me.ucSearchBoxFilterFieldId1.ControlName = Nothing
        Me.ucSearchBoxFilterFieldId1.Data = Nothing
        Me.ucSearchBoxFilterFieldId1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ucSearchBoxFilterFieldId1.GroupByField = False
        Me.ucSearchBoxFilterFieldId1.Location = New System.Drawing.Point(54, 3)
        Me.ucSearchBoxFilterFieldId1.Margin = New System.Windows.Forms.Padding(0)
        Me.ucSearchBoxFilterFieldId1.MaxDropDownItems = 20
        Me.ucSearchBoxFilterFieldId1.MouseHovering = False
        Me.ucSearchBoxFilterFieldId1.Name = "ucSearchBoxFilterFieldId1"
        Me.ucSearchBoxFilterFieldId1.SelectedKey = Nothing
        Me.ucSearchBoxFilterFieldId1.Size = New System.Drawing.Size(198, 22)
        Me.ucSearchBoxFilterFieldId1.TabIndex = 1
        Me.ucSearchBoxFilterFieldId1.UnselectEnabled = False
        Me.ucSearchBoxFilterFieldId1.ValidatorErrorMessage = Nothing
        Me.ucSearchBoxFilterFieldId1.ValidatorRegEx = Nothing
        Me.ucSearchBoxFilterFieldId1.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'chkFilterFieldId1
        '
        Me.chkFilterFieldId1.AutoSize = True
        Me.chkFilterFieldId1.Caption = "Default"
        Me.chkFilterFieldId1.Checked = True
        Me.chkFilterFieldId1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFilterFieldId1.ControlName = Nothing
        Me.chkFilterFieldId1.Data = CType(True, Object)
        Me.chkFilterFieldId1.Location = New System.Drawing.Point(259, 6)
        Me.chkFilterFieldId1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkFilterFieldId1.Name = "chkFilterFieldId1"
        Me.chkFilterFieldId1.Size = New System.Drawing.Size(64, 19)
        Me.chkFilterFieldId1.TabIndex = 0
        Me.chkFilterFieldId1.Text = "Default"
        Me.chkFilterFieldId1.UseVisualStyleBackColor = True
        Me.chkFilterFieldId1.Value = True
        '
        'pnlViewer
        '
        Me.pnlViewer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlViewer.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.pnlViewer.Location = New System.Drawing.Point(0, 33)
        Me.pnlViewer.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.pnlViewer.Name = "pnlViewer"
        Me.pnlViewer.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.pnlViewer.Size = New System.Drawing.Size(1101, 634)
        Me.pnlViewer.TabIndex = 0
        '
        'tsMenu
        '
        Me.tsMenu.BackColor = System.Drawing.Color.White
        Me.tsMenu.CanOverflow = False
        Me.tsMenu.Dock = System.Windows.Forms.DockStyle.None
        Me.tsMenu.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbReportGroups, Me.SearchBoxContainer, Me.btnReportShow, Me.btnShowWithStationary, Me.cboPrinters, Me.btnPrintReport, Me.btnArchiveReport, Me.ToolStripSeparator1, Me.btnReportEdit, Me.btnReportFavourite, Me.btnShowFilterFieldIDs})
        Me.tsMenu.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.tsMenu.Location = New System.Drawing.Point(3, 0)
        Me.tsMenu.Name = "tsMenu"
        Me.tsMenu.Size = New System.Drawing.Size(1021, 25)
        Me.tsMenu.TabIndex = 0
        Me.tsMenu.Text = "ToolStrip1"
        '
        'cbReportGroups
        '
        Me.cbReportGroups.Name = "cbReportGroups"
        Me.cbReportGroups.Size = New System.Drawing.Size(200, 25)
        '
        'SearchBoxContainer
        '
        Me.SearchBoxContainer.AccessibleName = "SearchBoxContainer"
        Me.SearchBoxContainer.AutoSize = False
        Me.SearchBoxContainer.Checked = False
        Me.SearchBoxContainer.Data = Nothing
        Me.SearchBoxContainer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SearchBoxContainer.ForeColor = System.Drawing.SystemColors.WindowText
        Me.SearchBoxContainer.Name = "SearchBoxContainer"
        Me.SearchBoxContainer.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.SearchBoxContainer.Size = New System.Drawing.Size(216, 20)
        Me.SearchBoxContainer.Tag = "list,90000,90001,97000|listfilter,97800,0+90801,!11|listtooltip,90809|listsort,90" &
    "001"
        '
        'btnShowWithStationary
        '
        Me.btnShowWithStationary.CheckOnClick = True
        Me.btnShowWithStationary.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnShowWithStationary.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnShowWithStationary.Name = "btnShowWithStationary"
        Me.btnShowWithStationary.Size = New System.Drawing.Size(23, 22)
        Me.btnShowWithStationary.Text = "Mit Briefpapier anzeigen"
        Me.btnShowWithStationary.ToolTipText = "Mit Briefpapier anzeigen (PDF Vorschau)"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'btnShowFilterFieldIDs
        '
        Me.btnShowFilterFieldIDs.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnShowFilterFieldIDs.Name = "btnShowFilterFieldIDs"
        Me.btnShowFilterFieldIDs.Size = New System.Drawing.Size(23, 22)
        Me.btnShowFilterFieldIDs.Tag = "PreviewShowFilterFieldIDsPanel"
        Me.btnShowFilterFieldIDs.Text = "FFIDs"
        '
        'ctlInfoToolTip
        '
        Me.ctlInfoToolTip.AutoPopDelay = 10000
        Me.ctlInfoToolTip.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.ctlInfoToolTip.InitialDelay = 500
        Me.ctlInfoToolTip.OwnerDraw = True
        Me.ctlInfoToolTip.ReshowDelay = 100
        '
        'ctlWarningToolTip
        '
        Me.ctlWarningToolTip.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ctlWarningToolTip.ForeColor = System.Drawing.Color.Black
        Me.ctlWarningToolTip.IsBalloon = True
        Me.ctlWarningToolTip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Warning
        '
        'frmPrintPreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1101, 714)
        Me.Controls.Add(Me.ToolStripContainer)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "frmPrintPreview"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StatusBar1.ResumeLayout(False)
        Me.StatusBar1.PerformLayout()
        Me.ToolStripContainer.BottomToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer.BottomToolStripPanel.PerformLayout()
        Me.ToolStripContainer.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer.ResumeLayout(False)
        Me.ToolStripContainer.PerformLayout()
        Me.pnlFilterFieldIDs.ResumeLayout(False)
        Me.pnlFilterFieldIDs.PerformLayout()
        Me.tsMenu.ResumeLayout(False)
        Me.tsMenu.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tsMenu As eAgentur.ucToolStrip
    Friend WithEvents btnReportShow As System.Windows.Forms.ToolStripButton
    Friend WithEvents cboPrinters As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents btnPrintReport As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnArchiveReport As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnReportFavourite As System.Windows.Forms.ToolStripButton
    Public WithEvents btnReportEdit As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripContainer As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pnlViewer As System.Windows.Forms.Panel
    Friend WithEvents SearchBoxContainer As eAgentur.ucSearchBox.ucSearchBoxForToolbar
    Friend WithEvents cbReportGroups As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ctlInfoToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents pnlFilterFieldIDs As System.Windows.Forms.Panel
    Friend WithEvents lblFilterFieldId1 As System.Windows.Forms.Label
    Friend WithEvents ucSearchBoxFilterFieldId1 As ucSearchBox
    Friend WithEvents chkFilterFieldId1 As ucCustomFormCheckBox
    Friend WithEvents btnShowFilterFieldIDs As System.Windows.Forms.ToolStripButton
    Friend WithEvents LabelProduktauswahl As System.Windows.Forms.Label
    Friend WithEvents cbProdukt As ucCustomFormComboBox
    Friend WithEvents ctlWarningToolTip As ToolTip
    Friend WithEvents btnShowWithStationary As ToolStripButton
End Class
