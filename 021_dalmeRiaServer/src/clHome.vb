Imports Newtonsoft.Json
Imports eAgentur

''' <summary>The entry of table 98 behind a start page (home, reporting).</summary>
<JsonObject(MemberSerialization.OptIn)>
<TableID("98")>
Public Class clHome
    Inherits clJSONRowObjectsBase

    Sub New()
        MyBase.New()
    End Sub

    Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    <FieldID("98801")>
    <JsonProperty>
    Public Property Name As String

End Class
