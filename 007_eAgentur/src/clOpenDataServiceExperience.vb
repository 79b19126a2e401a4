' Plain data holder pairing an integer type with an experience text, named type and experience in
' both XML and JSON.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class clOpenDataServiceExperience

    Sub New()

    End Sub

    Sub New(nType As Integer, strExperience As String)
        Me.Type = nType
        Me.Experience = strExperience
    End Sub

    <XmlElement(ElementName:="type")>
    <JsonProperty("type")>
    Public Property Type As Integer

    <XmlElement(ElementName:="experience")>
    <JsonProperty("experience")>
    Public Property Experience As String

End Class
