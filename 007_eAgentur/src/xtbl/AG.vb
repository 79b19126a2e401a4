Namespace xtbl
Public Class AG
  Public Const TableID As String = "J1"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "J1000"
  Public Const Username As String = "J1698"
  ''' <summary>
  ''' Ends in J1, this class's own TableID, so the reference points back into the same table.
  ''' </summary>
  Public Const PercursorAgreement As String = "J16J1"
  Public Const Duration As String = "J1800"
  Public Const DurationStart As String = "J1801"
  Public Const DurationEnd As String = "J1802"
  Public Const AgreementDate As String = "J1803"
  Public Const ReversalDate As String = "J1804"
  Public Const AcceptanceDate As String = "J1805"
  Public Const DateReceipt As String = "J1806"
  Public Const AgreementStart As String = "J1807"
  Public Const AgreementEnd As String = "J1808"
  Public Const DateTermination As String = "J1809"
  ''' <summary>
  ''' The code J1810 stays declared, so it stays taken; any use of this constant compiles with a
  ''' warning that shows this message.
  ''' </summary>
  <Obsolete("set 'Category' to 'Outsourcing'")>
  Public Const Outsourcing As string = "J1810"
  Public Const Agreementtype As String = "J1811"
  Public Const Comment As String = "J1812"
  Public Const Name As string = "J1813"
  Public Const Status As string = "J1814"
  Public Const StatusAddition As string = "J1815"
  Public Const StatusComment As string = "J1816"
  Public Const Changed As String = "J1900"
  Public Const ReplicationDate As String = "J1901"
  Public Const Created As String = "J1903"
  Public Const CreatedBy As String = "J1904"
  Public Const Modified As String = "J1907"
  Public Const ModifiedBy As String = "J1908"
  Public Const ExtID As String = "J1912"
  Public Const Search As String = "J1930"
  Public Const Owner As string = "J1999"
End Class
End Namespace
