' Declares the codes of table "6C" and returns its entry from the global map. Negieren is live
' here at "6C801", while BT's Negieren ("61800") is obsolete.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmSA
Imports mdFieldmap
Namespace xtbl
Public Class SA
    Public Const TableID = "6C"
    Public Const ID              = "6C000"
    Public Const Name         = "6C800"
    Public Const Negieren = "6C801"
    Public Const ShowAt = "6C802"
    Public Const Changed      = "6C900"
    Public Const ReplicationDate = "6C901"
    Public Const Created      = "6C903"
    Public Const CreatedBy    = "6C904"
    ''' <summary>
    ''' Bracketed because ReadOnly is a keyword. It uses the same 906 ending as in BG and SG.
    ''' </summary>
    Public Const [ReadOnly]  = "6C906"
    Public Const Modified    = "6C907"
    Public Const ModifiedBy  = "6C908"
    Public Const ConfigHash      = "6C914"
    Public Const ConfigPath      = "6C917"
    Public Const Owner           = "6C999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
