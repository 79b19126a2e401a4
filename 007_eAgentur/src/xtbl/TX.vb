' Lists the field codes of table "Q7" and looks up its entry in mdGlobals.TableMap. The fields are
' four reference codes in the "Q7x" range, a value, a comment and the administration block.
Namespace xtbl
''' <summary>
''' X-Texte
''' </summary>
Public Class TX

    Public Const TableID As String = "Q7"
    Public Const ID As String = "Q7000"
    Public Const MeldungID As String = "Q76Q0"
    Public Const GroupID As String = "Q76Q8"
    ''' <summary>
    ''' PlanPostenOwner and PlanPostenID are active here, while RA marks its fields of the same
    ''' names obsolete.
    ''' </summary>
    Public Const PlanPostenOwner As String = "Q73P1"
    Public Const PlanPostenID As String = "Q76P1"

    ''' <summary>
    ''' Wert
    ''' </summary>
    Public Const Value As String = "Q7800"

    ''' <summary>
    ''' Kommentar
    ''' </summary>
    Public Const Comment As String = "Q7801"

    Public Const Changed As String = "Q7900"
    Public Const Replicationdate As String = "Q7901"
    Public Const Created As String = "Q7903"
    Public Const CreatedBy As String = "Q7904"
    Public Const Modified As String = "Q7907"
    Public Const ModifiedBy As String = "Q7908"
    Public Const Owner As String = "Q7999"

    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(TX.TableID)
        End Get
    End Property

End Class
End Namespace
