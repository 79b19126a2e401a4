' Holds the codes of table "59" and returns its map entry. Like AT, it declares Typname and
' Prozedur, but at "59000" and "59800", where AT uses "62000" and "62001", so the endings differ
' between the two classes.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmKT
Imports mdFieldmap
Namespace xtbl
Public Class KT
    Public Const TableID = "59"
    Public Const Typname                    = "59000"
    Public Const Prozedur                  = "59800"
    Public Const Changed                   = "59900"
    Public Const ReplicationDate           = "59901"
    Public Const Created                   = "59903"
    Public Const CreatedBy                 = "59904"
    Public Const Modified                  = "59907"
    Public Const ModifiedBy                = "59908"
    Public Const ConfigHash                = "59914"
    Public Const ConfigPath                = "59917"
    Public Const Owner                     = "59999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
