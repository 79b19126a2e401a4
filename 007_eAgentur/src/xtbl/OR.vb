Namespace xtbl
''' <summary>
''' Places by postal code (Common_OR_Orte), the table of clGeoDBEntry. OR is a keyword, hence the
''' brackets.
''' </summary>
Public Class [OR]
  Public Const TableID As String = "07"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property
End Class
End Namespace
