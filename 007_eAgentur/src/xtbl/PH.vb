' Declares the field codes of table P3 and fetches its map entry on each read; PO.Phase (P46P3)
' ends in this table's ID.
Namespace xtbl
Public Class PH
  Public Const TableID As String = "P3"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P3000"
  Public Const Name As string = "P3800" ' String
  Public Const Changed As String = "P3900"
  Public Const Replicationdate As String = "P3901"
  Public Const Created As String = "P3903"
  Public Const CreatedBy As String = "P3904"
  Public Const Modified As String = "P3907"
  Public Const ModifiedBy As String = "P3908"
  ''' <summary>
  ''' ConfigHash and ConfigPath use the suffixes 914 and 917, which PL, PN and PP use as well.
  ''' </summary>
  Public Const ConfigHash As String = "P3914"
  Public Const ConfigPath As String = "P3917"
  Public Const Owner As string = "P3999"
End Class
End Namespace
