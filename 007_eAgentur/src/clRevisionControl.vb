' Loads all scripts, drops the empty ones and checks that no class name is defined in two
' differently named files. It then builds an MSBuild project from an embedded template that lists
' every script, plus references declared in "'Reference" comment lines, and appends it to the
' items. The constructor ends by reloading CodeItems with the last submit time as argument, so
' that reload is what Submit later sends. Submit uploads it with a field-map difference file and
' stores the current time, which the next construction parses back.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports mimevel.common.Exceptions

Public Class clRevisionControl : Inherits clManagedClass
	''' <summary>
	''' After construction this holds the second load, not the checked list with the generated
	''' project.
	''' </summary>
	Public CodeItems As clCodeItems
	Sub New(Datablock As clDataBlock, Optional bSkipVerification As Boolean = False)
		MyBase.New(Datablock)
		
		Dim dtLastSubmit As DateTime? = Nothing
		If IsNotEmpty(Settings.DBProps.RevisionCtlLastSubmitCommitCode.Value) Then
			Dim d As DateTime
			' Submit writes this value in the same round-trip "o" format, so it parses back with
			' its kind; an unparsable value leaves dtLastSubmit Nothing.
			If DateTime.TryParseExact(Settings.DBProps.RevisionCtlLastSubmitCommitCode.Value, "o", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, d) Then
				dtLastSubmit = d
				
			End If
		End If
		
		'Alle Scripte laden
		CodeItems = New clCodeItems(Datablock, True, False, Nothing)
		
		'Datei in der eine Klasse definiert ist
		Dim ClassToFile As New Dictionary(Of String, String)
		
		'Dopplette Klassen-Definition
		Dim DoppletteClassDefinitions As New List(Of String)
		
		'Entfernt wird alles was leer ist. AUSSER: Es gibt eine Klasse mit dieser Definition noch wo anders
		For i As Integer = CodeItems.Count - 1 To 0 Step -1
			' Walking backwards lets RemoveAt drop empty items without shifting the indexes still
			' to be visited.
			Dim it As clCodeItems.clCode = CodeItems(i)
			If String.IsNullOrEmpty(it.GetCode(Datablock, False)) Then
				'Dateien, die leer sind, löschen wir aus dieser Liste weil Sie nicht in die Kompilierung einfließen.
				CodeItems.RemoveAt(i)
			ElseIf Not String.IsNullOrEmpty(it.ClassName) Then
				'Verdacht auf doppelte Klassendefinitionen
				If ClassToFile.ContainsKey(it.ClassName) Then
					' The first file seen for a class stays in ClassToFile, so a third file with
					' the same class is reported against that first file as well.
					If Not Path.GetFileNameWithoutExtension(ClassToFile(it.ClassName)).EqualsCI(Path.GetFileNameWithoutExtension(it.Name)) Then
						'Wir müssen prüfen ob zwei Dateien unterschiedliche Namen haben. Class myClass.vb in myclass.vb ist erlaubt.
						DoppletteClassDefinitions.Add(it.ClassName & " in Files " & it.Name & "+" & ClassToFile(it.ClassName))
						
					End If
				Else
					ClassToFile.Add(it.ClassName, it.Name)
					
				End If
			End If
			'Grbage-Collection ab und zu laufen lassen
			If (i Mod 10) = 9 Then GC.Collect()
		Next
		
		' The skip flag only suppresses the exception; empty items are still removed.
		If DoppletteClassDefinitions.Count > 0 AndAlso Not bSkipVerification Then
			Throw New MimevelException("Fehler: Diese Scripte enthalten doppelte Class-Definitionen:" & vbCrLf & String.Join(vbCrLf, DoppletteClassDefinitions.ToArray))
		End If
		
		'Die Projektdatei bauen
		Dim RefAdded As New SortedSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
		Using f As New StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("eAgentur.CodeManagerTemplate.xml"), System.Text.Encoding.UTF8)
			' Dashes become underscores and a leading underscore is added when the first character
			' is not a letter, e.g. UID "3f-a" gives "_3f_a".
			Dim strFinalRootNamespace = Settings.DBProps.UID.Value.Replace("-", "_")
			If Not strFinalRootNamespace.Match("^[a-zA-Z].*").Success Then
				strFinalRootNamespace = "_" & strFinalRootNamespace
			End If
			
			' With suffix "X" this gives "eAgentur.Net.Customer._3f_a.X", and that full name is
			' written to both RootNamespace and AssemblyName.
			Dim strAssemblyName As String = "eAgentur.Net.Customer." & strFinalRootNamespace
			If Not String.IsNullOrEmpty(Settings.DBProps.CodeManagerSuffix.Value) Then
				strAssemblyName &= "." & Settings.DBProps.CodeManagerSuffix.Value
			End If
			
			Dim xd As New XmlDocument
			xd.PreserveWhitespace = True
			xd.Load(f)
			' Item(0) requires the template to contain each of these elements; a missing one
			' throws.
			xd.GetElementsByTagName("RootNamespace").Item(0).InnerXml = strAssemblyName
			xd.GetElementsByTagName("AssemblyName").Item(0).InnerXml = strAssemblyName
			xd.GetElementsByTagName("TargetFrameworkVersion").Item(0).InnerXml = "v4.5.2"
			' Script entries go into the template's second ItemGroup, so the template needs at
			' least two.
			Dim ciNode As XmlNode = xd.GetElementsByTagName("ItemGroup").Item(1)
			For Each it As clCodeItems.clCode In CodeItems
				' VB.NET scripts are compiled and every other type is included as content, each
				' under its item name.
				CType(ciNode.AppendChild(xd.CreateElement(IIf(it.CodeType = "VB.NET", "Compile", "Content"))), XmlElement).SetAttribute("Include", it.Name)
				
				If it.CodeType = "VB.NET" Then
					'Referenzen vermerken
					Dim VBNET As String = it.GetCode(Datablock, False)
					If Not VBNET Is Nothing AndAlso VBNET.Contains("'Reference ") Then
						
						'Die Verwendung von LinQ2XML (XLinq) scheint in der Bibliothek nicht einwandfrei zu funktionieren.
						Dim nsmanager As New Xml.XmlNamespaceManager(xd.NameTable)
						nsmanager.AddNamespace("msb", "http://schemas.microsoft.com/developer/msbuild/2003")
						' The prefixed XPath is needed because the template uses the MSBuild
						' default namespace; new references join the group holding the template's
						' first Reference.
						Dim parent As XmlNode = xd.SelectNodes("msb:Project/msb:ItemGroup/msb:Reference", nsmanager)(0).ParentNode
						
						' Multiline lets ^ and $ match per line, and the trim strips spaces, line
						' breaks and quotes, so a line 'Reference "System.Web" yields System.Web.
						For Each iRef As Match In System.Text.RegularExpressions.Regex.Matches(VBNET, "^'Reference (.+)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
							Dim ref As String = iRef.Groups(1).Value.Trim({" "c, ControlChars.Cr, ControlChars.Lf, """"c})
							' The set ignores case, so a reference named in several scripts, or in
							' different casing, is added only once.
							If Not RefAdded.Contains(ref) Then
								RefAdded.Add(ref)
								Dim rfi As XmlElement = parent.OwnerDocument.CreateElement("Reference", "http://schemas.microsoft.com/developer/msbuild/2003")
								rfi.SetAttribute("Include", ref)
								Dim sv As XmlElement = parent.OwnerDocument.CreateElement("SpecificVersion", "http://schemas.microsoft.com/developer/msbuild/2003")
								sv.InnerText = "False"
								rfi.AppendChild(sv)
								parent.AppendChild(rfi)
							End If
						Next
					End If
				End If
			Next
			' Elements created without a namespace serialize with xmlns="", and stripping it lets
			' them fall into the project's default namespace.
			CodeItems.Add(New clCodeItems.clCode(Nothing, strAssemblyName & ".vbproj", xd.OuterXml.Replace("xmlns=""""", ""), "XML", Nothing))
		End Using
		
		'Nochmal eben die eAgentur- und Mimevel-Klassen vom Server
		'holen um zu sehen ob diese im Client geändert wurden.
		
		CodeItems = New clCodeItems(Datablock, False, False, dtLastSubmit)
		
	End Sub
	Function Submit(strMessage As String) As String
		Dim NameOfCodeManagerTarget As String = Settings.DBProps.UID.Value
		If Not String.IsNullOrEmpty(Settings.DBProps.CodeManagerSuffix.Value) Then
			NameOfCodeManagerTarget &= "." & Settings.DBProps.CodeManagerSuffix.Value
		End If
		Dim AdditionalFiles As New Dictionary(Of String, String)
		' The field map's differences from the default map travel as an extra file beside the
		' scripts.
		AdditionalFiles.Add("CustomFieldMap.xml", mdGlobals.FieldMap.GetDifferencesFromDefaultFieldMap())
		Dim strReportID As String = mdEService.SubmitCodeBase(DataBlock, strMessage, NameOfCodeManagerTarget, Me.CodeItems, AdditionalFiles)
		' The timestamp is stored only after SubmitCodeBase returns, so a throwing submit keeps
		' the previous value for the next constructor.
		Settings.DBProps.RevisionCtlLastSubmitCommitCode.Value = Date.Now.ToString("o")
		Return strReportID
	End Function
End Class
