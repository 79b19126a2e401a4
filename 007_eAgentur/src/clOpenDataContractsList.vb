''' <summary>
''' Holds contracts under the root element investments and customers under the root element
''' customers. Both use the same XML namespace, and each serializes its items as repeated contract
''' or customer elements. Each parameterless constructor starts with an empty list. Each key-array
''' constructor goes through the keys in order, keeps only keys from one table ("20" here), loads
''' each row through the settings' DataBlock and wraps it in the matching opendata object.
''' </summary>
<System.Serializable>
<System.Xml.Serialization.XmlRoot(elementName:="investments", Namespace:="https://mimevel.com/opendata/schemas/investments/v2")>
Public Class clOpenDataContractsList

#Region "Properties"
    Private _Contracts As List(Of clOpenDataContract)

    <Newtonsoft.Json.JsonProperty("contracts")>
    <System.Xml.Serialization.XmlElement(elementName:="contract")>
    Public Property Contracts As List(Of clOpenDataContract)
        Get
            Return _Contracts
        End Get
        Set(value As List(Of clOpenDataContract))
            _Contracts = value
        End Set
    End Property
#End Region

    Public Sub New()
        _Contracts = New List(Of clOpenDataContract)
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, arrContractKeys() As clRowIdentifier)
        Me.New()
        For Each riKey As clRowIdentifier In arrContractKeys
            If riKey.TableID = "20" Then
                _Contracts.Add(New clOpenDataContract(oSettings, oSettings.DataBlock.GetRow(riKey, True, False)))
            End If
        Next
    End Sub
End Class

''' <summary>
''' This works like the contracts list but keeps only keys whose TableID is "10" and wraps each
''' loaded row in a clOpenDataCustomer. The list starts empty, so a key array with no matching keys
''' serializes as an empty customers element.
''' </summary>
<System.Serializable>
<System.Xml.Serialization.XmlRoot(elementName:="customers", Namespace:="https://mimevel.com/opendata/schemas/investments/v2")>
Public Class clOpenDataCustomersList

#Region "Properties"
    Private _Customers As List(Of clOpenDataCustomer)

    <Newtonsoft.Json.JsonProperty("customers")>
    <System.Xml.Serialization.XmlElement(elementName:="customer")>
    Public Property Customers As List(Of clOpenDataCustomer)
        Get
            Return _Customers
        End Get
        Set(value As List(Of clOpenDataCustomer))
            _Customers = value
        End Set
    End Property
#End Region

    Public Sub New()
        _Customers = New List(Of clOpenDataCustomer)
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, arrCustomerKeys() As clRowIdentifier)
        Me.New()
        For Each riKey As clRowIdentifier In arrCustomerKeys
            If riKey.TableID = "10" Then
                _Customers.Add(New clOpenDataCustomer(oSettings, oSettings.DataBlock.GetRow(riKey, True, False)))
            End If
        Next
    End Sub
End Class
