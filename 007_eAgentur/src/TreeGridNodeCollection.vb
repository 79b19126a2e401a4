Namespace Net.Controls

    ''' <summary>
    ''' The child nodes of a TreeGridNode, or the root nodes of a TreeGridView. Adding or removing
    ''' a node puts its row into the grid or takes it out, as far as the tree is expanded.
    ''' </summary>
    Public Class TreeGridNodeCollection
        Implements IEnumerable(Of TreeGridNode)

        Private ReadOnly mlstNodes As New List(Of TreeGridNode)
        Private ReadOnly moOwnerNode As TreeGridNode
        Private ReadOnly moOwnerGrid As TreeGridView

        Friend Sub New(oOwner As TreeGridNode)
            moOwnerNode = oOwner
        End Sub

        Friend Sub New(oOwner As TreeGridView)
            moOwnerGrid = oOwner
        End Sub

        Private ReadOnly Property Grid As TreeGridView
            Get
                Return If(moOwnerGrid, moOwnerNode.Grid)
            End Get
        End Property

        ''' <summary>True while the nodes of this collection stand in the grid.</summary>
        Private ReadOnly Property Shown As Boolean
            Get
                Return If(moOwnerGrid IsNot Nothing, True, moOwnerNode.Expanded AndAlso moOwnerNode.IsSited)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mlstNodes.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(nIndex As Integer) As TreeGridNode
            Get
                Return mlstNodes(nIndex)
            End Get
        End Property

        Public Function IndexOf(oNode As TreeGridNode) As Integer
            Return mlstNodes.IndexOf(oNode)
        End Function

        Public Function Contains(oNode As TreeGridNode) As Boolean
            Return mlstNodes.Contains(oNode)
        End Function

        Public Sub Add(oNode As TreeGridNode)
            Insert(mlstNodes.Count, oNode)
        End Sub

        Public Sub AddRange(colNodes As IEnumerable(Of TreeGridNode))
            For Each oNode In colNodes.ToList
                Add(oNode)
            Next
        End Sub

        Public Sub Insert(nIndex As Integer, oNode As TreeGridNode)
            ' A node stands in one place of the tree only.
            If oNode.Parent IsNot Nothing Then
                oNode.Parent.Nodes.Remove(oNode)
            ElseIf oNode.moGrid IsNot Nothing AndAlso oNode.moGrid.Nodes IsNot Me Then
                oNode.moGrid.Nodes.Remove(oNode)
            End If
            mlstNodes.Insert(Math.Min(nIndex, mlstNodes.Count), oNode)
            oNode.moParent = moOwnerNode
            oNode.moGrid = moOwnerGrid
            If Shown AndAlso Grid IsNot Nothing Then Grid.ShowNode(oNode)
        End Sub

        Public Function Remove(oNode As TreeGridNode) As Boolean
            If Not mlstNodes.Contains(oNode) Then Return False
            If oNode.IsSited Then oNode.Grid.HideNode(oNode)
            mlstNodes.Remove(oNode)
            oNode.moParent = Nothing
            oNode.moGrid = Nothing
            Return True
        End Function

        Public Sub Clear()
            For Each oNode In mlstNodes.ToList
                Remove(oNode)
            Next
        End Sub

        ''' <summary>Orders the nodes, and with them their rows in the grid.</summary>
        Public Sub Sort(oComparison As Comparison(Of TreeGridNode))
            mlstNodes.Sort(oComparison)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TreeGridNode) Implements IEnumerable(Of TreeGridNode).GetEnumerator
            Return mlstNodes.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
