''' <summary>A page of the web interface as the JSON answers name it: its address and its title.</summary>
Public Class clJSONPage
    Public Property Url As String
    Public Property Name As String
End Class
