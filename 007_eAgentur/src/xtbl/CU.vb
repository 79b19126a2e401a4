' Holds the codes of table "64" as constants and returns the table's entry from the global map.
' Its CurrencyName and CurrencySymbol codes end like CB's ("000" and "800") but carry the prefix
' "64", so the CB and CU constants are not interchangeable.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmCU
Imports mdFieldmap
Namespace xtbl
Public Class CU
    Public Const TableID = "64"
    Public Const CurrencyName              = "64000"
    Public Const CurrencySymbol            = "64800"
    Public Const Changed                   = "64900"
    Public Const ReplicationDate           = "64901"
    Public Const Created                   = "64903"
    Public Const CreatedBy                 = "64904"
    Public Const Modified                  = "64907"
    Public Const ModifiedBy                = "64908"
    Public Const ConfigHash                = "64914"
    Public Const Version                   = "64916"
    Public Const ConfigPath                = "64917"
    Public Const Owner                     = "64999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(tableID)
        End Get
    End Property
End Class
End Namespace
