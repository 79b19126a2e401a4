' Declares the field codes of table J0 and looks up its map entry on demand through Table.
Namespace xtbl
Public Class AI
  Public Const TableID As String = "J0"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "J0000"
  Public Const PartyType As String = "J0800"
  Public Const DebitorCreditor As String = "J0801"
  Public Const MandatorID As String = "J06H0"
  ''' <summary>
  ''' Its trailing J1 equals AG.TableID, and AC and IV use the same 6J1 ending for their own
  ''' AgreementID codes.
  ''' </summary>
  Public Const AgreementID As string = "J06J1"
  Public Const BankAccountID As string = "J06B2"
  Public Const Changed As String = "J0900"
  Public Const ReplicationDate As String = "J0901"
  Public Const Created As String = "J0903"
  Public Const CreatedBy As String = "J0904"
  Public Const Modified As String = "J0907"
  Public Const ModifiedBy As String = "J0908"
  Public Const ExtID As String = "J0912"
  Public Const Owner As string = "J0999"
End Class
End Namespace
