' Field-code constants for table J4 with a Table accessor over mdGlobals.TableMap; AgreementID
' (J46J1) ends in AG's table ID J1.
Namespace xtbl
Public Class AV
  Public Const TableID As String = "J4"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "J4000"
  Public Const AgreementID As String = "J46J1"
  Public Const Comment As string = "J4800"
  Public Const Changed As String = "J4900"
  Public Const Replicationdate As String = "J4901"
  Public Const Created As String = "J4903"
  Public Const CreatedBy As String = "J4904"
  Public Const Modified As String = "J4907"
  Public Const ModifiedBy As String = "J4908"
  Public Const Owner As string = "J4999"
End Class
End Namespace
