' Holds the field codes of table V4 as string constants, so callers can name columns by meaning
' instead of by code, and exposes the table's map entry through Table. Each code is TableID
' followed by three characters. The 9xx codes from Changed to Owner recur with the same suffixes
' across the sibling tables.
Namespace xtbl
Public Class FT
    Public Const TableID As String = "V4"
    Public Const ID As String = "V4000"
    ''' <summary>
    ''' The code ends in V0, the TableID of RR. LI, RV, RX and ZD declare ReceiptID the same way.
    ''' </summary>
    Public Const ReceiptID As String = "V46V0"
    Public Const Description As String = "V4800"
    Public Const DueDate As String = "V4801"
    Public Const DiscountBasisDate As String = "V4802"
    Public Const DiscountPeriod As String = "V4803"
    Public Const DiscountPeriodUnit As String = "V4804"
    Public Const DiscountPercent As String = "V4805"
    Public Const DiscountAmount As String = "V4806"
    Public Const DiscountBasisAmount As String = "V4807"
    ''' <summary>
    ''' The penalty group V4810 to V4815 mirrors the discount group V4802 to V4807 field by field:
    ''' basis date, period, unit, percent, amount and basis amount.
    ''' </summary>
    Public Const PenaltyBasisDate As String = "V4810"
    Public Const PenaltyPeriod As String = "V4811"
    Public Const PenaltyPeriodUnit As String = "V4812"
    Public Const PenaltyPercent As String = "V4813"
    Public Const PenaltyAmount As String = "V4814"
    Public Const PenaltyBasisAmount As String = "V4815"
    Public Const PartialPaymentAmount As String = "V4816"
    Public Const MandateID As String = "V4820"
    Public Const Changed As String = "V4900"
    Public Const ReplicationDate As String = "V4901"
    Public Const Created As String = "V4903"
    Public Const CreatedBy As String = "V4904"
    Public Const Modified As String = "V4907"
    Public Const ModifiedBy As String = "V4908"
    Public Const ExtID As String = "V4912"
    Public Const Owner As String = "V4999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
