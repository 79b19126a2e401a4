' Names the storage fields of one table as string codes, each starting with the table code "Q8",
' and resolves that table's map entry through the shared Table property. Callers pass these
' constants instead of writing the codes as literals.
Namespace xtbl
''' <summary>
''' Datengruppen
''' </summary>
Public Class DG
    Public Const TableID As String = "Q8"
    Public Const ID As String = "Q8000"

    ''' <summary>
    ''' Meldungszeitraum
    ''' </summary>
    Public Const Period As String = "Q8500"

    Public Const MeldungID As String = "Q86Q0"
    Public Const ParentID As String = "Q86Q8"

    ''' <summary>
    ''' Datengruppe
    ''' </summary>
    Public Const GroupID As String = "Q8800"

    ''' <summary>
    ''' Referenzeintrag ID
    ''' </summary>
    Public Const ReferenceID As String = "Q8801"

    Public Const Changed As String = "Q8900"
    Public Const Replicationdate As String = "Q8901"
    Public Const Created As String = "Q8903"
    Public Const CreatedBy As String = "Q8904"
    Public Const Modified As String = "Q8907"
    Public Const ModifiedBy As String = "Q8908"
    Public Const Owner As String = "Q8999"

    ''' <summary>
    ''' Indexes mdGlobals.TableMap with TableID on every read and caches nothing, so the entry
    ''' returned is whatever that map holds at call time.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(DG.TableID)
        End Get
    End Property
End Class

End Namespace
