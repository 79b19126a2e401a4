' Maps table 21 to a JSON object whose only serialized member is Name, bound to field 21000.
Imports Newtonsoft.Json
Imports eAgentur

<JsonObject(MemberSerialization.OptIn)>
<TableID("21")>
Public Class clProduct
    Inherits clJSONRowObjectsBase

    Sub New()
        MyBase.New()
    End Sub

    Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    <FieldID("21000")>
    <JsonProperty>
    Public Property Name As String

End Class
