' Names the columns of table V2 by constant, each code being "V2" plus three characters, and
' returns the table's map entry through Table.
Namespace xtbl
Public Class LI
    Public Const TableID As String = "V2"
    Public Const ID As String = "V2000"
    ''' <summary>
    ''' Ends in V0, RR's TableID, like the ReceiptID codes of the other V tables.
    ''' </summary>
    Public Const ReceiptID As String = "V26V0"
    ''' <summary>
    ''' Same 664 suffix as RR.Currency; only the table prefix differs.
    ''' </summary>
    Public Const Currency As String = "V2664"
    Public Const Name As String = "V2800"
    Public Const Description As String = "V2801"
    Public Const Quantity As String = "V2802"
    Public Const QuantityUnit As String = "V2803"
    Public Const Price As String = "V2804"
    Public Const VAT As String = "V2805"
    Public Const VATCategory As String = "V2806"
    Public Const VATType As String = "V2807"
    Public Const SellerPartNummer As String = "V2808"
    Public Const BuyerPartNummer As String = "V2809"
    Public Const Changed As String = "V2900"
    Public Const ReplicationDate As String = "V2901"
    Public Const Created As String = "V2903"
    Public Const CreatedBy As String = "V2904"
    Public Const Modified As String = "V2907"
    Public Const ModifiedBy As String = "V2908"
    Public Const ExtID As String = "V2912"
    Public Const Owner As String = "V2999"
    ''' <summary>
    ''' Evaluated on each read by indexing TableMap with TableID; nothing is cached in the class.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
