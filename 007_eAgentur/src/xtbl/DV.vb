' Declares the field codes of table M0 and fetches its map entry through Table.
' ServiceAgreementITID ends in DA's table ID L6, and ValuationID ends in AV's table ID J4.
Namespace xtbl
Public Class DV
  Public Const TableID As String = "M0"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "M0000"
  Public Const ServiceAgreementITID as string = "M06L6"
  Public Const ValuationID as string = "M06J4"
  Public Const Criticality As string = "M0800"
  Public Const CriticalityReason As string = "M0801"
  Public Const Substitutability As string = "M0802"
  Public Const SubstitutabilityReason As String = "M0803"
  Public Const Reintegration As string = "M0804"
  Public Const DiscontinuanceEntity As string = "M0805"
  Public Const DiscontinuanceICT As string = "M0806"
  Public Const ExistingAlternatives As string = "M0807"
  Public Const Alternatives As string = "M0808"
  Public Const RecoveryTime As string = "M0809"
  Public Const RecoveryPoint As string = "M0810"
  Public Const ExitPlan As string = "M0811"
  Public Const ValuationDate as string = "M0812"
  Public Const Comment As string = "M0813"
  Public Const Description As string = "M0814"
  ''' <summary>
  ''' Username (M0815) is the last live 8xx code, but the obsolete constants below still hold M0816
  ''' and M0817, so the next free code is M0818.
  ''' </summary>
  Public Const Username as string = "M0815"

  Public Const Changed As string = "M0900"
  Public Const Replicationdate As string = "M0901"
  Public Const Created As string = "M0903"
  Public Const CreatedBy As string = "M0904"
  Public Const Modified As string = "M0907"
  Public Const ModifiedBy As string = "M0908"
  Public Const Owner As string = "M0999"

  ''' <summary>
  ''' Both constants stay declared, so their codes stay taken; using either one compiles with a
  ''' warning that shows this message.
  ''' </summary>
  <Obsolete("moved to ServiceAgreementIT")>
  Public Const Approved as string = "M0816"
  <Obsolete("moved to ServiceAgreementIT")>
  Public Const ApprovedBy as string = "M0817"
End Class
End Namespace
