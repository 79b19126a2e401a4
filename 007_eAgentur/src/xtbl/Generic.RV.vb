' Constants for table V3's column codes, with Table resolving the map entry from TableID.
Namespace xtbl
Public Class RV
    Public Const TableID As String = "V3"
    Public Const ID As String = "V3000"
    ''' <summary>
    ''' TaxCurrency and TaxableCurrency both end in 64 but use 3 and 6 as the middle digit, so the
    ''' two codes stay distinct. The 664 form matches the Currency codes of RR and LI.
    ''' </summary>
    Public Const TaxCurrency As String = "V3364"
    Public Const TaxableCurrency As String = "V3664"
    Public Const ReceiptID As String = "V36V0"
    Public Const TaxableAmount As String = "V3800"
    Public Const TaxAmount As String = "V3801"
    Public Const TaxCategory As String = "V3802"
    Public Const VAT As String = "V3803"
    Public Const TaxScheme As String = "V3804"
    Public Const ExcemptionReason As String = "V3805"
    Public Const Changed As String = "V3900"
    Public Const ReplicationDate As String = "V3901"
    Public Const Created As String = "V3903"
    Public Const CreatedBy As String = "V3904"
    Public Const Modified As String = "V3907"
    Public Const ModifiedBy As String = "V3908"
    Public Const Owner As String = "V3999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
