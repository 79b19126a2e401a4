''' <summary>
''' Builds the list that serializes under the root element affiliates, with one affiliate element
''' per entry. The parameterless constructor starts with an empty list. The other constructor goes
''' through the keys in order, keeps only those whose TableID is "50", loads each row through the
''' settings' DataBlock and wraps it in a clOpenDataAffiliate. Keys from other tables are skipped
''' without error.
''' </summary>
<System.Serializable>
<System.Xml.Serialization.XmlRoot(elementName:="affiliates", Namespace:="https://mimevel.com/opendata/schemas/affiliates/v2")>
Public Class clOpenDataAffiliatesList

#Region "Properties"
    Private _Affiliates As List(Of clOpenDataAffiliate)

    <Newtonsoft.Json.JsonProperty("affiliates")>
    <System.Xml.Serialization.XmlElement(elementName:="affiliate")>
    Public Property Affiliates As List(Of clOpenDataAffiliate)
        Get
            Return _Affiliates
        End Get
        Set(value As List(Of clOpenDataAffiliate))
            _Affiliates = value
        End Set
    End Property
#End Region

    Public Sub New()

        _Affiliates = New List(Of clOpenDataAffiliate)
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, arrContractKeys() As clRowIdentifier)
        Me.New()
        For Each riID As clRowIdentifier In arrContractKeys
            If riID.TableID = "50" Then
                _Affiliates.Add(New clOpenDataAffiliate(oSettings, oSettings.DataBlock.GetRow(riID, True, False)))
            End If
        Next
    End Sub
End Class
