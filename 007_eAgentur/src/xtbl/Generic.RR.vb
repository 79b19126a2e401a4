' Holds the column codes of table V0 as constants and exposes its map entry through Table. V0 is
' the pair of characters that the ReceiptID codes of FT, LI, RV, RX and ZD end with.
Namespace xtbl
Public Class RR
    Public Const TableID As String = "V0"
    Public Const ID As String = "V0000"
    Public Const Currency As String = "V0664"
    Public Const FileID As String = "V067Q"
    ''' <summary>
    ''' The table's own fields take consecutive codes from V0800 to V0814 without gaps.
    ''' </summary>
    Public Const Type As String = "V0800"
    Public Const SubType As String = "V0801"
    Public Const DocumentNumber As String = "V0802"
    Public Const IssueDate As String = "V0803"
    Public Const Reference As String = "V0804"
    Public Const DueDate As String = "V0805"
    Public Const Inbound As String = "V0806"
    ''' <summary>
    ''' The amount columns LineTotalAmount to DuePayableAmount occupy V0807 to V0814 in declaration
    ''' order.
    ''' </summary>
    Public Const LineTotalAmount As String = "V0807"
    Public Const ChargeTotalAmount As String = "V0808"
    Public Const AllowanceTotalAmount As String = "V0809"
    Public Const PrepaidAmount As String = "V0810"
    Public Const TaxTotalAmount As String = "V0811"
    Public Const GrandTotalAmount As String = "V0812"
    Public Const RoundingTotalAmount As String = "V0813"
    Public Const DuePayableAmount As String = "V0814"
    Public Const Changed As String = "V0900"
    Public Const ReplicationDate As String = "V0901"
    Public Const Created As String = "V0903"
    Public Const CreatedBy As String = "V0904"
    Public Const Modified As String = "V0907"
    Public Const ModifiedBy As String = "V0908"
    Public Const ExtID As String = "V0912"
    Public Const Owner As String = "V0999"
    ''' <summary>
    ''' Indexes TableMap with "V0" on every access.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
