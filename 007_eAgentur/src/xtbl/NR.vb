' Defines the field codes of table "57" as string constants, each the table ID plus three
' characters, and returns the entry for "57" from mdGlobals.TableMap whenever Table is read. Only
' the codes live here; nothing in this class reads or advances NextNumber.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmNR
Imports mdFieldmap
Namespace xtbl
Public Class NR
    Public Const TableID = "57"
    Public Const ID                         = "57000"
    Public Const Name                       = "57800"
    Public Const CounterPattern             = "57801"
    Public Const NextNumber                 = "57802"
    Public Const Changed                    = "57900"
    Public Const ReplicationDate            = "57901"
    Public Const Created                    = "57903"
    Public Const CreatedBy                  = "57904"
    Public Const Modified                   = "57907"
    Public Const ModifiedBy                 = "57908"
    Public Const ConfigHash                 = "57914"
    Public Const ConfigPath                 = "57917"
    Public Const Owner                      = "57999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
