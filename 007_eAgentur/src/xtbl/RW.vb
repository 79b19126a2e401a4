' Holds the field codes of table "R4", its map entry and the administration and configuration
' codes. The fields are a name and a from/to factor pair.
Namespace xtbl
Public Class RW
    Public Const TableID As String = "R4"
    Public Const ID As String = "R4000"

#Region "Einstellen"
    ''' <summary>
    ''' Klasse
    ''' </summary>
    Public Const Name As String = "R4800"

    ''' <summary>
    ''' Faktor is obsolete. FaktorAb and FaktorBis take the next two codes, the same layout RN uses.
    ''' </summary>
    <Obsolete> Public Const Faktor As String = "R4801"

    ''' <summary>
    ''' Faktor von
    ''' </summary>
    Public Const FaktorAb As String = "R4802"

    ''' <summary>
    ''' Faktor bis
    ''' </summary>
    Public Const FaktorBis As String = "R4803"

#End Region

#Region "Administration"
    Public Const Changed As String = "R4900"
    Public Const Replicationdate As String = "R4901"
    Public Const Created As String = "R4903"
    Public Const CreatedBy As String = "R4904"
    Public Const Modified As String = "R4907"
    Public Const ModifiedBy As String = "R4908"
    Public Const ConfigHash As String = "R4914"
    Public Const ConfigPath As String = "R4917"
    Public Const Owner As String = "R4999"
#End Region

    ''' <summary>
    ''' Looks up the entry in mdGlobals.TableMap on every access.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RW.TableID)
        End Get
    End Property

End Class
End Namespace
