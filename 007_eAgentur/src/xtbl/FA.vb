Namespace xtbl
''' <summary>
''' Tax offices: the rows that frmNewTaxOffice adds, keyed by their name (02000), with the country in 02608.
''' </summary>
Public Class FA
  Public Const TableID As String = "02"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property
End Class
End Namespace
