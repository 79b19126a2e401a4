' Validates XML text against a schema set and collects readable, mostly German error messages in
' Errors. While reading, Validate records each XML comment by its nesting depth in Navigator. The
' validation callback then uses those comments to prefix each message with a location. The second
' class resolves "resource" URIs for schema loading from executable resources or zipped resources,
' and caches the bytes per key.
Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Text
Imports System.Xml.Schema
Imports System.IO

Public Class clXMLValidator
	Private oSchemaSet As XmlSchemaSet
	Private oReaderSettings As XmlReaderSettings
	Public Errors As New List(Of String)
	''' <summary>
	''' Indexed by reader depth, each slot holds the last comment seen at that depth. The array
	''' grows in Validate when deeper nodes appear.
	''' </summary>
	Public Navigator(1) As String
	Public ReaderDepth As Integer = 0

	Public Sub New()
		MyClass.New(New XmlSchemaSet)
	End Sub

	Public Sub New(ByVal oSchema As XmlSchemaSet)
		oSchemaSet = oSchema
		oReaderSettings = New XmlReaderSettings
		oReaderSettings.ValidationType = ValidationType.Schema
		oReaderSettings.Schemas = oSchemaSet
	End Sub

	Public ReadOnly Property NoErrors As Boolean
		Get
			Return Errors.Count = 0
		End Get
	End Property

	Public Sub AddSchema(ByVal strNameSpace As String, ByVal oStream As StreamReader)
		Dim oReader As XmlReader = XmlReader.Create(oStream)
		oSchemaSet.Add(strNameSpace, oReader)
	End Sub

	Public Sub AddSchema(ByVal strNameSpace As String, ByVal strPath As String)
		oSchemaSet.Add(strNameSpace, strPath)
	End Sub

	Public Sub Validate(ByVal strContent As String)
		' Errors is never cleared here, so messages accumulate across calls. Identical messages
		' are stored only once.
		AddHandler oReaderSettings.ValidationEventHandler, AddressOf ValidationCallBack
		Using ms As New MemoryStream(Encoding.UTF8.GetBytes(strContent))
			Dim oReader As XmlReader = XmlReader.Create(ms, oReaderSettings)
			While oReader.Read()
				If Navigator.GetUpperBound(0) < oReader.Depth Then
					Array.Resize(Navigator, oReader.Depth + 1)
				End If
				If oReader.NodeType = XmlNodeType.Comment Then
					Navigator(oReader.Depth) = oReader.Value
				End If
				' Clearing the slot one level deeper means a comment from a closed child level is
				' not reported for later siblings.
				If Navigator.GetUpperBound(0) > oReader.Depth Then
					Navigator(oReader.Depth + 1) = ""
				End If
				' The callback reads ReaderDepth while Read is running, so it sees the depth
				' stored after the previous Read.
				ReaderDepth = oReader.Depth
			End While
			oReader.Close()
		End Using
	End Sub

	''' <summary>
	''' Walks outward from ReaderDepth. For example, Navigator {"!Vertrag","Person A","!Adresse"} at
	''' depth 2 yields "Vertrag, Adresse": "!" entries are always prepended without the mark, and a
	''' plain entry is kept only if nothing was collected yet.
	''' </summary>
	Private Function GetCurrentNavigator() As String
		Dim InfoList As New System.Collections.Generic.List(Of String)
		For i As Integer = ReaderDepth To 0 Step -1
			If IsNotEmpty(Navigator(i)) Then
				If Navigator(i).StartsWith("!"c) Then
					InfoList.Insert(0, Navigator(i).Substring(1))
				ElseIf InfoList.Count = 0 Then
					InfoList.Add(Navigator(i).Trim)
				End If
			End If
		Next
		Return String.Join(", ", InfoList.ToArray)
	End Function

	Private Sub ValidationCallBack(sender As Object, args As ValidationEventArgs)
		Dim strMessage As String = ""
		' Maps framework message fragments, in English or localized German, to short suffixes. The
		' loop stops at the first fragment found in the message.
		Dim Overwrite As New System.Collections.Generic.Dictionary(Of String, String)
		Overwrite.Add("Pattern constraint failed", _T("entspricht nicht dem vorgegebenen Muster."))
		Overwrite.Add("less than the MinLength value", _T("ist zu kurz."))
		Overwrite.Add("The Enumeration constraint failed.", _T("kommt nicht in der vorgegebenen Auflistung vor."))
		Overwrite.Add("has incomplete content.", _T("fehlt."))
		Overwrite.Add("element is invalid - The value", _T("hat ein falsches Format."))
		Overwrite.Add(_T("Pattern-Einschränkung ist fehlgeschlagen."), _T("entspricht nicht dem vorgegebenen Muster."))
		Overwrite.Add(_T("Enumeration-Einschränkung ist fehlgeschlagen."), _T("kommt nicht in der vorgegebenen Auflistung vor."))
		Overwrite.Add(_T("ist unvollständig."), _T("fehlt."))
		Overwrite.Add(_T("hat ein ungültiges untergeordnetes Element"), _T("enthält einen fehlerhaften Datensatz."))
		For Each carWhat As System.Collections.Generic.KeyValuePair(Of String, String) In Overwrite
			If args.Message.Contains(carWhat.Key) Then
				' Expects the node name between the first pair of apostrophes and the value
				' between the second pair. For example, "The 'ns:PLZ' element is invalid - The
				' value 'abc' ..." gives "PLZ" and "abc".
				Dim Values() As String = args.Message.Split("'"c)
				Dim NodeName As String = Values(1)
				If NodeName.Contains(":") Then
					NodeName = NodeName.Split({":"c}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault
				End If
				Dim ValueFail As String = Values(3)
				If IsEmpty(ValueFail) Then
					ValueFail = _T("(leer)")
				End If

				strMessage = _TF("Der Wert '{0}' im Feld '{1}' {2}", ValueFail, NodeName, carWhat.Value) & vbNewLine & GetCurrentNavigator()
				Exit For
			End If
		Next

		Dim oXmlReader As XmlReader = TryCast(sender, XmlReader)
		If Not oXmlReader Is Nothing Then
			' When the reader is positioned on an element named "Error", its Info attribute
			' replaces any mapped text.
			If oXmlReader.NodeType = XmlNodeType.Element AndAlso oXmlReader.Name = "Error" Then
				strMessage = GetCurrentNavigator() & " " & oXmlReader.GetAttribute("Info")
			End If
		End If
		If IsEmpty(strMessage) Then
			strMessage = GetCurrentNavigator() & " " & args.Message
		End If
		If Not Errors.Contains(strMessage) Then
			Errors.Add(strMessage)
		End If

	End Sub

End Class

'''<summary>
'''Ermöglicht dem XmlReader die Validierungsarbeit, wenn auf Ressourcen verwiesen wird
'''</summary>
Friend Class clResourceFileXmlResolver
  Inherits XmlResolver
  ''' <summary>
  ''' Keys are host plus path. A zip host is also stored with Nothing to mark that the archive has
  ''' already been unpacked.
  ''' </summary>
  Private moResources As New System.Collections.Generic.Dictionary(Of String, Byte())

  Public Overrides WriteOnly Property Credentials() As System.Net.ICredentials
    Set(ByVal value As System.Net.ICredentials)
      ' keine Credentials erforderlich, tue nichts
    End Set
  End Property

  Public Overrides Function GetEntity(ByVal absoluteUri As Uri, ByVal role As String, ByVal ofObjectToReturn As Type) As Object
    If absoluteUri.Scheme = "resource" Then
      Dim ResKey As String = absoluteUri.Host & absoluteUri.LocalPath
      If Not moResources.ContainsKey(ResKey) Then
        If absoluteUri.Host.EndsWith(".zip") Then
          If Not moResources.ContainsKey(absoluteUri.Host) Then
            ' Uri lowercases the host, so the prefix is restored to the casing the resource name
            ' needs.
            Dim Data() As Byte = GetExeResourceAsBytes(absoluteUri.Host.Replace("eagentur.", "eAgentur."))
            For Each car As KeyValuePair(Of String, Byte()) In mdZipUnZip.GetZipContents(New MemoryStream(Data, False), Nothing)
              Dim strName As String = car.Key.Replace("\", "/")
              ' Drops the archive's top folder. An entry "x/Schema/a.xsd" is stored under host &
              ' "/Schema/a.xsd", which matches host & LocalPath.
              strName = strName.Split({"/"c}, 2)(1)
              moResources.Add(absoluteUri.Host & "/" & strName, car.Value)
            Next
            moResources.Add(absoluteUri.Host, Nothing)
          End If

        ElseIf ResKey.StartsWithCI("Schema/") Then
          moResources.Add(ResKey, GetExeResourceAsBytes("eAgentur." & System.IO.Path.GetFileName(ResKey)))
        Else
					moResources.Add(ResKey, GetExeResourceAsBytes(ResKey))
				End If
      End If
      ' For a zip, the requested entry may be absent, and then Nothing is returned.
      If moResources.ContainsKey(ResKey) Then
        ' Each request gets a new stream over the cached bytes, so readers do not share a
        ' position.
        Return New System.IO.MemoryStream(moResources(ResKey), True)
      End If
    End If
    Return Nothing
  End Function
End Class
