' Holds the codes of table "67": an ID, a Description at "67001" and the shared 900 to 999 block.
' It returns the entry for "67" from the global table map each time Table is read.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmSS
Imports mdFieldmap
Namespace xtbl
Public Class SS
    Public Const TableID = "67"
    Public Const ID                        = "67000"
    Public Const Description               = "67001"
    Public Const Changed                   = "67900"
    Public Const ReplicationDate           = "67901"
    Public Const Created                   = "67903"
    Public Const CreatedBy                 = "67904"
    Public Const Modified                  = "67907"
    Public Const ModifiedBy                = "67908"
    Public Const ConfigHash                = "67914"
    Public Const ConfigPath                = "67917"
    Public Const Owner                     = "67999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
