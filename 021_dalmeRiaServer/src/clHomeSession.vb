Imports eAgentur

''' <summary>The start page: the entry of table 98 as the reporting page shows it, under its own page.</summary>
Public Class clHomeSession
    Inherits clReportingSession

    Sub New(DataBlock As clDataBlock, url As clUrl)
        MyBase.New(DataBlock, url)
    End Sub

    Public Overrides ReadOnly Property Page As clJSONPage
        Get
            Return New clJSONPage() With {.Url = "/Home/Page/", .Name = "Start"}
        End Get
    End Property

End Class
