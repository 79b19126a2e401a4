' Field codes of table S6 as constants, with Table resolving the matching map entry from TableID.
Namespace xtbl
Public Class LA
    Public Const TableID As String = "S6"
    Public Const ID As String = "S6000"
    ''' <summary>
    ''' Ends in S3, the TableID of TH.
    ''' </summary>
    Public Const Threshold As String = "S66S3"
    Public Const Status As String = "S6800"
    ''' <summary>
    ''' The brackets let the reserved word Date serve as the constant's name.
    ''' </summary>
    Public Const [Date] As String = "S6801"
    Public Const Comment As String = "S6802"
    Public Const Changed As String = "S6900"
    Public Const ReplicationDate As String = "S6901"
    Public Const Created As String = "S6903"
    Public Const CreatedBy As String = "S6904"
    Public Const Modified As String = "S6907"
    Public Const ModifiedBy As String = "S6908"
    Public Const Owner As String = "S6999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
