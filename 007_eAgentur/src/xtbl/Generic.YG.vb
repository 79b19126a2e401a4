' Column codes of table Y3 as constants, with the map entry exposed through Table. Its own fields
' start at Y3801 rather than 800, and it declares no Modified or ModifiedBy constant.
Namespace xtbl
Public Class YG
    Public Const TableID As String = "Y3"
    Public Const ID As String = "Y3000"
    Public Const Type As String = "Y3801"
    Public Const Title As String = "Y3802"
    Public Const Description As String = "Y3803"
    Public Const Encrypted As String = "Y3804"
    Public Const PubKey As String = "Y3805"
    ''' <summary>
    ''' TargetTable, TargetID and TargetOwner are the consecutive codes Y3806 to Y3808.
    ''' </summary>
    Public Const TargetTable As String = "Y3806"
    Public Const TargetID As String = "Y3807"
    Public Const TargetOwner As String = "Y3808"
    Public Const Changed As String = "Y3900"
    Public Const ReplicationDate As String = "Y3901"
    Public Const Created As String = "Y3903"
    Public Const CreatedBy As String = "Y3904"
    Public Const ExtID As String = "Y3912"
    Public Const ACL As String = "Y3918"
    Public Const Owner As String = "Y3999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
