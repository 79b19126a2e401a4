' Constants for the codes of table S5, plus Table, which indexes TableMap with TableID on each
' read.
Namespace xtbl
Public Class LT
    Public Const TableID As String = "S5"
    Public Const ID As String = "S5000"
    ''' <summary>
    ''' The table's own field starts at suffix 800, while the 9xx codes below follow the same
    ''' suffixes as the other tables.
    ''' </summary>
    Public Const Type As String = "S5800"
    Public Const Changed As String = "S5900"
    Public Const ReplicationDate As String = "S5901"
    Public Const Created As String = "S5903"
    Public Const CreatedBy As String = "S5904"
    Public Const Modified As String = "S5907"
    Public Const ModifiedBy As String = "S5908"
    Public Const Owner As String = "S5999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
