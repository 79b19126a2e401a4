Namespace Net.Controls

    ''' <summary>
    ''' A row of a TreeGridView that has child nodes. Root nodes have Level 1 and no Parent. A node
    ''' stands in the grid (IsSited) while it is a root or all its parents are expanded.
    ''' </summary>
    Public Class TreeGridNode
        Inherits DataGridViewRow

        Private ReadOnly moNodes As TreeGridNodeCollection
        Private mbExpanded As Boolean
        Friend moParent As TreeGridNode
        Friend moGrid As TreeGridView

        Public Sub New()
            moNodes = New TreeGridNodeCollection(Me)
        End Sub

        Public ReadOnly Property Nodes As TreeGridNodeCollection
            Get
                Return moNodes
            End Get
        End Property

        Public ReadOnly Property Parent As TreeGridNode
            Get
                Return moParent
            End Get
        End Property

        ''' <summary>The grid of the tree the node belongs to, sited or not.</summary>
        Public ReadOnly Property Grid As TreeGridView
            Get
                Return If(moParent Is Nothing, moGrid, moParent.Grid)
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                Return If(moParent Is Nothing, 1, moParent.Level + 1)
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return moNodes.Count > 0
            End Get
        End Property

        Public ReadOnly Property Expanded As Boolean
            Get
                Return mbExpanded
            End Get
        End Property

        Public ReadOnly Property IsSited As Boolean
            Get
                Return DataGridView IsNot Nothing AndAlso Index >= 0
            End Get
        End Property

        Public Overridable Function Expand() As Boolean
            If mbExpanded Then Return True
            If Grid IsNot Nothing AndAlso Not Grid.OnExpanding(Me) Then Return False
            mbExpanded = True
            If IsSited Then Grid.ShowChildren(Me)
            If Grid IsNot Nothing Then Grid.OnExpanded(Me)
            Return True
        End Function

        Public Overridable Function Collapse() As Boolean
            If Not mbExpanded Then Return True
            If Grid IsNot Nothing AndAlso Not Grid.OnCollapsing(Me) Then Return False
            If IsSited Then Grid.HideChildren(Me)
            mbExpanded = False
            If Grid IsNot Nothing Then Grid.OnCollapsed(Me)
            Return True
        End Function

        Public Sub ExpandAll()
            Expand()
            For Each oNode As TreeGridNode In moNodes
                oNode.ExpandAll()
            Next
        End Sub

        ''' <summary>Called when the node's row enters the grid, after its cells exist.</summary>
        Protected Friend Overridable Sub OnSited()
        End Sub
    End Class

End Namespace
