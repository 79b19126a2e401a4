Namespace xtbl
''' <summary>
''' Countries (Common_LD_Laender): the row key is the country code, as the address and tag code
''' build it (New clRowIdentifier(Country, Owner, "08")).
''' </summary>
Public Class LD
  Public Const TableID As String = "08"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property
End Class
End Namespace
