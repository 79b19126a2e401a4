Option Explicit On
Option Strict On

Imports mimevel
Public Class ucListView
    Inherits ucManagedControl

    Public RowStyler As ucDataGridView.RowStylerDelegate = Nothing

#Region " Window Form Designer generated code "

    '  Diese Designer-Konstruktion nicht mehr verwenden/ändern.
    Private Sub New()
        '  Hinweis: Durch folgenden Aufruf wird der InitializeComponent-Prozedur
        '  Codeunterstützung für Steuerelementdesigner bereitgestellt.
        Me.InitializeComponent()
        ' This constructor creates no Query, so the query-based members cannot be used on an
        ' instance built this way.
        If Not clTheme.IsSystemTheme Then clTheme.Current.StyleFlyGrid(Me.FlyGrid)
        Me.Initialized = True
    End Sub

    '  Hinweis: hinzugefügte Prozedur
    '  Der Designer kann ohne die folgende Prozedur nicht verwendet werden.
    '  Die Prozedur kann mit dem Designer modifiziert werden.
    '  Die Verwendung des Code-Editors ist NICHT möglich.

    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        ' Query needs the DataBlock's engine and must exist before ShownFields or the filter
        ' properties are assigned.
        Query = New clQuery(DataBlock.GetDataEngine)
        Call Me.InitializeComponent()
        If Not clTheme.IsSystemTheme Then clTheme.Current.StyleFlyGrid(Me.FlyGrid)
        Me.Initialized = True
    End Sub
#End Region

    Private WithEvents moPopUp As clPopupMenu
    Dim mstrLastParentKey As String
    Dim mstrPopUpFieldID As String
    ''' <summary>
    ''' While True, FlyGrid_ItemSelected ignores all grid selection events.
    ''' </summary>
    Dim mbBlockEvents As Boolean = False
    Dim mbFinalUpdate As Boolean = True

    Public Property CheckBoxes As Boolean
        Get
            Return FlyGrid.CheckBoxes
        End Get
        Set(value As Boolean)
            FlyGrid.CheckBoxes = value
        End Set
    End Property

    Public Property SearchFields() As String()
    Public Query As clQuery

    Private oSQL As clSQLQueryNew
    Public Function CheckedRows(ByVal strTableID As String) As List(Of clRowData)
        'Gibt alle mit einer Checkbox markiertern Zeilen zurück
        Dim ListSearchedFields As New List(Of clRowData)
        ' With checkboxes off the result is always empty. Checked subnodes of a root are added
        ' before the root itself.
        If CheckBoxes = True Then
            For Each FirstNode As ucFlyGrid.clTreeNode In FlyGrid.Nodes
                ListSearchedFields.AddRange(FirstNode.GetCheckedSubNodes(strTableID))

                If FirstNode.IsChecked Then
                    If FirstNode.Row.TableID = strTableID Then ListSearchedFields.Add(FirstNode.Row)
                End If
            Next
        End If

        Return ListSearchedFields
    End Function

    Public Function CheckedIdentifiers(ByVal strTableID As String) As List(Of clRowIdentifier)
        Dim colNewIdentifiers As New List(Of clRowIdentifier)
        Me.CheckedRows(strTableID).ForEach(Sub(oRow) colNewIdentifiers.Add(oRow.Identifier))
        Return colNewIdentifiers
    End Function

    Public Sub SetCheckedIdentifiers(ByVal colIdentifiers As List(Of clRowIdentifier))
        ' Only nodes of the first identifier's table are searched, so every identifier has to
        ' share that TableID. The call does nothing when checkboxes are off or the list is empty.
        If colIdentifiers IsNot Nothing AndAlso colIdentifiers.Count > 0 AndAlso CheckBoxes Then
            Dim oCheckedNodes As New List(Of ucFlyGrid.clTreeNode)
            For Each oNode As ucFlyGrid.clTreeNode In FlyGrid.Nodes
                oCheckedNodes.AddRange(oNode.GetNodesOfTable(colIdentifiers.First.TableID))
            Next
            colIdentifiers.ForEach(Sub(oRd)
                                       oCheckedNodes.Find(Function(oNode) (oNode.Row.Key.Equals(oRd.Key) AndAlso oNode.Row.Owner.Equals(oRd.Owner))).Checked = True
                                   End Sub)
        End If
    End Sub

    Public Event ItemSelected(Sender As ucListView, e As clRowIdentifier, bFinalUpdate As Boolean)
    Public Event ItemsDeSelecting(Sender As ucListView, e As clRowIdentifier)
    Public Event ItemDoubleClick(Sender As ucListView, e As clRowIdentifier)

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CurrentRow As clRowIdentifier
        Get
            Return moSelectedRow
        End Get
    End Property

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property IconNames() As String()()

#Region " ShownFields "

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property ShownFields() As String()()()
        Set(ByVal Value As String()()())
            ' Columns are built only once, when the grid has none. Later assignments leave both
            ' the grid and the query unchanged.
            If Not DesignMode AndAlso FlyGrid.Columns.Count = 0 Then
                '' FlyGrid
                FlyGrid.BeginInit()
                Try
                    Dim nLevel As Integer
                    For Each arrLevel In Value
                        '' Levels
                        Dim nSubLevel As Integer = 0
                        For Each arrSubLevel In arrLevel
                            '' SubLevels
                            If arrSubLevel Is Nothing OrElse arrSubLevel.Length = 0 Then
                                nSubLevel += 1
                                Continue For
                            End If
                            '' build list of fieldmap entries
                            Dim colFieldEntries As New List(Of mdFieldmap.FieldMap.Entry)
                            For Each strFieldID In arrSubLevel
                                Dim oEntry As mdFieldmap.FieldMap.Entry
                                '' add to field collection
                                Try
                                    ' CheckSubLevel has to run before GetLevel can be indexed. If
                                    ' adding the field fails, the field gets neither a query field
                                    ' nor a column entry.
                                    Query.CheckSubLevel(nLevel, nSubLevel)
                                    If Query.GetLevel(nLevel)(nSubLevel) Is Nothing Then
                                        Query.GetLevel(nLevel)(nSubLevel) = New clQuery.clQueryLevel
                                    End If
                                    Query.GetLevel(nLevel)(nSubLevel).Fields.Add(strFieldID)
                                Catch oErr As Exception
                                    mdLogger.LogError("ucListView.ShownFields",
                                                      "ucListView.ShownFields Query.GetLevel(nLevel).Fields.Add(" & strFieldID & ") failed, because " & oErr.Message,
                                                      oErr.ToString)
                                    Continue For
                                End Try
                                '' is it a special field or a generic one (eg edit_1)?
                                If strFieldID.Length = 18 Then
                                    '' special field name
                                    oEntry = FieldMap(strFieldID.Substring(12, 5))
                                    '' some fields aren't assigned to a group (= table)
                                    If mdTools.IsEmpty(oEntry.Group) Then
                                        '' if not, create a copy, set group and use it
                                        oEntry = oEntry.Clone()
                                        oEntry.Group = FieldMap(ExtensionMethods.Left(strFieldID, 5)).FriendlyName
                                    End If
                                Else
                                    '' generic field name, eg "info_1"
                                    oEntry = FieldMap(ExtensionMethods.Left(strFieldID, 5))
                                End If
                                colFieldEntries.Add(oEntry)
                            Next
                            ' Columns are shared by position across all levels. New columns are
                            ' added only when a sublevel lists more fields than the grid already
                            ' has.
                            If FlyGrid.Columns.Count < colFieldEntries.Count Then
                                '' build column headers
                                FlyGrid.AddColumns(colFieldEntries.Skip(FlyGrid.Columns.Count).Take(colFieldEntries.Count - FlyGrid.Columns.Count + 1).ToList)
                            End If
                            nSubLevel += 1
                        Next
                        nLevel += 1
                    Next
                    ' IsTree is set only if the whole loop completes. After an exception the
                    ' columns built so far stay, but IsTree is not set here.
                    FlyGrid.IsTree = True
                Catch oErr As Exception
                    '' may happen a) when someone fiddles with shownfields, ie adds columns only,
                    '' or b) if the user has to few permissions inside edocuments; this leads
                    '' to the rare situation that the user can see column headers but no data.
                    '' Should not throw any error because normally the resources (column headers) are OK.
                    mdLogger.LogError("ucListView.ShownFields", oErr.Message, oErr.ToString)
                Finally
                    FlyGrid.EndInit()
                End Try
            End If
        End Set
    End Property

#End Region

#Region " StaticFilters "

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property StaticFilters() As String()()
        Set(ByVal value As String()())
            ' Each level array and each sublevel slot must be non-null. Only query sublevels that
            ' already exist are touched, so ShownFields has to be assigned first. An empty entry
            ' still clears the old filter parts, so assigning "" removes a static filter.
            For nLevel As Integer = 0 To value.GetUpperBound(0)
                For nSubLevel As Integer = 0 To value(nLevel).GetUpperBound(0)
                    Query.CheckSubLevel(nLevel, nSubLevel)
                    If Query.GetLevel(nLevel)(nSubLevel) IsNot Nothing Then
                        Query.GetLevel(nLevel)(nSubLevel).StaticFilter.Parts.Clear()
                        If mdTools.IsNotEmpty(value(nLevel)(nSubLevel)) Then
                            Query.GetLevel(nLevel)(nSubLevel).StaticFilter.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(DataBlock, value(nLevel)(nSubLevel))))
                        End If
                    End If
                Next
            Next
        End Set
    End Property

#End Region

#Region " Additional Join Condition "

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property AdditionalJoinConditions() As String()()
        Set(ByVal value As String()())
            ' Same rules as StaticFilters. Arrays must be non-null, only sublevels already created
            ' by ShownFields are changed, and an empty entry clears the existing join condition
            ' without adding one.
            For nLevel As Integer = 0 To value.GetUpperBound(0)
                For nSubLevel As Integer = 0 To value(nLevel).GetUpperBound(0)
                    Query.CheckSubLevel(nLevel, nSubLevel)
                    If Query.GetLevel(nLevel)(nSubLevel) IsNot Nothing Then
                        Query.GetLevel(nLevel)(nSubLevel).AdditionalJoinCondition.Parts.Clear()
                        If mdTools.IsNotEmpty(value(nLevel)(nSubLevel)) Then
                            Query.GetLevel(nLevel)(nSubLevel).AdditionalJoinCondition.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(DataBlock, value(nLevel)(nSubLevel))))
                        End If
                    End If
                Next
            Next
        End Set
    End Property

#End Region

#Region " Column Headers "

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property FieldHeaders() As String()()()
        Set(ByVal value As String()()())
            Dim nHeader As Integer = 0

            For Each oLine In value
                If oLine IsNot Nothing Then
                    For Each oSubLine In oLine
                        If oSubLine IsNot Nothing Then
                            For Each strField In oSubLine
                                If strField IsNot Nothing Then
                                    ' Header names are consumed in flattened level/sublevel order.
                                    ' Nothing entries do not use up a column, and names beyond the
                                    ' column count are ignored.
                                    If FlyGrid.Columns.Count > nHeader Then
                                        FlyGrid.Columns(nHeader).HeaderText = strField
                                        nHeader += 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End Set
    End Property

#End Region

#Region " Iterate Data "

    ''' <summary>
    ''' Holds the first row of the latest load. It is reset whenever the grid is cleared for a
    ''' rebuild.
    ''' </summary>
    Public FirstRow As clRowData = Nothing

    Private Function LoadTree(
          ByVal oData As clDataEngine.clRowStream,
          Optional ByVal bReUseResults As Boolean = True,
          Optional ByVal strSearch As String = "",
          Optional NotExpandWhenCollapsded As Boolean = False) As ucFlyGrid.clTreeNode
        ' A Static local in an instance method lives per control instance, so the icon image list
        ' is assigned only on the first load.
        Static blnIconsSet As Boolean = False
        Dim nodeTemplate As ucFlyGrid.clTreeNode = Nothing
        Dim oFirstMatch As ucFlyGrid.clTreeNode = Nothing
        Dim oBestMatch As ucFlyGrid.clTreeNode = Nothing
        Dim bExpand As Boolean? = Nothing

        oData.Start()

        ' Wildcards are removed and the text lowercased, because FindMatch compares it against
        ' lowercased keys. Example: "Ab*" becomes "ab".
        strSearch = MakeText(strSearch).Replace("*", "").ToLower

        If Not blnIconsSet Then
            FlyGrid.Images = mdGlobals.IconStore.GetImageList
            blnIconsSet = True
        End If

        '' if possible re-use the resulting tree from last search and just delete the last leaves
        '' that are not part of the new result; it's much quicker to insert a value than to
        '' replace all values in a flygrid which is time intezive.

        Dim oSelectedNode As ucFlyGrid.clTreeNode = Nothing

        Try
            Using mdHourglass.SetHourglass(ParentForm)
                FlyGrid.BeginInit()

                ' Reuse happens only when the stream yields exactly one root row and the grid
                ' already has rows. If that row is found in the grid, its node becomes the root
                ' template, and AppendNodes overwrites its Row.
                If bReUseResults = True AndAlso oData.OnlyOneRow AndAlso FlyGrid.Rows.Count > 0 Then

                    nodeTemplate = FlyGrid.GetNode(oData.FirstRow, Nothing)
                    If nodeTemplate Is Nothing Then
                        '' append the first new elements to the end of the list
                        FlyGrid.Nodes.Clear()
                        FirstRow = Nothing
                    End If
                Else
                    '' fill a empty result => block events
                    mbBlockEvents = True

                    '' result is not filled with single large-search-data => clear the result
                    FlyGrid.Nodes.Clear()
                    FirstRow = Nothing

                    mbBlockEvents = False
                    '' even more dirty, stops starting event model
                    '' at least the tree is completely created before e.g. the selected node rises an event
                End If

                Dim oNodes As New List(Of eAgentur.Net.Controls.TreeGridNode)
                Dim oRow As clRowData = Nothing
                While oData.GetNewRow(oRow)
                    ' Events stay blocked while a row and its subnodes are built, so no selection
                    ' is reported for a half-built subtree.
                    mbBlockEvents = True

                    '' rows in the result must not be identically (identifier) with elements in the
                    '' found subtree, if the elements appear in different layers => reset nodetemplate
                    '' to nothing, than also in the last subnode a NodeFactory must be called, not a
                    '' GetNode
                    If nodeTemplate IsNot Nothing AndAlso Not nodeTemplate.Row.Identifier.Equals(oRow.Identifier) Then
                        nodeTemplate = Nothing
                    End If

                    oNodes.Add(AppendNodes(nodeTemplate, 0, oRow, strSearch, oFirstMatch, oBestMatch))

                    mbBlockEvents = False

                    '' set cursor to the first row
                    If FirstRow Is Nothing Then FirstRow = oRow
                End While

                ' bExpand is always Nothing here. A result smaller than the
                ' TreeExpandWhenLessThanItems setting uses the "some entries" view-mode bit,
                ' otherwise the "many entries" bit. Example: a threshold of 10 with 3 root nodes
                ' checks enExpandTreeWhenSomeEntries.
                If bExpand Is Nothing Then
                    If oNodes.Count < mdGlobals.Settings.DBProps.TreeExpandWhenLessThanItems.Value Then
                        bExpand = (Query.ViewMode And clQuery.enListViewResultsMode.enExpandTreeWhenSomeEntries) = clQuery.enListViewResultsMode.enExpandTreeWhenSomeEntries
                    Else
                        bExpand = (Query.ViewMode And clQuery.enListViewResultsMode.enExpandTreeWhenManyEntries) = clQuery.enListViewResultsMode.enExpandTreeWhenManyEntries
                    End If
                End If

                If bExpand Then
                    For Each oBaseNode As ucFlyGrid.clTreeNode In oNodes
                        If Not oBaseNode.Expanded AndAlso Not NotExpandWhenCollapsded Then oBaseNode.ExpandAll()
                    Next
                End If

                '' In a special mode the last selected entry must stay, even after tree refresh
                '' (what is before made by re-using the last (first) node template)

                If bReUseResults AndAlso oNodes.Count = 1 AndAlso oNodes(0).Nodes IsNot Nothing AndAlso CurrentRow IsNot Nothing Then
                    '' wenn nur ein Eintrag angezeigt wird, sind MainNode= SubNode und keiner hat subeinträge
                    '' und wenn zwei einträge angezeigt werden sind MainNode = Subnode(parent) und subnode hat
                    ' subeinträge
                    '' einträge

                    '' in allen 3 Fällen wird in enem einträge aufgeklappt wenn am öffentliche current Row gesetzt 
                    '' ist, 
                    '' auch abziehen, wenn die selektierte Zeile in einer anderen Tabelle steht im Vergleich zum
                    '' übergeordneten Knoten

                    For Each oBaseNode As ucFlyGrid.clTreeNode In oNodes(0).Nodes

                        If CurrentRow IsNot Nothing AndAlso CurrentRow = oBaseNode.Row AndAlso
                            CType(FlyGrid.CurrentRow, ucFlyGrid.clTreeNode).Row = CurrentRow AndAlso
                            TypeOf FlyGrid.CurrentRow.Parent Is ucFlyGrid.clTreeNode AndAlso
                            CType(FlyGrid.CurrentRow.Parent, ucFlyGrid.clTreeNode).Row <> oBaseNode.Parent.Row Then

                            'Weg aus dem Baum!!!
                            FlyGrid.CurrentRow.Parent.Nodes.Remove(FlyGrid.CurrentRow)

                            moSelectedRow = oBaseNode.Row
                            oSelectedNode = oBaseNode
                        End If
                    Next
                End If

                ' All root nodes built in this pass are added in one call, still inside
                ' BeginInit/EndInit.
                FlyGrid.Nodes.AddRange(oNodes)

                ' The previous selection is looked up again in the new tree. If it is no longer
                ' present, CurrentRow becomes Nothing.
                If CurrentRow IsNot Nothing Then
                    Dim oNode As ucFlyGrid.clTreeNode
                    oNode = FlyGrid.GetNode(CurrentRow, Nothing)
                    If oNode IsNot Nothing Then
                        moSelectedRow = oNode.Row
                    Else
                        moSelectedRow = Nothing
                    End If
                Else
                    moSelectedRow = Nothing
                End If
            End Using

        Catch oException As Exception
            mdLogger.LogException("ucListView.LoadTree", oException)
            Me.DataBlock.DataEngine.CheckAndShowTimeoutException(oException, "Befüllen der Liste", oData.SQL)
        Finally
            FlyGrid.EndInit()
        End Try

        ' This runs after EndInit, with mbBlockEvents False, so the selection of the re-found node
        ' can reach FlyGrid_ItemSelected.
        If oSelectedNode IsNot Nothing Then oSelectedNode.SelectNode()

        ' An exact match is preferred. Otherwise the first row matching by Query.Mode is returned,
        ' or Nothing.
        If oBestMatch Is Nothing Then
            Return oFirstMatch
        Else
            Return oBestMatch
        End If
    End Function

    Dim colTestKeys As New List(Of String)
    Private Sub FindMatch(ByVal strSearch As String, ByRef oFirstMatch As ucFlyGrid.clTreeNode, ByRef oBestMatch As ucFlyGrid.clTreeNode, ByVal oRow As clRowData, ByVal oNode As ucFlyGrid.clTreeNode)
        '' create match list
        If oFirstMatch Is Nothing Or oBestMatch Is Nothing Then
            colTestKeys.Clear()
            colTestKeys.Add(oRow.Key.ToLower)
            colTestKeys.Add(MakeText(oRow.RawData(0)).ToLower)
            ' SearchFields must be set before any load; For Each over Nothing throws.
            For Each strSearchField In SearchFields
                If oRow.ContainsField(strSearchField) Then
                    colTestKeys.Add(oRow.FieldData(strSearchField).ValueString.ToLower)
                End If
            Next
        End If

        ' The first match follows Query.Mode. Once it is set, later rows are only tested for exact
        ' equality, and the row that set the first match is not tested again.
        If oFirstMatch Is Nothing Then

            '' first try...
            For Each strFieldValue As String In colTestKeys
                Select Case Query.Mode
                    Case clQuery.enListViewQueryMode.enEquals
                        If strFieldValue.Equals(strSearch) Then oFirstMatch = oNode
                    Case clQuery.enListViewQueryMode.enStartsWith
                        If strFieldValue.StartsWith(strSearch) Then oFirstMatch = oNode
                    Case clQuery.enListViewQueryMode.enContains
                        If strFieldValue.Contains(strSearch) Then oFirstMatch = oNode
                End Select
            Next

        ElseIf oBestMatch Is Nothing Then

            '' second try, find a better entry
            For Each strFieldValue As String In colTestKeys
                ' An empty search never gives a best match. With enStartsWith or enContains an
                ' empty search matches the very first row tested, so that row is returned.
                If strFieldValue.Equals(strSearch) AndAlso mdTools.IsNotEmpty(strSearch) Then oBestMatch = oNode
            Next ' better match

        End If
    End Sub

    Private Function NodeFactory(ByVal oRow As clRowData, ByVal nLevel As Integer) As ucFlyGrid.clTreeNode
        NodeFactory = New ucFlyGrid.clTreeNode(oRow)
        ' Index 0 of the level's icons is the default, used when no sublevel table matches the
        ' row.
        NodeFactory.ImageKey = Me.IconNames(nLevel)(0)
        If Me.Query IsNot Nothing Then
            Dim ncol As Integer = 0
            ' ncol counts every slot, including Nothing ones, so IconNames(nLevel) must be indexed
            ' like Query.Levels(nLevel). Example: levels {Nothing, A} give a row of table A the
            ' icon IconNames(nLevel)(1). Without a table match the icon stays at index 0.
            For Each oQueryLevel In Me.Query.Levels(nLevel)
                If oQueryLevel Is Nothing Then
                    ncol += 1
                    Continue For
                End If
                If oQueryLevel.Table.TableID = oRow.TableID Then
                    NodeFactory.ImageKey = Me.IconNames(nLevel)(ncol)
                    Exit For
                End If
                ncol += 1
            Next
        End If
        ' The host's RowStyler runs before the global style-element event, so handlers of that
        ' event see its result.
        If RowStyler IsNot Nothing Then RowStyler(NodeFactory)
        mdGlobals.DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enStyleElement, NodeFactory)
    End Function

    '' Returns a treenode with all subnodes

    Private Function AppendNodes(
                          ByVal oMainNode As ucFlyGrid.clTreeNode,
                          ByVal nLevel As Integer,
                          ByVal oRow As clRowData,
                          ByVal strSearch As String,
                          ByRef oFirstMatch As ucFlyGrid.clTreeNode,
                          ByRef oBestMatch As ucFlyGrid.clTreeNode) As eAgentur.Net.Controls.TreeGridNode

        '' Get the card (either through a template or a factory
        Dim oBaseNode As ucFlyGrid.clTreeNode
        If oMainNode Is Nothing Then
            '' the mainnode is a dummy, i.e. only subnodes are of interest,
            '' so create a local basenode. It shouldn't be used, because
            '' hopefully it gets out of memory after leaving the function
            oBaseNode = NodeFactory(oRow, nLevel)
        Else
            '' a) at root level, the basenode is the first existing node
            '' b) if there is an existing subnode, use this one
            If nLevel = 0 Then
                oBaseNode = oMainNode
                oBaseNode.Row = oRow
            Else

                ' Below the root, an existing node is reused only if GetNode finds it under
                ' oMainNode.Nodes. Otherwise a new node is built.
                oBaseNode = FlyGrid.GetNode(oRow, oMainNode.Nodes)
                If oBaseNode Is Nothing Then
                    '' c) otherwise create a new node by factory
                    oBaseNode = NodeFactory(oRow, nLevel)
                Else
                    '' assign the data to the first found node
                    oBaseNode.Row = oRow
                    '' in case the underlying identity was changed in its position
                    If oBaseNode.Parent IsNot oMainNode Then
                        Dim oTarget As ucFlyGrid.clTreeNode = oBaseNode.Parent
                        If oTarget Is Nothing Then
                            Diagnostics.Trace.Assert(False, "oSubNode.Parent is nothing")
                        Else
                            Dim index As Integer = oTarget.Items.IndexOf(oBaseNode)
                            '' remove from wrong position
                            oTarget.Items.Remove(oBaseNode)
                            '' re-append to new position
                            oTarget.Items.Insert(index, oBaseNode)
                        End If
                    End If
                End If
            End If
        End If

        '' set cursor to the first row
        If FirstRow Is Nothing Then FirstRow = oRow

        '' special case if base node is PML or anotherthing from PO or PA =? don´t mind of the better search word
        ' usecase is if a search(text) (wort) is in the same entry in more than one table, than 
        If oFirstMatch IsNot Nothing AndAlso oFirstMatch.Row.TableID = "10" AndAlso oRow.TableID = "80" _
         Then 'Organisationseinheit => Berufsauslegung bleibt über Berufszulassung ..
        Else
            FindMatch(strSearch, oFirstMatch, oBestMatch, oRow, oBaseNode)
        End If


        '' Attach subnodes but keep in mind that the subnode can be found on a different
        '' place in the tree somewhere else in the flygrid; it must be reparented
        '' in that case.

        For Each CurRow In oRow.SubRows
            Dim oNode As eAgentur.Net.Controls.TreeGridNode
            oNode = AppendNodes(oBaseNode, nLevel + 1, CurRow, strSearch, oFirstMatch, oBestMatch)
            ' A reused node is already in place. Adding it again would duplicate it in the Nodes
            ' collection.
            If oBaseNode.Nodes.Contains(oNode) Then
                '' do nothing, since the node is still in place...
            Else
                oBaseNode.Nodes.Add(oNode)
            End If
        Next CurRow

        Return oBaseNode
    End Function

    ''' <summary>
    ''' Only a string, a single clRowIdentifier or an array of them is accepted. Any other type
    ''' throws.
    ''' </summary>
    Public Function Requery(ByVal oSearch As Object) As ucFlyGrid.clTreeNode
        If TypeOf oSearch Is String Then
            Return Requery(CType(oSearch, String))
        ElseIf TypeOf oSearch Is clRowIdentifier Then
            Return Requery({CType(oSearch, clRowIdentifier)}, False)
        ElseIf TypeOf oSearch Is clRowIdentifier() Then
            Return Requery(CType(oSearch, clRowIdentifier()), False)
        Else
            Throw New mimevel.common.Exceptions.MimevelException("ucListView: Requery für Typ " & TypeName(oSearch) & " ist nicht implementiert!")
        End If
    End Function

    ''' <summary>
    ''' bReUseResults is False, so a text search always rebuilds the tree. Any exception ends in a
    ''' Nothing result, and ResumeLayout runs in Finally.
    ''' </summary>
    Public Function Requery(ByVal strSearch As String) As ucFlyGrid.clTreeNode
        Try
            Using mdHourglass.SetHourglass(ParentForm)

                Query.Search = strSearch

                '' Fixes a WinNT 4.0 issue
                SuspendLayout()

                Return LoadTree(Query.GetRowReader, False, strSearch)
            End Using
        Catch oErr As Exception
        Finally
            ResumeLayout()
        End Try
        Return Nothing
    End Function

    Public Function Requery(
                          ByVal oID() As clRowIdentifier,
                          Optional ByVal bNotExpandWhenCollapsed As Boolean = False) As ucFlyGrid.clTreeNode

        ' MaxRecords is lifted to -1 for the identifier lookup and restored in Finally, even when
        ' loading fails.
        Dim nMaxRecords As Integer = Query.MaxRecords
        Try

            Using mdHourglass.SetHourglass(ParentForm)

                Query.Search = oID
                Query.MaxRecords = -1
                Return LoadTree(Query.GetRowReader, True,, bNotExpandWhenCollapsed)
            End Using
        Catch oErr As Exception
        Finally
            Query.MaxRecords = nMaxRecords
        End Try
        Return Nothing
    End Function

#End Region

#Region "set a specific tree of items"

    Public Function ForceShowSingleItem(ByVal oID As clRowIdentifier) As ucFlyGrid.clTreeNode
        Try

            Using mdHourglass.SetHourglass(ParentForm)
                Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                oFilter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oID))
                ' Loads only the given row through an explicit filter, reusing the existing tree
                ' where possible. Errors end in Nothing.
                Return LoadTree(Query.GetExplicitFilteredData(oFilter), True,, False)
            End Using
        Catch oErr As Exception
        End Try

        Return Nothing
    End Function

    '' ID einer Individuen-Node, zB pv-ID...
    Private moSelectedRow As clRowData

    Public Function SelectRow(ByVal oRowIdentifier As clRowIdentifier,
                              Optional ByVal bForceUpdate As Boolean = False,
                              Optional ByVal bThrowErrorIfNotFound As Boolean = True,
                              Optional ByVal bNotExpandWhenCollapsed As Boolean = False) As Boolean

        'without selection, theire's no moSelectedRow
        If oRowIdentifier Is Nothing Then
            Return True
        Else
            'test, if the identifier exist in the dataengine
            If DataBlock.GetDataEngine.CheckUniqueID(oRowIdentifier) = True Then
                If bThrowErrorIfNotFound Then
                    Throw New mimevel.common.Exceptions.MimevelException("Datensatz '" & oRowIdentifier.Key & "' kann nicht selektiert werden. Der Datensatz existiert nicht.")
                End If
                Return False
            End If

            'if youre'nt sure if the identifier has to exist, no error throwing
            Try
                '' make sure, flygrid contains identifier
                If bForceUpdate Then Requery({oRowIdentifier}, bNotExpandWhenCollapsed)

                Dim oNode As ucFlyGrid.clTreeNode = FlyGrid.GetNode(oRowIdentifier, Nothing)
                '' any node for the rowidentifier found?
                If oNode IsNot Nothing Then
                    '' if the found node is already marked as selected, don´t select it again and cause and event
                    If Not CType(oNode, DataGridViewRow).Selected OrElse bForceUpdate Then
                        mdGlobals.DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enStyleElement, oNode)
                        '' all levels of the node must be expanded to see the node 
                        '' actually marks the node and its parent nodes as to be expanded
                        ' before the tree is built or rebuild
                        FlyGrid.SetSelectedNode(oNode)

                        '' very dirty hack. With causes the node be expanded, which is (hopefully)
                        '' the quickest way to find its row and have it marked as selected (in 1.0 version
                        '' its shifted in the visual area
                        '' selects Node and cause all needed events
                        ' see code in ucEdoc->ucEdocListView_ItemSelected bis end of function
                        mbBlockEvents = True
                        oNode.SelectNode(bNotExpandWhenCollapsed)
                        mbBlockEvents = False


                    End If
                    Return True
                ElseIf bThrowErrorIfNotFound Then
                    '' The row could not be accessed
                    Throw New mdGlobals.clLocalizedException(
                    "Datensatz nicht gefunden. Sie besitzen evtl. nicht die notwendigen Berechtigungen.")
                End If
            Catch oException As Exception
                If bThrowErrorIfNotFound Then
                    DataBlock.DataEngine.CheckAndShowTimeoutException(oException, "Laden eines Datensatzes", "select row identifier " & oRowIdentifier.FullID)
                    Throw New mimevel.common.Exceptions.MimevelException("Datensatz '" & oRowIdentifier.Key & "' kann nicht selektiert werden.", oException)
                End If
            End Try
            ' This is reached when the node is missing, or an exception occurred, and
            ' bThrowErrorIfNotFound is False.
            Return False
        End If

    End Function

#End Region

    '' it is not every time needed to reload the whole list
    '' even with the use of rowIDs, the list contain alle subnodes of a main node
    '' causes more reading. With these sub in the and overloaded clear or sub clear

    Public Sub ClearTree(Optional ByVal bWithFinalUpdate As Boolean = True)
        Try
            ' mbFinalUpdate is passed on with the empty-tree ItemSelected raised during Clear, and
            ' it is reset to True in Finally.
            mbFinalUpdate = bWithFinalUpdate
            '' just calls the standard clear function
            FlyGrid.Nodes.Clear()
        Catch oError As Exception
        Finally
            mbFinalUpdate = True
        End Try
    End Sub

    Public Sub ClearSelection()
        '' any selected item? Oftne happens, if the listview ist broadcasted and also on the
        '' own formular, the rowidentifier is unknown ->nothing
        If CurrentRow IsNot Nothing AndAlso FlyGrid.GetNode(CurrentRow, Nothing) IsNot Nothing Then
            '' if there is nothing in the package, the functioncall to clear rows must not occur 
            Try
                ' Only the grid row is deselected. CurrentRow keeps its value.
                CType(FlyGrid.GetNode(CurrentRow, Nothing), DataGridViewRow).Selected = False
            Catch oException As Exception
            End Try
        End If
    End Sub

#Region " Filter Popup "

    Public Sub InitFilterPopup(ByVal strKeyField As String, ByVal strFieldID As String, ByVal strFilterField As String)
        Dim oSQL As New clSQLQuery(DataBlock)
        ' The first two characters of the key field select the TableMap entry whose owner field
        ' restricts the list.
        Dim oEntry As TableMap.Entry = TableMap(ExtensionMethods.Left(strKeyField, 2))
        Dim oResults(,) As Object

        '' make sure we have all id, name fields in query
        oSQL.AddFields(New String() {strKeyField, strFieldID})

        '' add clauses from view
        oSQL.AddSimpleWhereClause(oEntry.OwnerField, DataBlock.GetOwner(oEntry.TableID))

        '' build listview
        oResults = DataBlock.GetDataEngine.GetListFromQuery(oSQL)
        If oResults IsNot Nothing Then
            moPopUp = New clPopupMenu
            moPopUp.AllowOptions = True
            mstrPopUpFieldID = strFilterField
            For I As Integer = oResults.GetLowerBound(0) To oResults.GetUpperBound(0)
                ' Column 1 is the shown text, and column 0 is stored as the item key through
                ' Str2Key.
                moPopUp.AddEntry(MakeText(oResults(I, 1)), mdTools.Str2Key(MakeText(oResults(I, 0))), True)
            Next
        End If

        '' assign popup
        ContextMenuStrip = moPopUp
    End Sub

    Private Sub moPopUp_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles moPopUp.ItemClicked
        '' change the clause disposer values
        Dim oField As FieldMap.Entry
        Dim oFieldData As clRowData.clFieldData
        Dim oCondition As clSQLQueryNew.clCondition
        Dim strNewValue As String
        Dim bChecked As Boolean

        ' The exclusion list is rebuilt from scratch on each click, and the entries are combined
        ' with OR.
        Query.Exclude.Parts.Clear()
        Query.Exclude.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR

        oField = FieldMap(mstrPopUpFieldID)

        For Each oItem As ToolStripItem In moPopUp.Items
            If TypeOf (oItem) Is ToolStripButton Then
                bChecked = CType(oItem, ToolStripButton).Checked
                ' The clicked item's Checked state is inverted here, treating it as not yet
                ' toggled.
                If oItem Is e.ClickedItem Then bChecked = Not bChecked

                If bChecked Then
                    strNewValue = Key2Str(MakeText(oItem.Tag))
                    oFieldData = New clRowData.clFieldData(oField, strNewValue)
                    oCondition = New clSQLQueryNew.clCondition(oFieldData, enClause_Operator.Clause_Equals)
                    Query.Exclude.Parts.Add(oCondition)
                End If
            End If
        Next

        ' Reloads with the current search so the new exclusions apply. This path always rebuilds
        ' the tree.
        Requery(Query.Search)
    End Sub

#End Region

#Region "high level control communication"

    ''' <summary>
    ''' The event's internal goal is to abbreviate the number of low level events
    ''' </summary>
    ''' <param name="oRow"></param>
    ''' <remarks>May have to be renamed, since this remains one level below the default behavoiur of FlyGrid_ItemSelected</remarks>
    Private Sub FlyGrid_ItemDeSelecting(ByVal oRow As ucFlyGrid.clTreeNode) Handles FlyGrid.ItemDeSelecting
        OnItemsDeSelecting(oRow.Row)
    End Sub

    ''' <summary>
    ''' The event's internal goal is to abbreviate the number of low level events, and to treat all events
    ''' without controlling what happens if a RowDoubleClick is done in Listview
    ''' </summary>
    ''' <param name="oRow"></param>
    ''' <remarks></remarks>
    Private Sub FlyGrid_ItemDoubleClick(ByVal oRow As ucFlyGrid.clTreeNode) Handles FlyGrid.ItemDoubleClick
        RaiseEvent ItemDoubleClick(Me, oRow.Row)
    End Sub

    Private Sub FlyGrid_ItemSelected(ByVal oNode As ucFlyGrid.clTreeNode) Handles FlyGrid.ItemSelected
        If Not mbBlockEvents Then
            Try
                Using mdHourglass.SetHourglass(ParentForm)

                    If oNode IsNot Nothing Then
                        '' selected element is practically on grid, but no evend should be fired
                        If Not oNode.Enabled Then Exit Sub
                        '' something dumm has happend here, like encrypted text field
                        If oNode.Row.IsEmpty Then Exit Sub
                        moSelectedRow = oNode.Row
                        If oNode.Parent IsNot Nothing Then
                            '' select all parents
                            Dim oCurrentNode = oNode.Parent
                            ' Parents are reported only when the parent chain differs from the
                            ' last selection. They go nearest parent first, up to the root, each
                            ' with bFinalUpdate False, and the clicked node follows with True.
                            If oCurrentNode.Row.Identifier.FullID <> mstrLastParentKey Then
                                mstrLastParentKey = oCurrentNode.Row.Identifier.FullID
                                '' deselect all non-mouse-changed-parents in reverse order (childs first)
                                Do
                                    OnItemSelected(oCurrentNode.Row, False)
                                    oCurrentNode = oCurrentNode.Parent
                                Loop Until oCurrentNode Is Nothing
                            End If
                        Else
                            ' A root selection stores its own ID, so choosing a child of it later
                            ' does not report the root again.
                            mstrLastParentKey = oNode.Row.Identifier.FullID
                        End If
                        OnItemSelected(oNode.Row, True)
                    Else
                        '' empty tree
                        moSelectedRow = Nothing
                        mstrLastParentKey = Nothing
                        ' An empty tree still raises ItemSelected, with a dummy identifier built
                        ' from the table of level 0, sublevel 0. It passes mbFinalUpdate, which
                        ' ClearTree may have set to False.
                        OnItemSelected(mdGlobals.CreateDummyRowIdentifier(DataBlock, Query.GetLevel(0)(0).Table), mbFinalUpdate)
                    End If
                End Using
            Catch oErr As Exception
                mdTools.ShowError(oErr)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only inherited event, che higher level event is ItemSelected. What is reasonable?
    ''' </summary>
    ''' <param name="oRowIdentifier"></param>
    Protected Overloads Sub OnItemSelected(ByVal oRowIdentifier As clRowIdentifier, ByVal bFinalUpdate As Boolean)

        ' While suppressed, the row is still loaded through DataBlock.GetRow, but no ItemSelected
        ' is raised.
        If SuppressSelChangedEvent Then
            DataBlock.GetRow(oRowIdentifier)
        Else
            '''' if it goes here , the event will be rised
            RaiseEvent ItemSelected(Me, oRowIdentifier, bFinalUpdate)

        End If

    End Sub

    Protected Overloads Sub OnItemsDeSelecting(ByVal oRowIdentifier As clRowIdentifier)
        RaiseEvent ItemsDeSelecting(Me, oRowIdentifier)
    End Sub

    Public Property SuppressSelChangedEvent As Boolean

#End Region

End Class
