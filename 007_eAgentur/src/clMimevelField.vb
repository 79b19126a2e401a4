''' <summary>
''' Gibt den Opendata-API eine Feldbelegung weiter, für jene Felder, die in opendata (noch) nicht vorgesehen sind
''' </summary>
<System.Serializable>
<System.Xml.Serialization.XmlType(typeName:="xpectofield")>
Public Class clMimevelField

#Region "Properties"

    ''' <summary>
    ''' Parameterless constructor for the XML and JSON serializers; both properties stay Nothing
    ''' until they are set.
    ''' </summary>
    Sub New()

    End Sub

    Public Sub New(strFieldID As String, strValue As String)
        Me.FieldID = strFieldID
        Me.Value = strValue
    End Sub

    ''' <summary>
    ''' FieldID is written as the XML attribute fieldid and Value as the element's text, so one
    ''' entry serializes as a single xpectofield element that carries its value inline.
    ''' </summary>
    Private _FieldID As String
    <Newtonsoft.Json.JsonProperty("fieldid")>
    <System.Xml.Serialization.XmlAttribute(AttributeName:="fieldid")>
    Public Property FieldID As String
        Get
            Return _FieldID
        End Get
        Set(value As String)
            _FieldID = value
        End Set
    End Property

    Private _Value As String
    <Newtonsoft.Json.JsonProperty("value")>
    <System.Xml.Serialization.XmlText()>
    Public Property Value As String
        Get
            Return _Value
        End Get
        Set(value As String)
            _Value = value
        End Set
    End Property
#End Region


End Class
