' Field-code constants for table P6 with a Table accessor over mdGlobals.TableMap.
Namespace xtbl
Public Class PG
  Public Const TableID As String = "P6"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P6000"
  Public Const Name As string = "P6800"
  ''' <summary>
  ''' PP has fields with the same names, but at P1832 and P1831, so the suffixes are not shared
  ''' between the two tables.
  ''' </summary>
  Public Const Kennzahl As string = "P6801"
  Public Const Belegart As string = "P6802"
  Public Const Sort As String = "P6803" ' Int
  Public Const Changed As String = "P6900"
  Public Const Replicationdate As String = "P6901"
  Public Const Created As String = "P6903"
  Public Const CreatedBy As String = "P6904"
  Public Const Modified As String = "P6907"
  Public Const ModifiedBy As String = "P6908"
  Public Const Owner As string = "P6999"
End Class
End Namespace
