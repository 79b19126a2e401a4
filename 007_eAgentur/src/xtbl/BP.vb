Imports eAgentur.Fields
Imports eAgentur.Fields.fmBP
Imports mdFieldmap
Namespace xtbl
''' <summary>
''' Gives table "6F" its field codes as string constants and returns its entry from the global table
''' map. Each code starts with the table ID, and Table is looked up afresh on every read.
''' </summary>
Public Class BP
    Public Const TableID = "6F"
    Public Const ID              = "6F000"
    Public Const Name         = "6F800"
    Public Const Description = "6F801"
    Public Const Products = "6F805"
    Public Const Intervall = "6F806"
    Public Const Period = "6F807"
    Public Const Changed      = "6F900"
    Public Const ReplicationDate = "6F901"
    Public Const Created      = "6F903"
    Public Const CreatedBy    = "6F904"
    Public Const Modified    = "6F907"
    Public Const ModifiedBy  = "6F908"
    Public Const Owner           = "6F999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
