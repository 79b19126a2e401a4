' Declares the field codes of table P9 and fetches its map entry on demand; AR.Typ (P86P9) ends in
' this TableID.
Namespace xtbl
Public Class AY
  Public Const TableID As String = "P9"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P9000"
  Public Const Name As string = "P9800" ' String
  Public Const Changed As String = "P9900"
  Public Const Replicationdate As String = "P9901"
  Public Const Created As String = "P9903"
  Public Const CreatedBy As String = "P9904"
  Public Const Modified As String = "P9907"
  Public Const ModifiedBy As String = "P9908"
  Public Const Owner As string = "P9999"
End Class
End Namespace
