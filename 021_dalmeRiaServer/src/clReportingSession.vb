' Serves the reporting page by loading the row named by the URL's identifier into a clHome object,
' which becomes the session's Data; the sub-navigation stays empty.
Imports Newtonsoft.Json
Imports eAgentur

Public Class clReportingSession
    Inherits clSession(Of clHome)

    Public Overrides Property Data As clHome

    Sub New(DataBlock As clDataBlock, url As clUrl)
        MyBase.New(DataBlock)
        ' GetIDentifier may fill in a missing key or owner on the URL before the row is queried.
        Data = New clHome(DataBlock, DataBlock.QueryRow(url.GetIDentifier))
    End Sub

    Public Overrides ReadOnly Property Page As clJSONPage
        Get
            Return New clJSONPage() With {.Url = "/Reporting/Page/", .Name = "Meldungen"}
        End Get
    End Property

    Public Overrides ReadOnly Property SubNavigation As List(Of clJSONPage)
        Get
            Return New List(Of clJSONPage)
        End Get
    End Property

End Class
