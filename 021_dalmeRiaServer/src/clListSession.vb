' Builds a JSON list of rows for one table. The constructor asks a list factory for rows, filtered
' by a key/owner pair or by a search query, and copies each row's key, owner and combo text into
' clListRow entries. GetData then serializes only those entries.
Imports Newtonsoft.Json
Imports eAgentur

Public Class clListSession
    Inherits clSession(Of List(Of clListRow))

    Public Overrides Property Data As New List(Of clListRow)


    Sub New(DataBlock As clDataBlock, url As clUrl)
        MyBase.New(DataBlock)
        ' A tag query parameter must be present, because the dictionary indexer throws
        ' KeyNotFoundException when it is missing.
        Dim oList As New clDataListFactory(DataBlock, New clTagHandler(url.Parameters("tag")), New clRowIdentifier(url.Key, url.Owner, url.TableID), "Web")

        ' A key/owner pair takes priority over a query parameter; with neither, no filter is set
        ' on the factory.
        If mdTools.IsNotEmpty(url.Key) AndAlso mdTools.IsNotEmpty(url.Owner) Then
            oList.SetFilterIdentifier(url.Key, url.Owner)
        ElseIf url.Parameters.ContainsKey("query") Then
            oList.SetFilterSearch(url.Parameters("query"))
        End If
        ' The query runs while holding a lock on the shared data block, so other code locking the
        ' same block waits until the rows are copied.
        SyncLock DataBlock
            For Each oRow In oList.Query().Rows
                Data.Add(New clListRow() With {.Key = oRow.Key, .Owner = oRow.Owner, .TableID = url.TableID, .Name = oRow.ComboText})
            Next
        End SyncLock
    End Sub

    Public Overrides ReadOnly Property Page As clJSONPage
        Get
            Return New clJSONPage() With {.Url = "/List/Page/", .Name = "Factory, internal"}
        End Get
    End Property

    Public Overrides ReadOnly Property SubNavigation As List(Of clJSONPage)
        Get
            Return New List(Of clJSONPage)
        End Get
    End Property

    Overrides Function GetData() As String
        ' Overrides the base serialization so the response is the bare row array, without Page,
        ' Navigation or User.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Data, Newtonsoft.Json.Formatting.Indented)
    End Function

    Public Class clListRow
        Public Property TableID As String
        Public Property Key As String
        Public Property Owner As String
        Public Property Name As String
    End Class
End Class
