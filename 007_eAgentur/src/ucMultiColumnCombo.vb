' Draws an owner-drawn ComboBox whose drop-down list shows several text columns side by side for
' each entry. The closed box's edit field still shows only the item's plain text. The columns
' drawn are the visible members of DisplayColumns, or of Columns when DisplayColumns is empty.
' OnDropDown and OnDrawItem both place these columns through ColumnLefts, so the drop-down width
' and the drawn text always agree. ColumnText looks up each cell's text per item. Selection events
' go through LockEvents, so code can refill or preset the box without raising Change or
' SelectionChangeCommitted.
Imports System.ComponentModel

''' <summary>
''' Combo box whose drop-down shows several columns per entry. Columns holds all columns of the
''' entries, DisplayColumns (when filled) the ones to draw; an entry's column text is the field
''' at the column's position of a clRowData, or the property PropertyName of any other item.
''' While LockEvents is set, selection changes raise no events.
''' </summary>
Public Class ucMultiColumnCombo
    Inherits ComboBox

    ''' <summary>
    ''' Gap in pixels after each column when columns are laid out one after another. It is also
    ''' added once to the right edge when the drop-down is sized.
    ''' </summary>
    Const mclSpacer = 3

    ''' <summary>
    ''' Raised with the combo as sender after every SelectedIndexChanged that is not locked, and by
    ''' RaiseChangedEvent.
    ''' </summary>
    Public Event Change(ByVal sender As Object)

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Columns As New List(Of ListColumn)
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property DisplayColumns As New List(Of ListColumn)
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LockEvents As Boolean

    ''' <summary>
    ''' A PosX of 0 means automatic placement. If any drawn column has a PosX above 0, every drawn
    ''' column uses its own PosX, so the ones left at 0 all start at the left edge.
    ''' </summary>
    Public Class ListColumn
        Public HeaderText As String
        Public PropertyName As String
        Public FieldID As String
        Public PosX As Integer
        Public Width As Integer = 100
        Public Visible As Boolean = True

        ''' <summary>
        ''' Leaves PropertyName empty, so for a clRowData item the text comes from the row field at
        ''' this column's index in Columns.
        ''' </summary>
        Public Sub New(ByVal strFieldID As String)
            FieldID = strFieldID
        End Sub

        Public Sub New(ByVal strHeaderText As String, ByVal strPropertyName As String, Optional ByVal nPosX As Integer = 0, Optional ByVal nWidth As Integer = 100)
            HeaderText = strHeaderText
            PropertyName = strPropertyName
            PosX = nPosX
            Width = nWidth
        End Sub
    End Class

    Public Sub New()
        ' OwnerDrawFixed sends every item paint to OnDrawItem; without it the columns would never
        ' be drawn.
        DrawMode = DrawMode.OwnerDrawFixed
    End Sub

    ''' <summary>One column for each field, read from the property "FID" + field ID.</summary>
    Public Sub AddColumns(ByVal oFields As IEnumerable(Of mdFieldmap.FieldMap.Entry))
        For Each oField In oFields
            ' Setting PropertyName as well as FieldID makes ColumnText read the item's property
            ' named "FID" plus the ID, not a clRowData field by position.
            Columns.Add(New ListColumn(oField.FriendlyName, "FID" & oField.FieldID) With {.FieldID = oField.FieldID})
        Next
    End Sub

    Private ReadOnly Property DrawnColumns As List(Of ListColumn)
        Get
            ' Hidden columns are removed after the list is chosen. A DisplayColumns holding only
            ' invisible columns therefore yields no columns, and the plain-text drawing is used.
            Return If(DisplayColumns.Count > 0, DisplayColumns, Columns).Where(Function(c) c.Visible).ToList
        End Get
    End Property

    Private Function ColumnText(ByVal oItem As Object, ByVal oColumn As ListColumn) As String
        If TypeOf oItem Is clRowData AndAlso String.IsNullOrEmpty(oColumn.PropertyName) Then
            ' The index is the column's position in Columns, found by reference, since ListColumn
            ' defines no equality of its own. A column in DisplayColumns must be the same instance
            ' as in Columns for its field to be found.
            Return DirectCast(oItem, clRowData).Text(Columns.IndexOf(oColumn))
        End If
        Dim oProperty As PropertyDescriptor = If(String.IsNullOrEmpty(oColumn.PropertyName), Nothing, TypeDescriptor.GetProperties(oItem)(oColumn.PropertyName))
        ' A missing property name, or an item without that property, falls back to GetItemText,
        ' the combo's normal display text.
        Return If(oProperty Is Nothing, GetItemText(oItem), Convert.ToString(oProperty.GetValue(oItem)))
    End Function

    ''' <summary>Left edges of the drawn columns: their own PosX when set, else one after the other.</summary>
    Private Function ColumnLefts(ByVal colColumns As List(Of ListColumn)) As List(Of Integer)
        Dim colLefts As New List(Of Integer)
        ' Example: widths 100 and 50 with no PosX give left edges 0 and 103. If the second column
        ' had PosX 200, the edges would be 0 and 200.
        Dim bOwnPositions As Boolean = colColumns.Any(Function(c) c.PosX > 0)
        Dim x As Integer = 0
        For Each oColumn In colColumns
            colLefts.Add(If(bOwnPositions, oColumn.PosX, x))
            x += oColumn.Width + mclSpacer
        Next
        Return colLefts
    End Function

    Protected Overrides Sub OnDropDown(e As EventArgs)
        Dim colColumns = DrawnColumns
        If colColumns.Count > 0 Then
            Dim colLefts = ColumnLefts(colColumns)
            ' Takes the maximum over all columns, not the last one's edge, because own PosX values
            ' need not be in order. Lefts 0 and 103 with widths 100 and 50 give 153, so the
            ' drop-down width is at least 156.
            Dim nRight As Integer = Enumerable.Range(0, colColumns.Count).Max(Function(i) colLefts(i) + colColumns(i).Width)
            ' A vertical scroll bar appears once there are more items than MaxDropDownItems, so
            ' its width is reserved. The width is set before the base call so the list opens at
            ' it.
            DropDownWidth = Math.Max(Width, nRight + mclSpacer + If(Items.Count > MaxDropDownItems, SystemInformation.VerticalScrollBarWidth, 0))
        End If
        MyBase.OnDropDown(e)
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        ' An index of -1 (nothing to paint) skips all drawing and reaches only the base call.
        If e.Index >= 0 AndAlso e.Index < Items.Count Then
            e.DrawBackground()
            Dim oItem As Object = Items(e.Index)
            Dim colColumns = DrawnColumns
            ' ComboBoxEdit marks painting of the closed box's edit field, which gets the single
            ' item text instead of columns.
            Dim bInEdit As Boolean = (e.State And DrawItemState.ComboBoxEdit) <> 0
            Dim oColor As Color = If((e.State And DrawItemState.Selected) <> 0, SystemColors.HighlightText, ForeColor)
            If colColumns.Count = 0 OrElse bInEdit Then
                TextRenderer.DrawText(e.Graphics, GetItemText(oItem), e.Font, e.Bounds, oColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.NoPrefix)
            Else
                Dim colLefts = ColumnLefts(colColumns)
                For i As Integer = 0 To colColumns.Count - 1
                    ' Column rectangles are relative to the item's bounds; text that does not fit
                    ' its Width is cut with an ellipsis.
                    Dim rc As New Rectangle(e.Bounds.Left + colLefts(i), e.Bounds.Top, colColumns(i).Width, e.Bounds.Height)
                    TextRenderer.DrawText(e.Graphics, ColumnText(oItem, colColumns(i)), e.Font, rc, oColor,
                                          TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
                Next
            End If
            e.DrawFocusRectangle()
        End If
        MyBase.OnDrawItem(e)
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        ' Returns before the base call, so both SelectedIndexChanged handlers and Change stay
        ' silent while locked.
        If LockEvents Then Exit Sub
        MyBase.OnSelectedIndexChanged(e)
        RaiseEvent Change(Me)
    End Sub

    Protected Overrides Sub OnSelectionChangeCommitted(e As EventArgs)
        ' A locked box also swallows SelectionChangeCommitted, so presetting the value never looks
        ' like a user commit.
        If Not LockEvents Then MyBase.OnSelectionChangeCommitted(e)
    End Sub

    ''' <summary>Raises Change for a derived combo whose value changed without a new SelectedIndex.</summary>
    Protected Sub RaiseChangedEvent(ByVal sender As Object)
        ' For a derived combo's own value changes; it honours LockEvents in the same way.
        If Not LockEvents Then RaiseEvent Change(sender)
    End Sub
End Class
