' Holds the codes of table "5B": an ID, a Name and the shared 900 to 999 block, including
' ConfigHash and ConfigPath. It returns the table's entry from mdGlobals.TableMap, read afresh on
' each access.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmPK
Imports mdFieldmap
Namespace xtbl
Public Class PK
    Public Const TableID = "5B"
    Public Const ID                        = "5B000"
    Public Const Name                      = "5B800"
    Public Const Changed                   = "5B900"
    Public Const ReplicationDate           = "5B901"
    Public Const Created                   = "5B903"
    Public Const CreatedBy                 = "5B904"
    Public Const Modified                  = "5B907"
    Public Const ModifiedBy                = "5B908"
    Public Const ConfigHash                = "5B914"
    Public Const ConfigPath                = "5B917"
    Public Const Owner                     = "5B999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
