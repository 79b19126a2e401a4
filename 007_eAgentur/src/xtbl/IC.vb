' Declares the field codes of table L4 and fetches its map entry through Table. AgreementID ends
' in AG's table ID J1, and CurrencyName uses the 664 suffix also used by EA.Currency. IG.CreditID
' refers to this table by its ID L4.
Namespace xtbl
Public Class IC
  Public Const TableID As String = "L4"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "L4000"
  Public Const AgreementID As string = "L46J1"
  Public Const CurrencyName as string = "L4664"
  Public Const CreditType As String = "L4800"
  Public Const InterestMethod As String = "L4801"
  Public Const RepaymentStart As string = "L4802"
  Public Const CreditAmount As String = "L4803"
  Public Const ProcessingFee as string = "L4805"
  Public Const RepaymentProcessingFee As string = "L4806"
  Public Const Changed As String = "L4900"
  Public Const ReplicationDate As String = "L4901"
  Public Const Created As String = "L4903"
  Public Const CreatedBy As String = "L4904"
  Public Const Modified As String = "L4907"
  Public Const ModifiedBy As StrinG = "L4908"
  Public Const Owner As string = "L4999"
End Class
End Namespace
