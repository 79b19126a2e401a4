Namespace xtbl
''' <summary>
''' Languages: the rows keyed by language (06000, owner 06999) that frmCMSManager lists and the configuration export writes to ixberen/language.
''' </summary>
Public Class SR
  Public Const TableID As String = "06"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property
End Class
End Namespace
