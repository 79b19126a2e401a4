' Gives table "5A" an ID, a Name and the common 900 to 999 codes as constants, and returns its
' entry from the global table map. The table ID contains a letter, so every code is a string.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmKG
Imports mdFieldmap
Namespace xtbl
Public Class KG
    Public Const TableID = "5A"
    Public Const ID                        = "5A000"
    Public Const Name                      = "5A800"
    Public Const Changed                   = "5A900"
    Public Const ReplicationDate           = "5A901"
    Public Const Created                   = "5A903"
    Public Const CreatedBy                 = "5A904"
    Public Const Modified                  = "5A907"
    Public Const ModifiedBy                = "5A908"
    Public Const Owner                     = "5A999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(tableID)
        End Get
    End Property
End Class
End Namespace
