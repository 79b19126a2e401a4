' Declares the field codes of table P5 and fetches its map entry through Table; PP.Typ (P16P5)
' ends in this table's ID.
Namespace xtbl
Public Class PY
  Public Const TableID As String = "P5"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P5000"
  Public Const Name As string = "P5800" ' String
  Public Const Changed As String = "P5900"
  Public Const Replicationdate As String = "P5901"
  Public Const Created As String = "P5903"
  Public Const CreatedBy As String = "P5904"
  Public Const Modified As String = "P5907"
  Public Const ModifiedBy As String = "P5908"
  Public Const Owner As string = "P5999"
End Class
End Namespace
