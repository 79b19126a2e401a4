' Column codes of table V5 as constants, with Table for its map entry.
Namespace xtbl
Public Class ZD
    Public Const TableID As String = "V5"
    Public Const ID As String = "V5000"
    ''' <summary>
    ''' Ends in V0, RR's TableID, matching the ReceiptID codes of FT, LI, RV and RX.
    ''' </summary>
    Public Const ReceiptID As String = "V56V0"
    Public Const PaymentType As String = "V5800"
    Public Const Description As String = "V5801"
    Public Const DueDate As String = "V5802"
    ''' <summary>
    ''' Purpose jumps to V5808, leaving V5803 to V5807 undeclared in this class.
    ''' </summary>
    Public Const Purpose As String = "V5808"
    Public Const Changed As String = "V5900"
    Public Const ReplicationDate As String = "V5901"
    Public Const Created As String = "V5903"
    Public Const CreatedBy As String = "V5904"
    Public Const Modified As String = "V5907"
    Public Const ModifiedBy As String = "V5908"
    Public Const ExtID As String = "V5912"
    Public Const Owner As String = "V5999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
