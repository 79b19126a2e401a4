''' <summary>
''' Builds the list that serializes under the root element compliances, with one compliance element
''' per entry. The parameterless constructor starts with an empty list. The other constructor goes
''' through the keys in order, keeps only those whose TableID is "14", loads each row through the
''' settings' DataBlock and wraps it in a clOpenDataCompliance. Keys from other tables are skipped
''' without error.
''' </summary>
<System.Serializable>
<System.Xml.Serialization.XmlRoot(elementName:="compliances", Namespace:="https://mimevel.com/opendata/schemas/compliances/v1")>
Public Class clOpenDataCompliancesList

#Region "Properties"
    Private _Compliances As List(Of clOpenDataCompliance)

    <Newtonsoft.Json.JsonProperty("compliances")>
    <System.Xml.Serialization.XmlElement(elementName:="compliance")>
    Public Property Compliances As List(Of clOpenDataCompliance)
        Get
            Return _Compliances
        End Get
        Set(value As List(Of clOpenDataCompliance))
            _Compliances = value
        End Set
    End Property
#End Region

    Public Sub New()
        _Compliances = New List(Of clOpenDataCompliance)
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, arrComplianceKeys() As clRowIdentifier)
        Me.New()
        For Each riKey As clRowIdentifier In arrComplianceKeys
            If riKey.TableID = "14" Then
                _Compliances.Add(New clOpenDataCompliance(oSettings, oSettings.DataBlock.GetRow(riKey, True, False)))
            End If
        Next
    End Sub
End Class
