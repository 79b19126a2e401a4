' Builds the field codes of table I4 by appending suffixes to TableID, so changing TableID moves
' every code with it. Table reads mdGlobals.TableMap for that ID. BO.ItemGroup and
' TN.TimeSeriesItemGroupID both end in I4.
Imports eAgentur.Data
Imports eAgentur.Fields
Imports mdFieldmap.TableMap

Namespace xtbl
Public Class TG
  Public Const TableID As String = "I4"

  Public Shared ReadOnly Property Table As TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property


  Public Const ID As String = TableID & "000"
  Public Const Name As String = TableID & "800"
  Public Const Changed As String = TableID & "900"
  Public Const ReplicationDate As String = TableID & "901"
  Public Const Created As String = TableID & "903"
  Public Const CreatedBy As String = TableID & "904"
  Public Const Modified As String = TableID & "907"
  Public Const ModifiedBy As String = TableID & "908"
  Public Const Owner As String = TableID & "999"

End Class
End Namespace
