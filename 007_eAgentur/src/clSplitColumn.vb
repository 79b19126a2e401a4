''' <summary>
''' A narrow grid column that separates groups of columns: its cells show no value, only a line in
''' the grid colour. ucDataGridView makes it for a property of type clSplitColumn.clSplitCell.
''' </summary>
Public Class clSplitColumn
    Inherits DataGridViewColumn

    Public Class clSplitCell
        Inherits DataGridViewTextBoxCell

        Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, Nothing, Nothing, errorText, cellStyle, advancedBorderStyle, paintParts And Not DataGridViewPaintParts.ContentForeground)
            Dim nX As Integer = cellBounds.Left + cellBounds.Width \ 2
            Using oPen As New Pen(If(DataGridView IsNot Nothing, DataGridView.GridColor, SystemColors.ControlDark))
                graphics.DrawLine(oPen, nX, cellBounds.Top, nX, cellBounds.Bottom)
            End Using
        End Sub
    End Class

    Public Sub New()
        MyBase.New(New clSplitCell())
        [ReadOnly] = True
        Resizable = DataGridViewTriState.False
        SortMode = DataGridViewColumnSortMode.NotSortable
    End Sub

End Class
