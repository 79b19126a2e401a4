' Maps table "5C" to its field codes and returns its entry from the global table map. QuellBeNr
' ("5C350") and BeNr ("5C650") are distinct codes. ExtID here is "5C803", not the 912 ending that
' BD and BE use for their ExtID.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmPF
Imports mdFieldmap
Namespace xtbl
Public Class PF
    Public Const TableID = "5C"
    Public Const ID                        = "5C000"
    Public Const QuellBeNr                 = "5C350"
    Public Const VertragsNr                = "5C620"
    Public Const BeNr                      = "5C650"
    Public Const Klasse                    = "5C65B"
    Public Const Zeitraum                  = "5C800"
    Public Const Produkt                   = "5C801"
    Public Const Value                     = "5C802"
    Public Const ExtID                     = "5C803"
    Public Const Changed                   = "5C900"
    Public Const ReplicationDate           = "5C901"
    Public Const Created                   = "5C903"
    Public Const CreatedBy                 = "5C904"
    Public Const Modified                  = "5C907"
    Public Const ModifiedBy                = "5C908"
    Public Const Owner                     = "5C999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
