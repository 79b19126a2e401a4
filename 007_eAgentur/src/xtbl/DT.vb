' Declares table "56" and its codes, including NumberingRange at "56657", and returns the table's
' entry from mdGlobals.TableMap each time Table is read. Every code is the table ID followed by
' three characters.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmDT
Imports mdFieldmap
Namespace xtbl
Public Class DT
    Public Const TableID = "56"
    Public Const ID                        = "56000"
    Public Const NumberingRange             = "56657"
    Public Const Name                      = "56800"
    Public Const Changed                   = "56900"
    Public Const ReplicationDate           = "56901"
    Public Const Created                   = "56903"
    Public Const CreatedBy                 = "56904"
    Public Const Modified                  = "56907"
    Public Const ModifiedBy                = "56908"
    Public Const ConfigHash                = "56914"
    Public Const ConfigPath                = "56917"
    Public Const Owner                     = "56999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
