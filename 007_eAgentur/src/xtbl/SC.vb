' Defines the field codes of table "5D" as constants and returns the table's entry from
' mdGlobals.TableMap. BeNr ends in "650" here, as it does in DO and PF, and AgreementStart through
' Options take the consecutive codes 800 to 804.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmSC
Imports mdFieldmap
Namespace xtbl
Public Class SC
    Public Const TableID = "5D"
    Public Const ID                          = "5D000"
    Public Const MgNr                        = "5D610"
    Public Const BeNr                        = "5D650"
    Public Const AgreementStart              = "5D800"
    Public Const AgreementEnd                = "5D801"
    Public Const Locked                      = "5D802"
    Public Const CustomerConsent             = "5D803"
    Public Const Options                     = "5D804"
    Public Const Changed                     = "5D900"
    Public Const ReplicationDate             = "5D901"
    Public Const Created                     = "5D903"
    Public Const CreatedBy                   = "5D904"
    Public Const Modified                    = "5D907"
    Public Const ModifiedBy                  = "5D908"
    Public Const Owner                       = "5D999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
