''' <summary>
''' Holds a booking template with a name, account, contra account and booking text. TemplateFields
''' hands the account, contra account and text over as field data under the IDs 60661, 60008 and
''' 60003.
''' </summary>
<TableID("6L")>
Public Class clFondsTransactionTemplate
    INHERITS clRowObjectsBase
    Sub New()
        MyBase.New()
    End Sub
    Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub
    Sub New(oDataBlock As clDataBlock, rd As clRowData)
        MyBase.New(oDataBlock, rd)
    End Sub
    Sub New(oDataBlock As clDataBlock, ri As clRowIdentifier)
        MyBase.New(oDataBlock, ri)
    End Sub
    <FieldID("6L800")>
    Public Property Name As String


    <FieldID("6L661")>
    Public Property Account As Integer?
    <FieldID("6L361")>
    Public Property ContraAccount As Integer?
    <FieldID("6L801")>
    Public Property TransactionText As String

    ''' <summary>
    ''' Builds a new array on each call from the current property values; a null account or contra
    ''' account is passed on as it is.
    ''' </summary>
    Friend Function TemplateFields() As IEnumerable(Of clRowData.clFieldData)
        Return {
            New clRowData.clFieldData("60661", Account),
            New clRowData.clFieldData("60008", ContraAccount),
            New clRowData.clFieldData("60003", TransactionText)
            }
    End Function
End Class
