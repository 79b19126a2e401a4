' Declares table "66" with ID, Description and LongName at 000 to 002 plus the common 900 to 999
' codes, and returns its entry from mdGlobals.TableMap. The layout matches SS apart from LongName
' and the code prefix.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmSY
Imports mdFieldmap
Namespace xtbl
Public Class SY
    Public Const TableID = "66"
    Public Const ID                        = "66000"
    Public Const Description               = "66001"
    Public Const LongName                  = "66002"
    Public Const Changed                   = "66900"
    Public Const ReplicationDate           = "66901"
    Public Const Created                   = "66903"
    Public Const CreatedBy                 = "66904"
    Public Const Modified                  = "66907"
    Public Const ModifiedBy                = "66908"
    Public Const ConfigHash                = "66914"
    Public Const ConfigPath                = "66917"
    Public Const Owner                     = "66999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
