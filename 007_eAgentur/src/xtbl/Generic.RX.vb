' Column codes of table V1 as constants, with its map entry available through Table.
Namespace xtbl
Public Class RX
    Public Const TableID As String = "V1"
    Public Const ID As String = "V1000"
    ''' <summary>
    ''' ReceiptID and AddressID both start with V16 and differ only in their last two characters, V0
    ''' against B0; V0 is RR's TableID.
    ''' </summary>
    Public Const ReceiptID As String = "V16V0"
    Public Const AddressID As String = "V16B0"
    Public Const PartyType As String = "V1800"
    Public Const Changed As String = "V1900"
    Public Const ReplicationDate As String = "V1901"
    Public Const Created As String = "V1903"
    Public Const CreatedBy As String = "V1904"
    Public Const Modified As String = "V1907"
    Public Const ModifiedBy As String = "V1908"
    Public Const ExtID As String = "V1912"
    Public Const Owner As String = "V1999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
