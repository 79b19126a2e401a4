' Builds the field codes of table I5 from TableID plus a suffix and looks up the table's entry
' through Table. TimeSeriesItemID ends in I2, and TimeSeriesItemGroupID ends in TG's table ID I4.
Imports eAgentur.Data
Imports eAgentur.Fields
Imports mdFieldmap.TableMap

Namespace xtbl
Public Class TN
  Public Const TableID As String = "I5"

  Public Shared ReadOnly Property Table As TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property


  Public Const ID As String = TableID & "000"
  Public Const TimeSeriesItemID As String = TableID & "6I2"
  Public Const TimeSeriesItemGroupID As String = TableID & "6I4"
  Public Const Changed As String = TableID & "900"
  Public Const ReplicationDate As String = TableID & "901"
  Public Const Created As String = TableID & "903"
  Public Const CreatedBy As String = TableID & "904"
  Public Const Modified As String = TableID & "907"
  Public Const ModifiedBy As String = TableID & "908"
  Public const Owner as string = TableID & "999"

End Class
End Namespace
