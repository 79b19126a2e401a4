' Declares the field codes of table J2 and fetches its map entry through Table; Username uses the
' suffix 698, as AG.Username does.
Namespace xtbl
Public Class AX
  Public Const TableID As String = "J2"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "J2000"
  Public Const Username As string = "J2698"
  Public Const Key As String = "J2800"
  Public Const Value As String = "J2801"
  Public Const Changed As String = "J2900"
  Public Const ReplicationDate As String = "J2901"
  Public Const Owner As string = "J2999"
End Class
End Namespace
