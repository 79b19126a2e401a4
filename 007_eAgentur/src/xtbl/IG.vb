' Declares the field codes of table L5 and fetches its map entry on demand; CreditID (L56L4) ends
' in IC's table ID L4.
Namespace xtbl
Public Class IG
  Public Const TableID As String = "L5"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "L5000"
  Public Const CreditID as string = "L56L4"
  Public Const InterestRate as string = "L5800"
  Public Const RepaymentRate as string = "L5801"
  Public Const DurationStart As String = "L5802"
  Public Const DurationEnd As string = "L5803"
  Public Const PaymentPeriod As String = "L5804"
  Public Const Changed As String = "L5900"
  Public Const ReplicationDate As String = "L5901"
  Public Const Created As String = "L5903"
  Public Const CreatedBy As String = "L5904"
  Public Const Modified As string = "L5907"
  Public Const ModifiedBy As string = "L5908"
  Public Const Owner As string = "L5999"
End Class
End Namespace
