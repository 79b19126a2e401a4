' Keeps, per entity, the list of additional-data UI groups that may be requested, and resolves a
' group's field definition from XML stored in the database settings. The allowed list is built
' when the type loads, from fixed entries plus entries that depend on which keys exist in
' TableMap, and ReloadAdditionalDataGroup rebuilds it. GetAdditionalDataConfigurationDefintion
' checks the entity and group against that list, then parses the stored XML and returns the
' matching definition with its items sorted. The nested classes give the XML and JSON shape of
' that configuration, and GetXML and FromXML convert it both ways with the same serializer
' arguments.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class clAdditionalDataConfiguration

    ''' <summary>
    ''' Group name shared by most entities in the allowed list; EA and RT entries omit it.
    ''' </summary>
    Public Const AdditionalDataMain As String = "AdditionalDataMain"
    Public Const AdditionalDataMainMaxItems As Integer = 8
    Public Const AdditionalDataSecondary As String = "AdditionalDataSecondary"

    ''' <summary>
    ''' Built once when the type is initialized and afterwards replaced as a whole, never mutated in
    ''' place.
    ''' </summary>
    Private Shared mdictEntityUIConfigGroupList As Dictionary(Of String, List(Of String)) = InitEntityAdditionalDataGroupList()

    Public Shared ReadOnly Property AdditionalDataGroups As Dictionary(Of String, List(Of String))
        Get
            ' Returns a copy with new lists, made under a lock on the type object, so callers can
            ' change the result without touching the shared map.
            Dim lRet As New Dictionary(Of String, List(Of String))
            SyncLock GetType(clAdditionalDataConfiguration)
                For Each cp As KeyValuePair(Of String, List(Of String)) In mdictEntityUIConfigGroupList
                    lRet.Add(cp.Key, New List(Of String)(cp.Value.ToArray))
                Next
            End SyncLock
            Return lRet
        End Get
    End Property

    Public Shared Sub ReloadAdditionalDataGroup()
        ' Swaps in a freshly built dictionary; code already holding the previous one keeps that
        ' complete instance.
        mdictEntityUIConfigGroupList = InitEntityAdditionalDataGroupList()
    End Sub


    Private Shared Function InitEntityAdditionalDataGroupList() As Dictionary(Of String, List(Of String))
        ' Dictionary.Add throws on a repeated key, so each listed table must report a distinct
        ' Entity.
        Dim dictEntityUIConfigGroupList As New Dictionary(Of String, List(Of String))

        'Einziges Segment in die Zusatzdaten:
        dictEntityUIConfigGroupList.Add(xtbl.KU.Table.Entity, New List(Of String) From {AdditionalDataMain})
        dictEntityUIConfigGroupList.Add(xtbl.VT.Table.Entity, New List(Of String) From {AdditionalDataMain})
        dictEntityUIConfigGroupList.Add(xtbl.BE.Table.Entity, New List(Of String) From {AdditionalDataMain})
        dictEntityUIConfigGroupList.Add(xtbl.AD.Table.Entity, New List(Of String) From {AdditionalDataMain})
        dictEntityUIConfigGroupList.Add(xtbl.PR.Table.Entity, New List(Of String) From {AdditionalDataMain})
        dictEntityUIConfigGroupList.Add(xtbl.MO.Table.Entity, New List(Of String) From {AdditionalDataMain})
        ' These entries exist only when the given key is present in TableMap. IA lists
        ' IncomeApproach before the main group, while EA and RT get only their specialised group.
        If TableMap.ContainsKey("L0") Then dictEntityUIConfigGroupList.Add(xtbl.IA.Table.Entity, New List(Of String) From {"IncomeApproach", AdditionalDataMain})
        If TableMap.ContainsKey("J1") Then dictEntityUIConfigGroupList.Add(xtbl.AG.Table.Entity, New List(Of String) From {AdditionalDataMain})
        If TableMap.ContainsKey("K2") Then dictEntityUIConfigGroupList.Add(xtbl.EA.Table.Entity, New List(Of String) From {"IncomeApproach"})
        If TableMap.ContainsKey("S0") Then dictEntityUIConfigGroupList.Add(xtbl.RM.Table.Entity, New List(Of String) From {"CapExEvaluation", AdditionalDataMain})
        If TableMap.ContainsKey("S7") Then dictEntityUIConfigGroupList.Add(xtbl.RT.Table.Entity, New List(Of String) From {"TenderEvaluation"})

        Return dictEntityUIConfigGroupList
    End Function

    Public Shared Function GetAdditionalDataConfigurationDefintion(strEntity As String, strUIGroup As String) As clAdditionalDataDefinition

        ' An unknown entity and a group not allowed for a known entity both raise
        ' ArgumentException, with different messages.
        If Not mdictEntityUIConfigGroupList.ContainsKey(strEntity) Then
            Throw New ArgumentException($"no ui definition available for entity {strEntity}")
        End If
        If Not mdictEntityUIConfigGroupList(strEntity).Contains(strUIGroup) Then
            Throw New ArgumentException($"ui definition {strUIGroup} is not allowed for entity {strEntity}")
        End If

        ' The stored XML is parsed on every call; an empty setting yields no definitions, so the
        ' default at the end is returned.
        Dim lstDefinitions As clAdditionalDataDefinitions = clAdditionalDataDefinitions.FromXML(Settings.DBProps.AdditionalDataConfiguration.StringValue)

        For Each oDefintion As clAdditionalDataDefinition In lstDefinitions.AdditionalDataDefinition
            If oDefintion.Entity = strEntity AndAlso oDefintion.Name = strUIGroup Then
                ' Sorts ascending by Sort in place; this is safe because the list comes from a
                ' fresh parse. List.Sort does not keep the order of items with equal Sort values.
                oDefintion.Items.Sort(Function(a, b) a.Sort.CompareTo(b.Sort))
                Return oDefintion
            End If
        Next

        ' When nothing matches, an empty definition with the requested name and entity is returned
        ' instead of Nothing.
        Return New clAdditionalDataDefinition() With {.Name = strUIGroup, .Entity = strEntity}
    End Function

    <Serializable()>
    <XmlType("AdditionalDataDefinitions")>
    <JsonObject(Title:="AdditionalDataDefinitions")>
    Public Class clAdditionalDataDefinitions
        Public Property AdditionalDataDefinition As New List(Of clAdditionalDataDefinition)

        Public Function GetXML() As String
            Dim strRet As String
            Dim settings As New XmlWriterSettings
            ' Writing UTF-8 without a byte order mark keeps a BOM character out of the decoded
            ' string.
            settings.Encoding = New UTF8Encoding(False)
            settings.Indent = True
            settings.OmitXmlDeclaration = True
            Using stream As New MemoryStream
                Using writer = XmlWriter.Create(stream, settings)
                    Dim ns As New XmlSerializerNamespaces
                    ' An empty prefix mapped to an empty namespace stops the serializer from
                    ' adding xsi and xsd declarations to the root.
                    ns.Add("", "")
                    GetCachedXmlSerializer(GetType(clAdditionalDataDefinitions), Nothing, {GetType(clAdditionalDataDefinition), GetType(clAdditionalDataDefinitionItem)}, New XmlRootAttribute("AdditionalDataDefinitions")).Serialize(writer, Me, ns)
                    strRet = settings.Encoding.GetString(stream.ToArray())
                End Using
            End Using

            Return strRet
        End Function

        Public Shared Function FromXML(strXML As String) As clAdditionalDataDefinitions
            If IsNotEmpty(strXML) Then
                ' Uses the same type list and root name as GetXML, so output from GetXML can be
                ' read back here.
                Return DirectCast(GetCachedXmlSerializer(GetType(clAdditionalDataDefinitions), Nothing, {GetType(clAdditionalDataDefinition), GetType(clAdditionalDataDefinitionItem)}, New XmlRootAttribute("AdditionalDataDefinitions")).Deserialize(New clXmlStringReader(strXML)), clAdditionalDataDefinitions)
            Else
                Return New clAdditionalDataDefinitions()
            End If
        End Function

    End Class

    <Serializable()>
    <XmlType("AdditionalDataDefinition")>
    <JsonObject(Title:="AdditionalDataDefinition")>
    Public Class clAdditionalDataDefinition
        ''' <summary>
        ''' Name and Entity together are the key that GetAdditionalDataConfigurationDefintion
        ''' matches against.
        ''' </summary>
        Public Property Name As String
        Public Property Entity As String
        Public Property Items As New List(Of clAdditionalDataDefinitionItem)



    End Class


    <Serializable()>
    <XmlType("AdditionalDefinitionItem")>
    <JsonObject(Title:="AdditionalDefinitionItem")>
    Public Class clAdditionalDataDefinitionItem
        Public Property FieldID As String
        Public Property PropertyName As String

        ''' <summary>
        ''' Initialisers act as defaults: XmlSerializer creates items with the default constructor,
        ''' so a property missing from the XML keeps its initial value.
        ''' </summary>
        Public Property Enabled As Boolean = True

        Public Property [ReadOnly] As Boolean = False

        ''' <summary>
        ''' Ordering key for Items; an item without Sort counts as 0 and is placed with the other
        ''' zero-valued items at the start.
        ''' </summary>
        Public Property Sort As Integer

        Public Property ListTag As String

        Public Property MultiSelect As Boolean = False

        Public Property UnselectEnabled As Boolean = False

        Public Property Format As String
    End Class

End Class
