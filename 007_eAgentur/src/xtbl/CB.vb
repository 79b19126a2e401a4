' Gives the codes of table "54" named constants, from CurrencyName at "54000" to Owner at "54999".
' It returns the table's entry from the global table map each time Table is read.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmCB
Imports mdFieldmap
Namespace xtbl
Public Class CB
    Public Const TableID = "54"
    Public Const CurrencyName               = "54000"
    Public Const CurrencySymbol             = "54800"
    Public Const Abrechnung                 = "54801"
    Public Const Changed                    = "54900"
    Public Const ReplicationDate            = "54901"
    Public Const Created                    = "54903"
    Public Const CreatedBy                  = "54904"
    Public Const Modified                   = "54907"
    Public Const ModifiedBy                 = "54908"
    Public Const Owner                      = "54999"
    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
