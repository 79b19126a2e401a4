' Holds the field codes of table "62" as string constants and returns that table's entry from the
' global table map. Every code here has five characters and begins with the table ID, so the
' prefix and the codes have to change together.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmAT
Imports mdFieldmap
Namespace xtbl
Public Class AT

    Public Const TableID = "62"
    Public Const Typname                   = "62000"
    Public Const Prozedur                  = "62001"
    Public Const CodeType                  = "62669"
    Public Const Changed                   = "62900"
    Public Const ReplicationDate           = "62901"
    Public Const Created                   = "62903"
    Public Const CreatedBy                 = "62904"
    Public Const Modified                  = "62907"
    Public Const ModifiedBy                = "62908"
    Public Const ConfigHash                = "62914"
    Public Const Version                   = "62916"
    Public Const ConfigPath                = "62917"
    Public Const Owner                     = "62999"
    ''' <summary>
    ''' Reads mdGlobals.TableMap on every access instead of caching the result, so it returns
    ''' whatever entry that map holds for "62" at that moment.
    ''' </summary>
    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
