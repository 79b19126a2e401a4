' Declares the field codes of table L3 and fetches its map entry through Table; IE.Type (L26L3)
' ends in this table's ID.
Namespace xtbl
Public Class IY
  Public Const TableID As String = "L3"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "L3000"
  Public Const Name as string = "L3800"
  Public Const Comment as string = "L3801"
  Public Const AdjustmentDefault as string = "L3802"
  Public Const Category As String = "L3803"
  Public Const IsDefaultLeaseRateType As String = "L3804"
  Public Const Changed As String = "L3900"
  Public Const ReplicationDate As String = "L3901"
  Public Const Created As String = "L3903"
  Public Const CreatedBy As String = "L3904"
  Public Const Modified As String = "L3907"
  Public Const ModifiedBy As String = "L3908"
  Public Const Owner As string = "L3999"
End Class
End Namespace
