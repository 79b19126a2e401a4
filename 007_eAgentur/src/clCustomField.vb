' Holds one name/value pair that serializes under the element names name and value in both JSON
' and XML. The two-argument constructor stores the value only after passing it through MakeText.
Option Strict Off
Imports Newtonsoft.Json
Imports System.Xml.Serialization

<Xml.Serialization.XmlTypeAttribute(TypeName:="customfield"), Serializable()>
Public Class clCustomField
    Private Shadows _name As String
    <JsonProperty("name"), XmlElementAttribute(ElementName:="name")>
    Public Property name As String
        Get
            Return Me._name
        End Get
        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    Private Shadows _value As String
    <JsonProperty("value"), XmlElementAttribute(ElementName:="value")>
    Public Property value As String
        Get
            Return Me._value
        End Get
        Set(ByVal value As String)
            Me._value = value
        End Set
    End Property

    ''' <summary>
    ''' The empty constructor lets serializers create instances before filling the properties.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(strName As String, strValue As String)
        name = strName
        value = MakeText(strValue)
    End Sub

End Class
