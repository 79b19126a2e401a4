' Maps a tariff row to typed properties through FieldID attributes and opens the related share
' type, fund and payment plan from its own field values and owner.
Imports System.ComponentModel

<TableID("29")>
Public Class clTariff : Inherits clRowObjectsBase

    Sub New()
    End Sub

    Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' The row is identified by tariff and product within the TF table.
    ''' </summary>
    Sub New(ByVal oDataBlock As clDataBlock, ByVal strTariff As String, ByVal strProduct As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strTariff, strProduct, xtbl.TF.Table))
    End Sub

    Sub New(ByVal oDataBlock As clDataBlock, ByVal rdRow As clRowData)
        MyBase.New(oDataBlock, rdRow)
    End Sub

#Region "Characteristics"

    ''' <summary>
    ''' Characteristics of the tariff
    ''' </summary>
    Enum enCharacteristics
        ''' <summary>
        ''' The numeric values are fixed explicitly; the Description attributes carry the display
        ''' texts.
        ''' </summary>
        <Description("Schwarmfinanzierung")> enCrowdfunding = 0
        <Description("VIB erforderlich")> enVIB = 1
    End Enum

#End Region

    <FieldID("2968C")>
    Property AnteilsArt As String

    <FieldID("29800")>
    Property Name As String

    <FieldID("29807")>
    Property TotalVolume As Nullable(Of Decimal)

    <FieldID("29837")>
    Property SharePrice As Nullable(Of Decimal)

    <FieldID("2966P")>
    Property PaymentPlan As Nullable(Of Integer)

    ''' <summary>
    ''' Opens the share type of the tariff
    ''' </summary>
    Function GetShareType() As clShareType
        ' Each call builds a new share type object from AnteilsArt under the tariff's own owner.
        Return New clShareType(Me.DataBlock, Me.AnteilsArt, Me.Owner)
    End Function

    Function GetFonds() As clFonds
        Return New clFonds(Me.DataBlock, Me.Owner)
    End Function

    Function GetPaymentPlan() As clPaymentPlan
        ' Returns Nothing when no plan number is set, so callers must check before use; otherwise
        ' the plan is identified by number, owner and "6P".
        If Me.PaymentPlan.HasValue Then
            Return New clPaymentPlan(Me.DataBlock, New clRowIdentifier(Me.PaymentPlan, Me.Owner, "6P"))
        Else
            Return Nothing
        End If
    End Function

End Class
