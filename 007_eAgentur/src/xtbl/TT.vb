' Declares table "6E" with an ID, a Name and the shared 900 to 999 codes, and returns its entry
' from mdGlobals.TableMap on every read of Table.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmTT
Imports mdFieldmap
Namespace xtbl
Public Class TT
    Public Const TableID = "6E"
    Public Const ID              = "6E000"
    Public Const Name         = "6E800"
    Public Const Changed      = "6E900"
    Public Const ReplicationDate = "6E901"
    Public Const Created      = "6E903"
    Public Const CreatedBy    = "6E904"
    Public Const Modified    = "6E907"
    Public Const ModifiedBy  = "6E908"
    Public Const Owner           = "6E999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
