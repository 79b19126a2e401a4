Imports Newtonsoft.Json
Imports eAgentur

''' <summary>
''' One entry of the table that the URL names (Table:XX), as the row object of this server that
''' carries its TableID; a POST writes the JSON into that entry and saves it.
''' </summary>
Public Class clEntitySession
    Inherits clSession(Of clJSONRowObjectsBase)

    Public Overrides Property Data As clJSONRowObjectsBase

    Sub New(DataBlock As clDataBlock, url As clUrl)
        MyBase.New(DataBlock)
        Dim oType = GetType(clEntitySession).Assembly.GetTypes().FirstOrDefault(Function(t) t.IsSubclassOf(GetType(clJSONRowObjectsBase)) AndAlso clRowObjectsBase.GetTableID(t) = url.TableID)
        If oType Is Nothing Then Throw New Exception("Für die Tabelle " & url.TableID & " gibt es keine Entity-Schnittstelle.")
        Data = CType(Activator.CreateInstance(oType, DataBlock, DataBlock.QueryRow(url.GetIDentifier)), clJSONRowObjectsBase)
    End Sub

    Public Overrides ReadOnly Property Page As clJSONPage
        Get
            Return New clJSONPage() With {.Url = "/Entity/Page/", .Name = Data.Table.FriendlyName}
        End Get
    End Property

    Public Overrides ReadOnly Property SubNavigation As List(Of clJSONPage)
        Get
            Return New List(Of clJSONPage)
        End Get
    End Property

    ''' <summary>The row object's type is known only from the table, so the JSON fills the loaded entry.</summary>
    Shadows Sub SetData(DataBlock As clDataBlock, ID As String, Owner As String, value As String)
        JsonConvert.PopulateObject(value, Data)
        Data.SetDataBlock(DataBlock)
        Data.Save()
    End Sub

End Class
