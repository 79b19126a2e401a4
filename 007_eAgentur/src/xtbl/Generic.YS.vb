' Holds the codes of table Y0 and returns its map entry through Table.
Namespace xtbl
Public Class YS
    Public Const TableID As String = "Y0"
    Public Const ID As String = "Y0000"
    Public Const Title As String = "Y0800"
    Public Const Description As String = "Y0801"
    Public Const Changed As String = "Y0900"
    Public Const ReplicationDate As String = "Y0901"
    Public Const Created As String = "Y0903"
    Public Const CreatedBy As String = "Y0904"
    Public Const Modified As String = "Y0907"
    Public Const ModifiedBy As String = "Y0908"
    ''' <summary>
    ''' ACL uses suffix 918, as it does in YG and YP.
    ''' </summary>
    Public Const ACL As String = "Y0918"
    Public Const Owner As String = "Y0999"
    ''' <summary>
    ''' This property is shared and read-only; each get indexes TableMap with "Y0".
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
