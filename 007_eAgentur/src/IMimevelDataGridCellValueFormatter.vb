''' <summary>
''' Marks the format providers that ucDataGridView sets on its cell styles to turn stored values
''' into the shown text.
''' </summary>
Public Interface IMimevelDataGridCellValueFormatter
End Interface
