Imports Newtonsoft.Json
Imports eAgentur

''' <summary>
''' A row object of the program whose fields marked JsonProperty go out and come back as JSON;
''' New() serves the deserialiser.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public MustInherit Class clJSONRowObjectsBase
    Inherits clRowObjectsBase

    Sub New()
        MyBase.New()
    End Sub

    Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

End Class
