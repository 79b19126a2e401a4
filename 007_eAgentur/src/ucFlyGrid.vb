Imports eAgentur.Net.Controls

''' <summary>
''' The tree list of the explorer (ucListView): a TreeGridView whose nodes carry the rows of the
''' query levels, with icons of the IconStore, optional check boxes and sorting by column. It
''' reports the selected, deselected and double-clicked node.
''' </summary>
Public Class ucFlyGrid
    Inherits TreeGridView

    Public Event ItemSelected(ByVal oNode As clTreeNode)
    Public Event ItemDeSelecting(ByVal oNode As clTreeNode)
    Public Event ItemDoubleClick(ByVal oNode As clTreeNode)

    ''' <summary>Compares numbers and dates by value when sorting, else as text.</summary>
    Public Property UseMimevelComparer As Boolean

    Private moLastSelected As clTreeNode
    Private mnSortColumn As Integer = -1
    Private mbSortAscending As Boolean = True

    ''' <summary>The icons, by name (ImageKey of the nodes).</summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Images As ImageList
        Get
            Return ImageList
        End Get
        Set(value As ImageList)
            ImageList = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property VerticalScrollbarVisible As Boolean
        Get
            Return Controls.OfType(Of VScrollBar)().Any(Function(s) s.Visible)
        End Get
    End Property

    ''' <summary>One text column for each field, headed by its friendly name.</summary>
    Public Sub AddColumns(ByVal colFields As List(Of mdFieldmap.FieldMap.Entry))
        For Each oField In colFields
            Columns.Add(New DataGridViewTextBoxColumn With {.Name = oField.FieldID, .HeaderText = oField.FriendlyName, .Tag = oField,
                                                            .SortMode = DataGridViewColumnSortMode.Programmatic})
        Next
    End Sub

    ''' <summary>
    ''' The node of a record among colNodes and their children, or in the whole tree.
    ''' </summary>
    Public Function GetNode(ByVal oRI As clRowIdentifier, Optional ByVal colNodes As TreeGridNodeCollection = Nothing) As clTreeNode
        If oRI Is Nothing Then Return Nothing
        For Each oNode As TreeGridNode In If(colNodes, Nodes)
            Dim oTreeNode = TryCast(oNode, clTreeNode)
            If oTreeNode IsNot Nothing AndAlso oTreeNode.Row IsNot Nothing AndAlso oTreeNode.Row.TableID = oRI.TableID AndAlso
               oTreeNode.Row.Key = oRI.Key AndAlso oTreeNode.Row.Owner = oRI.Owner Then Return oTreeNode
            Dim oFound As clTreeNode = GetNode(oRI, oNode.Nodes)
            If oFound IsNot Nothing Then Return oFound
        Next
        Return Nothing
    End Function

    ''' <summary>Expands the parents of the node, so that it stands in the grid.</summary>
    Public Sub SetSelectedNode(ByVal oNode As clTreeNode)
        Dim colParents As New List(Of TreeGridNode)
        Dim oParent As TreeGridNode = oNode.Parent
        While oParent IsNot Nothing
            colParents.Insert(0, oParent)
            oParent = oParent.Parent
        End While
        colParents.ForEach(Sub(p) p.Expand())
    End Sub

    ''' <summary>Widens or narrows the columns in proportion so that they fill the visible width.</summary>
    Public Sub ResizeColumnsToFit()
        Dim colVisible = Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).ToList
        If colVisible.Count = 0 Then Exit Sub
        Dim nAvailable As Integer = ClientSize.Width - If(VerticalScrollbarVisible, SystemInformation.VerticalScrollBarWidth, 0) - If(RowHeadersVisible, RowHeadersWidth, 0) - 2
        Dim nTotal As Integer = colVisible.Sum(Function(c) c.Width)
        If nAvailable <= 0 OrElse nTotal <= 0 Then Exit Sub
        For Each oColumn In colVisible
            oColumn.Width = Math.Max(oColumn.MinimumWidth, CInt(oColumn.Width * nAvailable / nTotal))
        Next
    End Sub

    Protected Overrides Function IsNodeChecked(oNode As TreeGridNode) As Boolean
        Return TryCast(oNode, clFlyGridNodeBase)?.Checked
    End Function

    Protected Overrides Sub ToggleNodeChecked(oNode As TreeGridNode)
        Dim oBase = TryCast(oNode, clFlyGridNodeBase)
        If oBase IsNot Nothing Then oBase.Checked = Not oBase.Checked
    End Sub

    Protected Overrides Function GetNodeImage(oNode As TreeGridNode) As Image
        Dim strKey As String = TryCast(oNode, clFlyGridNodeBase)?.ImageKey
        If ImageList Is Nothing OrElse String.IsNullOrEmpty(strKey) OrElse Not ImageList.Images.ContainsKey(strKey) Then Return Nothing
        Return ImageList.Images(strKey)
    End Function

    ''' <summary>
    ''' The change is reported once the caller that selected is done (ucListView selects with its
    ''' events held back), with the node that is current then.
    ''' </summary>
    Protected Overrides Sub OnSelectionChanged(e As EventArgs)
        MyBase.OnSelectionChanged(e)
        If Not IsHandleCreated Then
            ReportSelection()
        ElseIf Not mbSelectionPending Then
            mbSelectionPending = True
            BeginInvoke(New Action(AddressOf ReportSelection))
        End If
    End Sub

    Private mbSelectionPending As Boolean

    Private Sub ReportSelection()
        mbSelectionPending = False
        Dim oNode = TryCast(CurrentRow, clTreeNode)
        If oNode Is moLastSelected Then Exit Sub
        If moLastSelected IsNot Nothing Then RaiseEvent ItemDeSelecting(moLastSelected)
        moLastSelected = oNode
        RaiseEvent ItemSelected(oNode)
    End Sub

    Protected Overrides Sub OnCellDoubleClick(e As DataGridViewCellEventArgs)
        MyBase.OnCellDoubleClick(e)
        If e.RowIndex < 0 Then Exit Sub
        Dim oNode = TryCast(Rows(e.RowIndex), clTreeNode)
        If oNode IsNot Nothing Then RaiseEvent ItemDoubleClick(oNode)
    End Sub

    ''' <summary>
    ''' A click on a column header sorts the nodes of every level by that column, a second click
    ''' turns the order round.
    ''' </summary>
    Protected Overrides Sub OnColumnHeaderMouseClick(e As DataGridViewCellMouseEventArgs)
        MyBase.OnColumnHeaderMouseClick(e)
        If e.ColumnIndex < 0 Then Exit Sub
        mbSortAscending = Not (mnSortColumn = e.ColumnIndex AndAlso mbSortAscending)
        mnSortColumn = e.ColumnIndex
        SortNodes(Nodes)
        Dim oSelected As clTreeNode = moLastSelected
        RefreshNodeRows()
        For Each oColumn As DataGridViewColumn In Columns
            oColumn.HeaderCell.SortGlyphDirection = If(oColumn.Index = mnSortColumn, If(mbSortAscending, SortOrder.Ascending, SortOrder.Descending), SortOrder.None)
        Next
        If oSelected IsNot Nothing Then oSelected.SelectNode()
    End Sub

    Private Sub SortNodes(ByVal colNodes As TreeGridNodeCollection)
        colNodes.Sort(Function(a, b) If(mbSortAscending, 1, -1) * CompareValues(NodeText(a), NodeText(b)))
        For Each oNode As TreeGridNode In colNodes
            SortNodes(oNode.Nodes)
        Next
    End Sub

    Private Function NodeText(ByVal oNode As TreeGridNode) As String
        Dim oTreeNode = TryCast(oNode, clTreeNode)
        Return If(oTreeNode?.Row Is Nothing, "", oTreeNode.Row.Text(mnSortColumn))
    End Function

    Private Function CompareValues(ByVal strA As String, ByVal strB As String) As Integer
        If UseMimevelComparer Then
            Dim nA, nB As Decimal
            If Decimal.TryParse(strA, nA) AndAlso Decimal.TryParse(strB, nB) Then Return nA.CompareTo(nB)
            Dim dA, dB As Date
            If Date.TryParse(strA, dA) AndAlso Date.TryParse(strB, dB) Then Return dA.CompareTo(dB)
        End If
        Return String.Compare(strA, strB, StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' What every node of the grid has: an icon name, a check state and whether it can be chosen.
    ''' </summary>
    Public MustInherit Class clFlyGridNodeBase
        Inherits TreeGridNode

        Private mbChecked As Boolean
        Private mstrImageKey As String
        Public Property Enabled As Boolean = True

        Public Property ImageKey As String
            Get
                Return mstrImageKey
            End Get
            Set(value As String)
                mstrImageKey = value
                If IsSited Then DataGridView.InvalidateRow(Index)
            End Set
        End Property

        Public Property Checked As Boolean
            Get
                Return mbChecked
            End Get
            Set(value As Boolean)
                mbChecked = value
                If IsSited Then DataGridView.InvalidateRow(Index)
            End Set
        End Property

        Public ReadOnly Property IsChecked As Boolean
            Get
                Return mbChecked
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A node for one row of the query; its cells show the row's fields in column order.
    ''' </summary>
    Public Class clTreeNode
        Inherits clFlyGridNodeBase

        Private moRow As clRowData

        Public Sub New(ByVal oRow As clRowData)
            moRow = oRow
        End Sub

        Public Property Row As clRowData
            Get
                Return moRow
            End Get
            Set(value As clRowData)
                moRow = value
                If IsSited Then OnSited()
            End Set
        End Property

        Public Shadows ReadOnly Property Parent As clTreeNode
            Get
                Return TryCast(MyBase.Parent, clTreeNode)
            End Get
        End Property

        ''' <summary>The child nodes (same as Nodes).</summary>
        Public ReadOnly Property Items As TreeGridNodeCollection
            Get
                Return Nodes
            End Get
        End Property

        Protected Friend Overrides Sub OnSited()
            If moRow Is Nothing Then Exit Sub
            For i As Integer = 0 To Cells.Count - 1
                Cells(i).Value = moRow.Text(i)
            Next
        End Sub

        ''' <summary>
        ''' Makes the node the current row. A node in a collapsed part of the tree is shown first,
        ''' unless bNotExpandWhenCollapsed is set.
        ''' </summary>
        Public Sub SelectNode(Optional ByVal bNotExpandWhenCollapsed As Boolean = False)
            Dim oGrid = TryCast(Grid, ucFlyGrid)
            If oGrid Is Nothing Then Exit Sub
            If Not IsSited Then
                If bNotExpandWhenCollapsed Then Exit Sub
                oGrid.SetSelectedNode(Me)
            End If
            Dim oCell = Cells.Cast(Of DataGridViewCell).FirstOrDefault(Function(c) c.Visible)
            If oCell Is Nothing Then Exit Sub
            oGrid.ClearSelection()
            oGrid.CurrentCell = oCell
            Selected = True
        End Sub

        ''' <summary>The checked rows of the table among all nodes below this one.</summary>
        Public Function GetCheckedSubNodes(ByVal strTableID As String) As List(Of clRowData)
            Dim colResult As New List(Of clRowData)
            For Each oChild In Nodes.OfType(Of clTreeNode)
                If oChild.IsChecked AndAlso oChild.Row.TableID = strTableID Then colResult.Add(oChild.Row)
                colResult.AddRange(oChild.GetCheckedSubNodes(strTableID))
            Next
            Return colResult
        End Function

        ''' <summary>This node and all below it whose row is of the table.</summary>
        Public Function GetNodesOfTable(ByVal strTableID As String) As List(Of clTreeNode)
            Dim colResult As New List(Of clTreeNode)
            If moRow IsNot Nothing AndAlso moRow.TableID = strTableID Then colResult.Add(Me)
            For Each oChild In Nodes.OfType(Of clTreeNode)
                colResult.AddRange(oChild.GetNodesOfTable(strTableID))
            Next
            Return colResult
        End Function
    End Class
End Class
