' Field codes of table S4 as constants, resolved to a map entry through Table.
Namespace xtbl
Public Class RC
    Public Const TableID As String = "S4"
    Public Const ID As String = "S4000"
    ''' <summary>
    ''' Impact and Probability share the 6R part after S4 and differ only in the last character, R3
    ''' against R4.
    ''' </summary>
    Public Const Impact As String = "S46R3"
    Public Const Probability As String = "S46R4"
    ''' <summary>
    ''' The brackets let the keyword Class serve as the name.
    ''' </summary>
    Public Const [Class] As String = "S4800"
    Public Const Changed As String = "S4900"
    Public Const ReplicationDate As String = "S4901"
    Public Const Created As String = "S4903"
    Public Const CreatedBy As String = "S4904"
    Public Const Modified As String = "S4907"
    Public Const ModifiedBy As String = "S4908"
    Public Const Owner As String = "S4999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
