' Holds field-ID-to-custom-name mappings grouped by table ID and converts them to and from JSON
' and XML. Each MappingTable owns a list of MappingField entries. Field IDs begin with their
' two-character table ID, which RemoveFieldMappingMapping relies on. GetTable creates any table it
' does not find, so lookups can add empty tables to the list.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports eAgentur.mdTools
Imports Newtonsoft.Json


Public Class clCustomFieldMapping


	Public Property Tables As New List(Of MappingTable)

	''' <summary>
	''' Lookup by exact TableID; a missing table is created and added, so this never returns
	''' Nothing.
	''' </summary>
	Public Function GetTable(strTableID As String) As MappingTable
		Dim oFoundTable = Tables.Find(Function(oTestTable As MappingTable) oTestTable.TableID = strTableID)
		If oFoundTable Is Nothing Then
			oFoundTable = New MappingTable(strTableID)
			Tables.Add(oFoundTable)
		End If
		Return oFoundTable
	End Function

	Public Sub RemoveTable(strTableID As String)
		Tables.RemoveAll(Function(oTestTable As MappingTable) oTestTable.TableID = strTableID)
	End Sub

	Public Sub RemoveFieldMappingMapping(strFieldID As String)
		' The first two characters of the field ID are taken as the table ID; an ID shorter than
		' two characters makes Substring throw.
		Dim strTable = mdTypes.MakeText(strFieldID).Substring(0, 2)
		GetTable(strTable).RemoveMapping(strFieldID)
		RemoveTable(strTable)
	End Sub

	''' <summary>
	''' With no table ID, all tables are merged into one dictionary; otherwise only that table is
	''' used, and it is created if it is missing.
	''' </summary>
	Public Function FieldMappings(Optional strTableID As String = Nothing) As Dictionary(Of String, String)
		Dim oResult As New Dictionary(Of String, String)

		If IsEmpty(strTableID) Then
			For Each oMappingTable In Tables
				For Each oMapping In oMappingTable.FieldMapping
					' Dictionary.Add throws if the same FieldID appears twice across the tables.
					oResult.Add(oMapping.FieldID, oMapping.CustomName)
				Next
			Next
		Else
			Dim oTable = GetTable(strTableID)
			For Each oMapping In oTable.FieldMapping
				oResult.Add(oMapping.FieldID, oMapping.CustomName)
			Next
		End If
		Return oResult
	End Function

	''' <summary>
	''' Empty input gives an empty mapping instead of calling Newtonsoft.
	''' </summary>
	Public Shared Function FromJson(strJson As String) As clCustomFieldMapping
		If IsEmpty(strJson) Then Return New clCustomFieldMapping
		Return JsonConvert.DeserializeObject(strJson, GetType(clCustomFieldMapping))
	End Function

	Public Function ToJson(Optional bPrettyPrint As Boolean = False) As String
		Dim enFormatting = If(bPrettyPrint, Newtonsoft.Json.Formatting.Indented, Newtonsoft.Json.Formatting.None)
		Dim settings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}
		Return JsonConvert.SerializeObject(Me, enFormatting, settings)
	End Function


	''' <summary>
	''' Picks the parser by the first character: "&lt;" means XML and "{" means JSON; any other
	''' start, including leading whitespace, gives an empty mapping.
	''' </summary>
	Public Shared Function FromText(strText As String) As clCustomFieldMapping
		If strText.StartsWith("<"c) Then
			Return FromXML(strText)
		ElseIf strText.StartsWith("{"c) Then
			Return FromJson(strText)
		Else
			Return New clCustomFieldMapping
		End If
	End Function


	Public Shared Function FromXML(strXML As String) As clCustomFieldMapping
		If IsEmpty(strXML) Then Return New clCustomFieldMapping
		' Uses the same root name "fieldmapping" and known types as ToXML, so output from one can
		' be read by the other.
		Dim oXmlSerializer = GetCachedXmlSerializer(GetType(clCustomFieldMapping), Nothing, {GetType(MappingTable), GetType(MappingField)}, New XmlRootAttribute("fieldmapping"), Nothing, Nothing)
		Dim reader = New clXmlStringReader(strXML)
		Return oXmlSerializer.Deserialize(reader)
	End Function

	Public Function ToXML(Optional bStandAlone As Boolean = False) As String
		' The text is written as Windows-1252 bytes and decoded with the same encoding before it
		' is returned.
		Dim oSettings = New XmlWriterSettings With {.Encoding = System.Text.Encoding.GetEncoding(1252), .Indent = True}

		Using oMS = New MemoryStream()
			Using xtw = XmlWriter.Create(oMS, oSettings)

				Dim oXmlNS As New XmlSerializerNamespaces
				' An empty prefix/namespace pair keeps XmlSerializer from adding its default
				' namespace declarations to the root.
				oXmlNS.Add("", "")

				' With bStandAlone the declaration is written explicitly so that it carries
				' standalone="yes".
				If bStandAlone Then
					xtw.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""Windows-1252"" standalone=""yes""")
				End If

				Dim oXmlSerializer = GetCachedXmlSerializer(GetType(clCustomFieldMapping), Nothing, {GetType(MappingTable), GetType(MappingField)}, New XmlRootAttribute("fieldmapping"), Nothing, Nothing)

				oXmlSerializer.Serialize(xtw, Me, oXmlNS)

				Return oSettings.Encoding.GetString(oMS.ToArray)
			End Using
		End Using
	End Function


	Public Class MappingTable

		Public Property TableID As String = ""
		Public Property FieldMapping As New List(Of MappingField)

		Public Sub New()
		End Sub
		Public Sub New(strTableId As String)
			TableID = strTableId
		End Sub

		''' <summary>
		''' Updates the name of an existing FieldID instead of adding a duplicate entry.
		''' </summary>
		Public Sub SetMapping(strFieldID As String, strCustomName As String)
			Dim oExistingMapping = FieldMapping.Find(Function(oMapping) oMapping.FieldID = strFieldID)
			If oExistingMapping IsNot Nothing Then
				oExistingMapping.CustomName = strCustomName
			Else
				FieldMapping.Add(New MappingField(strFieldID, strCustomName))
			End If
		End Sub

		Public Sub RemoveMapping(strFieldID As String)
			FieldMapping.RemoveAll(Function(oMapping) oMapping.FieldID = strFieldID)
		End Sub

	End Class

	Public Class MappingField
		Public Property FieldID As String
		Public Property CustomName As String

		Public Sub New()
		End Sub
		Public Sub New(strFieldID As String, strCustomName As String)
			FieldID = strFieldID
			Me.CustomName = strCustomName
		End Sub
	End Class

End Class
