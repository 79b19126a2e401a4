' Constants naming the codes of table S2; Table looks up its map entry by TableID.
Namespace xtbl
Public Class RP
     Public Const TableID As String = "S2"
    Public Const ID As String = "S2000"
    Public Const Name As String = "S2800"
    Public Const Sort As String = "S2801"
    ''' <summary>
    ''' The five factor columns take consecutive codes S2802 to S2806, in the order of their name
    ''' suffixes 6M, 1J, 3J, 5J and XJ.
    ''' </summary>
    Public Const Faktor6M As String = "S2802"
    Public Const Faktor1J As String = "S2803"
    Public Const Faktor3J As String = "S2804"
    Public Const Faktor5J As String = "S2805"
    Public Const FaktorXJ As String = "S2806"
    Public Const Changed As String = "S2900"
    ''' <summary>
    ''' The lowercase d differs from most sibling classes, but VB names are case-insensitive, so
    ''' RP.ReplicationDate also resolves to this constant.
    ''' </summary>
    Public Const Replicationdate As String = "S2901"
    Public Const Created As String = "S2903"
    Public Const CreatedBy As String = "S2904"
    Public Const Modified As String = "S2907"
    Public Const ModifiedBy As String = "S2908"
    Public Const ConfigHash As String = "S2914"
    Public Const ConfigPath As String = "S2917"
    Public Const Owner As String = "S2999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
