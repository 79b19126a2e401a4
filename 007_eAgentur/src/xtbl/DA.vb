' Field-code constants for table L6 with a Table accessor over mdGlobals.TableMap. AgreementID
' (L66J1) ends in AG's table ID J1.
Namespace xtbl
Public Class DA
  Public Const TableID As String = "L6"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "L6000"

  Public Const AgreementID as string = "L66J1"

  ' DORA related (leigenommene IKT-Dienstleistungen)
  Public Const ICTExpense as string = "L6500"

  ''' <summary>
  ''' The 8xx codes run without a gap from L6800 to L6819, so the next unused code in this run is
  ''' L6820.
  ''' </summary>
  Public Const AgreementType as string = "L6800"
  Public Const Currency As string = "L6801" ' Valuation Currency
  Public Const FunctionActivity as string = "L6802"
  Public Const FunctionName as string = "L6803"
  Public Const AgreementExpense as string = "L6804"
  Public Const ICTType as string = "L6805"
  Public Const TerminationReason as string = "L6806"
  Public Const NoticeEntity as string = "L6807"
  Public Const NoticeICT As string = "L6808"
  Public Const LegalBasis as string = "L6809"
  Public Const ProvisionCountry As string = "L6810"
  Public Const DataStorage as string = "L6811" ' ja/nein
  Public Const DataStorageCountry As string = "L6812"
  Public Const DataManagementCountry As string = "L6813"
  Public Const DataSensitivity As string = "L6814"
  Public Const Reliance as string = "L6815"
  Public Const Name as string = "L6816"
  Public Const FunctionID as string = "L6817"
  Public Const DurationStart as string = "L6818"
  Public Const DurationEnd as string = "L6819"

  ''' <summary>
  ''' These bookkeeping codes reuse the 9xx suffixes found in every other class here.
  ''' </summary>
  Public Const Changed As string = "L6900"
  Public Const Replicationdate As string = "L6901"
  Public Const Created As string = "L6903"
  Public Const CreatedBy As string = "L6904"
  Public Const Modified As string = "L6907"
  Public Const ModifiedBy As string = "L6908"
  Public Const Owner As string = "L6999"
End Class
End Namespace
