' Builds and queries field metadata. Field entries live in FieldMap, which is keyed by field ID,
' and AddEntry also keeps a second, lower-cased real-name index beside it. The module adds a
' lazily built placeholder table, join registration between tables, a locked cache of synthetic
' fields, and description lookup. Join registration and the comparison methods work through the
' shared mdGlobals.TableMap and mdGlobals.FieldMap, and they take a field's table ID from the
' first two characters of its field ID. The replacement and difference methods read the default
' field map XML. The two replacement dictionaries are built on first call and then reused.
Imports System.Xml, System.Xml.Linq, System.IO
Imports System.Text.RegularExpressions
Imports mimevel.common.Exceptions
Imports LookupDict = System.Collections.Generic.Dictionary(Of String, garveLin.mdFieldmap.TableMap.Entry)
Imports eAgentur

Namespace Global.garveLin

Partial Public Module mdFieldmap
	''' <summary>
	''' Stays Nothing until the first DummyTable call and then holds that one table for every later
	''' call.
	''' </summary>
	Private moDummyTable As TableMap.Entry

	Public Function DummyTable() As TableMap.Entry
		' The table is created before its fields because each field entry takes moDummyTable as
		' its owning table. The FieldMap object is handed to the table empty and filled
		' afterwards.
		If moDummyTable Is Nothing Then
			Dim oFieldMap As New FieldMap()
			moDummyTable = New TableMap.Entry("0Z", "dummy", oFieldMap, enOwnerType.enUnknown)
			moDummyTable.LogType = enLogType.enNone
			' Every field ID here begins with the table ID "0Z", which keeps the two-character
			' prefix rule that AddJoinMapEntry and other code depend on.
			oFieldMap.AddEntry(New FieldMap.Entry("0Z000", "XX_id", enFieldType.enString, moDummyTable, Nothing, Nothing, Nothing, Nothing, Nothing))
			oFieldMap.AddEntry(New FieldMap.Entry("0Z900", "XX_change", enFieldType.enBool, moDummyTable, Nothing, Nothing, Nothing, Nothing, Nothing))
			oFieldMap.AddEntry(New FieldMap.Entry("0Z901", "XX_repdate", enFieldType.enTimeStamp, moDummyTable, Nothing, Nothing, Nothing, Nothing, Nothing))
			oFieldMap.AddEntry(New FieldMap.Entry("0Z903", "XX_created", enFieldType.enDate, moDummyTable, Nothing, Nothing, Nothing, Nothing, Nothing))
			oFieldMap.AddEntry(New FieldMap.Entry("0Z904", "XX_createdby", enFieldType.enString, moDummyTable, Nothing, Nothing, Nothing, Nothing, Nothing))
			oFieldMap.AddEntry(New FieldMap.Entry("0Z999", "XX_owner", enFieldType.enString, moDummyTable, Nothing, Nothing, Nothing, Nothing, Nothing))
		End If
		Return moDummyTable
	End Function

	Public Function DummyRow() As clRowData
		' Each call returns a new row with "none" identifiers, but every such row shares the
		' single dummy table.
		Return New clRowData(New clRowIdentifier("none", "none", DummyTable()))
	End Function

	<Obsolete("Use AddJoinMapEntry(strSourceKeyField As String, strSourceOwnerField As String, strDestKeyField As String, strDestOwnerField As String, strDestTableField As String, Optional bUseForUI As Boolean = False, Optional bBlockDelete As Boolean = True, Optional bBlockDeleteRev As Boolean = False, Optional bIsReference As Boolean = True, Optional bIsOptional As Boolean = True, Optional bCreateIndex As Boolean = False) instead ")>
	Public Sub AddJoinMapEntry(strSourceKeyField As String, strSourceOwnerField As String, strDestKeyField As String, strDestOwnerField As String, Optional bUseForUI As Boolean = False, Optional bBlockDelete As Boolean = True, Optional bBlockDeleteRev As Boolean = False, Optional bIsReference As Boolean = True, Optional bIsOptional As Boolean = True, Optional bCreateIndex As Boolean = False)
		' Forwards to the full overload and passes Nothing as the destination table field.
		AddJoinMapEntry(strSourceKeyField, strSourceOwnerField, strDestKeyField, strDestOwnerField, Nothing, bUseForUI, bBlockDelete, bBlockDeleteRev, bIsReference, bIsOptional, bCreateIndex)
	End Sub

	Public Sub AddJoinMapEntry(strSourceKeyField As String, strSourceOwnerField As String, strDestKeyField As String, strDestOwnerField As String, strDestTableField As String, Optional bUseForUI As Boolean = False, Optional bBlockDelete As Boolean = True, Optional bBlockDeleteRev As Boolean = False, Optional bIsReference As Boolean = True, Optional bIsOptional As Boolean = True, Optional bCreateIndex As Boolean = False)
		' The table ID is the first two characters of the key field, so "7J802" yields "7J". A key
		' shorter than two characters makes Substring throw.
		Dim strSourceTable As String = strSourceKeyField.Substring(0, 2)
		' The key field and the owner field of each side must belong to the same table, so a
		' mismatch is rejected before anything is registered.
		If strSourceTable <> strSourceOwnerField.Substring(0, 2) Then
			Throw New MimevelException("Source Id and Owner table must match: " & strSourceKeyField & " <=> " & strSourceOwnerField)
		End If
		Dim strDestTable As String = strDestKeyField.Substring(0, 2)
		If strDestTable <> strDestOwnerField.Substring(0, 2) Then
			Throw New MimevelException("Dest Id and Owner table must match: " & strDestKeyField & " <=> " & strDestOwnerField)
		End If
		Dim oJoin As New JoinMapEntry(strSourceTable, strDestTable, strSourceKeyField, strDestKeyField, strSourceOwnerField, strDestOwnerField, strDestTableField, bUseForUI, bBlockDelete, bBlockDeleteRev, bIsReference, bIsOptional, bCreateIndex)
		' Duplicates are detected only by the Field1 and Field2 pair. A repeat call with the same
		' fields but different flags returns silently and keeps the first join.
		For Each oExistingJoin As JoinMapEntry In mdGlobals.TableMap(oJoin.Table1).JoinMap
			If oExistingJoin.Field1 = oJoin.Field1 AndAlso oExistingJoin.Field2 = oJoin.Field2 Then
				Return
			End If
		Next
		mdGlobals.TableMap(oJoin.Table1).JoinMap.Add(oJoin)
		' The new join is added to the Joins array of both the source key field entry and the
		' source owner field entry. The new join goes first in the sequence given to
		' mdTools.Append.
		mdGlobals.FieldMap.Item(oJoin.Field1).Joins = mdTools.Append(Of JoinMapEntry)(New IEnumerable(Of JoinMapEntry)() {New JoinMapEntry() {oJoin}, mdGlobals.FieldMap.Item(oJoin.Field1).Joins}).ToArray()
		mdGlobals.FieldMap.Item(oJoin.Owner1).Joins = mdTools.Append(Of JoinMapEntry)(New IEnumerable(Of JoinMapEntry)() {New JoinMapEntry() {oJoin}, mdGlobals.FieldMap.Item(oJoin.Owner1).Joins}).ToArray()
	End Sub

	''' <summary>
	''' Returns the table's Description, or its FriendlyName when mdTools.IsEmpty reports the
	''' description as empty.
	''' </summary>
	Public Function GetTableDescription(TableID As String) As String
		Dim oTable As TableMap.Entry = mdGlobals.TableMap(TableID)
		Dim strDescription As String = oTable.Description
		If mdTools.IsEmpty(strDescription) Then
			Return oTable.FriendlyName
		Else
			Return strDescription
		End If
	End Function

	''' <summary>
	''' The lookup and the insert share one lock, so callers of this method get a single instance
	''' per key. The factory runs inside the lock, which means a slow factory blocks other callers.
	''' If it throws, nothing is stored.
	''' </summary>
	Friend Function GetSyntheticFieldOrCreate(strKey As String, fnCreate As Func(Of clFieldWithAlias)) As clFieldWithAlias
		Dim oField As clFieldWithAlias = Nothing
		SyncLock gmoSyntheticFields
			If Not gmoSyntheticFields.TryGetValue(strKey, oField) Then
				oField = fnCreate()
				gmoSyntheticFields.Add(strKey, oField)
			End If
		End SyncLock
		Return oField
	End Function

	Partial Public Class FieldMap
		Inherits Dictionary(Of String, FieldMap.Entry)

		Public Const FieldPropertyPrefix As String = "property~"

		''' <summary>
		''' Each row holds a two-character table ID followed by three field IDs of that table. The
		''' order of the three differs between rows, and "C4" has two rows.
		''' </summary>
		Public Tripplejoins As String()() = {
						 New String() {"78", "78800", "78801", "78802"}, '			Join für Community
						 New String() {"7R", "7R807", "7R808", "7R809"}, '			Letzter Antrag => Geldinstitut
						 New String() {"7J", "7J802", "7J800", "7J801"}, '			Suchaddresse => Antrag => Person
						 New String() {"7L", "7L800", "7L801", "7L802"}, '			Protokoll => Antrag => Person
						 New String() {"7K", "7K801", "7K802", "7K803"}, '			Eisspur => Antrag => Person
						 New String() {"7M", "7M800", "7M801", "7M802"}, '			Spinnerfotos => Antrag => Person
						 New String() {"7Q", "7Q810", "7Q811", "7Q812"},
						 New String() {"C4", "C4801", "C4800", "C4802"},
						 New String() {"C4", "C4806", "C4805", "C4807"},
						 New String() {"C7", "C7801", "C7800", "C7802"},
						 New String() {"9S", "9S805", "9S803", "9S804"}
						}

		''' <summary>
		''' REALFIELDNAME => Entry
		''' </summary>
		Private arrRealNames As New Dictionary(Of String, Entry)
		''' <summary>
		''' Cache for GetReplacementFields, filled on the first call.
		''' </summary>
		Private arrReplaced As Dictionary(Of String, String)
		''' <summary>
		''' Cache for GetMapOldRealFieldNamesToNewRealFieldNames, filled on the first call.
		''' </summary>
		Private dictOldNewRealFieldName As Dictionary(Of String, String)

		''' <summary>
		''' Gets or sets the deprecated fields. DeprecatedFields kann gefüllt werden, um eine Meldung auszulösen.
		''' </summary>
		Property DeprecatedFields As List(Of FieldMap.Entry) = New List(Of Entry)

		''' <summary>
		''' Ist Feld ein berechnetes Feld? Aktuell am ersten X Nummer nach Punkt oder Searchfeld
		''' </summary>
		Public Shared Function IsCalculatedField(ByVal fieldId As String) As Boolean
			' The third character decides the result, so "7D505" gives '5' and counts as
			' calculated. An ID shorter than three characters makes Substring throw.
			Return fieldId.Substring(2, 1) = "5" OrElse fieldId.EndsWith(enPostfixFM_Search)
		End Function

		Public Overloads Sub AddEntry(oEntry As Entry)
			' The base Add throws on a duplicate field ID before the real-name index is touched,
			' so the two lookups stay in step.
			MyBase.Add(oEntry.FieldID, oEntry)
			SyncLock arrRealNames
				' The index is keyed by the lower-cased real name and written by assignment, so a
				' later entry with the same real name replaces the earlier one.
				arrRealNames(oEntry.RealFieldName.ToLower()) = oEntry
			End SyncLock
		End Sub
		Public Overloads Sub AddEntries(oEntries As IEnumerable(Of Entry))
			For Each oEntry As Entry In oEntries
				Me.AddEntry(oEntry)
			Next
		End Sub
		''' <summary>Nachschlagen der Infos über ein Feld über den Namen der RealTables
		'''  z.B. FieldbyRealName("address").Description ==> ADRS (case insensitiv, also uA not UA)
		''' </summary>
		Public Function FieldbyRealName(ByVal strRealFieldName As String) As Entry
			Dim oRet As Entry = Nothing

			If Not (String.IsNullOrEmpty(strRealFieldName)) Then
				' Multi-line input is cut to its first token, so "address" followed by a line
				' break and more text looks up "address".
				If strRealFieldName.Contains(vbLf) Then
					strRealFieldName = strRealFieldName.Split(New String() {vbLf, vbCr, " "}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
				End If
				' Input made only of separators leaves no token (FirstOrDefault gives Nothing), so
				' nothing is looked up.
				If Not String.IsNullOrEmpty(strRealFieldName) Then
					If (strRealFieldName.Contains(".")) Then
						' z.B. Person.Address ==> Address mit der Realfeldname 
						strRealFieldName = strRealFieldName.Substring(strRealFieldName.LastIndexOf("."c) + 1)
					End If

					SyncLock arrRealNames
						' The lower-cased key matches how AddEntry stores names, which makes the
						' lookup case-insensitive.
						arrRealNames.TryGetValue(strRealFieldName.ToLower(), oRet)
					End SyncLock
					If oRet Is Nothing Then
						Return Nothing
					Else
						Return oRet
					End If
				End If
			End If
			Return Nothing
		End Function

		''' <summary>Findet die FieldID für die Realfieldname</summary>
		Public Function FieldIDbyRealName(ByVal strRealFieldName As String) As String
			' Returns Nothing for empty or unknown names, the same as FieldbyRealName.
			Dim ofld As Entry = FieldbyRealName(strRealFieldName)
			If ofld Is Nothing Then
				Return Nothing
			Else
				Return ofld.FieldID
			End If
		End Function
		'''<inheritdoc cref="FieldbyRealName"/>
		Public Function FriendlyNamebyRealName(ByVal strRealFieldName As String) As String
			Dim ofld As Entry = FieldbyRealName(strRealFieldName)
			If ofld Is Nothing Then
				' An unknown name comes back unchanged, so callers can still display the text they
				' passed in.
				Return strRealFieldName
			Else
				Return ofld.FriendlyName
			End If
		End Function


		''' <summary>Schlägt die Infos über ein Feld nach, per FieldID oder RealFieldName</summary>
		Public Function FieldLookup(strFieldIDOrRealFieldName As String) As Entry
			If String.IsNullOrEmpty(strFieldIDOrRealFieldName) Then
				Return Nothing
			End If
			' A field ID match wins over a real-name match. ContainsKey avoids the exception path
			' of the overridden Item getter.
			If Me.ContainsKey(strFieldIDOrRealFieldName) Then
				Return Me.Item(strFieldIDOrRealFieldName)
			Else
				Return FieldbyRealName(strFieldIDOrRealFieldName)
			End If
		End Function


		''' <summary>
		''' Input that already starts with the table token and "_" is looked up as given. Other
		''' input gets the prefix first, so with token "T" the input "name" becomes "T_name". Either
		''' form goes through FieldLookup, and a miss falls back to an exact, case-sensitive
		''' FriendlyName match among the table's fields. Null input throws at StartsWith.
		''' </summary>
		Public Function FieldFind(oTable As TableMap.Entry, strFieldIDOrRealFieldNameOrFriendlyName As String) As Entry
			If (strFieldIDOrRealFieldNameOrFriendlyName.StartsWith(oTable.Token + "_")) Then
				Dim ofld As Entry = FieldLookup(strFieldIDOrRealFieldNameOrFriendlyName)
				If (ofld IsNot Nothing) Then
					Return ofld
				End If
			Else
				Dim ofld As Entry = FieldLookup(oTable.Token + "_" + strFieldIDOrRealFieldNameOrFriendlyName)
				If (ofld IsNot Nothing) Then
					Return ofld
				End If
			End If

			' Nachschlagen über Tabellenname und FriendlyName
			Dim oFieldEntryByFriendlyName = oTable.Fields.Where(Function(o) (o.FriendlyName = strFieldIDOrRealFieldNameOrFriendlyName)).FirstOrDefault()
			' es kann auch vorkommen, daß man nach der Realfieldname nachschlägt
			Return oFieldEntryByFriendlyName
		End Function
		''' <summary>
		''' Rückgabe, ob Feld erlaubt ist
		''' </summary>
		Public Shadows ReadOnly Property FieldType(strFieldID As String) As enFieldType
			Get
				' Goes through the overridden Item, so an unknown ID raises
				' FieldNotFoundException.
				Return Me.Item(strFieldID).FieldType
			End Get
		End Property
		''' <summary>
		''' Rückgabe des FieldFormat
		''' </summary>
		Public ReadOnly Property FieldFormat(strFieldID As String) As String
			Get
				Return Me.Item(strFieldID).FieldFormat
			End Get
		End Property

		''' <summary>
		''' Rückgabe des FriendlyName
		''' </summary>
		Public ReadOnly Property FriendlyName(strFieldID As String) As String
			Get
				Return Me.Item(strFieldID).FriendlyName
			End Get
		End Property
		Public ReadOnly Property FriendlyHeader(strFieldID As String) As String
			Get
				Return Me.Item(strFieldID).FriendlyHeader
			End Get
		End Property


		''' <summary>
		''' Any exception from the base indexer, including a missing or null key, is turned into
		''' FieldNotFoundException. The message names the new field when GetNewFieldID finds one.
		''' </summary>
		Public Overloads Property Item(ByVal strFieldID As String) As Entry
			Get
				Try
					Return MyBase.Item(strFieldID)
				Catch oEx As Exception
					Dim strNewFieldID As String = garveLin.mdFieldmap.GetNewFieldID(strFieldID)
					If String.IsNullOrEmpty(strNewFieldID) Then
						Throw New FieldNotFoundException("Die FieldID " & strFieldID & " existiert nicht in der Fieldmap!")
					Else
						Throw New FieldNotFoundException("Das Feld mit der FieldID " & strFieldID & " wurde geändert in das neue Feld " & strNewFieldID & "!")
					End If
				End Try
			End Get
			Set(value As Entry)
				' The setter writes only the base dictionary. Entries set this way are not added
				' to the real-name index used by FieldbyRealName.
				MyBase.Item(strFieldID) = value
			End Set
		End Property

		''' <summary>
		''' Visits the direct Field children of every Table element. A Replaces value such as
		''' "A,B|C,D" is split at "|" and then at ",", so fn receives {"A","B"} and then {"C","D"},
		''' each time with the same Field node.
		''' </summary>
		Private Sub EnumerateReplacementFieldList(fn As Action(Of String(), XmlNode))
			Dim oXmlDoc = garveLin.mdFieldmap.GetFMEntries()
			For Each oXmlNode As XmlNode In oXmlDoc.GetElementsByTagName("Table")
				For Each oXmlNodeField As XmlNode In oXmlNode.SelectNodes("./Field")
					Dim oXmlAttrib As XmlAttribute = oXmlNodeField.Attributes("Replaces")
					If Not (oXmlAttrib Is Nothing OrElse String.IsNullOrEmpty(oXmlAttrib.Value)) Then
						Dim arrReplaces As String() = oXmlAttrib.Value.Split("|"c)
						For Each strReplaces As String In arrReplaces
							fn(strReplaces.Split(","c), oXmlNodeField)
						Next
					End If
				Next
			Next
		End Sub

		''' <summary>
		''' Gibt die Fieldlist der veralteten Felder zurück (Veralteter Token, neuer Token)
		''' </summary>
		Public Function GetReplacementFields() As Dictionary(Of String, String)
			If (arrReplaced Is Nothing) Then
				Dim dictReplaced As New Dictionary(Of String, String)
				' The key is the first comma part and the value is the ID of the replacing Field
				' node. If the same first part appears twice, Dictionary.Add throws.
				EnumerateReplacementFieldList(Sub(strFlds As String(), oXmlNodeField As XmlNode)
																				dictReplaced.Add(strFlds(0), oXmlNodeField.SelectSingleNode("./@ID").Value)
																			End Sub)
				' The cache is set only after a complete build, so an exception leaves it Nothing
				' and the next call builds it again.
				arrReplaced = dictReplaced
			End If
			Return arrReplaced
		End Function
		Public Function GetMapOldRealFieldNamesToNewRealFieldNames() As Dictionary(Of String, String)
			If (dictOldNewRealFieldName Is Nothing) Then
				Dim dictOldNew As New Dictionary(Of String, String)
				' Here the first part is treated as the new field and the second as the old. A
				' group without a comma throws on the index, and an ID missing from the global
				' FieldMap throws FieldNotFoundException.
				EnumerateReplacementFieldList(Sub(strFlds As String(), oXmlNodeField As XmlNode)
																				Dim strNewField As String = strFlds(0)
																				Dim strOldField As String = strFlds(1)
																				Dim oOldFieldEntry As FieldMap.Entry = eAgentur.mdGlobals.FieldMap.Item(strOldField)
																				Dim oNewFieldEntry As FieldMap.Entry = eAgentur.mdGlobals.FieldMap.Item(strNewField)
																				' Pairs whose real names are equal are skipped, so
																				' the map holds only real renames.
																				If (oOldFieldEntry.RealFieldName = oNewFieldEntry.RealFieldName) Then
																					Return
																				End If

																				' Maps the old real name to the new one. An old real
																				' name that appears twice makes Add throw.
																				dictOldNew.Add(oOldFieldEntry.RealFieldName, oNewFieldEntry.RealFieldName)

																			End Sub)
				dictOldNewRealFieldName = dictOldNew
			End If
			Return dictOldNewRealFieldName
		End Function


		''' <summary>Liefert die relevanten Modifikationen in der Fieldmap gegenüber der Default-Fieldmap.
		''' Es werden nur gelesene Felder aufgezählt (Delete oder Skipped werden ausgelassen)
		''' Für FrontOffice irrelevante Tabellen und Felder werden abgeschnitten </summary>
		Public Function GetDifferencesFromDefaultFieldMap() As String
			' Runs the full comparison and discards the three collected lists, keeping only the
			' XML.
			Dim ignore1 As New List(Of garveLin.mdFieldmap.TableMap.Entry), ignore2 As New List(Of garveLin.mdFieldmap.FieldMap.Entry), ignore3 As New List(Of garveLin.mdFieldmap.FieldMap.Entry)
			Return GetDifferencesFromDefaultFieldMap(ignore1, ignore2, ignore3)
		End Function

		''' <summary>Überprüft, ob das Feld Default ist und nicht verändert ist</summary>
		Public Function IsDefaultField(ByVal strFieldID As String) As Boolean
			' Rebuilds the whole difference on every call. Returns True when the ID is neither
			' custom nor modified, which also holds for an ID the map does not contain.
			Dim ignore1 As New List(Of TableMap.Entry), colCustomFields As New List(Of Entry), colModifiedFields As New List(Of Entry)
			GetDifferencesFromDefaultFieldMap(ignore1, colCustomFields, colModifiedFields)
			Return colCustomFields.Find(Function(ofld) ofld.FieldID = strFieldID) Is Nothing AndAlso colModifiedFields.Find(Function(ofld) ofld.FieldID = strFieldID) Is Nothing
		End Function

		''' <summary>Liefert die relevanten Modifikationen in der Fieldmap gegenüber der Default-Fieldmap.
		''' Es werden nur gelesene Felder aufgezählt (Delete oder Skipped werden ausgelassen)
		''' Für FrontOffice irrelevante Tabellen und Felder werden abgeschnitten </summary>
		Public Function GetDifferencesFromDefaultFieldMap(ByRef colCustomTables As List(Of TableMap.Entry), ByRef colCustomFields As List(Of Entry), ByRef colModifiedFields As List(Of Entry)) As String
			Dim xmlFieldMap As New XmlDocument()
			' The declaration states Windows-1252 and is inserted ahead of the root element, so it
			' ends up first in the document.
			Dim oDecl As XmlDeclaration = xmlFieldMap.CreateXmlDeclaration("1.0", Nothing, Nothing)
			oDecl.Encoding = "Windows-1252"
			Dim oRootNode As XmlNode = xmlFieldMap.AppendChild(xmlFieldMap.CreateElement("CustomFieldMap"))
			xmlFieldMap.InsertBefore(oDecl, oRootNode)

			oRootNode.Attributes.Append(xmlFieldMap.CreateAttribute("Customer")).InnerText = eAgentur.mdGlobals.Settings.UID
			oRootNode.AppendChild(xmlFieldMap.CreateComment("Hier sind alle Customtabellen, Customfelder und veränderten/abweichenden Standardfelder gespeichert. Veränderte Realfieldnames werden beim Pull nicht behandelt"))

			Dim oDefaultFieldMap As XDocument = garveLin.mdFieldmap.GetFMEntries2()
			Dim arrTablePaths As New Dictionary(Of String, XmlNode), arrDeprecatedTableIDs As New List(Of String)

			' The table whose ID is enTID_FieldMap and the dummy table "0Z" are left out of the
			' comparison.
			For Each oTableEntry As garveLin.mdFieldmap.TableMap.Entry In eAgentur.mdGlobals.TableMap.Values.Where(Function(oTbl) Not oTbl.TableID.IsAnyOf(garveLin.enTID_FieldMap, "0Z"))
				Dim xeTable = oDefaultFieldMap.Root.Elements("Table").FirstOrDefault(Function(e) e.Attribute("ID").Value = oTableEntry.TableID)
				' A table absent from the default map, or one flagged Deprecated there, is
				' reported and gets an XML node that its fields can attach to later.
				If xeTable Is Nothing OrElse (xeTable.Attribute("Deprecated") IsNot Nothing AndAlso MakeBool(xeTable.Attribute("Deprecated").Value)) Then
					' customtable or deprecated table
					colCustomTables.Add(oTableEntry)
					Dim xmlCustomTable As XmlNode = xmlFieldMap.CreateElement("Table")
					Dim oAttribInfo As XmlAttribute = xmlFieldMap.CreateAttribute("Info")
					oAttribInfo.InnerText = If(xeTable Is Nothing, "CustomTable", "DeprecatedTable")
					oTableEntry.AddFieldMapAttributes(xmlFieldMap, xmlCustomTable, {oAttribInfo}.ToList)
					oRootNode.AppendChild(xmlCustomTable)
					If Not arrTablePaths.ContainsKey(oTableEntry.TableID) Then
						arrTablePaths.Add(oTableEntry.TableID, xmlCustomTable)
					End If
					' Recording deprecated tables makes every field of such a table count as
					' modified further down, whether or not its attributes differ.
					If xeTable IsNot Nothing Then
						' deprecated tables immer aufführen, keine felder vergleichen
						arrDeprecatedTableIDs.Add(oTableEntry.TableID)
					End If
				End If
			Next
			' Indexes default fields by ID across all tables. A duplicate ID in the default XML
			' makes Add throw.
			Dim arrFields As New Dictionary(Of String, XElement)
			For Each xeField As XElement In oDefaultFieldMap.Descendants("Field")
				arrFields.Add(xeField.@ID, xeField)
			Next
			' add custom fields
			For Each oFieldEntry As garveLin.mdFieldmap.FieldMap.Entry In eAgentur.mdGlobals.FieldMap.Values.Where(Function(oFld) Not oFld.FieldID.StartsWith(garveLin.enTID_FieldMap))
				Dim fld As XElement = Nothing
				arrFields.TryGetValue(oFieldEntry.FieldID, fld)
				' A field absent from the default map is custom. Its table node is created here
				' when the table itself was not custom.
				If fld Is Nothing Then
					colCustomFields.Add(oFieldEntry)
					If Not arrTablePaths.ContainsKey(oFieldEntry.TableID) Then
						Dim xmlCustomTable As XmlNode = xmlFieldMap.CreateElement("Table")
						oFieldEntry.Table.AddFieldMapAttributes(xmlFieldMap, xmlCustomTable, Nothing)
						oRootNode.AppendChild(xmlCustomTable)
						arrTablePaths.Add(oFieldEntry.Table.TableID, xmlCustomTable)
					End If
					Dim xmlCustomField As XmlNode = xmlFieldMap.CreateElement("Field")
					Dim oAttribInfo As XmlAttribute = xmlFieldMap.CreateAttribute("Info")
					oAttribInfo.InnerText = "CustomField"
					arrTablePaths.Item(oFieldEntry.TableID).AppendChild(oFieldEntry.AddFieldMapAttributes(xmlFieldMap, xmlCustomField, {oAttribInfo}.ToList))
				Else
					' vergleich von type, format und name, parameters
					Dim bDifferentName As Boolean = False
					' Compares Type, Format, RealName, FriendlyName, Parameters and Group. VB
					' string comparison treats a missing attribute (Nothing) and an empty value as
					' equal.
					If MakeInt(fld.@<Type>) <> MakeInt(oFieldEntry.FieldType) Then
						bDifferentName = True
					End If
					If fld.@Format <> oFieldEntry.FieldFormat Then
						bDifferentName = True
					End If
					If fld.@RealName <> oFieldEntry.RealFieldName Then
						bDifferentName = True
					End If
					If fld.@FriendlyName <> oFieldEntry.FriendlyName Then
						bDifferentName = True
					End If
					If fld.@Parameters <> oFieldEntry.ParametersOriginal Then
						' For "7D505", differing parameters do not count when ParametersOriginal
						' is one of CorrectVEMaxScanDateParameters. For every other field, any
						' difference counts.
						If oFieldEntry.FieldID = "7D505" AndAlso Not oFieldEntry.ParametersOriginal.IsAnyOf(CorrectVEMaxScanDateParameters) Then
							bDifferentName = True
						ElseIf oFieldEntry.FieldID <> "7D505" Then
							bDifferentName = True
						End If
					End If
					If fld.@<Group> <> oFieldEntry.Group Then
						bDifferentName = True
					End If
					' A field is written when any compared value differs, when its table is
					' deprecated, or when the default map flags the field itself as Deprecated.
					If bDifferentName OrElse arrDeprecatedTableIDs.Contains(oFieldEntry.TableID) OrElse (fld.Attribute("Deprecated") IsNot Nothing AndAlso MakeBool(fld.Attribute("Deprecated").Value)) Then
						colModifiedFields.Add(oFieldEntry)
						If Not arrTablePaths.ContainsKey(oFieldEntry.TableID) Then
							Dim xmlCustomTable As XmlNode = xmlFieldMap.CreateElement("Table")
							oFieldEntry.Table.AddFieldMapAttributes(xmlFieldMap, xmlCustomTable, Nothing)
							oRootNode.AppendChild(xmlCustomTable)
							arrTablePaths.Add(oFieldEntry.Table.TableID, xmlCustomTable)
						End If
						Dim xmlModifiedField As XmlNode = xmlFieldMap.CreateElement("Field")
						Dim oAttribInfo As XmlAttribute = xmlFieldMap.CreateAttribute("Info")
						' The Info text tells the two cases apart: a real difference gives
						' "Modified DefaultField", and deprecation alone gives "Deprecated Default
						' Field".
						oAttribInfo.InnerText = If(bDifferentName, "Modified DefaultField", "Deprecated Default Field")
						arrTablePaths.Item(oFieldEntry.TableID).AppendChild(oFieldEntry.AddFieldMapAttributes(xmlFieldMap, xmlModifiedField, {oAttribInfo}.ToList))
					End If
				End If
			Next

			' The document's OuterXml is passed through mdTools.BeautifyXML, and the returned
			' string is the result.
			Return mdTools.BeautifyXML(xmlFieldMap.OuterXml)
		End Function


	End Class

End Module
End Namespace
