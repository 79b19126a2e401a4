' Gives the field codes of table "R2", covering name, description and sort order, plus
' administration and configuration codes. It also resolves the table's entry in
' mdGlobals.TableMap.
Namespace xtbl
Public Class RK
    Public Const TableID As String = "R2"
    Public Const ID As String = "R2000"

#Region "Einstellen"
    ''' <summary>
    ''' Attribute
    ''' </summary>
    Public Const Name As String = "R2800"

    ''' <summary>
    ''' Beschreibung
    ''' </summary>
    Public Const Beschreibung As String = "R2801"

    Public Const Sort As String = "R2802"

#End Region

#Region "Administration"
    Public Const Changed As String = "R2900"
    Public Const Replicationdate As String = "R2901"
    Public Const Created As String = "R2903"
    Public Const CreatedBy As String = "R2904"
    Public Const Modified As String = "R2907"
    Public Const ModifiedBy As String = "R2908"
    ''' <summary>
    ''' ConfigHash and ConfigPath use the same "914" and "917" suffixes as in RB, RN and RW.
    ''' </summary>
    Public Const ConfigHash As String = "R2914"
    Public Const ConfigPath As String = "R2917"
    Public Const Owner As String = "R2999"
#End Region

    ''' <summary>
    ''' Nothing is cached, so each access performs the lookup again.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RK.TableID)
        End Get
    End Property
End Class
End Namespace
