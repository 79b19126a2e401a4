' Provides a search-and-filter tree: a toolbar text box and option check boxes drive a hosted
' ucListView whose multi-level query InitTree builds from TabLevel definitions, and this control
' re-raises the list view's selection changes as its own events. InitTree must run first, because
' it creates mctrListView, sets each level's table, join and sort, restores the option states from
' the registry and sets mbInitialized, which most public members check before touching the list.
' Typing starts a debounce timer that filters an autocomplete popup;
' GenerateSearchPopupAutoCompleteSql builds that popup's UNION ALL SQL from every permitted tab's
' levels. Enter, the filter button or an option change runs FilterItems, which sets the match
' mode, view mode and record limit, then requeries and announces the resulting selection once.
Imports eAgentur.Common
Imports eAgentur.Fachlich
Imports eAgentur.Net.Controls
Imports eAgentur.Net.Tools
Imports mimevel
Imports mimevel.res
Imports mimevel.res.res
''' <summary>
''' Builds on ucManagedControl, whose DataBlock is passed to the list view, used to resolve selected
''' rows and used to parse where clauses for the quick search.
''' </summary>
Public Class ucFilterTree
    Inherits ucManagedControl

    ''' <summary>
    ''' Makes OnLoad run mdLocalizer.TranslateControl only once per instance. Because the field is
    ''' public, a caller can set it to True beforehand to skip translation.
    ''' </summary>
    Public bTranslated As Boolean = False

    ''' <summary>
    ''' Upper bound for the level menu: InitTree clamps nMaxLevel to this, so deeper levels get no
    ''' menu entry of their own and are covered only by the expand-all entry.
    ''' </summary>
    Private Const MaxFilterLevel As Integer = 5
    ''' <summary>
    ''' A tool strip text box that lets KeyDown handlers see Escape and can take focus by itself
    ''' when it becomes visible.
    ''' </summary>
    Public Class ToolStripTextBoxWithEscapeKey
        Inherits ToolStripTextBox

        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            If (keyData = Keys.Escape) Then
                ' Escape is handed to OnKeyDown before the dialog-key processing, so KeyDown
                ' subscribers get it. The base call still runs afterwards and its result is
                ' returned unchanged.
                Me.OnKeyDown(New KeyEventArgs(keyData))
            End If
            Return MyBase.ProcessDialogKey(keyData)
        End Function

        Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
            MyBase.OnVisibleChanged(e)

            ' Focus is taken only while the box is visible and only when SetInitialFocus has not
            ' been turned off.
            If Visible AndAlso SetInitialFocus Then
                SetToolStripTextBoxFocusOnce(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Has an event-handler signature so it can also be attached to events. It casts sender to
        ''' ToolStripTextBox, so any other sender type fails with InvalidCastException.
        ''' </summary>
        Friend Shared Sub SetToolStripTextBoxFocusOnce(ByVal sender As Object, ByVal e As EventArgs)
            If (CType(sender, ToolStripTextBox).Visible) Then
                CType(sender, ToolStripTextBox).Focus()
            End If
        End Sub


        <ComponentModel.DefaultValue(True)> _
        Public Property SetInitialFocus As Boolean = True
    End Class
    ''' <summary>
    ''' Both constructors call this after InitializeComponent, because the buttons it sets images on
    ''' are created there.
    ''' </summary>
    Public Sub InitializeImages()
        btnFilter.Image = res.Instances.Image("filter_24")
        btnSearch.Image = res.Instances.Image("unfilter_24")
        dropFilterMode.Image = res.Instances.Image("filter_options_24")
    End Sub

    Public Sub New()
        ' Set before InitializeComponent, and set to 100 when no DBProps are loaded. InitTree
        ' later uses this value as the list query's MaxRecords, and the long-query prompt in
        ' FilterItems offers it as the "first N records" limit.
        Me.InitialSearchCount = If(mdGlobals.Settings.DBProps Is Nothing, 100, mdGlobals.Settings.DBProps.TreeInitialItemCount.Value)
        InitializeComponent()
        InitializeImages()
        ' Initialized is separate from mbInitialized. Only a successful InitTree sets
        ' mbInitialized.
        Me.Initialized = True

    End Sub

    ''' <summary>
    ''' Unlike the parameterless constructor, this one shows and enables btnExpand. OnResize checks
    ''' that flag when it computes the filter box width.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        Me.InitialSearchCount = If(mdGlobals.Settings.DBProps Is Nothing, 100, mdGlobals.Settings.DBProps.TreeInitialItemCount.Value)
        InitializeComponent()
        InitializeImages()
        Me.Initialized = True
        btnExpand.Visible = True
        btnExpand.Enabled = True

    End Sub

    ''' <summary>
    ''' Stays Nothing until InitTree creates it. CheckedRows, CheckedIdentifiers, InitFilterPopup,
    ''' FirstItem and RowCount use it without a check, so they need InitTree to have run.
    ''' </summary>
    Private WithEvents mctrListView As ucListView

    Public Event ItemDeSelecting(ByVal Sender As ucFilterTree, ByVal e As clRowIdentifier)
    ''' <summary>
    ''' bFinalUpdate is passed through from the list view. The Enabled setter and FilterItems raise
    ''' this event with True.
    ''' </summary>
    Public Event ItemSelected(ByVal Sender As ucFilterTree, ByVal e As clRowIdentifier, ByVal bFinalUpdate As Boolean)
    Public Event ItemDoubleClick(ByVal sender As ucFilterTree, ByVal e As clRowIdentifier)
    Public Event ForeignItemSelected(ByVal sender As ucFilterTree, ByVal e As clRowIdentifier)
    Public Event TextBoxGotFocus(ByVal Sender As ucFilterTree, ByVal e As System.EventArgs)
    Public Event TextBoxLostFocus(ByVal Sender As ucFilterTree, ByVal e As System.EventArgs)
    Public Event Expand(ByVal bExpand As Boolean)

    ''' <summary>
    ''' Base registry key. InitTree may extend it with the main table ID. The bare name stores the
    ''' starts-with state, and the suffixes "1", "2", "4" and "8" store exact-match,
    ''' show-all-sub-entries, autocomplete and current-tab-only. For a main table "AB" the
    ''' exact-match key becomes "FilterMode_AB_1".
    ''' </summary>
    Private mstrSettingName As String = "FilterMode"
    ''' <summary>
    ''' Set only at the end of a successful InitTree. Until then the check-box handlers exit at
    ''' once, so restoring their states inside InitTree neither writes the registry nor starts a
    ''' search.
    ''' </summary>
    Private mbInitialized As Boolean = False

    ''' <summary>
    ''' Kept by InitTree so the autocomplete SQL can be rebuilt later from the same tabs whenever an
    ''' option or the active tab changes.
    ''' </summary>
    Private moarrDataExplorerConfiguration As ucDataExplorer.Configuration = Nothing

    Public Overloads Property Enabled As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
            ' Only a transition to True with a current row re-raises ItemSelected as a final
            ' update. Disabling raises nothing.
            If value AndAlso mctrListView.CurrentRow IsNot Nothing Then
                RaiseEvent ItemSelected(Me, mctrListView.CurrentRow, True)
            End If
        End Set
    End Property

    Private _InitialSearchCount As Integer
    Public Property InitialSearchCount As Integer
        Get
            Return _InitialSearchCount
        End Get
        Set(ByVal value As Integer)
            _InitialSearchCount = value
        End Set
    End Property


    ''' <summary>
    ''' Before InitTree the getter reports False and a value assigned to the setter is dropped,
    ''' because there is no list view to hold it yet.
    ''' </summary>
    <ComponentModel.DefaultValue(False)> _
    Public Property CheckBoxes As Boolean
        Get
            If mctrListView Is Nothing Then
                Return False
            End If
            Return mctrListView.CheckBoxes
        End Get
        Set(ByVal value As Boolean)
            If mctrListView IsNot Nothing Then
                mctrListView.CheckBoxes = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes straight through to the list view for the given table ID.
    ''' </summary>
    Public Function CheckedRows(ByVal strTableId As String) As List(Of clRowData)
        Return mctrListView.CheckedRows(strTableId)
    End Function

    Public Function CheckedIdentifiers(ByVal strTableId As String) As List(Of clRowIdentifier)
        Return mctrListView.CheckedIdentifiers(strTableId)
    End Function

    Public Property Expanded As Boolean
        Get
            ' The getter always returns True, so the setter raises Expand only when False is
            ' assigned.
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value <> Me.Expanded Then
                RaiseEvent Expand(value)
            End If
        End Set
    End Property

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Translation runs once per instance. The chevron image is reassigned on every load.
        If Not bTranslated Then
            mdLocalizer.TranslateControl(Me)
            bTranslated = True
        End If
        btnExpand.Image = res.Instances.Image("chevronleft_16")
    End Sub

    Public Sub InitFilterPopup(strKeyField As String, strFieldID As String, strFilterField As String)
        mctrListView.InitFilterPopup(strKeyField, strFieldID, strFilterField)
    End Sub

    ''' <summary>
    ''' Convenience overload for one table per level. It wraps each level into a one-element array,
    ''' so {A, B} becomes {{A}, {B}}, and then calls the jagged overload.
    ''' </summary>
    Public Sub InitTree(ByVal arrLevels() As ucDataExplorer.TabLevel, _
                        ByVal arrTabs As ucDataExplorer.Configuration, _
                        ByVal oRowStyler As ucDataGridView.RowStylerDelegate, _
                        Optional ByVal bInitialFill As Boolean = True)

        Dim arrNewLevels As ucDataExplorer.TabLevel()()
        ReDim arrNewLevels(arrLevels.Length - 1)
        Dim i As Integer
        For i = 0 To arrLevels.Length - 1
            arrNewLevels(i) = New ucDataExplorer.TabLevel() {arrLevels(i)}
        Next
        InitTree(arrNewLevels, arrTabs, oRowStyler, bInitialFill)
    End Sub

    ''' <summary>
    ''' Builds the list view and its query level by level. arrLevels(0)(0) must be present, while
    ''' deeper sub-level entries may be Nothing. Any exception is caught before the end, which
    ''' leaves mbInitialized unset, so the guarded members keep returning early.
    ''' </summary>
    Public Sub InitTree(ByVal arrLevels As ucDataExplorer.TabLevel()(), _
                        ByVal arrTabs As ucDataExplorer.Configuration, _
                        ByVal oRowStyler As ucDataGridView.RowStylerDelegate, _
                        Optional ByVal bInitialFill As Boolean = True)
        Dim ctrListView As ucListView = Nothing

        Try

            ' With the dummy main table, the method returns before any list view exists.
            ' mctrListView stays Nothing and mbInitialized stays False.
            If arrLevels(0)(0).GetTable() Is mdFieldmap.DummyTable Then Return
            Dim arrSearchFields As New List(Of String)

            ' Each call creates a new list view and loads it into pnlMain as a sub-control.
            mctrListView = New ucListView(DataBlock)

            mctrListView.RowStyler = oRowStyler

            mctrListView.LoadAsSubControl(pnlMain, True)

            ctrListView = mctrListView
            With ctrListView
                ' These jagged arrays run parallel to arrLevels. A Nothing entry yields an empty
                ' field list, an empty icon name or a Nothing filter, so the indices stay aligned
                ' with the query levels.
                .ShownFields = (From l In arrLevels Select (From oSame In l Select If(oSame Is Nothing, New String() {}, oSame.Fields)).ToArray()).ToArray()
                .IconNames = mdTools.Coalesce((From l In arrLevels Select (From oSame In l Select If(oSame IsNot Nothing, oSame.Icon, "")).ToArray()).ToArray(), New String()() {})

                .StaticFilters = (From l In arrLevels Select (From oSame In l Select If(oSame Is Nothing, Nothing, oSame.StaticFilter)).ToArray()).ToArray()
                .AdditionalJoinConditions = (From l In arrLevels Select (From oSame In l Select If(oSame Is Nothing, Nothing, oSame.AdditionalJoinCondition)).ToArray()).ToArray()
                .FieldHeaders = (From l In arrLevels Select (From oSame In l Select If(oSame Is Nothing, Nothing, oSame.FieldHeaders)).ToArray()).ToArray()

                ' The first fill is capped at InitialSearchCount. FilterItems raises the cap to
                ' MaxSearchCount for explicit searches.
                .Query.MaxRecords = Me.InitialSearchCount

                For nLevel As Integer = 0 To arrLevels.GetUpperBound(0)
                    Dim arrTTTs As ucDataExplorer.TabLevel() = arrLevels(nLevel)
                    For nSubLevel As Integer = 0 To arrTTTs.GetUpperBound(0)
                        Dim oTTT As ucDataExplorer.TabLevel = arrTTTs(nSubLevel)

                        ' An entry without a table gets no query slot, sort entry or icon, but its
                        ' position in the parallel arrays above is kept.
                        If oTTT IsNot Nothing AndAlso oTTT.GetTable() IsNot Nothing Then
                            ' Runs before GetLevel(nLevel)(nSubLevel) is indexed on the following
                            ' lines.
                            .Query.CheckSubLevel(nLevel, nSubLevel)
                            .Query.GetLevel(nLevel)(nSubLevel).Table = oTTT.GetTable()
                            .Query.GetLevel(nLevel)(nSubLevel).Join = oTTT.Join

                            If Not oTTT.SearchFields Is Nothing Then
                                ' Search fields go into this level's query and also into the
                                ' combined list handed to the list view, duplicates included.
                                .Query.GetLevel(nLevel)(nSubLevel).SearchFields = New clSQLQueryNew.clFieldList(oTTT.SearchFields)
                                arrSearchFields.AddRange(oTTT.SearchFields)
                            End If

                            If Not oTTT.LinkTable Is Nothing Then
                                ' With a link table, LinkJoin joins the link table to the parent
                                ' level's table, and Join is then re-derived from this table to
                                ' the link table, replacing oTTT.Join. The parent entry is index 0
                                ' if the parent level has a single entry or this is level 1;
                                ' otherwise it is the same sub-index. Example: at level 2,
                                ' sub-level 1, with two parent entries, the parent is
                                ' arrLevels(1)(1).
                                .Query.GetLevel(nLevel)(nSubLevel).LinkJoin = mdGlobals.TableMap.GetEntryOrDefault(oTTT.LinkTable).GetRelevantJoin(arrLevels(nLevel - 1)(If(arrLevels(nLevel - 1).Length = 1, 0, If(nLevel = 1, 0, nSubLevel))).GetTable)
                                .Query.GetLevel(nLevel)(nSubLevel).Join = .Query.GetLevel(nLevel)(nSubLevel).Table.GetRelevantJoin(mdGlobals.TableMap.GetEntryOrDefault(oTTT.LinkTable), True)
                            ' Without a link table, an explicit Join is kept. A join is derived
                            ' only when none is given and the level is below 0, using the same
                            ' parent choice as above.
                            ElseIf .Query.GetLevel(nLevel)(nSubLevel).Join Is Nothing AndAlso nLevel > 0 Then
                                .Query.GetLevel(nLevel)(nSubLevel).Join = .Query.GetLevel(nLevel)(nSubLevel).Table.GetRelevantJoin(arrLevels(nLevel - 1)(If(arrLevels(nLevel - 1).Length = 1, 0, If(nLevel = 1, 0, nSubLevel))).GetTable(), True)
                            End If

                            If (nLevel = 0) Then
                                'Ebene 0
                                Dim strPrimaryFieldID As String
                                ' Level 0 contributes its SortFields first. Its primary field is
                                ' appended after them.
                                If Not oTTT.SortFields Is Nothing Then
                                    For Each strField As String In oTTT.SortFields
                                        .Query.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(strField))
                                    Next
                                End If
                                ' The primary field is the first display field if it is non-empty
                                ' and known to the FieldMap; otherwise it is the table's key
                                ' field.
                                strPrimaryFieldID = If(oTTT.Fields(0).Length > 0 And mdGlobals.FieldMap.ContainsKey(oTTT.Fields(0)), _
                                                       oTTT.Fields(0), _
                                                       oTTT.GetTable().KeyField.FieldID)
                                ' This check keeps the primary field from being added a second
                                ' time when SortFields already contain it.
                                If .Query.Sort.Find(Function(x As clSQLQueryNew.clSortList.clSortListEntry) x.Field.FieldID = strPrimaryFieldID) Is Nothing Then '2.0 otherwise it came twice

                                    .Query.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(strPrimaryFieldID))
                                End If
                            ElseIf nLevel > 0 AndAlso oTTT.GetTable() IsNot Nothing Then
                                ' Deeper levels ignore their SortFields and append only their
                                ' first display field or key field. The final order is level 0's
                                ' sort, then one field per deeper entry in iteration order.
                                .Query.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(If(oTTT.Fields(0).Length > 0 And mdGlobals.FieldMap.ContainsKey(oTTT.Fields(0)), _
                                                                                                                   oTTT.Fields(0), _
                                                                                                                   oTTT.GetTable().KeyField.FieldID)))

                                ' The check box becomes visible as soon as any deeper level
                                ' exists. Its caption names the last deeper table processed and
                                ' the main table.
                                chkShowAllSubEntries.Visible = True ' SF: 103645
                                chkShowAllSubEntries.Text = "Zeige alle " & oTTT.GetTable().FriendlyName & " der gefundenen " & arrLevels(0)(0).GetTable().FriendlyName

                            Else
                                chkShowAllSubEntries.Visible = False
                            End If

                            ' ReDim Preserve grows IconNames whenever table entries run past the
                            ' array built above, and an empty icon name falls back to the table's
                            ' own icon.
                            If .IconNames.GetUpperBound(0) < nLevel Then ReDim Preserve .IconNames(nLevel)
                            If .IconNames(nLevel).GetUpperBound(0) < nSubLevel Then ReDim Preserve .IconNames(nLevel)(nSubLevel)
                            If String.IsNullOrEmpty(.IconNames(nLevel)(nSubLevel)) Then .IconNames(nLevel)(nSubLevel) = oTTT.GetTable().Icon
                        End If
                    Next
                Next

                ' The combined search fields from every level, duplicates kept.
                .SearchFields = arrSearchFields.ToArray()

                ' With bInitialFill False, no rows are loaded until a later Search or Requery.
                If bInitialFill Then .Requery("")
            End With

            ctrListView = Nothing

            ' For main tables "10" and "50" the key stays "FilterMode". Any other main table gets
            ' "FilterMode_<id>_", so its options are stored separately.
            Select Case arrLevels(0)(0).Table
                Case "10", "50"
                Case Else
                    '#97533 In den Filtermodus nun auch die Haupttabelle mit einfließen lassen
                    mstrSettingName = mstrSettingName & "_" & arrLevels(0)(0).Table & "_"
            End Select

            ' Exact-match is restored first, because its state decides how starts-with is restored
            ' on the next line.
            chkExactMatchesOnly.CheckState = mdRegistry.GetSetting(Me.mstrSettingName & "1", CheckState.Unchecked)

            ' With exact-match checked, starts-with is forced unchecked and disabled. Otherwise it
            ' comes from the bare setting name and defaults to unchecked, which means contains.
            chkFilterMode.CheckState = mdToolsPrivate.IIf(Of CheckState)(chkExactMatchesOnly.Checked, _
                                          CheckState.Unchecked, _
                                          CType(mdRegistry.GetSetting(Me.mstrSettingName, CheckState.Unchecked), CheckState) _
                                          )
            chkFilterMode.Enabled = Not chkExactMatchesOnly.Checked

            ' Show-all-sub-entries defaults to checked when nothing is stored.
            chkShowAllSubEntries.CheckState = mdRegistry.GetSetting(Me.mstrSettingName & "2", CheckState.Checked)

            ' The level menu exists only for trees with more than one level. A single-level tree
            ' has it removed.
            If arrLevels.Length > 1 Then

                ' Puts the menu back if an earlier call removed it.
                If dropFilterMode.DropDownItems.ContainsKey("mnuLevels") = False Then dropFilterMode.DropDownItems.Add(Me.mnuLevels)

                CType(dropFilterMode.DropDownItems("mnuLevels"), ToolStripMenuItem). _
                    DropDownItems("btnLevel0").Text = "Nur " & arrLevels(0)(0).GetTable().FriendlyName & " (Strg+1)"

                ' Example: 8 levels give nMaxLevel 7, which is clamped to 5. With 3 levels
                ' nMaxLevel is 2.
                Dim nMaxLevel As Integer = arrLevels.Length - 1
                If (nMaxLevel > MaxFilterLevel) Then
                    nMaxLevel = MaxFilterLevel
                End If

                ' Labels btnLevel1 up to btnLevel(nMaxLevel - 1) with the translated table names
                ' of that level joined by "| ", plus the shortcut Ctrl+(n+1). With 3 levels only
                ' btnLevel1 is labelled, as "(Strg+2)".
                For nSubLevel As Integer = 1 To nMaxLevel - 1
                    Dim lstNames As New List(Of String)
                    For Each oTTT As ucDataExplorer.TabLevel In arrLevels(nSubLevel)
                        If oTTT Is Nothing Then Continue For
                        lstNames.Add(mdGlobals._T(oTTT.GetTable().FriendlyName))
                    Next
                    CType(dropFilterMode.DropDownItems("mnuLevels"), ToolStripMenuItem). _
                                        DropDownItems("btnLevel" & nSubLevel).Text = _
                                               "Bis " & _
                                               String.Join("| ", lstNames.ToArray()) & _
                                               " (Strg+" & nSubLevel + 1 & ")"
                Next


                ' The expand-all entry keeps its designer caption and gets the next shortcut
                ' number appended. With 3 levels that is "(Strg+3)".
                With CType(dropFilterMode.DropDownItems("mnuLevels"), ToolStripMenuItem). _
                                        DropDownItems("btnLevel5")
                    .Text &= " (Strg+" & nMaxLevel + 1 & ")"
                End With

                ' Removes the entries from btnLevel(nMaxLevel) to btnLevel4. With nMaxLevel 2 it
                ' removes btnLevel2, btnLevel3 and btnLevel4, leaving btnLevel0, btnLevel1 and
                ' btnLevel5.
                If nMaxLevel <= 4 Then
                    For i As Integer = nMaxLevel To 4
                        CType(dropFilterMode.DropDownItems("mnuLevels"), ToolStripMenuItem). _
                                       DropDownItems.RemoveByKey("btnLevel" & i)
                    Next
                End If
            Else
                dropFilterMode.DropDownItems.RemoveByKey("mnuLevels")
            End If
            ' Must be stored before the call below, which returns False while the configuration is
            ' Nothing.
            Me.moarrDataExplorerConfiguration = arrTabs


            ' The autocomplete options and popup columns are set up only when at least one
            ' quick-search query was produced. That build already uses the match-mode boxes
            ' restored above.
            If Not arrTabs Is Nothing AndAlso GenerateSearchPopupAutoCompleteSql() Then

                chkShowAutoComplete.CheckState = mdRegistry.GetSetting(Me.mstrSettingName & "4", CheckState.Checked)
                ' When quick search is disabled in the database properties, autocomplete is
                ' unchecked and locked whatever was stored. mbInitialized is still False here, so
                ' the unchecked state is not saved.
                If Not mdGlobals.Settings.DBProps.EnableQuickSearch.Value Then
                    If chkShowAutoComplete.CheckState = CheckState.Checked Then
                        chkShowAutoComplete.CheckState = CheckState.Unchecked
                    End If
                    chkShowAutoComplete.Enabled = False
                End If

                chkAutoCompleteOnlyCurrentTab.CheckState = mdRegistry.GetSetting(Me.mstrSettingName & "8", CheckState.Checked)

                ' Binds the popup to the inner WinForms TextBox and adds two columns whose widths
                ' are scaled for the current DPI.
                Me.AutoCompleteList.TextBox = txtFilter.TextBox
                Me.AutoCompleteList.AddColumn("Key", mdTools.GetAutoScaledX(90))
                Me.AutoCompleteList.AddColumn("Description", mdTools.GetAutoScaledX(300))
            End If

            mbInitialized = True


        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Ctrl+1 to Ctrl+6 map to btnLevel0 to btnLevel5 even when those entries were removed from the
    ''' menu. Returning True consumes the key.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            Case Keys.Control Or Keys.D1
                cmdLevel_Click(btnLevel0, Nothing)
                Return True
            Case Keys.Control Or Keys.D2
                cmdLevel_Click(btnLevel1, Nothing)
                Return True
            Case Keys.Control Or Keys.D3
                cmdLevel_Click(btnLevel2, Nothing)
                Return True
            Case Keys.Control Or Keys.D4
                cmdLevel_Click(btnLevel3, Nothing)
                Return True
            Case Keys.Control Or Keys.D5
                cmdLevel_Click(btnLevel4, Nothing)
                Return True
            Case Keys.Control Or Keys.D6
                cmdLevel_Click(btnLevel5, Nothing)
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' Builds one SELECT for each usable level entry of every permitted tab, joins them with UNION
    ''' ALL and installs the result in AutoCompleteList. It returns whether any query was built.
    ''' When none is built, the popup's previous SQL and the check boxes' visibility stay as they
    ''' were. It is rerun whenever match mode, the current-tab option or the active tab changes,
    ''' because the operators and the tab set depend on them.
    ''' </summary>
    Private Function GenerateSearchPopupAutoCompleteSql() As Boolean
        If moarrDataExplorerConfiguration Is Nothing Then Return False
        Dim oQueries As New List(Of String)

        For Each oTab As ucDataExplorer.TabDefinition In moarrDataExplorerConfiguration.Tabs
            ' Tabs the rights manager rejects contribute nothing.
            If mdGlobals.RightsManager.CheckRight(oTab) = False Then Continue For

            ' With current-tab-only checked, tabs that are not visible are skipped.
            If chkAutoCompleteOnlyCurrentTab.Checked AndAlso Not oTab.IsVisible Then
                Continue For
            End If

            'QuickSearch bei allen Levels am Reiter basierend erzeugen, nicht nur Level 0
            For Each arrLevels As ucDataExplorer.TabLevel() In oTab.RealLevels
                For Each oTTT As ucDataExplorer.TabLevel In arrLevels
                    With oTTT
                        If oTTT Is Nothing Then
                            Continue For
                        End If

                        ' Writes the default back into the shared TabLevel, so later builds find
                        ' QuickSearchFields already set to the display fields.
                        If .QuickSearchFields Is Nothing Then .QuickSearchFields = .Fields
                        ' Entries with an empty or unknown table are skipped.
                        If String.IsNullOrEmpty(.Table) OrElse Not mdGlobals.TableMap.ContainsKey(.Table) Then
                            Continue For
                        End If

                        Dim oTableMapEntry As mdFieldmap.TableMap.Entry = mdGlobals.TableMap.Item(.Table)
                        Dim oQueryQuickSearch As New clSQLQueryNew(enSqlFlags.None)
                        oQueryQuickSearch.UseDiacriticTolerantSearching = mdGlobals.Settings.DBProps.DiacriticTolerantSearching.Value
                        oQueryQuickSearch.From.Table = .GetTable()
                        ' Each subquery is limited to 11 rows, while the popup call at the end
                        ' passes 10.
                        oQueryQuickSearch.MaxRecords = 11
                        ' Every subquery returns the same five columns, Key, Owner, Table, ID and
                        ' Txt, so UNION ALL can combine them. Owner and Table carry a "|<tab
                        ' index>" suffix; for table "AB" on tab 2, Table is 'AB|2'.
                        oQueryQuickSearch.Fields.Add(New clSQLQueryNew.clAdvancedField(oTableMapEntry.KeyField, "[Key]"))
                        oQueryQuickSearch.Fields.Add(New clSQLQueryNew.clConstantField(oTableMapEntry.OwnerField.RealFieldName & " + '|" & oTab.Index.ToString() & "'", "[Owner]"))
                        oQueryQuickSearch.Fields.Add(New clSQLQueryNew.clConstantField("'" & .Table & "|" & oTab.Index & "'", "[Table]"))
                        oQueryQuickSearch.Fields.Add(New clSQLQueryNew.clAdvancedField(oTableMapEntry.KeyField, "[ID]"))
                        ' Nur Textfelder, die nicht auf 000 enden, d.h. keine unionierten Felder sind und nicht auf ...999 enden (aber 20999 und 80999)
                        Dim arrFields As String() = Array.FindAll(.Fields, Function(s)
                                                                               If Not mdGlobals.FieldMap.ContainsKey(s) Then
                                                                                   Return False
                                                                               ElseIf mdGlobals.FieldMap.Item(s).GetNETType IsNot GetType(String) Then
                                                                                   Return False
                                                                               ElseIf s.EndsWith("000") Then
                                                                                   Return False
                                                                               ElseIf s.EndsWith("999") Then
                                                                                   Return mdTools.IsOneOf(s, "20999", "80999")
                                                                               Else
                                                                                   Return True
                                                                               End If
                                                                           End Function)
                        Dim arrLookInFields As String() = .QuickSearchFields

                        '#113650
                        'Where der Unterabfragen mit StaticFilter und AdditionalJoinCondition füllen
                        If arrFields.Length > 0 Then
                            ' Txt is built by concatenating the selected display fields.
                            oQueryQuickSearch.Fields.Add(New clSQLQueryNew.clConcatFields("[Txt]", arrFields))
                            'Sicherstellen dass auch der Tabellen zu den Feldern in den FieldMap enthalten sind
                            'Sonst JOINS ? m_sAdditionalJoinConditions('?#DCADRESS950',1) in der SQLParser
                            '#115198
                            For Each strField As String In arrFields
                                ' A display field whose two-character prefix is not the FROM table
                                ' registers that prefix's table once in Fields.Tables. For FROM
                                ' table "AB", the field "CD100" adds "CD". Fields of length 1 or
                                ' less are skipped.
                                If strField.StartsWith(oQueryQuickSearch.From.Table.TableID) OrElse strField.Length <= 1 OrElse oQueryQuickSearch.Fields.Tables.ContainsKey(strField.Substring(0, 2)) Then Continue For
                                oQueryQuickSearch.Fields.Tables.Add(strField.Substring(0, 2), mdGlobals.TableMap.Item(strField.Substring(0, 2)))
                            Next
                        Else
                            ' With no text fields, Txt is the constant '' so this subquery still
                            ' has five columns.
                            oQueryQuickSearch.Fields.Add(New clSQLQueryNew.clConstantField("''", "[Txt]"))
                        End If
                        ' The searched fields follow a different rule: IDs ending in "000" are
                        ' allowed, and of the IDs ending in "999" only "20999" is.
                        arrLookInFields = Array.FindAll(.QuickSearchFields, Function(s)
                                                                                If Not mdGlobals.FieldMap.ContainsKey(s) Then
                                                                                    Return False
                                                                                ElseIf mdGlobals.FieldMap.Item(s).GetNETType IsNot GetType(String) Then
                                                                                    Return False
                                                                                ElseIf s.EndsWith("999") Then
                                                                                    Return mdTools.IsOneOf(s, "20999")
                                                                                Else
                                                                                    Return True
                                                                                End If
                                                                            End Function)
                        ' Created as AND and then switched to OR, so a row matches when any one of
                        ' the searched fields matches.
                        Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                        oFilter.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
                        For Each strFieldID As String In arrLookInFields
                            Dim oFieldMapEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item(strFieldID)
                            Dim enOperator As enClause_Operator
                            ' Exact-match takes precedence over starts-with, which takes
                            ' precedence over contains. Calculated fields, except IDs ending in
                            ' "930", and auto-counter fields are then forced to starts-with, even
                            ' when exact-match is on.
                            If chkExactMatchesOnly.Checked Then
                                enOperator = enClause_Operator.Clause_Equals
                            ElseIf chkFilterMode.Checked Then
                                enOperator = enClause_Operator.Clause_StartsWith
                            Else
                                enOperator = enClause_Operator.Clause_Contains
                            End If

                            If (oFieldMapEntry.IsCalculatedField AndAlso Not oFieldMapEntry.FieldID.EndsWith("930")) Then
                                enOperator = enClause_Operator.Clause_StartsWith
                            End If

                            If (oFieldMapEntry.FieldType = enFieldType.enAutoCounterXP) Then
                                enOperator = enClause_Operator.Clause_StartsWith
                            End If

                            ' Every condition uses the parameter named "Search". Only the first
                            ' three conditions are added, so with five searchable fields the last
                            ' two are ignored.
                            oFilter.Parts.Add(New clSQLQueryNew.clConditionWithParameter(oFieldMapEntry, "Search", enOperator))
                            '#92614
                            If oFilter.Parts.Count = 3 Then Exit For
                        Next
                        ' An entry with no searchable field adds neither a query nor a group.
                        If oFilter.Parts.Count = 0 Then Continue For
                        ' The OR group comes first in the WHERE clause. The entry's parsed static
                        ' filter and additional join condition, when present, are ANDed after it.
                        oQueryQuickSearch.Where.Parts.Add(oFilter)

                        '#82879 Quicksearch StaticFilter mit einbeziehen
                        If mdTools.IsNotEmpty(.StaticFilter) Then
                            'QuickSearch StaticFilter WhereClause parsen
                            oQueryQuickSearch.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(DataBlock, .StaticFilter, Nothing, Nothing)))
                        End If

                        '#113650
                        If mdTools.IsNotEmpty(.AdditionalJoinCondition) Then
                            'QuickSearch AdditionalJoinCondition WhereClause parsen
                            oQueryQuickSearch.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(DataBlock, .AdditionalJoinCondition, Nothing, Nothing)))
                        End If

                        ' Each subquery is rendered with the no-lock flag.
                        oQueries.Add(oQueryQuickSearch.GetSQLEx(enSqlFlags.WithNoLock))
                        ' The group key has the same "table|tab index" shape as the [Table]
                        ' column.
                        Dim strGroup As String = oTableMapEntry.TableID & "|" & oTab.Index
                        ' The friendly table name gets the tab caption appended when more than one
                        ' tab lists this table, giving for example "Name (TabCaption)".
                        Dim strGroupName As String = oTableMapEntry.FriendlyName
                        'SF-128869: Tabname ergänzen, wenn in mehreren Reitern vorkommt
                        If moarrDataExplorerConfiguration.Tabs.Where(Function(x) x.Tables.Contains(oTableMapEntry.TableID)).Count > 1 Then
                            strGroupName &= " (" & oTab.Text & ")"
                        End If
                        AutoCompleteList.AddGroup(strGroup, strGroupName)
                    End With
                Next
            Next
        Next

        ' The union is wrapped in an outer SELECT, field and table IDs are replaced by the data
        ' engine, and the result is ordered by column 3 (Table), then column 4 (ID).
        If oQueries.Count > 0 Then
            chkShowAutoComplete.Visible = True
            chkAutoCompleteOnlyCurrentTab.Visible = True
            AutoCompleteList.SetAutoCompleteSQL("SELECT * FROM (" & vbNewLine & _
                                                                    DataBlock.GetDataEngine.ReplaceFieldAndTableIDs(String.Join(vbNewLine & "UNION ALL" & vbNewLine, oQueries.ToArray())) & _
                                                                    vbNewLine & _
                                                                    ") data ORDER BY 3, 4", 10, "")
        End If
        Return oQueries.Count > 0


    End Function

    ''' <summary>
    ''' Runs on the UI thread through Invoke and returns False before InitTree. Without an
    ''' identifier it selects the first row without a forced update or expansion. Exceptions are
    ''' rethrown unless bThrowErrorIfNotFound is False; in that case they are logged and False is
    ''' returned.
    ''' </summary>
    Public Function SelectItem(Optional ByVal oIdentifier As clRowIdentifier = Nothing, _
                    Optional ByVal bForceUpdate As Boolean = True, _
                    Optional ByVal bThrowErrorIfNotFound As Boolean = True, _
                    Optional ByVal bNotExpandWhenCollapsed As Boolean = False) As Boolean

        If MyBase.InvokeRequired Then
            Return MakeBool(MyBase.Invoke(Function() SelectItem(oIdentifier, bForceUpdate, bThrowErrorIfNotFound, bNotExpandWhenCollapsed)))
        End If

        If Not mbInitialized Then Return False

        Try
            Dim bResult As Boolean
            If Not oIdentifier Is Nothing Then
                If chkShowAllSubEntries.Checked Then
                    ' The Or keeps the existing view flags. The added flag stays set until the
                    ' private FilterItems assigns ViewMode outright.
                    mctrListView.Query.ViewMode = mctrListView.Query.ViewMode Or clQuery.enListViewResultsMode.enListAllSubEntries
                End If
                bResult = mctrListView.SelectRow(oIdentifier, bForceUpdate, bThrowErrorIfNotFound, bNotExpandWhenCollapsed)
            Else
                bResult = mctrListView.SelectRow(mctrListView.FirstRow, False, bThrowErrorIfNotFound, False)
            End If
            Return bResult
        Catch ex As Exception
            'Exceptions are only swallowed when the caller does not want errors to be thrown
            If bThrowErrorIfNotFound Then
                Throw
            Else
                mdLogger.LogException("ucFilterTree.SelectItem", ex)
                Return False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs on the UI thread. After InitTree it makes the list show just this item, selects its
    ''' first row and then shows a message through mdTools.ShowError. A Nothing identifier does
    ''' nothing.
    ''' </summary>
    Public Sub ForceShowSingleItem(ByVal oIdentifier As clRowIdentifier)
        If MyBase.InvokeRequired Then
            MyBase.Invoke(Sub() ForceShowSingleItem(oIdentifier))
            Return
        End If

        If mbInitialized AndAlso Not oIdentifier Is Nothing Then
            mctrListView.ForceShowSingleItem(oIdentifier)
            mctrListView.SelectRow(mctrListView.FirstRow, False, True, False)
            mdTools.ShowError(mdGlobals._T(".."))
        End If
    End Sub


    ''' <summary>
    ''' Runs on the UI thread and requeries the list restricted to the given identifiers. When the
    ''' identifiers are Nothing, nothing is requeried, but the result is still True once
    ''' initialized.
    ''' </summary>
    Public Function FilterItems(Optional ByVal oIdentifier() As clRowIdentifier = Nothing, _
                    Optional ByVal bForceUpdate As Boolean = True, _
                    Optional ByVal bThrowErrorIfNotFound As Boolean = True) As Boolean

        If MyBase.InvokeRequired Then
            Return MyBase.Invoke(Function() FilterItems(oIdentifier, bForceUpdate, bThrowErrorIfNotFound))
        End If

        If Not mbInitialized Then Return False

        If Not oIdentifier Is Nothing Then
            If chkShowAllSubEntries.Checked Then
                mctrListView.Query.ViewMode = mctrListView.Query.ViewMode Or clQuery.enListViewResultsMode.enListAllSubEntries
            End If
            mctrListView.Requery(oIdentifier, False)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Detaches the node from its parent and from the grid's Nodes collection, which also covers
    ''' top-level nodes. If the parent row no longer exists in the database, the parent is removed
    ''' the same way, so removals can cascade upward.
    ''' </summary>
    Public Sub RemoveItem(ByVal oIdentifier As clRowIdentifier)
        If (Not mbInitialized) Then Return

        mctrListView.ClearSelection()
        Dim oNode As ucFlyGrid.clTreeNode = mctrListView.FlyGrid.GetNode(oIdentifier)
        If (oNode Is Nothing) Then
            Return
        End If

        Dim oParentNode As ucFlyGrid.clTreeNode = oNode.Parent
        Dim oSelectIdentifier As clRowIdentifier = oNode.Row
        If (oParentNode IsNot Nothing) Then oParentNode.Items.Remove(oNode)
        mctrListView.FlyGrid.Nodes.Remove(oNode)

        ' CheckIDExists asks the data engine whether the parent row is still stored.
        If (oParentNode IsNot Nothing) AndAlso Not DataBlock.GetDataEngine.CheckIDExists(oParentNode.Row) Then
            'TopLevel-Eintrag wurde wegoperiert, d. h. gelöscht wurde entweder ein Kunde selbst, oder ein Verband eines JV-Kunden, der erst dadurch zu einem "echten" Kunden wurde
            RemoveItem(oParentNode.Row)
        End If

        ' When a level-1 node was removed and the grid is now empty, listeners get a deselect and
        ' then a selection with no key but the same owner and table, so they can clear their
        ' views.
        If oNode.Level = 1 AndAlso RowCount = 0 AndAlso Not oSelectIdentifier Is Nothing Then
            RaiseEvent ItemDeSelecting(Me, oSelectIdentifier)
            RaiseEvent ItemSelected(Me, New clRowIdentifier(Nothing, oSelectIdentifier.Owner, oSelectIdentifier.Table), True)
        End If
    End Sub

    Public Sub ClearTree(Optional ByVal bWithFinalUpdate As Boolean = True)
        If Not mbInitialized Then Exit Sub

        mctrListView.ClearTree(bWithFinalUpdate)
    End Sub
    Public Sub ClearSelection()
        If Not mbInitialized Then Exit Sub

        mctrListView.ClearSelection()
    End Sub
    ''' <summary>
    ''' Reloads with an empty filter, using whatever mode, view and record limit the query currently
    ''' has.
    ''' </summary>
    Public Sub Requery()
        If Not mbInitialized Then Exit Sub

        mctrListView.Requery("")
    End Sub


    ''' <summary>
    ''' Debounce timer for the autocomplete popup. It is created on the first qualifying keystroke
    ''' and stopped by Search and by Escape.
    ''' </summary>
    Private moDeferredQuickSearch As Timer

    ''' <summary>
    ''' Row cap for explicit searches. The long-query prompt can lower it to InitialSearchCount.
    ''' </summary>
    Private Const MaxSearchCount As Integer = 100000

    ''' <summary>
    ''' Applies the options to the list query, requeries with selection events suppressed and then
    ''' raises a single selection. Errors are shown to the user, not rethrown.
    ''' </summary>
    Private Sub FilterItems(ByVal strFilter As String, ByVal bLongQueryWarning As Boolean)
        Try
            '#103645
            If mdTools.IsDebugFlagTrue("DISABLE_#117083", False) Then
                ' When the named debug flag is set, the filter text goes through mdDeEncode.Encode
                ' before the query uses it.
                strFilter = mdDeEncode.Encode(strFilter)
            End If

            Me.AutoCompleteList.Visible = False

            ' Before InitTree the method only hides the popup.
            If mctrListView Is Nothing Then Exit Sub

            Dim oSelNode As ucFlyGrid.clTreeNode

            With mctrListView
                ' Exact matching applies only to a non-empty filter. Because exact-match forces
                ' starts-with off, an empty filter with exact-match checked falls through to
                ' contains.
                If chkExactMatchesOnly.Checked AndAlso Not String.IsNullOrEmpty(strFilter) Then
                    .Query.Mode = clQuery.enListViewQueryMode.enEquals
                Else
                    If chkFilterMode.Checked Then
                        .Query.Mode = clQuery.enListViewQueryMode.enStartsWith
                    Else
                        .Query.Mode = clQuery.enListViewQueryMode.enContains
                    End If
                End If

                ' ViewMode is assigned outright, which drops any flag SelectItem or the public
                ' FilterItems added.
                If chkShowAllSubEntries.Checked Then
                    .Query.ViewMode = clQuery.enListViewResultsMode.enListAllSubEntries Or clQuery.enListViewResultsMode.enExpandTreeWhenSomeEntries
                Else
                    .Query.ViewMode = clQuery.enListViewResultsMode.enExpandTreeWhenSomeEntries
                End If

                .Query.MaxRecords = MaxSearchCount

                ' The per-table flag is set after an unfiltered search took longer than 10
                ' seconds. Every later unfiltered search then asks first, and an answer of 2000
                ' caps that search at InitialSearchCount rows.
                Dim strRegistrySetting As String = "LongQuery_Filtertree" & .Query.GetLevel(0, False)(0).Table.TableID
                If bLongQueryWarning AndAlso _
                   String.IsNullOrEmpty(strFilter) AndAlso _
                   mdRegistry.GetSetting(strRegistrySetting, False) Then
                    If (mdTools.ShowInfo(Me.ParentForm, mdGlobals._T(".."), _
                                        mdGlobals._T(".."), _
                                        mdGlobals._T(".."), _
                                        Nothing, _
                                        New String() {mdGlobals._T("..."), mdGlobals._TF("Nur die ersten {0} Datensätze anzeigen.", Me.InitialSearchCount.ToString("N0"))})) = 2000 Then .Query.MaxRecords = Me.InitialSearchCount
                End If

                Using frmIndeterminatedProgress.ShowProgress(Me.ParentForm)
                    Dim time As DateTime = DateTime.Now

                    ' The Finally resets the flag even if Requery throws, so selection events are
                    ' never left switched off. Node changes during the reload are therefore not
                    ' reported one by one.
                    .SuppressSelChangedEvent = True
                    Try
                        oSelNode = .Requery(strFilter)
                    Finally
                        .SuppressSelChangedEvent = False
                    End Try

                    ' Only the requery itself is timed, not the prompt above.
                    If bLongQueryWarning AndAlso _
                           String.IsNullOrEmpty(strFilter) AndAlso _
                           (DateTime.Now - time).TotalSeconds > 10 Then
                        mdRegistry.SetSetting(strRegistrySetting, True)
                    End If
                End Using
            End With

            ' A node the requery already selected is announced directly, because its events were
            ' suppressed. Otherwise the node is selected, or, when there is no node, the current
            ' row or else the first row is reselected.
            If Not oSelNode Is Nothing Then
                If oSelNode.Selected Then
                    RaiseEvent ItemSelected(Me, oSelNode.Row.Identifier, True)
                Else
                    oSelNode.SelectNode(False)
                End If
            Else
                If Not SelectedItem() Is Nothing Then
                    SelectItem(SelectedItem)
                ElseIf Not mctrListView.FirstRow Is Nothing Then
                    SelectItem(mctrListView.FirstRow)
                End If
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, mdGlobals._T(".."), True)
        End Try
    End Sub

    ''' <summary>
    ''' The text box shows the trimmed text, while FilterItems gets strFilter as passed. Any pending
    ''' popup refresh is cancelled first.
    ''' </summary>
    Public Sub Search(ByVal strFilter As String, Optional ByVal bLongQueryWarning As Boolean = True)
        txtFilter.Text = clStrUtil.Trim(strFilter)
        If moDeferredQuickSearch IsNot Nothing Then moDeferredQuickSearch.Stop()
        FilterItems(strFilter, bLongQueryWarning)
    End Sub

    Public Sub Search()
        ' Trims the box text before passing it on, so here the box and the query use the same
        ' text.
        Search(clStrUtil.Trim(txtFilter.Text), True)
    End Sub

    ''' <summary>
    ''' Returns Nothing until InitTree has created the list view.
    ''' </summary>
    Public Function SelectedItem() As clRowIdentifier
        If mctrListView Is Nothing Then Return Nothing
        Return mctrListView.CurrentRow
    End Function

    Public Function FirstItem() As clRowIdentifier
        Return mctrListView.FirstRow
    End Function

    Public ReadOnly Property RowCount As Integer
        Get
            Return mctrListView.FlyGrid.RowCount
        End Get
    End Property

    <ComponentModel.DefaultValue(CType(Nothing, Object))> _
    Public Property RowStyler As ucDataGridView.RowStylerDelegate
        Get
            ' The null-conditional returns Nothing before InitTree. The setter drops the value in
            ' that state.
            Return mctrListView?.RowStyler
        End Get
        Set(ByVal value As ucDataGridView.RowStylerDelegate)
            If mctrListView IsNot Nothing Then
                mctrListView.RowStyler = value
            End If
        End Set
    End Property

    Private Sub chkFilterMode_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFilterMode.CheckStateChanged
        If Not mbInitialized Then Exit Sub
        '0 = Enthält (default)
        '1 = Beginnt mit
        If Not chkExactMatchesOnly.Checked Then mdRegistry.SetSetting(Me.mstrSettingName, chkFilterMode.CheckState)
        ' The operators in the quick-search SQL depend on the mode, so the SQL is rebuilt before
        ' searching.
        GenerateSearchPopupAutoCompleteSql()
        Search()
    End Sub
    Private Sub chkExactMatchesOnly_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkExactMatchesOnly.CheckStateChanged
        If Not mbInitialized Then Exit Sub
        mdRegistry.SetSetting(Me.mstrSettingName & "1", chkExactMatchesOnly.CheckState)
        ' When this changes the starts-with state, that box's handler also rebuilds the SQL and
        ' searches, before the two calls below repeat both.
        chkFilterMode.CheckState = mdToolsPrivate.IIf(Of CheckState)(chkExactMatchesOnly.Checked, CheckState.Unchecked, CType(mdRegistry.GetSetting(Me.mstrSettingName, CheckState.Unchecked), CheckState))
        chkFilterMode.Enabled = Not chkExactMatchesOnly.Checked
        GenerateSearchPopupAutoCompleteSql()
        Search()
    End Sub

    Private Sub chkShowAllSubEntries_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkShowAllSubEntries.CheckStateChanged
        If Not mbInitialized Then Exit Sub
        mdRegistry.SetSetting(Me.mstrSettingName & "2", chkShowAllSubEntries.CheckState)
        ' Only the list search uses this option, so the autocomplete SQL is not rebuilt.
        Search()

    End Sub

    Private Sub chkShowAutoComplete_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkShowAutoComplete.CheckStateChanged
        If Not mbInitialized Then Exit Sub
        ' Only saved here. txtFilter_Changed reads the box's state on every keystroke.
        mdRegistry.SetSetting(Me.mstrSettingName & "4", chkShowAutoComplete.CheckState)
    End Sub
    Private Sub chkAutoCompleteOnlyCurrentTab_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAutoCompleteOnlyCurrentTab.CheckStateChanged
        'Button aktive/deaktivieren um QuickSearch-Vorschlagsliste auf aktuellem Reiter zu beschränken
        If Not mbInitialized Then Exit Sub
        mdRegistry.SetSetting(Me.mstrSettingName & "8", chkAutoCompleteOnlyCurrentTab.CheckState)
        ' Changing which tabs count changes the set of subqueries, so the SQL is rebuilt.
        GenerateSearchPopupAutoCompleteSql()
    End Sub


    Friend Sub OnActivateDataExplorerTab()
        If Not mbInitialized Then Exit Sub
        ' With current-tab-only on, activating another tab changes which tabs are visible, so the
        ' SQL is rebuilt.
        If chkAutoCompleteOnlyCurrentTab.Checked = True Then
            GenerateSearchPopupAutoCompleteSql()
        End If
    End Sub

    Private Sub cmdFilter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnFilter.Click
        Search()
    End Sub

    ''' <summary>
    ''' Finds the search table from the nearest explorer tab or explorer among the ancestors,
    ''' falling back to the parent form's explorer. Without a search table it clears the filter.
    ''' Otherwise it opens frmSearch and selects the chosen row in the running main form's explorer.
    ''' </summary>
    Private Sub cmdSearch_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSearch.Click
        Dim strSearchTable As String = String.Empty

        Dim parentControl As Control = Me.Parent
        Dim bSearchTableFound As Boolean = False

        Do While parentControl IsNot Nothing
            If TypeOf parentControl Is ucDataExplorer.ucDataExplorerTab Then
                strSearchTable = CType(parentControl, ucDataExplorer.ucDataExplorerTab).TabDef.SearchTable
                bSearchTableFound = True
                Exit Do
            ElseIf TypeOf parentControl Is ucDataExplorer Then
                strSearchTable = CType(parentControl, ucDataExplorer).ActiveTab.TabDef.SearchTable
                bSearchTableFound = True
                Exit Do
            End If

            parentControl = parentControl.Parent
        Loop

        If Not bSearchTableFound Then
            Dim frmDataExplorer As frmDataExplorerForm = TryCast(Me.ParentForm, frmDataExplorerForm)
            ' The null-conditional chain yields Nothing when the form has no explorer, active tab
            ' or tab definition.
            If Not frmDataExplorer Is Nothing Then strSearchTable = frmDataExplorer.DataExplorer?.ActiveTab?.TabDef?.SearchTable
        End If

        If mdTools.IsEmpty(strSearchTable) Then
            Search("")
            Exit Sub
        End If

        Dim oIdentifier As clRowIdentifier = frmSearch.SearchItem(Me.ParentForm, DataBlock, {strSearchTable}, mdGlobals._T(".."))
        If Not oIdentifier Is Nothing Then
            mdForm.GetRunningMainForm().DataExplorer.SelectItem(oIdentifier, False)
        End If
    End Sub

    ''' <summary>
    ''' The level comes from the button name's suffix, so "btnLevel3" gives 3. For levels 0 and 1, a
    ''' selection deeper than nLevel + 1 first moves up to that depth; with level 0 and a selection
    ''' at depth 3, the depth-1 ancestor is selected. Each root node with children is then
    ''' collapsed, expanded to the level, or fully expanded.
    ''' </summary>
    Private Sub cmdLevel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnLevel0.Click, btnLevel1.Click, btnLevel2.Click, btnLevel3.Click, btnLevel4.Click, btnLevel5.Click
        Using frmIndeterminatedProgress.ShowProgress(Me.ParentForm)
            '#86112:
            Dim nLevel As Integer = MakeInt(CType(eventSender, ToolStripMenuItem).Name.Substring("btnLevel".Length))

            Dim oNode As TreeGridNode = mctrListView.FlyGrid.GetNode(SelectedItem)
            If Not oNode Is Nothing AndAlso oNode.Level > nLevel + 1 AndAlso nLevel < 2 Then
                Do While oNode.Level > nLevel + 1
                    oNode = oNode.Parent
                Loop
                SelectItem(CType(oNode, ucFlyGrid.clTreeNode).Row.Identifier, False)
            End If

            For Each oNode2 As ucFlyGrid.clFlyGridNodeBase In mctrListView.FlyGrid.Nodes
                If oNode2.HasChildren Then

                    Select Case nLevel
                        Case 0
                            oNode2.Collapse()
                        Case 1 To 4
                            ExpandNodeToLevel(oNode2, 0, nLevel)
                        Case Else
                            oNode2.ExpandAll()
                    End Select
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Expands nodes above the target depth and collapses, when sited, every node at or below it.
    ''' Children are handled before their parent collapses. With nLevel 2, depths 0 and 1 are
    ''' expanded and depth 2 and everything below are collapsed.
    ''' </summary>
    Private Sub ExpandNodeToLevel(ByVal oNode As TreeGridNode, ByVal nCurrentLevel As Integer, ByVal nLevel As Integer)
        If nCurrentLevel < nLevel Then
            oNode.Expand()
            nCurrentLevel += 1

            If oNode.HasChildren Then
                For Each oSubNode As TreeGridNode In oNode.Nodes
                    ExpandNodeToLevel(oSubNode, nCurrentLevel, nLevel)
                Next
            End If

        Else
            If oNode.HasChildren Then
                For Each oSubNode As TreeGridNode In oNode.Nodes
                    ExpandNodeToLevel(oSubNode, nCurrentLevel, nLevel)
                Next
            End If

            If oNode.IsSited Then oNode.Collapse()
        End If
    End Sub

    Private Sub mctrListView_ItemDoubleClick(ByVal Sender As ucListView, ByVal e As clRowIdentifier) Handles mctrListView.ItemDoubleClick
        RaiseEvent ItemDoubleClick(Me, e)
    End Sub

    Private Sub mctrListView_ItemsDeSelecting(ByVal Sender As ucListView, ByVal e As clRowIdentifier) Handles mctrListView.ItemsDeSelecting
        RaiseEvent ItemDeSelecting(Me, e)
    End Sub

    Private Sub mctrListView_ItemSelected(ByVal Sender As ucListView, ByVal e As clRowIdentifier, ByVal bFinalUpdate As Boolean) Handles mctrListView.ItemSelected
        Try
            ' A row of this table that is still only prepared for adding gets a deselect first,
            ' with a clone of its identifier, before the new selection is applied.
            If (e IsNot Nothing) AndAlso (e.Table IsNot Nothing) AndAlso DataBlock.Rows.ContainsKey(e.Table) AndAlso (DataBlock.Rows(e.Table).Status = clRowData.enRowStatus.enPreparedForAdding) Then
                mctrListView_ItemsDeSelecting(Sender, DataBlock.Rows(e.Table).Identifier.Clone())
            End If

            ' Sets the data block's unique ID for the selected row before listeners hear of it.
            DataBlock.SetUniqueID(e)

            '#95927
            If mdGlobals.Settings.DBProps.MLMModus.Value Then
                ' In MLM mode, selecting table "10" also sets table "50" with the same key and
                ' owner.
                If e.Table.TableID = "10" Then
                    DataBlock.SetUniqueID(e.Key, e.Owner, "50")
                End If
            End If

            RaiseEvent ItemSelected(Me, e, bFinalUpdate)
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    Private Sub txtFilter_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFilter.KeyDown
        If e.KeyCode = Keys.Enter Then
            Search()
            ' SuppressKeyPress keeps the Enter key from also reaching the text box as a key press.
            e.SuppressKeyPress = True
            Exit Sub

        ElseIf e.KeyCode = Keys.Escape Then
            ' Escape cancels a pending popup refresh. It closes a visible popup, and only when no
            ' popup is open does it clear the search.
            If moDeferredQuickSearch IsNot Nothing Then moDeferredQuickSearch.Stop()
            If Me.AutoCompleteList.Visible Then
                Me.AutoCompleteList.Visible = False
            Else
                Search("")
            End If
            Exit Sub
        End If

        Select Case e.KeyCode
            Case Keys.Down
                ' Down moves focus into the popup only when it has items.
                If Me.AutoCompleteList.Items.Count > 0 Then
                    Me.AutoCompleteList.FocusFirstItem()
                End If
        End Select

    End Sub

    Private Sub txtFilter_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilter.GotFocus
        RaiseEvent TextBoxGotFocus(Me, e)
    End Sub

    Private Sub txtFilter_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilter.LostFocus
        RaiseEvent TextBoxLostFocus(Me, e)
    End Sub

    Private Sub txtFilter_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilter.TextChanged
        ' Each keystroke restarts the 230 ms timer, so fast typing of "abc" filters the popup
        ' once, 230 ms after "c". Empty text, or autocomplete turned off, hides the popup.
        If chkShowAutoComplete.Checked AndAlso txtFilter.Text.Length >= 1 Then
            If moDeferredQuickSearch Is Nothing Then
                moDeferredQuickSearch = New Timer()
                moDeferredQuickSearch.Interval = 230 ' ms

                ' The handler is attached only once, because the timer is created only once. The
                ' tick stops the timer, so each burst of typing filters only once.
                AddHandler moDeferredQuickSearch.Tick, _
                    Sub()
                        moDeferredQuickSearch.Stop()
                        Me.AutoCompleteList.Filter()
                    End Sub

            End If

            moDeferredQuickSearch.Stop()
            moDeferredQuickSearch.Start()
        Else
            Me.AutoCompleteList.Visible = False
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        'button might have became visible
        If btnExpand.Enabled Then
            ' The filter box takes the width that the other tool strip items leave. With width
            ' 400, three 30-pixel items and a 20-pixel expand button, it gets 400 - 90 - 20 - 5 =
            ' 285.
            txtFilter.TextBox.Width = Me.Width() - dropFilterMode.Width() - btnFilter.Width() - btnSearch.Width() - btnExpand.Width() - 5
        Else
            txtFilter.TextBox.Width = Me.Width() - dropFilterMode.Width() - btnFilter.Width() - btnSearch.Width() - 3
        End If
        MyBase.Invalidate()
        MyBase.OnResize(e)
    End Sub

    Private Function GetDataGridViewVisibleWidth() As Integer
        If mctrListView.FlyGrid.VerticalScrollbarVisible Then
            ' Subtracts the system scrollbar width when the grid's vertical scrollbar is visible.
            Return mctrListView.FlyGrid.Width - System.Windows.Forms.SystemInformation.VerticalScrollBarWidth
        Else
            Return mctrListView.FlyGrid.Width
        End If
    End Function

    ''' <summary>
    ''' Raises ForeignItemSelected first, then finds the data explorer from the parent form or the
    ''' ancestors. The explorer shows the tab for the row's table, using the popup hint as a tab
    ''' index. With an empty search text it selects the row and focuses the list; otherwise the
    ''' active tab's own filter tree runs the search.
    ''' </summary>
    Private Sub AutoCompleteList_ItemSelected(ByVal sender As ucSearchPopUp, ByVal oRi As clRowIdentifier, ByVal strSearch As String, ByVal strAdditionalHint As String) Handles AutoCompleteList.ItemSelected
        RaiseEvent ForeignItemSelected(Me, oRi) '101383
        'ucDataExplorer finden
        Dim oDataExplorerForm As frmDataExplorerForm = TryCast(Me.ParentForm, frmDataExplorerForm)
        Dim oDataExplorer As ucDataExplorer = Nothing
        If Not oDataExplorerForm Is Nothing Then
            oDataExplorer = oDataExplorerForm.DataExplorer
        Else
            Dim ctrlParent As Control = Me.Parent
            Do While Not ctrlParent Is Nothing
                If TypeOf ctrlParent Is ucDataExplorer Then
                    oDataExplorer = CType(ctrlParent, ucDataExplorer)
                    Exit Do
                End If
                ctrlParent = ctrlParent.Parent
            Loop
        End If
        If Not oDataExplorer Is Nothing Then
            oDataExplorer.ShowTab(oRi.Table.TableID, MakeInt(strAdditionalHint)) 'SF-122666
            If String.IsNullOrEmpty(strSearch) Then
                oDataExplorer.SelectItem(oRi, False)
                mctrListView.Focus()
            Else
                oDataExplorer.ActiveTab.FilterTree.Search(strSearch)
            End If
        End If
    End Sub

    Private Sub btnExpand_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExpand.Click
        Dim oDataExplorer As ucDataExplorer

        ' mdTools.FindAncestor looks for a ucDataExplorer above the button. If none is found, the
        ' click does nothing.
        oDataExplorer = TryCast(mdTools.FindAncestor(btnExpand, GetType(ucDataExplorer), 10), ucDataExplorer)
        If Not oDataExplorer Is Nothing Then
            Me.Expanded = Not Me.Expanded
            oDataExplorer.DataPane_Expand(Me.Expanded, oDataExplorer)
        End If

    End Sub

    Private Sub pnltop_Paint(sender As Object, e As PaintEventArgs) Handles pnlTop.Paint
        Dim oPen As New Pen(Color.LightGray)
        ' Draws a light-gray line down the right edge of the top panel.
        e.Graphics.DrawLine(oPen, pnlTop.Width - 1, 0, pnlTop.Width - 1, pnlTop.Height)
    End Sub

    Public Sub SetInitialFocus()
    End Sub

    Friend Sub ResizeColumnsToFit()
        ' Does nothing before InitTree.
        If mctrListView IsNot Nothing Then mctrListView.FlyGrid.ResizeColumnsToFit()

    End Sub

    Friend Sub BeforeLeave()
        ' SelectedItem may be Nothing here, before InitTree or when no row is current.
        RaiseEvent ItemDeSelecting(Me, SelectedItem())
    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)

        ' Scales the tool strip image size from the 24×24 base by the same factor the base control
        ' uses, to match the 24-pixel toolbar images.
        tsFilter.ImageScalingSize = mdTools.Scale(New Size(24, 24), factor)
    End Sub
End Class
