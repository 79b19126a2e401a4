' Declares the field codes of table L1 and resolves its map entry through Table. IE.LeaseID ends
' in this table's ID.
Namespace xtbl
Public Class IV
  Public Const TableID As String = "L1"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "L1000"
  ''' <summary>
  ''' AgreementPartyID and AgreementID end in the table IDs of AI (J0) and AG (J1), the same endings
  ''' used by AC's two codes of these names.
  ''' </summary>
  Public Const AgreementPartyID as string = "L16J0"
  Public Const AgreementID As String = "L16J1"
  Public Const NoticePeriod As string = "L1800"
  Public Const TerminationDate As string = "L1801"
  Public Const DepositAmount As string = "L1802"
  Public Const DepositDate As string = "L1803"
  Public Const CompetitionProtection As string = "L1804"
  Public Const CompetitionClause As string = "L1805"
  Public Const UsageType As String = "L1806"
  ''' <summary>
  ''' The 8xx codes run from L1800 to L1810.
  ''' </summary>
  Public Const DurationStart As String = "L1807"
  Public Const DurationEnd As string = "L1808"
  Public Const DepositType As String = "L1809"
  Public Const TerminationReason As string = "L1810"
  Public Const Changed As String = "L1900"
  Public Const ReplicationDate As String = "L1901"
  Public Const Created As String = "L1903"
  Public Const CreatedBy As String = "L1904"
  Public Const Modified As String = "L1907"
  Public Const ModifiedBy As String = "L1908"
  Public Const ExtID As String = "L1912"
  Public Const Owner As string = "L1999"
End Class
End Namespace
