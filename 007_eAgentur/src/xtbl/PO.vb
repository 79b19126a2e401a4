' Field-code constants for table P4 with a Table accessor over mdGlobals.TableMap. Phase ends in
' PH's table ID P3.
Namespace xtbl
Public Class PO
  Public Const TableID As String = "P4"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P4000"
  Public Const Phase As string = "P46P3"
  ''' <summary>
  ''' Uses 7 where Phase uses 6, the same 6/7 pairing PN has with P26P1 and P27P1.
  ''' </summary>
  Public Const tP3Owner As string = "P47P3"
  Public Const StartDatum As string = "P4800" ' Date
  Public Const EndeDatum As string = "P4801" ' Date
  Public Const Changed As String = "P4900"
  Public Const Replicationdate As String = "P4901"
  Public Const Created As String = "P4903"
  Public Const CreatedBy As String = "P4904"
  Public Const Modified As String = "P4907"
  Public Const ModifiedBy As String = "P4908"
  Public Const Owner As string = "P4999"
End Class
End Namespace
