' Shows a tree of TreeGridNodes in a DataGridView. Only sited nodes have a row, and the order of
' Rows always follows the tree depth first, over the expanded nodes only. Nodes and their
' collections call back into the Friend Show and Hide methods and the On methods. The Show and
' Hide methods add or remove rows at the right index. The On methods raise the events, whose
' Cancel flag can stop a change. The first column is painted by hand. A mouse down in that column
' and the Right and Left keys expand or collapse nodes, using the same layout as the painting.
Imports garveLin.Net.Controls

Namespace Net.Controls

    ''' <summary>
    ''' A DataGridView that shows a tree of TreeGridNodes: the first column draws each node indented
    ''' by its level, with a +/- box for nodes with children (a click on it expands or collapses),
    ''' optionally a check box and an image from ImageList.
    ''' </summary>
    Public Class TreeGridView
        Inherits DataGridView

        ''' <summary>
        ''' Each event passes the node as sender; a handler that sets Cancel on Expanding or
        ''' Collapsing makes Expand or Collapse return False and leaves the node as it was.
        ''' </summary>
        Public Event NodeExpanding As ExpandingEventHandler
        Public Event NodeExpanded As ExpandedEventHandler
        Public Event NodeCollapsing As CollapsingEventHandler
        Public Event NodeCollapsed As CollapsedEventHandler

        ''' <summary>
        ''' Root nodes; their collection is owned by the grid, so it counts as always shown and
        ''' adding a root puts its row in at once.
        ''' </summary>
        Private ReadOnly moNodes As TreeGridNodeCollection
        ''' <summary>
        ''' Nesting depth of BeginInit and EndInit; layout is suspended only at the outermost
        ''' BeginInit and resumed when the depth falls back to zero.
        ''' </summary>
        Private mnInitCount As Integer
        Public Property ImageList As ImageList
        Public Property Indent As Integer = 16
        ''' <summary>
        ''' When False, nodes are drawn flat with no indent and no +/- box, and clicks never expand
        ''' or collapse.
        ''' </summary>
        Public Property IsTree As Boolean = True
        Public Property CheckBoxes As Boolean

        Public Sub New()
            moNodes = New TreeGridNodeCollection(Me)
            ' Keeps the new-row placeholder out of Rows, so every row comes from ShowNode and
            ' Rows.Count counts node rows only.
            AllowUserToAddRows = False
        End Sub

        ''' <summary>
        ''' The designer neither shows nor serializes the node tree.
        ''' </summary>
        <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property Nodes As TreeGridNodeCollection
            Get
                Return moNodes
            End Get
        End Property

        ''' <summary>The node of the current row.</summary>
        <System.ComponentModel.Browsable(False)>
        Public Shadows ReadOnly Property CurrentRow As TreeGridNode
            Get
                ' Nothing when there is no current row or the current row is not a TreeGridNode.
                Return TryCast(MyBase.CurrentRow, TreeGridNode)
            End Get
        End Property

        Public Sub BeginInit()
            If mnInitCount = 0 Then SuspendLayout()
            mnInitCount += 1
        End Sub

        Public Sub EndInit()
            ' An EndInit without a matching BeginInit is ignored, so the depth never goes below
            ' zero.
            If mnInitCount = 0 Then Exit Sub
            mnInitCount -= 1
            If mnInitCount = 0 Then ResumeLayout()
        End Sub

#Region " Rows of the nodes "

        ''' <summary>
        ''' Finds the row of the last visible row in the node's subtree by following its last sited
        ''' child down. Example: a node on row 3 whose expanded children are on rows 4 and 5, with
        ''' the child on row 5 collapsed, gives 5. A collapsed node, or one with no sited child,
        ''' gives its own index.
        ''' </summary>
        Private Function LastRowIndex(oNode As TreeGridNode) As Integer
            If oNode.Expanded AndAlso oNode.HasChildren Then
                For i As Integer = oNode.Nodes.Count - 1 To 0 Step -1
                    ' Searching from the end skips children that are not sited yet, for example
                    ' while ShowChildren is still adding them in order.
                    If oNode.Nodes(i).IsSited Then Return LastRowIndex(oNode.Nodes(i))
                Next
            End If
            Return oNode.Index
        End Function

        ''' <summary>Puts the row of a node, and of its expanded children, at its place in the grid.</summary>
        Friend Sub ShowNode(oNode As TreeGridNode)
            ' A node that is already sited is left alone, so calling this twice does no harm.
            If oNode.IsSited Then Exit Sub
            Dim colSiblings As TreeGridNodeCollection = If(oNode.Parent Is Nothing, moNodes, oNode.Parent.Nodes)
            ' Default place: straight below the parent, or the top of the grid for a root.
            Dim nRow As Integer = If(oNode.Parent Is Nothing, 0, oNode.Parent.Index + 1)
            ' The new row goes after the whole visible subtree of the nearest earlier sibling that
            ' is sited. Example: sibling A on row 2 whose last visible descendant is on row 6 puts
            ' the new node on row 7.
            For i As Integer = colSiblings.IndexOf(oNode) - 1 To 0 Step -1
                If colSiblings(i).IsSited Then
                    nRow = LastRowIndex(colSiblings(i)) + 1
                    Exit For
                End If
            Next
            ' The row needs one cell per column before it is inserted; cells are made again only
            ' when the column count differs, so a node that is hidden and shown again keeps its
            ' cell values.
            If oNode.Cells.Count <> Columns.Count Then oNode.CreateCells(Me)
            Rows.Insert(Math.Min(nRow, Rows.Count), oNode)
            ' Called after Insert, so that the node already has its Index and DataGridView when
            ' OnSited runs.
            oNode.OnSited()
            ' Shows again the subtree of a node that was expanded while hidden; each child lands
            ' below its parent or below the rows of the sibling before it.
            If oNode.Expanded Then ShowChildren(oNode)
        End Sub

        Friend Sub ShowChildren(oNode As TreeGridNode)
            For Each oChild As TreeGridNode In oNode.Nodes
                ShowNode(oChild)
            Next
            ' Repaints the parent row so its box switches between + and -.
            InvalidateRow(oNode.Index)
        End Sub

        Friend Sub HideNode(oNode As TreeGridNode)
            ' Descendants are removed before the node itself, and the Expanded flags are kept, so
            ' showing the node again opens the same subtree.
            If oNode.Expanded Then HideChildren(oNode)
            If oNode.IsSited Then Rows.Remove(oNode)
        End Sub

        Friend Sub HideChildren(oNode As TreeGridNode)
            For Each oChild As TreeGridNode In oNode.Nodes
                HideNode(oChild)
            Next
            ' The node's own Expanded flag is not changed here; Collapse clears it afterwards.
            If oNode.IsSited Then InvalidateRow(oNode.Index)
        End Sub

        ''' <summary>Builds all rows again from the node tree, e.g. after sorting.</summary>
        Public Sub RefreshNodeRows()
            ' Sort only reorders the node lists, so all rows are removed and the roots are
            ' inserted again in list order, each with its expanded subtree.
            Rows.Clear()
            For Each oNode As TreeGridNode In moNodes
                ShowNode(oNode)
            Next
        End Sub

#End Region

#Region " Expand and collapse "

        ''' <summary>
        ''' Returns False when a handler set Cancel.
        ''' </summary>
        Friend Function OnExpanding(oNode As TreeGridNode) As Boolean
            Dim e As New ExpandingEventArgs()
            RaiseEvent NodeExpanding(oNode, e)
            Return Not e.Cancel
        End Function

        Friend Sub OnExpanded(oNode As TreeGridNode)
            RaiseEvent NodeExpanded(oNode, New ExpandedEventArgs())
        End Sub

        Friend Function OnCollapsing(oNode As TreeGridNode) As Boolean
            Dim e As New CollapsingEventArgs()
            RaiseEvent NodeCollapsing(oNode, e)
            Return Not e.Cancel
        End Function

        Friend Sub OnCollapsed(oNode As TreeGridNode)
            RaiseEvent NodeCollapsed(oNode, New CollapsedEventArgs())
        End Sub

#End Region

#Region " Drawing and clicks in the first column "

        ''' <summary>
        ''' Hooks for subclasses; the base class has no check state and no images, so nothing is
        ''' drawn for them until these are overridden.
        ''' </summary>
        Protected Overridable Function IsNodeChecked(oNode As TreeGridNode) As Boolean
            Return False
        End Function

        Protected Overridable Sub ToggleNodeChecked(oNode As TreeGridNode)
        End Sub

        Protected Overridable Function GetNodeImage(oNode As TreeGridNode) As Image
            Return Nothing
        End Function

        ''' <summary>
        ''' Left offset of the first glyph inside the cell: 2 pixels plus Indent for each level
        ''' below the root. Example: Indent 16 and Level 3 give 2 + 32 = 34.
        ''' </summary>
        Private Function GlyphLeft(oNode As TreeGridNode) As Integer
            Return 2 + If(IsTree, (oNode.Level - 1) * Indent, 0)
        End Function

        ''' <summary>
        ''' The base class paints the background, border and selection. Then the box, check box,
        ''' image and text are drawn left to right, each one moving x on. Example: Level 1, Indent
        ''' 16, check boxes and an image put the text at 2 + 16 + 16 + 18 = 52.
        ''' </summary>
        Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
            MyBase.OnCellPainting(e)
            ' Only cells of the first column in data rows are drawn here, and only when no handler
            ' has already painted them.
            If e.Handled OrElse e.RowIndex < 0 OrElse e.ColumnIndex <> 0 Then Exit Sub
            Dim oNode = TryCast(Rows(e.RowIndex), TreeGridNode)
            If oNode Is Nothing Then Exit Sub
            Dim bSelected As Boolean = (e.State And DataGridViewElementStates.Selected) <> 0
            e.Paint(e.ClipBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ContentForeground)
            Dim rc As Rectangle = e.CellBounds
            Dim nMid As Integer = rc.Top + rc.Height \ 2
            Dim x As Integer = rc.Left + GlyphLeft(oNode)
            If IsTree Then
                If oNode.HasChildren Then
                    ' An 8 by 8 box centred on the row; the flat line forms a minus, and the
                    ' upright line added to collapsed nodes turns it into a plus.
                    Dim rcBox As New Rectangle(x, nMid - 4, 8, 8)
                    e.Graphics.FillRectangle(Brushes.White, rcBox)
                    e.Graphics.DrawRectangle(SystemPens.ControlDark, rcBox)
                    e.Graphics.DrawLine(SystemPens.ControlText, x + 2, nMid, x + 6, nMid)
                    If Not oNode.Expanded Then e.Graphics.DrawLine(SystemPens.ControlText, x + 4, nMid - 2, x + 4, nMid + 2)
                End If
                ' The box's space is kept for nodes without children too, so siblings on the same
                ' level line up.
                x += Indent
            End If
            If CheckBoxes Then
                ControlPaint.DrawCheckBox(e.Graphics, x, nMid - 6, 13, 13, If(IsNodeChecked(oNode), ButtonState.Checked, ButtonState.Normal) Or ButtonState.Flat)
                x += 16
            End If
            Dim oImage As Image = GetNodeImage(oNode)
            If oImage IsNot Nothing Then
                e.Graphics.DrawImage(oImage, New Rectangle(x, nMid - 8, 16, 16))
                x += 18
            End If
            ' Math.Max stops the text width from going below zero when the glyphs fill the cell.
            Dim rcText As New Rectangle(x, rc.Top, Math.Max(0, rc.Right - x), rc.Height)
            TextRenderer.DrawText(e.Graphics, Convert.ToString(e.FormattedValue), e.CellStyle.Font, rcText,
                                  If(bSelected, e.CellStyle.SelectionForeColor, e.CellStyle.ForeColor),
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            ' Handled stops the default painting, which would draw the text again without the
            ' indent, over the glyphs.
            e.Handled = True
        End Sub

        ''' <summary>
        ''' The hit areas match OnCellPainting, with e.X measured from the cell's left edge. The box
        ''' area runs from x - 2 up to x + Indent - 2; for Level 1 and Indent 16 that is 0 to 15. A
        ''' hit in a glyph returns without calling the base class, so the click does not select the
        ''' cell.
        ''' </summary>
        Protected Overrides Sub OnCellMouseDown(e As DataGridViewCellMouseEventArgs)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex = 0 AndAlso e.Button = MouseButtons.Left Then
                Dim oNode = TryCast(Rows(e.RowIndex), TreeGridNode)
                If oNode IsNot Nothing Then
                    Dim x As Integer = GlyphLeft(oNode)
                    If IsTree Then
                        If oNode.HasChildren AndAlso e.X >= x - 2 AndAlso e.X < x + Indent - 2 Then
                            If oNode.Expanded Then oNode.Collapse() Else oNode.Expand()
                            Exit Sub
                        End If
                        x += Indent
                    End If
                    If CheckBoxes AndAlso e.X >= x AndAlso e.X < x + 16 Then
                        ToggleNodeChecked(oNode)
                        ' Repaints the cell so the check box shows the new state from
                        ' IsNodeChecked.
                        InvalidateCell(0, e.RowIndex)
                        Exit Sub
                    End If
                End If
            End If
            MyBase.OnCellMouseDown(e)
        End Sub

        ''' <summary>
        ''' Right expands a collapsed node with children and Left collapses an expanded one. Keys
        ''' used here are not passed to the base class, so the current cell stays where it is.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            Dim oNode = TryCast(CurrentRow, TreeGridNode)
            If oNode IsNot Nothing AndAlso e.KeyCode = Keys.Right AndAlso oNode.HasChildren AndAlso Not oNode.Expanded Then
                oNode.Expand()
                e.Handled = True
            ElseIf oNode IsNot Nothing AndAlso e.KeyCode = Keys.Left AndAlso oNode.Expanded Then
                oNode.Collapse()
                e.Handled = True
            Else
                MyBase.OnKeyDown(e)
            End If
        End Sub

#End Region

    End Class

End Namespace
