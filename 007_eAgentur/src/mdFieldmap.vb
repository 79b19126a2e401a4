' Merges a field-map XML document into an in-memory table map and exposes fixed lookup data for
' field-ID renames and obsolete address and accounting fields. UpdateFieldMap walks every Table
' element, copies table settings onto matching TableMap entries, validates and applies Field and
' Join children, then adds owner types, an extra join and display defaults for all entries.
' Problems that allow processing to go on are collected as text and returned, while hard errors
' are thrown, logged as start-up errors and end the whole merge. It also checks the stored field
' map for duplicate field names and lazily builds, under a lock, the one table entry that
' describes the field-map table itself.
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Veldevik.Syntax.Parsers.Internals
Imports com.eAgentur.Common.Enums
Imports eAgentur.Net
Imports eAgentur.Net.ExtensionclassesKt
Imports mimevel.common.Exceptions
Imports eAgentur

Namespace Global.garveLin

Partial Public Module mdFieldmap

#Region "Upgrade"
    ''' <summary>
    ''' Returns the collected report of missing table, field and connected-field entries, one line
    ''' each, or an empty string when nothing was missing. Any exception inside the loop leaves the
    ''' remaining tables and the default pass unprocessed, so the map can end up partly updated.
    ''' </summary>
    Public Function UpdateFieldMap(oTM As TableMap, oXmlFieldMap As XmlDocument, bIsLocalMimevelDevDb As Boolean) As String
        Dim oXmlEntryTable As XmlNode = Nothing
        Dim oXmlEntry As XmlNode = Nothing
        Dim oTE As TableMap.Entry = Nothing
        ' Gathers web field names across all tables of the document, so a web name may occur only
        ' once in the whole file and not just once per table.
        Dim lstWebNames As New List(Of String)
        Dim sbUnknownFields As New StringBuilder
        Try
            ' A table is skipped only when its Software attribute matches neither 0 nor the
            ' running Software and the table map has no entry for it, so tables of other software
            ' are still merged if the map knows them.
            For Each oXmlEntryTable In oXmlFieldMap.GetElementsByTagName("Table")
                'Prüfen, ob Tabelle in dieser Version relevant ist
                If Not IsOneOf(MakeInt(oXmlEntryTable.Attributes("Software")?.Value), 0, Software) AndAlso Not oTM.ContainsKey(oXmlEntryTable.Attributes("ID").Value) Then Continue For
                Dim strTID As String = oXmlEntryTable.Attributes("ID").Value
                Dim bFieldsDeprecated As Boolean = False
                ' For a deprecated table that exists in the map, the flag is passed on to every
                ' field below so each known field gets marked deprecated.
                If oXmlEntryTable.Attributes("Deprecated") IsNot Nothing AndAlso MakeBool(oXmlEntryTable.Attributes("Deprecated").Value) Then
                    'Alle Felder dieser Tabelle sind deprecated (auch ohne explizites Deprecated=true)
                    'Produktiv gibt es ab Mimevel 11 keine individuelle Quellcodeanpassungen und deswegen sollen immer alle notwendigen
                    'Tabellen der Fieldmap dort vorhanden sein. Der Tablemap Eintrag hat den Deprecated Status
                    bFieldsDeprecated = True
                    If Not oTM.ContainsKey(strTID) Then Continue For
                End If
                If Not oTM.ContainsKey(strTID) Then
                    ' On a local development database missing tables are silently ignored instead
                    ' of being reported.
                    If Not bIsLocalMimevelDevDb Then
                        sbUnknownFields.AppendLine($"Tablemap enthält noch keinen Eintrag für Tabelle {strTID}")
                    End If
                Else
                    oTE = oTM.Item(strTID)
                    ' Each of these four values is taken from the XML only when the entry has none
                    ' yet, so existing values win over the file.
                    If String.IsNullOrEmpty(oTE.FriendlyName) AndAlso oXmlEntryTable.Attributes("FriendlyName") IsNot Nothing Then oTE.FriendlyName = oXmlEntryTable.Attributes("FriendlyName").Value
                    If String.IsNullOrEmpty(oTE.Icon) AndAlso oXmlEntryTable.Attributes("Icon") IsNot Nothing Then oTE.Icon = oXmlEntryTable.Attributes("Icon").Value
                    If String.IsNullOrEmpty(oTE.Entity) AndAlso oXmlEntryTable.Attributes("Entity") IsNot Nothing Then oTE.Entity = oXmlEntryTable.Attributes("Entity").Value
                    If String.IsNullOrEmpty(oTE.Description) AndAlso oXmlEntryTable.Attributes("Description") IsNot Nothing Then oTE.Description = oXmlEntryTable.Attributes("Description").Value
                    ' The Token attribute is required here, and the same token is later checked
                    ' against the first two characters of every field's RealName.
                    Dim strToken As String = oXmlEntryTable.Attributes("Token").Value
                    ' A token mismatch is logged and shown but does not stop processing; the
                    ' fields are still compared against the token from the file.
                    If oTE.Token <> strToken Then
                        Dim msg As String = _TF("Fieldmap Tabelle enthält falschen Table-Token für Tabelle {0}: {1} statt Token aus Fieldmap.xml: {2}.", strTID, oTE.Token, strToken)
                        mdGlobals.StartUpInfo.AddStartUpError(NameOf(UpdateFieldMap), msg)
                        ShowError(msg)
                    End If
                    ' A missing Log attribute counts as "full"; any other unlisted value throws
                    ' and aborts the whole merge.
                    Select Case Coalesce(oXmlEntryTable.Attributes("Log")?.Value, "full")
                        Case "none" : oTE.LogType = enLogType.enNone
                        Case "noinserts" : oTE.LogType = enLogType.enNoInserts
                        Case "full" : oTE.LogType = enLogType.enFull
                        Case Else : Throw New MimevelException("Logtype not set")
                    End Select
                    ' An Owner value outside these cases leaves the entry's current OwnerType
                    ' unchanged; tables with IDs from D0 to D9 or E0 to E9 are overwritten again
                    ' in the default pass below.
                    Select Case oXmlEntryTable.Attributes("Owner").Value
                        Case "Vertrieb" : oTE.OwnerType = enOwnerType.enOwnerVertrieb
                        Case "Produkt" : oTE.OwnerType = enOwnerType.enOwnerProdukt
                        Case "Mandant" : oTE.OwnerType = enOwnerType.enOwnerMandant
                        Case "Mandator" : oTE.OwnerType = enOwnerType.enOwnerMandator
                        Case "System" : oTE.OwnerType = enOwnerType.enOwnerSystem
                        Case "Mimevel" : oTE.OwnerType = enOwnerType.enOwnerMimevel
                        Case "Unknown" : oTE.OwnerType = enOwnerType.enUnknown
                    End Select
                    ' Child nodes other than Field and Join fall through the Select and are
                    ' ignored.
                    For Each oXmlEntry In oXmlEntryTable
                        Select Case oXmlEntry.Name
                            Case "Field"

                                Dim strFID As String = oXmlEntry.Attributes("ID").Value
                                ' A field ID must begin with its table ID, ignoring case; for
                                ' table "27" the ID "27805" passes and "28805" is logged and
                                ' skipped.
                                If Not strFID.StartsWith(oTE.TableID, StringComparison.CurrentCultureIgnoreCase) Then
                                    Dim strMsg As String = _TF("Fieldmap fehlerhaft. FieldID {0} passt nicht zu Tabelle. Wird ignoriert", strFID)
                                    mdGlobals.StartUpInfo.AddStartUpError(NameOf(UpdateFieldMap), strMsg)
                                    ShowError(strMsg)
                                    Continue For
                                End If
                                ' Deprecated fields only get the flag on an existing map entry;
                                ' none of their other attributes are applied and their RealName
                                ' token is not checked.
                                If (oXmlEntry.Attributes("Deprecated") IsNot Nothing AndAlso MakeBool(oXmlEntry.Attributes("Deprecated").Value)) OrElse
                                   bFieldsDeprecated Then
                                    If Not oTE.FieldMap.ContainsKey(strFID) Then Continue For
                                    oTE.FieldMap(strFID).Deprecated = True
                                    Continue For
                                ElseIf oXmlEntry.Attributes("RealName").Value.Left(2) <> strToken Then
                                    Dim strMsg As String = _TF("Fieldmap.xml fehlerhaft, falscher Token für Feld {0}. Wird ignoriert", oXmlEntry.Attributes("RealName").Value)
                                    mdGlobals.StartUpInfo.AddStartUpError(NameOf(UpdateFieldMap), strMsg)
                                    ShowError(strMsg)
                                    Continue For
                                End If

                                ' Unknown fields are reported when the table belongs to this
                                ' software or to every software, or whenever the running software
                                ' is Mimevel Live, but never on a local development database.
                                If Not oTE.FieldMap.ContainsKey(strFID) Then
                                    'Feld ist in dieser Variante (MimevelLive ist die gefilterte Metadaten-DB für Mimevel Live Datenbank) nicht vorhanden
                                    If (IsOneOf(MakeInt(oXmlEntryTable.Attributes("Software")?.Value), 0, Software) OrElse
                                        Software = enSoftware.enMimevelLive) AndAlso
                                       Not bIsLocalMimevelDevDb Then
                                        sbUnknownFields.AppendLine($"TableMap({oTE.TableID}). Fieldmap enthält noch keinen Eintrag für Feld {strFID}")
                                    End If
                                    Continue For
                                End If

                                'Wenn bei dieser Version die Spalte nicht richtig eingetragen war, kann es mittlerweile einen Eintrag geben.
                                '=> In der Datei ist immer die Version vorhanden, die aktuell sein wird. Sprich, in der aktuellen Version wird die Spalte vorhanden sein
                                If Not oXmlEntry.Attributes("TypicalLength") Is Nothing Then oTE.FieldMap(strFID).TypicalLength = MakeInt(oXmlEntry.Attributes("TypicalLength").Value)
                                ' Size and Comment overwrite existing values whenever the
                                ' attribute is present, unlike the table values that are only
                                ' filled when empty.
                                If Not oXmlEntry.Attributes("Size") Is Nothing Then oTE.FieldMap(strFID).Size = MakeInt(oXmlEntry.Attributes("Size").Value)
                                If Not oXmlEntry.Attributes("Comment") Is Nothing Then oTE.FieldMap(strFID).Comment = oXmlEntry.Attributes("Comment").Value
                                'Wenn ein WebName angegeben wurde, diesen zuweisen
                                If Not oXmlEntry.Attributes("WebName") Is Nothing Then
                                    ' The web name is lower-cased before the checks, so the prefix
                                    ' and duplicate tests ignore case.
                                    Dim strWebName As String = oXmlEntry.Attributes("WebName").Value.ToLower
                                    ' The prefix is "t" plus the first two characters of the field
                                    ' ID; field "27805" needs a web name starting with "t27",
                                    ' otherwise the merge aborts.
                                    If Not strWebName.StartsWith($"t{strFID.Left(2).ToLower}") Then
                                        Throw New MimevelException($"Fieldmap.xml enthält falschen web field name '{strWebName}' bei FieldID {strFID} (Falsches Prefix)")
                                    ElseIf lstWebNames.Contains(strWebName) Then
                                        Throw New MimevelException($"Fieldmap.xml enthält doppelten web field name '{strWebName}' bei FieldID {strFID}")
                                    Else
                                        ' The WebType is only checked against this fixed list of
                                        ' database type names; it is not stored on the field entry
                                        ' here.
                                        Dim webType As String = oXmlEntry.Attributes("WebType")?.Value
                                        If IsNotEmpty(webType) Then
                                            If Not webType.IsAnyOf("int", "integer", "text", "boolean", "double precision", "double", "timestamp(0)", "date", "bytea", "varchar(256)", "timestamp") Then
                                                Throw New MimevelException($"Fieldmap.xml enthält falschen WebType {webType} bei FieldID {strFID} ")
                                            End If
                                        End If
                                        lstWebNames.Add(strWebName)
                                        oTE.FieldMap(strFID).WebFieldName = strWebName
                                    End If
                                End If
                                ' The connected field must exist in the same table's field map;
                                ' the entry object itself is linked rather than its ID.
                                If oXmlEntry.Attributes("ConnectedField") IsNot Nothing Then
                                    Dim strConnectedFID As String = oXmlEntry.Attributes("ConnectedField").Value
                                    If Not oTE.FieldMap.ContainsKey(strConnectedFID) Then
                                        ' On a local development database a missing connected
                                        ' field is skipped without a report line.
                                        If bIsLocalMimevelDevDb Then Continue For
                                        sbUnknownFields.AppendLine($"TableMap({oTE.TableID}). Fieldmap enthält noch keinen Eintrag für das ConnectedField {strFID}")
                                        Continue For
                                    End If
                                    oTE.FieldMap(strFID).ConnectedField = oTE.FieldMap(strConnectedFID)
                                End If
                            Case "Join"
                                'Jointable wird im AdditionalCode zugewiesen
                                If oTE.TableID <> oXmlEntry.Attributes("Table").Value Then Throw New MimevelException($"Fieldmap fehlerhaft, falscher Join für Tabelle {oTE.TableID} enthalten")
                                ' A Condition such as "UseNewAdressModel=True" splits into name
                                ' and value; the join is dropped only when database properties are
                                ' loaded and their address-model flag differs from that value.
                                Dim arrTokens As String() = MakeText(oXmlEntry.Attributes("Condition")?.Value).Split("="c)
                                If arrTokens(0) = "UseNewAdressModel" AndAlso mdGlobals.Settings.DBProps IsNot Nothing AndAlso mdGlobals.Settings.DBProps.UseNewAddresses.Value <> MakeBool(arrTokens(1)) Then Continue For
                                ' DestTable, Field, DestField, Owner, DestOwner, UseForUI,
                                ' BlockDelete and IsReference are read without a null check, so a
                                ' Join lacking any of them throws and ends the merge; the other
                                ' attributes are optional.
                                Dim oJME As New JoinMapEntry(oTE.TableID,
                                                               oXmlEntry.Attributes("DestTable").Value,
                                                               oXmlEntry.Attributes("Field").Value,
                                                               oXmlEntry.Attributes("DestField").Value,
                                                               oXmlEntry.Attributes("Owner").Value,
                                                               oXmlEntry.Attributes("DestOwner").Value,
                                                               oXmlEntry.Attributes("DestTableField")?.Value,
                                                               MakeBool(oXmlEntry.Attributes("UseForUI").Value),
                                                               MakeBool(oXmlEntry.Attributes("BlockDelete").Value),
                                                               MakeBool(oXmlEntry.Attributes("BlockDeleteRev")?.Value),
                                                               MakeBool(oXmlEntry.Attributes("IsReference").Value),
                                                               MakeBool(oXmlEntry.Attributes("IsOptional").GetValueOrDefault("False")),
                                                               MakeBool(oXmlEntry.Attributes("CreateIndex").GetValueOrDefault("False")))
                                'Nicht alle Felder, die im Join definiert werden, sind in allen Versionen vorhanden. Hier wird überprüft, ob die Name enthalten sind.
                                'Da die Quelltabelle immer enthalten ist, muss die Feldexistenz nur bei Field2 und Owner2 beachtet werden
                                If oTE.FieldMap.ContainsKey(oJME.Field1) AndAlso oTE.FieldMap.ContainsKey(oJME.Field2) AndAlso oTE.FieldMap.ContainsKey(oJME.Owner1) AndAlso oTE.FieldMap.ContainsKey(oJME.Owner2) Then
                                    ' The join is added only when all four of its fields exist in
                                    ' this table's map, and it is then attached both to the
                                    ' table's join list and to the joins of its first field and
                                    ' first owner field.
                                    oTE.JoinMap.Add(oJME)
                                    'Zusätzlich noch die Joins beim relevanten Feldeintrag speichern
                                    oTE.FieldMap(oJME.Field1).Joins = Append({oJME}, oTE.FieldMap(oJME.Field1).Joins).ToArray
                                    'Beim Full Code Count die Joins beim Owner auch hinzufügen
                                    oTE.FieldMap(oJME.Owner1).Joins = Append({oJME}, oTE.FieldMap(oJME.Owner1).Joins).ToArray
                                End If
                        End Select
                    Next
                End If
            Next
            ' Checks that a table set to log "noinserts" has the _Created columns that this log
            ' type relies on.
            If oTE.LogType = enLogType.enNoInserts AndAlso Not oTE.ContainsCreatedColumns Then Throw New MimevelException($"Fieldmap fehlerhaft, Log ""noinserts"" und ""noblobs"" benötigt zwingend _Created Spalten {oTE.TableID}")

            'Noch default Optionen hinzufügen
            For Each oTE In oTM.Values
                ' Table IDs in these ranges get a fixed owner type regardless of the Owner
                ' attribute, for example "D5" becomes Vertrieb and "E3" becomes Produkt.
                If Between(oTE.TableID, "D0", "D9") Then
                    oTE.OwnerType = enOwnerType.enOwnerVertrieb
                ElseIf Between(oTE.TableID, "E0", "E9") Then
                    oTE.OwnerType = enOwnerType.enOwnerProdukt
                    'Die Versicherungsverträge (Unterfirma) mit Vertriebsauswertungsfirma (=Haupfirma) verbinden. Dies ist wichtig um auf die Annexe zugreifen zu können
                    oTE.JoinMap.Add(New JoinMapEntry(oTE.TableID, "21", oTE.OwnerField.FieldID, "21000", oTE.OwnerField.FieldID, "21999", Nothing, True, True, False, True, False, False))
                End If
                ' Entries still without an icon or friendly name after the merge get "Default" and
                ' their SQL table name.
                If String.IsNullOrEmpty(oTE.Icon) Then oTE.Icon = "Default"
                If String.IsNullOrEmpty(oTE.FriendlyName) Then oTE.FriendlyName = oTE.SQLTableName
            Next
        Catch ex As Exception
            ' The error is both logged as a start-up error and shown; the function still returns
            ' the report lines gathered so far.
            mdGlobals.StartUpInfo.AddStartUpError(NameOf(UpdateFieldMap), ex.Message)
            ShowError(ex)
        End Try
        Return sbUnknownFields.ToString
    End Function

#End Region

    ''' <summary>
    ''' Old field IDs that have been replaced; each one has a matching case in GetNewFieldID, so
    ''' both lists must be changed together.
    ''' </summary>
    Public Function GetChangedFieldIDs() As String()
        Dim arr() As String = {"27805", "27806", "28805", "28806", "55805", "55806", "68010", "H2905", "H2906"}
        Return arr
    End Function

    ''' <summary>
    ''' Maps an old field ID to its replacement, for example "27805" to "27903"; any ID not in the
    ''' list returns Nothing.
    ''' </summary>
    Public Function GetNewFieldID(strID As String) As String
        Select Case strID
            Case "27805" : Return "27903"
            Case "27806" : Return "27904"

            Case "28805" : Return "28903"
            Case "28806" : Return "28904"

            Case "55805" : Return "55903"
            Case "55806" : Return "55904"

            Case "68010" : Return "68720"
            Case "H2905" : Return "H2907"
            Case "H2906" : Return "H2908"

            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Each Obsolete property returns a new array of the dictionary's values, while the matching
    ''' Mapping property returns the shared dictionary itself, so changes made through it are seen
    ''' by every caller.
    ''' </summary>
    Friend ReadOnly Property ObsoleteProductAddressFields As String()
        Get
            Return smDictProductMappingFields.Values.ToArray
        End Get
    End Property
    Friend ReadOnly Property ProductAddressFieldMapping As Dictionary(Of String, String)
        Get
            Return smDictProductMappingFields
        End Get
    End Property
    Friend ReadOnly Property ObsoleteDistributorAddressFields As String()
        Get
            Return smDictDistributorMappingFields.Values.ToArray
        End Get
    End Property
    Friend ReadOnly Property DistributorAddressFieldMapping As Dictionary(Of String, String)
        Get
            Return smDictDistributorMappingFields
        End Get
    End Property
    Friend ReadOnly Property ObsoleteIssuerAddressFields As String()
        Get
            Return smDictIssuerMappingFields.Values.ToArray
        End Get
    End Property
    Friend ReadOnly Property IssuerAddressFieldMapping As Dictionary(Of String, String)
        Get
            Return smDictIssuerMappingFields
        End Get
    End Property
    Friend ReadOnly Property MandatorAddressFieldMapping As Dictionary(Of String, String)
        Get
            Return smDictMandatorMappingFields
        End Get
    End Property
    Friend ReadOnly Property ObsoleteMandatorAddressFields As String()
        Get
            Return smDictMandatorMappingFields.Values.ToArray
        End Get
    End Property
    ''' <summary>
    ''' Picks the obsolete address fields by table ID: "21" product, "23" distributor, "2A" issuer,
    ''' "H0" mandator; any other ID gets an empty array.
    ''' </summary>
    Friend Function ObsoleteAddressFields(ByVal strTableID As String) As String()
        Select Case strTableID
            Case "21"
                Return ObsoleteProductAddressFields
            Case "23"
                Return ObsoleteDistributorAddressFields
            Case "2A"
                Return ObsoleteIssuerAddressFields
            Case "H0"
                Return ObsoleteMandatorAddressFields
            Case Else
                Return {}
        End Select
    End Function
    Friend ReadOnly Property ObsoleteDistributorAccountingFields As String()
        Get
            Return smDictDistributorAccountingMappingFields.Values.ToArray
        End Get
    End Property
    Friend ReadOnly Property DistributorAccountingFieldMapping As Dictionary(Of String, String)
        Get
            Return smDictDistributorAccountingMappingFields
        End Get
    End Property


    Friend ReadOnly Property ObsoleteProductAccountingFields As String()
        Get
            Return smDictProductAccountingMappingFields.Values.ToArray
        End Get
    End Property
    Friend ReadOnly Property ProductAccountingFieldMapping As Dictionary(Of String, String)
        Get
            Return smDictProductAccountingMappingFields
        End Get
    End Property
    ''' <summary>
    ''' Only tables "21" and "23" have obsolete accounting fields; every other table ID returns an
    ''' empty array.
    ''' </summary>
    Friend Function ObsoleteAccountingMandatorFields(strTableID As String) As String()
        Select Case strTableID
            Case "21"
                Return ObsoleteProductAccountingFields
            Case "23"
                Return ObsoleteDistributorAccountingFields
            Case Else
                Return {}
        End Select
    End Function

    <Obsolete("GetDescription(lType) benutzen")>
    Public Function GetFriendlyFieldType(lType As enFieldType) As String
        ' Looks up the enum member by its name and returns the text of its Description attribute;
        ' a value without a named member or without the attribute gives Nothing.
        Return TryCast(GetType(enFieldType).GetField(lType.ToString())?.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False).FirstOrDefault(), ComponentModel.DescriptionAttribute)?.Description
    End Function

#Region "Check System Callbacks"

    ''' <summary>
    ''' Returns False and shows an error when any field name appears more than once in the stored
    ''' field map, otherwise True.
    ''' </summary>
    Public Function CheckDuplicatedFields(oDataBlock As clDataBlock) As Boolean
        ' Only the lowest and highest field ID and friendly name are selected per duplicated name,
        ' so with three or more copies the middle ones are not listed.
        Dim oData As DataTable = oDataBlock.GetDataEngine.GetDataTableFromQuery("Select FL_FieldName, MIN(FL_FieldID), MAX(FL_FieldID), MIN(FL_FriendlyName), MAX(FL_FriendlyName) 
FROM Config_FL_Fieldmap 
GROUP BY FL_FieldName HAVING COUNT(*) > 1", True)
        If oData.Rows.Count > 0 Then
            Dim sbErrors As New StringBuilder("Folgende Field-Map-Einträge sind mehrfach vorhanden:")
            sbErrors.AppendLine()
            For Each oRow As DataRow In oData.Rows
                ' Example line: a tab, then "XY_Name: 27001/28001 'Name'", with "/'Other'"
                ' appended only when the two friendly names differ.
                sbErrors.Append(vbTab).Append(oRow(0)).Append(": ")
                sbErrors.Append(oRow(1)).Append("/").Append(oRow(2))
                sbErrors.Append(" '").Append(oRow(3)).Append("'")
                If oRow(3).ToString <> oRow(4).ToString Then sbErrors.Append("/'").Append(oRow(4)).Append("'")
                sbErrors.AppendLine()
            Next
            ShowError(New MimevelException(sbErrors.ToString), _T(""), True)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the table entry that describes the field-map table once and returns the same instance
    ''' on every later call.
    ''' </summary>
    Friend Function FieldmapTable() As TableMap.Entry
        ' The lock covers both the null check and the building, so concurrent first callers cannot
        ' each create their own entry.
        SyncLock goLockObject
            Static dst As TableMap.Entry = Nothing
            If dst Is Nothing Then
                Dim dsf As New FieldMap
                dst = New TableMap.Entry(enTID_FieldMap, enFM_tName, dsf, enOwnerType.enOwnerSystem)
                ' The field-map table is never logged.
                dst.LogType = enLogType.enNone
                'Datafields
                dsf.AddEntry(New FieldMap.Entry("00000", enFM_tFM_FieldID, enFM_tFM_FieldID_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00999", enFM_tFM_Owner, enFM_tFM_Owner_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00800", enFM_tFM_TableID, enFM_tFM_TableID_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00801", enFM_tFM_FieldType, enFM_tFM_FieldType_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00802", enFM_tFM_FieldFormat, enFM_tFM_FieldFormat_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00803", enFM_tFM_FriendlyName, enFM_tFM_FriendlyName_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00804", enFM_tFM_TableName, enFM_tFM_TableName_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00805", enFM_tFM_RealFieldName, enFM_tFM_RealFieldName_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00806", enFM_tFM_Parameters, enFM_tFM_Parameters_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00807", enFM_tFM_Group, enFM_tFM_Group_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00808", enFM_tFM_Deprecated, enFM_tFM_Deprecated_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00900", enFM_tFM_Changed, enFM_tFM_Changed_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00901", enFM_tFM_ReplicationDate, enFM_tFM_ReplicationDate_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00907", enFM_tFM_Modified, enFM_tFM_Modified_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00908", enFM_tFM_ModifiedBy, enFM_tFM_ModifiedBy_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00914", enFM_tFM_ConfigHash, enFM_tFM_ConfigHash_Type, dst))
                dsf.AddEntry(New FieldMap.Entry("00917", enFM_tFM_ConfigPath, enFM_tFM_ConfigPath_Type, dst))

                ' Fields is filled only after every entry has been added to the field map, so it
                ' holds the same sixteen entries.
                For Each oFM As FieldMap.Entry In dst.FieldMap.Values
                    dst.Fields.Add(oFM)
                Next
            End If
            Return dst
        End SyncLock
    End Function

#End Region

End Module
End Namespace
