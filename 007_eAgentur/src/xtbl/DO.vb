' Maps table "55" to its field codes, written as five-character strings that begin with the table
' ID. It returns the table's entry from mdGlobals.TableMap on each read of Table.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmDO
Imports mdFieldmap
Namespace xtbl
''' <summary>
''' The class name is bracketed because Do is a Visual Basic keyword, so an unqualified reference
''' needs the brackets too, as in [DO].TableID.
''' </summary>
Public Class [DO]
    Public Const TableID = "55"
    Public Const ID                        = "55000"
    Public Const Datei                     = "55007"
    Public Const BeNr                      = "55650"
    Public Const DocumentType              = "55656"
    Public Const DocumentNr                = "55800"
    Public Const DocumentData              = "55802"
    Public Const DocumentDataType          = "55803"
    Public Const Subject                   = "55804"
    Public Const InternalKey               = "55807"
    Public Const Invalidated               = "55808"
    Public Const Uploaded                  = "55809"
    Public Const UploadID                  = "55810"
    Public Const DocumentDate              = "55811"
    Public Const Transaction               = "55812"
    Public Const Changed                   = "55900"
    Public Const ReplicationDate           = "55901"
    Public Const Created                   = "55903"
    Public Const CreatedBy                 = "55904"
    Public Const Modified                  = "55907"
    Public Const ModifiedBy                = "55908"
    Public Const Owner                     = "55999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
