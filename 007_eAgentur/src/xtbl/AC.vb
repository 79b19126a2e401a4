' Names the field codes of table J3 as string constants and exposes that table's map entry through
' Table, so callers can pass a named constant instead of a literal code. Every code here starts
' with the table ID J3. AgreementPartyID and AgreementID end in the table IDs of AI (J0) and AG
' (J1), after a 6.
Namespace xtbl
Public Class AC
  Public Const TableID As String = "J3"

  ''' <summary>
  ''' Reads mdGlobals.TableMap on every access instead of caching the entry, so it returns whatever
  ''' the map holds at that moment.
  ''' </summary>
  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "J3000"
  Public Const AgreementPartyID As String = "J36J0"
  Public Const AgreementID As String = "J36J1"
  Public Const Transaction As string = "J366A"
  Public Const DatafeedID As string = "J36H2"
  ''' <summary>
  ''' In this class Owner (J3801) comes before Table (J3802), while TO puts Table first, so don't
  ''' match this trio across classes by position.
  ''' </summary>
  Public Const TargetID As String = "J3800"
  Public Const TargetOwner As String = "J3801"
  Public Const TargetTable As String = "J3802"
  Public Const Type As String = "J3803"
  Public Const CalcDate As String = "J3804"
  Public Const DueDate As String = "J3805"
  Public Const Method As String = "J3806"
  Public Const DataKey As String = "J3807"
  Public Const Unit As String = "J3808"
  Public Const ValueCalculated As String = "J3809"
  Public Const ValueApproved As String = "J3810"
  Public Const ValueInclVAT As string = "J3811"
  Public Const VAT As string = "J3812"
  Public Const VATincl As String = "J3813"
  Public Const CalcValue As string = "J3814"
  Public Const CalcUnit As string = "J3815"
  Public Const CalculationDetails As String = "J3816"
  Public Const Comment As String = "J3817"
  Public Const InitialValue As String = "J3818"
  Public Const Changed As String = "J3900"
  Public Const ReplicationDate As String = "J3901"
  Public Const Created As String = "J3903"
  Public Const CreatedBy As String = "J3904"
  Public Const Modified As String = "J3907"
  Public Const ModifiedBy As String = "J3908"
  ''' <summary>
  ''' Verified and VerifiedBy use 910 and 911, next to the 9xx bookkeeping suffixes that recur in
  ''' the other classes.
  ''' </summary>
  Public Const Verified As String = "J3910"
  Public Const VerifiedBy As String = "J3911"
  Public Const ExtID As String = "J3912"
  Public Const Owner As string = "J3999"
End Class
End Namespace
