' Builds the field codes of table I6 by appending suffixes to TableID and looks up its map entry
' through Table. ItemGroup ends in TG's table ID I4, and BalanceType ends in BC's table ID I7.
Imports eAgentur.Data
Imports eAgentur.Fields
Imports mdFieldmap.TableMap

Namespace xtbl
Public Class BO
  Public Const TableID As String = "I6"

  Public Shared ReadOnly Property Table As TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property


  Public Const ID As String = TableID & "000"
  Public Const ItemGroup As String = TableID & "6I4"
  Public Const BalanceType As String = TableID & "6I7"
  Public Const Changed As String = TableID & "900"
  Public Const ReplicationDate As String = TableID & "901"
  Public Const Created As String = TableID & "903"
  Public Const CreatedBy As String = TableID & "904"
  Public Const Modified As String = TableID & "907"
  Public Const ModifiedBy As String = TableID & "908"
  Public const Owner as string = TableID & "999"

End Class
End Namespace
