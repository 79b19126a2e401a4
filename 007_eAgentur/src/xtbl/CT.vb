' Declares table "69" with CodeType as its 000 code plus the common 900 to 999 codes, and returns
' its entry from mdGlobals.TableMap. AT's CodeType is "62669", so equal names in two classes do
' not mean equal codes.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmCT
Imports mdFieldmap
Namespace xtbl
Public Class CT
    Public Const TableID = "69"
    Public Const CodeType                  = "69000"
    Public Const Changed                   = "69900"
    Public Const ReplicationDate           = "69901"
    Public Const Created                   = "69903"
    Public Const CreatedBy                 = "69904"
    Public Const Modified                  = "69907"
    Public Const ModifiedBy                = "69908"
    Public Const Owner                     = "69999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
