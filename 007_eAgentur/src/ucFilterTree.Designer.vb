Partial Class ucFilterTree
    Inherits ucManagedControl
    'Control overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If

        'Clean up quicksearch timer
        If moDeferredQuickSearch IsNot Nothing Then
            moDeferredQuickSearch.Dispose()
            moDeferredQuickSearch = Nothing
        End If

        If mctrListView IsNot Nothing Then
            RemoveHandler mctrListView.ItemSelected, AddressOf Me.mctrListView_ItemSelected
        End If

        If moarrDataExplorerConfiguration IsNot Nothing Then
            'Loop over all tabs and reset their DataExplorer
            For Each oTab As ucDataExplorer.TabDefinition In moarrDataExplorerConfiguration.Tabs
                oTab.SetDataExplorer(Nothing)
            Next

            moarrDataExplorerConfiguration.Tabs.Clear()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents btnExpand As ucCustomFormButton

    'Required by the Control Designer
    Private components As System.ComponentModel.Container

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tsFilter = New ucToolStrip()
        Me.txtFilter = New ToolStripTextBoxWithEscapeKey()
        Me.btnFilter = New System.Windows.Forms.ToolStripButton()
        Me.btnSearch = New System.Windows.Forms.ToolStripButton()
        Me.dropFilterMode = New System.Windows.Forms.ToolStripDropDownButton()
        Me.chkExactMatchesOnly = New ucToolstripMenuItem()
        Me.chkFilterMode = New ucToolstripMenuItem()
        Me.chkShowAllSubEntries = New ucToolstripMenuItem()
        Me.chkShowAutoComplete = New ucToolstripMenuItem()
        Me.chkAutoCompleteOnlyCurrentTab = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLevels = New ucToolstripMenuItem()
        Me.btnLevel0 = New ucToolstripMenuItem()
        Me.btnLevel1 = New ucToolstripMenuItem()
        Me.btnLevel2 = New ucToolstripMenuItem()
        Me.btnLevel3 = New ucToolstripMenuItem()
        Me.btnLevel4 = New ucToolstripMenuItem()
        Me.btnLevel5 = New ucToolstripMenuItem()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.AutoCompleteList = New ucSearchPopUp()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.btnExpand = New ucCustomFormButton()
        Me.tsFilter.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsFilter
        '
        Me.tsFilter.BackColor = System.Drawing.SystemColors.Window
        Me.tsFilter.CanOverflow = False
        Me.tsFilter.Dock = System.Windows.Forms.DockStyle.None
        Me.tsFilter.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsFilter.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsFilter.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsFilter.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtFilter, Me.btnFilter, Me.btnSearch, Me.dropFilterMode})
        Me.tsFilter.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.tsFilter.Location = New System.Drawing.Point(0, 0)
        Me.tsFilter.Name = "tsFilter"
        Me.tsFilter.Padding = New System.Windows.Forms.Padding(0)
        Me.tsFilter.Size = New System.Drawing.Size(283, 25)
        Me.tsFilter.TabIndex = 0
        Me.tsFilter.Text = "ToolStrip1"
        '
        'txtFilter
        '
        Me.txtFilter.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFilter.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(220, 25)
        '
        'btnFilter
        '
        Me.btnFilter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFilter.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnFilter.Name = "btnFilter"
        Me.btnFilter.Size = New System.Drawing.Size(23, 22)
        Me.btnFilter.Text = "Suche"
        '
        'btnSearch
        '
        Me.btnSearch.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnSearch.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(23, 22)
        Me.btnSearch.Text = "Suche löschen"
        '
        'dropFilterMode
        '
        Me.dropFilterMode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.dropFilterMode.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.chkExactMatchesOnly, Me.chkFilterMode, Me.chkShowAllSubEntries, Me.chkShowAutoComplete, Me.chkAutoCompleteOnlyCurrentTab, Me.mnuLevels})
        Me.dropFilterMode.ForeColor = System.Drawing.SystemColors.Window
        Me.dropFilterMode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.dropFilterMode.Name = "dropFilterMode"
        Me.dropFilterMode.Size = New System.Drawing.Size(13, 22)
        Me.dropFilterMode.Text = "Suchoptionen"
        '
        'chkExactMatchesOnly
        '
        Me.chkExactMatchesOnly.CheckOnClick = True
        Me.chkExactMatchesOnly.Name = "chkExactMatchesOnly"
        Me.chkExactMatchesOnly.Size = New System.Drawing.Size(319, 22)
        Me.chkExactMatchesOnly.Text = "Nur ganze Begriffe finden"
        '
        'chkFilterMode
        '
        Me.chkFilterMode.CheckOnClick = True
        Me.chkFilterMode.Name = "chkFilterMode"
        Me.chkFilterMode.Size = New System.Drawing.Size(319, 22)
        Me.chkFilterMode.Text = "Nur Begriffe am Wortanfang finden"
        '
        'chkShowAllSubEntries
        '
        Me.chkShowAllSubEntries.CheckOnClick = True
        Me.chkShowAllSubEntries.Name = "chkShowAllSubEntries"
        Me.chkShowAllSubEntries.Size = New System.Drawing.Size(319, 22)
        Me.chkShowAllSubEntries.Visible = False
        '
        'chkShowAutoComplete
        '
        Me.chkShowAutoComplete.CheckOnClick = True
        Me.chkShowAutoComplete.Name = "chkShowAutoComplete"
        Me.chkShowAutoComplete.Size = New System.Drawing.Size(319, 22)
        Me.chkShowAutoComplete.Text = "Vorschlagsliste"
        Me.chkShowAutoComplete.ToolTipText = "Zeigt schon bei der Eingabe eine Vorschlagsliste an"
        Me.chkShowAutoComplete.Visible = False
        '
        'chkAutoCompleteOnlyCurrentTab
        '
        Me.chkAutoCompleteOnlyCurrentTab.CheckOnClick = True
        Me.chkAutoCompleteOnlyCurrentTab.Name = "chkAutoCompleteOnlyCurrentTab"
        Me.chkAutoCompleteOnlyCurrentTab.Size = New System.Drawing.Size(319, 22)
        Me.chkAutoCompleteOnlyCurrentTab.Text = "Vorschlagsliste: Nur im aktuellen Reiter suchen"
        Me.chkAutoCompleteOnlyCurrentTab.ToolTipText = "Nur auf aktuellem Reiter suchen"
        Me.chkAutoCompleteOnlyCurrentTab.Visible = False
        '
        'mnuLevels
        '
        Me.mnuLevels.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnLevel0, Me.btnLevel1, Me.btnLevel2, Me.btnLevel3, Me.btnLevel4, Me.btnLevel5})
        Me.mnuLevels.Name = "mnuLevels"
        Me.mnuLevels.Size = New System.Drawing.Size(319, 22)
        Me.mnuLevels.Text = "Angezeigte Ebenen"
        '
        'btnLevel0
        '
        Me.btnLevel0.Name = "btnLevel0"
        Me.btnLevel0.Size = New System.Drawing.Size(160, 22)
        Me.btnLevel0.Text = "Nur erste Ebene"
        '
        'btnLevel1
        '
        Me.btnLevel1.Name = "btnLevel1"
        Me.btnLevel1.Size = New System.Drawing.Size(160, 22)
        Me.btnLevel1.Text = "Bis zweite Ebene"
        '
        'btnLevel2
        '
        Me.btnLevel2.Name = "btnLevel2"
        Me.btnLevel2.Size = New System.Drawing.Size(160, 22)
        Me.btnLevel2.Text = "Bis dritte Ebene"
        '
        'btnLevel3
        '
        Me.btnLevel3.Name = "btnLevel3"
        Me.btnLevel3.Size = New System.Drawing.Size(160, 22)
        Me.btnLevel3.Text = "Bis vierte Ebene"
        '
        'btnLevel4
        '
        Me.btnLevel4.Name = "btnLevel4"
        Me.btnLevel4.Size = New System.Drawing.Size(160, 22)
        Me.btnLevel4.Text = "Bis fünfte Ebene"
        '
        'btnLevel5
        '
        Me.btnLevel5.Name = "btnLevel5"
        Me.btnLevel5.Size = New System.Drawing.Size(160, 22)
        Me.btnLevel5.Text = "Alle Ebenen"
        '
        'pnlMain
        '
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 31)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(580, 579)
        Me.pnlMain.TabIndex = 14
        '
        'AutoCompleteList
        '
        Me.AutoCompleteList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.AutoCompleteList.FullRowSelect = True
        Me.AutoCompleteList.GroupByField = False
        Me.AutoCompleteList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.AutoCompleteList.HideSelection = False
        Me.AutoCompleteList.HoverSelection = True
        Me.AutoCompleteList.Location = New System.Drawing.Point(0, 30)
        Me.AutoCompleteList.Margin = New System.Windows.Forms.Padding(0)
        Me.AutoCompleteList.MultiSelect = False
        Me.AutoCompleteList.Name = "AutoCompleteList"
        Me.AutoCompleteList.ShowItemToolTips = True
        Me.AutoCompleteList.Size = New System.Drawing.Size(346, 376)
        Me.AutoCompleteList.TabIndex = 0
        Me.AutoCompleteList.TextBox = Nothing
        Me.AutoCompleteList.UseCompatibleStateImageBehavior = False
        Me.AutoCompleteList.View = System.Windows.Forms.View.Details
        Me.AutoCompleteList.Visible = False
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.SystemColors.Window
        Me.pnlTop.Controls.Add(Me.tsFilter)
        Me.pnlTop.Controls.Add(Me.btnExpand)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlTop.Size = New System.Drawing.Size(580, 31)
        Me.pnlTop.TabIndex = 13
        '
        'btnExpand
        '
        Me.btnExpand.BackColor = System.Drawing.Color.Transparent
        Me.btnExpand.ControlName = "btnExpand"
        Me.btnExpand.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnExpand.Enabled = False
        Me.btnExpand.FlatAppearance.BorderSize = 0
        Me.btnExpand.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnExpand.Location = New System.Drawing.Point(549, 0)
        Me.btnExpand.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.btnExpand.MinimumSize = New System.Drawing.Size(31, 31)
        Me.btnExpand.Name = "btnExpand"
        Me.btnExpand.Size = New System.Drawing.Size(31, 31)
        Me.btnExpand.TabIndex = 1
        Me.btnExpand.ToolTipText = "FilterTree verstecken"
        Me.btnExpand.UseVisualStyleBackColor = False
        Me.btnExpand.Visible = False
        '
        'ucFilterTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AutoCompleteList)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "ucFilterTree"
        Me.Size = New System.Drawing.Size(580, 610)
        Me.tsFilter.ResumeLayout(False)
        Me.tsFilter.PerformLayout()
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tsFilter As ucToolStrip
    Friend WithEvents txtFilter As ToolStripTextBoxWithEscapeKey
    Friend WithEvents btnFilter As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSearch As System.Windows.Forms.ToolStripButton
    Friend WithEvents dropFilterMode As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents chkFilterMode As ucToolstripMenuItem
    Public WithEvents pnlMain As System.Windows.Forms.Panel
    Public WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents chkExactMatchesOnly As ucToolstripMenuItem
    Friend WithEvents chkShowAllSubEntries As ucToolstripMenuItem
    Friend WithEvents chkShowAutoComplete As ucToolstripMenuItem
    Friend WithEvents chkAutoCompleteOnlyCurrentTab As ToolStripMenuItem
    Friend WithEvents mnuLevels As ucToolstripMenuItem
    Friend WithEvents btnLevel0 As ucToolstripMenuItem
    Friend WithEvents btnLevel1 As ucToolstripMenuItem
    Friend WithEvents btnLevel2 As ucToolstripMenuItem
    Friend WithEvents btnLevel3 As ucToolstripMenuItem
    Friend WithEvents btnLevel4 As ucToolstripMenuItem
    Friend WithEvents btnLevel5 As ucToolstripMenuItem
    Friend WithEvents AutoCompleteList As ucSearchPopUp

End Class
