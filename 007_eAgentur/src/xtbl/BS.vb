' Holds the field codes of table "58" as constants, each "58" followed by three digits, with
' StatusNr as the 000 code. Table fetches the entry for "58" from mdGlobals.TableMap each time it
' is read.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmBS
Imports mdFieldmap
Namespace xtbl
Public Class BS
    Public Const TableID = "58"
    Public Const StatusNr                   = "58000"
    Public Const StatusDesc                 = "58800"
    Public Const Icon                       = "58801"
    Public Const Changed                    = "58900"
    Public Const ReplicationDate            = "58901"
    Public Const Created                    = "58903"
    Public Const CreatedBy                  = "58904"
    Public Const Modified                   = "58907"
    Public Const ModifiedBy                 = "58908"
    Public Const ConfigHash                 = "58914"
    Public Const ConfigPath                 = "58917"
    Public Const Owner                      = "58999"
    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
