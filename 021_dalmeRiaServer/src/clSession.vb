' Base for every page session: subclasses supply Page, SubNavigation and Data, and the opt-in JSON
' attributes decide what is serialized, including the shared User and Navigation. GetData turns
' the whole session into indented JSON and traces it under the page URL. SetData replaces Data
' from a posted body and, when it is a row object, saves it under the given key and owner.
Imports Newtonsoft.Json
Imports eAgentur

<JsonObject(MemberSerialization.OptIn)>
Public MustInherit Class clSession(Of T)

    ''' <summary>
    ''' Friend and without JsonProperty, so opt-in serialization leaves it out of the output.
    ''' </summary>
    Friend DataBlock As clDataBlock

    Sub New(oDataBlock As clDataBlock)
        DataBlock = oDataBlock
    End Sub

    <JsonProperty>
    Public MustOverride ReadOnly Property Page As clJSONPage

    <JsonProperty>
    Public MustOverride ReadOnly Property SubNavigation As List(Of clJSONPage)

    <JsonProperty>
    Public MustOverride Property Data As T

    <JsonProperty>
    Public Overridable Property Backlink As String = "/Home/Page/"


    <JsonProperty>
    Public ReadOnly Property User As clJSONUser
        Get
            Return mdGlobals.User
        End Get
    End Property

    <JsonProperty>
    Public ReadOnly Property Navigation As List(Of clJSONPage)
        Get
            Return mdGlobals.Navigation
        End Get
    End Property

    Overridable Function GetData() As String
        Using oTrace As mdTracer.clTraceTimed = mdTracer.TraceTimed("GetData")
            Dim sData As String = Newtonsoft.Json.JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.Indented)
            ' Attaches the page URL and payload to the timed trace entry so its message shows what
            ' was sent.
            If TypeOf oTrace Is mdTracer.clTraceTimed Then CType(oTrace, mdTracer.clTrace).Message = Page.Url & vbCrLf & sData
            mdTracer.Trace(Page.Url, sData)
            Return sData
        End Using
    End Function

    Sub SetData(DataBlock As clDataBlock, ID As String, Owner As String, value As String)
        Data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(value)
        ' Only Data that is a row object is persisted; any other type is just held in memory.
        Dim oRowObject = TryCast(CObj(Data), clRowObjectsBase)
        If oRowObject IsNot Nothing Then
            With oRowObject
                ' The data block must be set before Save, and key and owner come from the URL
                ' rather than from the posted JSON.
                .SetDataBlock(DataBlock)
                .Key = ID
                .Owner = Owner
                .Save()
            End With
        End If
    End Sub

End Class
