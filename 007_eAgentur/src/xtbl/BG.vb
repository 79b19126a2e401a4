' Declares the field codes of table "6B" and returns that table's entry from the global map. The
' [ReadOnly] constant is bracketed because ReadOnly is a Visual Basic keyword.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmBG
Imports mdFieldmap
Namespace xtbl
Public Class BG
    Public Const TableID = "6B"
    Public Const ID              = "6B000"
    Public Const Name         = "6B800"
    Public Const Changed      = "6B900"
    Public Const ReplicationDate = "6B901"
    Public Const Created      = "6B903"
    Public Const CreatedBy    = "6B904"
    Public Const [ReadOnly]  = "6B906"
    Public Const Modified    = "6B907"
    Public Const ModifiedBy  = "6B908"
    Public Const ConfigHash      = "6B914"
    Public Const ConfigPath      = "6B917"
    Public Const Owner           = "6B999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
