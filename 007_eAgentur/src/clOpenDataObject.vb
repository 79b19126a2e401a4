' Converts database rows into OpenData objects that serialize to JSON and XML, and writes such
' objects back into rows. On export, the constructor resolves the key and modified date, strips
' excluded fields and runs an optional manipulator script. It then copies row values into
' properties marked with FieldID through reflection, and gathers additional and custom fields from
' the row and its sub rows. On import, Import checks the key, finds the matching row or prepares a
' new one, and writes the values from GetFields only when the incoming data is not older. It then
' runs the reference, script and sub-object hooks and saves the row together with its interface
' relation. The key, the modified date and the two field lists are the state both directions
' share.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports eAgentur.mdEService
Imports Newtonsoft.Json


''' <summary>
''' Base of the OpenData entities; XML names the element OpendataObject, while Key and Modified
''' become the attributes key and modified.
''' </summary>
<Serializable>
<XmlTypeAttribute(TypeName:="OpendataObject")>
Public MustInherit Class clOpenDataObject

    ''' <summary>
    ''' Backing store for Key; Import only accepts 5 to 50 characters made of letters, digits,
    ''' underscore, plus and minus.
    ''' </summary>
    Protected mstrKey As String

    ''' <summary>
    ''' Nullable so that a missing modified value stays detectable; Import throws when it has no
    ''' value.
    ''' </summary>
    Protected mdModified As Date?

    ''' <summary>
    ''' collection mimevel fields
    ''' </summary>
    Protected mcolMimevelFields As List(Of clMimevelField)

    ''' <summary>
    ''' collection custom fields
    ''' </summary>
    Protected mcolCustomFields As List(Of clCustomField)

    ''' <summary>
    ''' FieldID ids count only when they start with this value, and the key field id is this value
    ''' followed by "912".
    ''' </summary>
    <JsonIgnore>
    Public MustOverride ReadOnly Property TableID As String

    ''' <summary>
    ''' Used by the serializers; every field keeps its default.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Export path; a Nothing row leaves the object empty. The key is computed before
    ''' AddExportedData records it, and excluded fields are removed and the script edits the row
    ''' before SetPropertyValues reads it, so properties see the edited row.
    ''' </summary>
    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        If oRow IsNot Nothing Then
            ' Runs first so that an override can settle the table id before any later step reads
            ' TableID.
            SetTableId(oRow.Identifier)
            ' The latest date across the row and all its sub rows, or the current time, see
            ' ModifiedOrCreatedDate.
            mdModified = ModifiedOrCreatedDate(oSettings, oRow)
            Key = GetRealKey(oSettings, oRow)

            oSettings.MetaInfo.AddExportedData(oRow.Identifier, Key)

            mdOpenData.RemoveExcludedFieldsFromRow(oSettings, oRow)

            EditExportRow(oRow, oSettings)

            SetPropertyValues(oRow)

            SetSpecialFields(oSettings, oRow)

            ' Works on the full row tree, sub rows included, after the property copy.
            SetAdditionalFields(oSettings, oRow)

            SetObjects(oSettings, oRow)

            SetCustomObjects(oSettings, oRow)
        End If
    End Sub

    <JsonProperty("key")>
    <XmlAttributeAttribute(AttributeName:="key")>
    Public Property Key As String
        Get
            Return mstrKey
        End Get
        Set
            mstrKey = Value
        End Set
    End Property

    <JsonProperty("modified")>
    <XmlAttributeAttribute(AttributeName:="modified")>
    Public Property Modified As Date
        Get
            If mdModified.HasValue Then Return mdModified.Value
            ' Returning Nothing from a Date property yields Date.MinValue, so an unset value
            ' serializes as the minimum date.
            Return Nothing
        End Get
        Set
            ' Nothing as a Date is Date.MinValue, so a MinValue coming from a deserializer is
            ' ignored and mdModified stays empty; Import then throws for the missing modified
            ' value.
            If Value > Nothing Then
                mdModified = Value
            End If
        End Set
    End Property

    <JsonIgnore>
    <XmlIgnore()>
    Public Property ModifiedNullable As Date?
        Get
            Return mdModified
        End Get
        Set
            mdModified = Value
        End Set
    End Property

    ''' <summary>
    ''' collection of mimevelFields
    ''' </summary>
    <XmlIgnoreAttribute()>
    Public Overridable Property MimevelFields As clMimevelField()
        Get
            ' Nothing while the list was never created, and GetSpecialFields then skips the
            ' mimevel part.
            Return mcolMimevelFields?.ToArray
        End Get
        Set
            ' The setter always creates the list and replaces its content; Nothing leaves it
            ' empty, and AddRange copies the elements, so later changes to the passed array are
            ' not seen.
            If mcolMimevelFields Is Nothing Then mcolMimevelFields = New List(Of clMimevelField)
            mcolMimevelFields.Clear()
            If Value IsNot Nothing Then mcolMimevelFields.AddRange(Value)
        End Set
    End Property

    ''' <summary>
    ''' collection of custom fields
    ''' </summary>
    <XmlIgnoreAttribute()>
    Public Overridable Property CustomFields As clCustomField()
        Get
            ' Nothing until the list exists, as with MimevelFields.
            Return mcolCustomFields?.ToArray
        End Get
        Set
            ' Same replace semantics as the MimevelFields setter.
            If mcolCustomFields Is Nothing Then mcolCustomFields = New List(Of clCustomField)
            mcolCustomFields.Clear()
            If Value IsNot Nothing Then mcolCustomFields.AddRange(Value)
        End Set
    End Property

    ''' <summary>
    ''' Builds the field data that Import writes into the row: property values from FieldID
    ''' annotations, then the key field, then the special fields. For example, with TableID "10",
    ''' owner "own" and key "abc12", the added key field is "10912" = "own+abc12".
    ''' </summary>
    Public Function GetFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim colFields As New List(Of clRowData.clFieldData)

        Dim oProps As Reflection.PropertyInfo() = Me.GetType.GetProperties
        For Each oProp As Reflection.PropertyInfo In oProps
            For Each oAttr As Attribute In oProp.GetCustomAttributes(False)
                ' A single FieldID is tried directly; for FieldIDs every contained annotation is
                ' tried, and SetFieldDataFromProperty filters out those of other tables.
                If TypeOf oAttr Is FieldID Then
                    SetFieldDataFromProperty(colFields, oProp, CType(oAttr, FieldID))
                ElseIf TypeOf oAttr Is FieldIDs Then
                    For Each oAttrFieldID As FieldID In CType(oAttr, FieldIDs).GetAttributes
                        SetFieldDataFromProperty(colFields, oProp, oAttrFieldID)
                    Next
                End If
            Next
        Next

        colFields.Add(New clRowData.clFieldData(Me.TableID & "912", oSettings.OpendataOwner & "+" & Me.Key))

        colFields.AddRange(GetSpecialFields(oSettings, riTarget))

        Return colFields
    End Function

    Protected Overridable Sub SetTableIDForImport(riTarget As clRowIdentifier)

    End Sub

    ''' <summary>
    ''' A field is added only when the annotation allows setting, its SetID starts with TableID, and
    ''' the field map of this table knows the SetID; the value is read from the property through
    ''' reflection.
    ''' </summary>
    Private Sub SetFieldDataFromProperty(ByRef colFields As List(Of clRowData.clFieldData), oProp As Reflection.PropertyInfo, oNote As FieldID)
        If oNote IsNot Nothing AndAlso oNote.CanSet AndAlso oNote.SetID.StartsWith(Me.TableID) AndAlso TableMap(Me.TableID).FieldMap.ContainsKey(oNote.SetID) Then
            colFields.Add(New clRowData.clFieldData(TableMap(Me.TableID).FieldMap(oNote.SetID), oProp.GetValue(Me, Nothing)))
        End If
    End Sub

    ''' <summary>
    ''' Export counterpart of GetFields: each annotated property receives the row value stored under
    ''' its GetID, provided getting is allowed, the id has the table prefix, the table's field map
    ''' knows it and the row holds it.
    ''' </summary>
    Private Sub SetPropertyValues(oRow As clRowData)
        Dim oProps As Reflection.PropertyInfo() = Me.GetType.GetProperties
        For Each oProp As Reflection.PropertyInfo In oProps
            For Each oAttr As Attribute In oProp.GetCustomAttributes(False)
                If TypeOf oAttr Is FieldID Then
                    Dim oNote As FieldID = CType(oAttr, FieldID)
                    If oNote.CanGet AndAlso oNote.GetID.StartsWith(Me.TableID) AndAlso oRow.Table.FieldMap.ContainsKey(oNote.GetID) AndAlso oRow.ContainsField(oNote.GetID) Then
                        ' Only single FieldID annotations pass a DefaultValue.
                        SetProperty(oProp, oRow.FieldData(oNote.GetID), oNote.DefaultValue)
                    End If
                ElseIf TypeOf oAttr Is FieldIDs Then
                    ' GetAttribute picks the annotation that belongs to this TableID; when none
                    ' matches it returns Nothing and the property is skipped, without any default.
                    Dim oNote As FieldID = CType(oAttr, FieldIDs).GetAttribute(Me.TableID)
                    If oNote IsNot Nothing AndAlso oNote.CanGet AndAlso oNote.GetID.StartsWith(Me.TableID) AndAlso oRow.Table.FieldMap.ContainsKey(oNote.GetID) AndAlso oRow.ContainsField(oNote.GetID) Then
                        SetProperty(oProp, oRow.FieldData(oNote.GetID))
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Chooses the typed accessor of the field data that matches the declared property type, with
    ''' separate accessors for nullable and non-nullable variants, so that SetValue receives a value
    ''' of the property's type.
    ''' </summary>
    Private Sub SetProperty(oProp As Reflection.PropertyInfo, oFieldData As clRowData.clFieldData, Optional def As Object = Nothing)
        Dim oValue As Object = Nothing
        If oProp.PropertyType.Equals(GetType(String)) Then
            oValue = oFieldData.ValueStringNullable
        ElseIf oProp.PropertyType.Equals(GetType(Boolean?)) Then
            oValue = oFieldData.ValueBooleanNullable
        ElseIf oProp.PropertyType.Equals(GetType(Boolean)) Then
            oValue = oFieldData.ValueBoolean
        ElseIf oProp.PropertyType.Equals(GetType(Date?)) Then
            oValue = oFieldData.ValueDateNullable
        ElseIf oProp.PropertyType.Equals(GetType(Date)) Then
            oValue = oFieldData.ValueDate
        ElseIf oProp.PropertyType.Equals(GetType(Integer?)) Then
            oValue = oFieldData.ValueIntegerNullable
        ElseIf oProp.PropertyType.Equals(GetType(Integer)) Then
            oValue = oFieldData.ValueInteger
        ElseIf oProp.PropertyType.Equals(GetType(Decimal)) Then
            oValue = oFieldData.ValueDecimal
        ElseIf oProp.PropertyType.Equals(GetType(Decimal?)) Then
            oValue = oFieldData.ValueDecimalNullable
        ElseIf oProp.PropertyType.Equals(GetType(Double?)) Then
            oValue = oFieldData.ValueDoubleNullable
        ElseIf oProp.PropertyType.Equals(GetType(Double)) Then
            oValue = oFieldData.ValueDouble
        ElseIf oProp.PropertyType.IsGenericType AndAlso oProp.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) AndAlso oFieldData.Value IsNot Nothing Then
            Dim oUnderlyingType = Nullable.GetUnderlyingType(oProp.PropertyType)
            If oUnderlyingType.IsEnum Then
                oValue = [Enum].ToObject(oUnderlyingType, oFieldData.Value)
            Else
                oValue = oFieldData.Value
            End If
        Else
            ' Any other property type receives the raw value without conversion.
            oValue = oFieldData.Value
        End If
        ' The default only replaces Nothing, so in practice it affects String, nullable and other
        ' reference-typed properties, never a non-nullable value that the accessors produced.
        If def IsNot Nothing AndAlso oValue Is Nothing Then oValue = def
        oProp.SetValue(Me, oValue, Nothing)
    End Sub

    ''' <summary>
    ''' Import counterpart of SetAdditionalFields: mimevel fields go back under their own FieldID,
    ''' and custom fields go back under every FieldID whose mapping has the same custom name. Values
    ''' are set through XmlValue, the form that export read them from.
    ''' </summary>
    Protected Overridable Function GetSpecialFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim colFields As New List(Of clRowData.clFieldData)
        If Me.MimevelFields IsNot Nothing Then
            For Each oField In Me.MimevelFields
                ' AndAlso binds tighter than OrElse, so this reads (restricted And (listed Or
                ' B0890)) Or unrestricted. In restricted mode any other mimevel field aborts
                ' the whole import with an exception.
                If oSettings.ImportAdditionalFieldsOnly AndAlso (oSettings.AdditionalFields.Contains(oField.FieldID) OrElse oField.FieldID = "B0890") OrElse Not oSettings.ImportAdditionalFieldsOnly Then
                    Dim oFieldData As New clRowData.clFieldData(oField.FieldID, Nothing)
                    oFieldData.XmlValue = oField.Value
                    colFields.Add(oFieldData)
                Else
                    Throw New clOpenDataExternalException(_TF("Import of mimevelField with FieldID {0} is not allowed.", oField.FieldID))
                End If
            Next
        End If
        If Me.CustomFields IsNot Nothing Then
            For Each oField In Me.CustomFields
                ' Tables 7L, 7K and 7Q share their mappings, so a custom field on any of them is
                ' matched against all three mapping tables, and a name mapped in several of them
                ' adds one field for each match.
                Dim lstTables = {Me.TableID}
                If Me.TableID.IsAnyOf("7L", "7K", "7Q") Then lstTables = {"7L", "7K", "7Q"}
                For Each strTableID In lstTables
                    Dim oFieldMappingTable = oSettings.CustomFieldMapping.GetTable(strTableID)
                    If oFieldMappingTable IsNot Nothing Then
                        For Each oFieldMapping In oFieldMappingTable.FieldMapping
                            If oField.name = oFieldMapping.CustomName Then
                                Dim oFieldData As New clRowData.clFieldData(oFieldMapping.FieldID, Nothing)
                                oFieldData.XmlValue = oField.value
                                colFields.Add(New clRowData.clFieldData(oFieldMapping.FieldID, oFieldData))
                            End If
                        Next
                    End If
                Next
            Next
        End If
        Return colFields
    End Function

    ''' <summary>
    ''' Export hook that runs after the property copy; the base does nothing.
    ''' </summary>
    Protected Overridable Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)

    End Sub

    ''' <summary>
    ''' Export hook that runs after the additional fields are collected; the base does nothing.
    ''' </summary>
    Protected Overridable Sub SetObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)

    End Sub

    ''' <summary>
    ''' Last export hook, after SetObjects; the base does nothing.
    ''' </summary>
    Protected Overridable Sub SetCustomObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)


    End Sub

    ''' <summary>
    ''' Collects the configured additional fields as mimevel fields and the mapped custom fields,
    ''' and recurses into every sub row, adding to the same lists. The lists are created here, so
    ''' after export the getters return arrays, possibly empty. With oSettings Nothing, only the
    ''' recursion runs.
    ''' </summary>
    Protected Sub SetAdditionalFields(oSettings As clOpenDataSettings, oRow As clRowData)
        If mcolMimevelFields Is Nothing Then mcolMimevelFields = New List(Of clMimevelField)
        If mcolCustomFields Is Nothing Then mcolCustomFields = New List(Of clCustomField)
        'mimevelFields
        If oSettings IsNot Nothing Then
            For Each oFieldID In oSettings.AdditionalFields
                If oRow.ContainsField(oFieldID) Then
                    Dim oFieldData As clRowData.clFieldData = oRow.FieldData(oFieldID)
                    ' Empty values are skipped, so only filled additional fields are exported.
                    If Not oFieldData.Empty Then
                        mcolMimevelFields.Add(New clMimevelField(oFieldID, oRow.FieldData(oFieldID).XmlValue))
                    End If
                End If
            Next
            'customFields
            Dim lstTables = {Me.TableID}
            ' Same shared 7L/7K/7Q mapping rule as in GetSpecialFields.
            If Me.TableID.IsAnyOf("7L", "7K", "7Q") Then lstTables = {"7L", "7K", "7Q"}
            For Each strOpenDataTable In lstTables
                Dim oMappingTable As clCustomFieldMapping.MappingTable = oSettings.CustomFieldMapping.GetTable(strOpenDataTable)
                If oMappingTable IsNot Nothing Then
                    For Each oMapping In oMappingTable.FieldMapping
                        ' Custom fields are added even when empty, unlike mimevel fields above,
                        ' which skip empty values.
                        If oRow.ContainsField(oMapping.FieldID) Then
                            mcolCustomFields.Add(New clCustomField(oMapping.CustomName, oRow.FieldData(oMapping.FieldID).XmlValue))
                        End If
                    Next
                End If
            Next
        End If
        ' A field present in both a parent row and a sub row yields two entries.
        For Each oSub In oRow.SubRows
            SetAdditionalFields(oSettings, oSub)
        Next
    End Sub

    ''' <summary>
    ''' Hook called first by the export constructor; the base does nothing.
    ''' </summary>
    Protected Overridable Sub SetTableId(oIdentifier As clRowIdentifier)
    End Sub

    ''' <summary>
    ''' For each custom-object setting whose key equals the target's table id, queries every field
    ''' of the table named by the setting's value, inner-joined to the target table and limited to
    ''' the target row, and wraps each result row.
    ''' </summary>
    Protected Function GetCustomObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier) As List(Of clOpenDataCustomObject)
        Dim list = New List(Of clOpenDataCustomObject)
        For Each oset In oSettings.CustomObjects
            If oset.Key.Equals(oTarget.TableID) Then
                Dim query = New clSQLQueryNew(TableMap(oset.Value), enSqlFlags.None)
                query.Fields.AddRange(TableMap(oset.Value).Fields)
                query.From.AddTable(oTarget.Table, JOIN_TYPE.INNER_JOIN)
                query.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
                For Each row In query.GetRowDataList(oSettings.DataBlock)
                    list.Add(New clOpenDataCustomObject(oSettings, row))
                Next
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Returns the latest date over the row, where modified wins over created, and recursively over
    ''' every sub row. A row with neither date falls back to Now, and because sub rows return that
    ''' fallback too, one dateless sub row makes the result Now. Example: row modified on day 1 and
    ''' sub row created on day 3 gives day 3.
    ''' </summary>
    Private Function ModifiedOrCreatedDate(oSettings As clOpenDataSettings, oRow As clRowData) As Date
        Dim dMax As Date = Nothing
        If oSettings.UseCurrentDateAsModifiedDate Then
            dMax = DateMax(dMax, Now)
        Else
            If oRow.Modified.HasValue Then
                dMax = DateMax(dMax, oRow.Modified.Value)
            ElseIf oRow.Created.HasValue Then
                dMax = DateMax(dMax, oRow.Created.Value)
            End If
        End If
        For Each oSub In oRow.SubRows
            dMax = DateMax(dMax, ModifiedOrCreatedDate(oSettings, oSub))
        Next
        If dMax = Nothing Then dMax = DateMax(dMax, Now)
        Return dMax
    End Function

    ''' <summary>
    ''' Tries three sources in order: the ext id of an imported OpenData relation for this owner,
    ''' then the row's 912 field with a leading SettingName plus "+" removed, then the WebFullID.
    ''' Example: SettingName "abc" and 912 value "abc+K1234" give "K1234".
    ''' </summary>
    Protected Function GetRealKey(oSettings As clOpenDataSettings, oRow As clRowData) As String
        Dim oRelation As clInterfaceRelation = clInterfaceRelation.GetImportedRelationWithExtId(oSettings.DataBlock, oRow.Identifier, "OpenData", oSettings.OpendataOwner)
        If oRelation IsNot Nothing AndAlso IsNotEmpty(oRelation.ExtID) Then
            Return oRelation.ExtID
        End If
        If oRow.ContainsField(oRow.TableID & "912") AndAlso Not oRow.FieldData(oRow.TableID & "912").Empty Then
            Dim strKey As String = oRow.FieldData(oRow.TableID & "912").ValueString
            If strKey.StartsWith(oSettings.SettingName & "+") Then
                strKey = strKey.Substring(oSettings.SettingName.Length + 1)
            End If
            Return strKey
        End If
        Return oRow.WebFullID
    End Function

    ''' <summary>
    ''' Resolves a key to a row: first as a serialized WebFullID, where decoding errors are ignored,
    ''' then through the OpenData relation for this table, and last by querying the 912 field for
    ''' the key or for owner+key, restricted to strOwner when one is given. Returns Nothing for an
    ''' empty key or when nothing matches.
    ''' </summary>
    Protected Function GetIdentifierForOpenDataReference(oSettings As clOpenDataSettings, strKey As String, strTableID As String, Optional strOwner As String = Nothing) As clRowIdentifier
        If IsEmpty(strKey) Then Return Nothing
        Dim oIdentifier As clRowIdentifier = Nothing
        Try
            oIdentifier = clRowIdentifier.DeSerializeWebFullID(strKey)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        ' A decoded identifier is discarded when CheckUniqueID returns True, and resolution
        ' continues with the relation and the 912 field.
        If oIdentifier IsNot Nothing AndAlso oSettings.DataBlock.GetDataEngine.CheckUniqueID(oIdentifier) Then
            oIdentifier = Nothing
        End If
        If oIdentifier Is Nothing Then
            Dim oIntRelation As clInterfaceRelation = clInterfaceRelation.GetRelationForExtId(oSettings.DataBlock, strKey, "OpenData", oSettings.OpendataOwner, strTableID)
            If oIntRelation IsNot Nothing Then
                Return oIntRelation.Target
            Else
                Dim query As New clSQLQueryNew(TableMap(strTableID), enSqlFlags.None)
                Dim oSqlFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                oSqlFilter.AddSimplePart(strTableID & "912", strKey, enClause_Operator.Clause_Like)
                oSqlFilter.AddSimplePart(strTableID & "912", oSettings.OpendataOwner & "+" & strKey, enClause_Operator.Clause_Like)
                query.Where.Parts.Add(oSqlFilter)
                If IsNotEmpty(strOwner) Then
                    query.Where.AddSimplePart(TableMap(strTableID).OwnerField.FieldID, strOwner)
                End If
                oIdentifier = query.GetFirstRowData(oSettings.DataBlock)
            End If
        End If
        Return oIdentifier
    End Function

    ''' <summary>
    ''' Prepares an unsaved row for adding and chooses its key. With KeepMainIDs, tables 50, 10, 20
    ''' and B0 keep the incoming key, decoded from a WebFullID when possible. Otherwise tables 10,
    ''' 50 and 20 draw from their configured pattern counter, or from the default key when no
    ''' pattern is set.
    ''' </summary>
    Protected Function GetRowForAddingForKey(oSettings As clOpenDataSettings, strKey As String, strOwner As String, strTableID As String) As clRowData
        Dim oRow As New clRowData(TableMap(strTableID))
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding

        If oSettings.KeepMainIDs AndAlso strTableID.IsAnyOf("50", "10", "20", "B0") Then
            Dim rId As clRowIdentifier = clRowIdentifier.DeSerializeWebFullID(strKey)
            If rId IsNot Nothing Then
                oRow.Key = rId.Key
            Else
                oRow.Key = strKey
            End If
        Else
            If strTableID = "10" Then
                If IsNotEmpty(oSettings.CustomerPattern) Then
                    ' The middleware version check decides between the middleware counter and the
                    ' local clCounter.
                    If mdEService.CheckMWVersion("1.0.6010") Then
                        oRow.Key = mdEService.GetCounterValueFromMiddleware(strOwner, strTableID, oSettings.CustomerPattern)
                    Else
                        oRow.Key = clCounter.NextCounter(oSettings.DataBlock, oSettings.CustomerPattern, strTableID, strOwner)
                    End If
                Else
                    oRow.Key = oSettings.DataBlock.GetDefaultKey(strTableID)
                End If
            ElseIf strTableID = "50" Then
                If IsNotEmpty(oSettings.CarerPattern) Then
                    If mdEService.CheckMWVersion("1.0.6010") Then
                        oRow.Key = mdEService.GetCounterValueFromMiddleware(strOwner, strTableID, oSettings.CarerPattern)
                    Else
                        oRow.Key = clCounter.NextCounter(oSettings.DataBlock, oSettings.CarerPattern, strTableID, strOwner)
                    End If
                Else
                    oRow.Key = oSettings.DataBlock.GetDefaultKey(strTableID)
                End If
            ElseIf strTableID = "20" Then
                If IsNotEmpty(oSettings.ContractPattern) Then
                    If mdEService.CheckMWVersion("1.0.6010") Then
                        oRow.Key = mdEService.GetCounterValueFromMiddleware(Settings.UID, strTableID, oSettings.ContractPattern)
                    Else
                        oRow.Key = clCounter.NextCounter(oSettings.DataBlock, oSettings.ContractPattern, strTableID, strOwner)
                    End If
                Else
                    oRow.Key = oSettings.DataBlock.GetDefaultKey(strTableID, strOwner)
                End If
            End If
        End If
        ' Any table not handled above, or any counter that gave an empty key, falls back to the
        ' table's own counter.
        If IsEmpty(oRow.Key) Then oRow.Key = TableMap(strTableID).GetCounterValue(oSettings.DataBlock)
        oRow.Owner = strOwner

        Return oRow
    End Function

    ''' <summary>
    ''' Returns the row identifier, or Nothing when required fields are missing. A row skipped for
    ''' being older still returns its identifier and still runs ImportSubObjectsAfter.
    ''' </summary>
    Public Function Import(oSettings As clOpenDataSettings, strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing) As clRowIdentifier
        SetTableIDForImport(riTarget)
        If IsEmpty(Me.Key) Then Throw New clOpenDataExternalException("Key is empty")
        If Me.Key.Length < 5 Then Throw New clOpenDataExternalException("Key " & Me.Key & " is too short")
        If Me.Key.Length > 50 Then Throw New clOpenDataExternalException("Key " & Me.Key & " is too long")
        ' Examples: "ab12" fails as too short (4 characters), and "abc 123" fails this pattern
        ' because of the space.
        If Not Me.Key.Match("^[a-zA-Z0-9_+-]+$").Success Then Throw New clOpenDataExternalException("Key " & Me.Key & " has unallowed chars")
        ImportSubObjectsBefore(oSettings, strOpendataUser)
        ' GetOwner throws for owner types it does not handle, which aborts the import after
        ' ImportSubObjectsBefore has already run.
        Dim oTargetIdentifier As clRowIdentifier = GetIdentifierForOpenDataReference(oSettings, Me.Key, Me.TableID, GetOwner(oSettings, riTarget))
        Dim oRow As clRowData
        If oTargetIdentifier Is Nothing Then
            oRow = GetRowForAddingForKey(oSettings, Me.Key, GetOwner(oSettings, riTarget), Me.TableID)
        Else
            oRow = oSettings.DataBlock.QueryRow(oTargetIdentifier)
        End If
        If Not mdModified.HasValue Then Throw New clOpenDataExternalException("missing modified field for " & oRow.Table.Entity & " " & Me.Key)
        ' Writes only when the stored row is not newer, the row is new, or ForceImport is set. A
        ' Nothing stored date makes the comparison Nothing, which If treats as False. Example:
        ' stored day 5 against incoming day 4 leaves the row untouched.
        If oRow.Modified <= Modified OrElse oRow.Status = clRowData.enRowStatus.enPreparedForAdding OrElse oSettings.ForceImport Then
            For Each oField In Me.GetFields(oSettings, riTarget)
                ' On an existing row the ext id field keeps a stored non-empty value; a differing
                ' incoming value is dropped rather than overwriting it.
                If oRow.Status = clRowData.enRowStatus.enReady AndAlso oField.FieldID = oRow.Table.ExtIDField.FieldID Then
                    'oField must not be different from existing one
                    Dim oFieldDataRow = oRow.FieldData(oField.Field)
                    If Not oFieldDataRow.Empty Then
                        oFieldDataRow = oRow.FieldData(oField.Field)
                        If oFieldDataRow.ValueString <> oField.ValueString Then
                            Continue For
                        End If
                    End If
                End If
                oRow.SetFieldData(oField)
            Next
            SetReferences(oSettings, oRow, riTarget, strOpendataUser)
            CheckReferences(oSettings, oRow, riTarget)
            ' Returns before saving, so neither the row nor ImportSubObjectsAfter runs.
            If Not CheckRowForRequiredFields(oRow, oSettings.MetaInfo) Then
                Return Nothing
            End If
            EditImportRow(oRow, oSettings)

            ' New rows are added only when an OpenData user is given; otherwise they go through
            ' oRow.Save. With a key the relation is created before adding; without one it is
            ' created after AddNewData instead.
            If oRow.Status = clRowData.enRowStatus.enPreparedForAdding AndAlso IsNotEmpty(strOpendataUser) Then
                Dim oRelation As clInterfaceRelation = Nothing
                If IsNotEmpty(oRow.Key) Then
                    oRelation = clInterfaceRelation.SetRelation(oSettings.DataBlock, oRow.Identifier, "OpenData", oSettings.OpendataOwner, Me.Key)
                End If
                clDataEngine.AddNewData(oSettings.DataBlock, oRow, strOpendataUser)
                If oRelation Is Nothing Then
                    oRelation = clInterfaceRelation.SetRelation(oSettings.DataBlock, oRow.Identifier, "OpenData", oSettings.OpendataOwner, Me.Key)
                End If
                oRelation.Imported = Date.Now
                oRelation.Save()
            Else
                oRow.Save(oSettings.DataBlock)
                Dim oRelation As clInterfaceRelation = clInterfaceRelation.GetRelationForExtId(oSettings.DataBlock, Me.Key, "OpenData", oSettings.OpendataOwner, oRow.TableID)
                'Case: we did not add a row to the datablock but remembered an empty row
                If oRelation IsNot Nothing AndAlso oRow.Identifier.Equals(oRelation.Target) Then
                    oRelation.Imported = Date.Now
                    oRelation.Save()
                End If
            End If
        End If

        ' Runs for written and skipped rows alike, with this row's identifier as the target.
        ImportSubObjectsAfter(oSettings, strOpendataUser, oRow.Identifier)

        Return oRow.Identifier
    End Function

    Protected Overridable Sub CheckReferences(oSettings As clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing)
        ''' Do nothing, because a subclass my want to overwrite.
        If oSettings.CheckReferences Then
        End If
    End Sub

    ''' <summary>
    ''' Import hook that runs after the fields are written and before CheckReferences and the
    ''' required-field check; the base does nothing.
    ''' </summary>
    Protected Overridable Sub SetReferences(oSettings As clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)

    End Sub

    ''' <summary>
    ''' Runs after the key checks and before this object's row is resolved; the base does nothing.
    ''' </summary>
    Protected Overridable Sub ImportSubObjectsBefore(oSettings As clOpenDataSettings, strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing)

    End Sub

    ''' <summary>
    ''' Runs last, with the resulting row identifier; the base does nothing.
    ''' </summary>
    Protected Overridable Sub ImportSubObjectsAfter(oSettings As clOpenDataSettings, strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing)

    End Sub

    ''' <summary>
    ''' Tables of type enOwnerVertrieb take their default owner; enOwnerProdukt tables take the
    ''' target's owner only when the target table is enOwnerProdukt as well. Every other case
    ''' throws, a Produkt table without a target included.
    ''' </summary>
    Protected Overridable Function GetOwner(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As String
        If TableMap(Me.TableID).OwnerType = enOwnerType.enOwnerVertrieb Then
            Return TableMap(Me.TableID).DefaultOwner()
        ElseIf TableMap(Me.TableID).OwnerType = enOwnerType.enOwnerProdukt AndAlso riTarget IsNot Nothing AndAlso riTarget.Table.OwnerType = enOwnerType.enOwnerProdukt Then
            Return riTarget.Owner
        Else
            Throw New NotImplementedException()
        End If
    End Function

    ''' <summary>
    ''' Lets the setting's optional script change the raw row before the properties read it.
    ''' </summary>
    Protected Sub EditExportRow(oRow As clRowData, oSettings As clOpenDataSettings)
        Dim oScript As BaseOpenDataManipulator = GetScript(oSettings)
        If oScript IsNot Nothing Then
            oScript.EditExportRow(oRow, oSettings)
        End If
    End Sub

    ''' <summary>
    ''' Runs after references and the required-field check and before saving.
    ''' </summary>
    Protected Overridable Sub EditImportRow(oRow As clRowData, oSettings As clOpenDataSettings)
        Dim oScript As BaseOpenDataManipulator = GetScript(oSettings)
        If oScript IsNot Nothing Then
            oScript.EditImportRow(oRow, oSettings)
        End If
    End Sub

    ''' <summary>
    ''' Looks for a script named "Codebase_OpenData_Manipulator_" plus SettingName in the xtbl.AT
    ''' table under that table's default owner, and loads it through the id "62/" plus that name.
    ''' Example: SettingName "Shop" gives "62/Codebase_OpenData_Manipulator_Shop". The lookup query
    ''' runs again on every call.
    ''' </summary>
    Private Function GetScript(oSettings As clOpenDataSettings) As BaseOpenDataManipulator
        Dim strScriptCodeName = "Codebase_OpenData_Manipulator_" & oSettings.SettingName
        Dim query = New clSQLQueryNew(xtbl.AT.Table, enSqlFlags.None)
        query.Fields.Add(New clSQLQueryNew.clGroupFunctionField("62000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
        query.Where.AddSimplePart("62000", strScriptCodeName)
        query.Where.AddSimplePart("62999", xtbl.AT.Table.DefaultOwner())

        ' The count query is read as a boolean; only when it is true is the script instance loaded
        ' and cast.
        If oSettings.DataBlock.GetDataEngine.GetBoolFromQuery(query) Then
            Return CType(ScriptManager.GetScriptInstance(oSettings.DataBlock, "62/" & strScriptCodeName), BaseOpenDataManipulator)
        End If
        Return Nothing
    End Function

End Class
