' Holds a string name/value pair that Json.NET serializes as "name" and "value", set by
' constructor or properties.
Imports Newtonsoft.Json

Public Class clVellezoInvestorExperience

#Region "Constructors"
  Public Sub New()
  End Sub


  Public Sub New(strName As String, strValue As String)
    Name = strName
    Value = strValue
  End Sub
#End Region

#Region "Properties"
  <JsonProperty("name")>
  Public Property Name As String

  <JsonProperty("value")>
  Public Property Value As String
#End Region

End Class
