' Names the codes of table "6D" and returns its entry from mdGlobals.TableMap. Gruppe ends in
' "66B", as BT's Gruppe ("6166B") does, and [ReadOnly] is bracketed because ReadOnly is a keyword.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmSG
Imports mdFieldmap
Namespace xtbl
Public Class SG
    Public Const TableID = "6D"
    Public Const ID              = "6D000"
    Public Const Gruppe = "6D66B"
    Public Const SaldoArt = "6D66C"
    Public Const Changed      = "6D900"
    Public Const ReplicationDate = "6D901"
    Public Const Created      = "6D903"
    Public Const CreatedBy    = "6D904"
    Public Const [ReadOnly]  = "6D906"
    Public Const Modified    = "6D907"
    Public Const ModifiedBy  = "6D908"
    Public Const ConfigHash      = "6D914"
    Public Const ConfigPath      = "6D917"
    Public Const Owner           = "6D999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
