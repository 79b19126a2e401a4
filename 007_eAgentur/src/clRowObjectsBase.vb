' Maps the properties of derived classes onto one table row, held in Row, by reflection over their
' FieldID, FieldIDs and FieldJoin attributes. Each constructor obtains a row, runs SetDefaults,
' then FillObject copies matching row values into properties, then AfterFill runs; the blank
' constructors skip the last two. FillRowFromProperties copies property values back into Row and
' is the first step of Save, SaveBulk, Delete and DeleteBulk. Save assigns owner and key, writes
' the row under a lock on DataBlock, reloads it and refills the properties. The nested descriptor
' and GetPropertyDescriptorCollection expose extra table fields to data binding.
Imports System.ComponentModel
Imports System.Reflection

Public MustInherit Class clRowObjectsBase
    Inherits clManagedClass
    Implements IDisposable

    Private Shared gmBrowsableAttributesList As Attribute() = {New BrowsableAttribute(True)}

    <Xml.Serialization.XmlIgnore()>
    Public Overridable ReadOnly Property TableID As String
        Get
            ' Resolved on first use from the TableID attribute of the runtime type, searching base
            ' classes too, and cached in mstrTableID. Exactly one attribute is needed; none,
            ' several, or an empty ID all end in the exception. Derived classes may override
            ' instead.
            If String.IsNullOrEmpty(mstrTableID) Then
                Dim arrAttrib() = Me.GetType().GetCustomAttributes(GetType(TableID), True)
                If arrAttrib.Length = 1 Then mstrTableID = DirectCast(arrAttrib(0), TableID).ID
                If String.IsNullOrEmpty(mstrTableID) Then
                    Throw New mimevel.common.Exceptions.MimevelException("TableID must be overriden or Attribute TableID must be set")
                End If
            End If
            Return mstrTableID
        End Get
    End Property

    ''' <summary>
    ''' Uncached variant for a type without an instance; unlike TableID, it throws only when the
    ''' attribute count is not one and returns an empty ID unchanged.
    ''' </summary>
    Public Shared Function GetTableID(Typ As Type) As String
        Dim arrAttrib() = Typ.GetCustomAttributes(GetType(TableID), True)
        Dim strTableID As String
        If arrAttrib.Length = 1 Then
            strTableID = DirectCast(arrAttrib(0), TableID).ID
        Else
            Throw New mimevel.common.Exceptions.MimevelException("TableID must be overriden or Attribute TableID must be set")
        End If
        Return strTableID
    End Function

    <Xml.Serialization.XmlIgnore()>
    <mdColumnStyle.NoColumn()>
    Public ReadOnly Property Table() As mdFieldmap.TableMap.Entry
        Get
            ' Depends on TableID, so it throws the same way when no table ID can be resolved.
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property

    <Xml.Serialization.XmlIgnore()>
    <mdColumnStyle.NoColumn()>
    Public Overridable Property Key() As String
        Get
            ' Key, Owner and Identifier read straight from Row, so they reflect the row, not any
            ' property edits not yet written back by FillRowFromProperties.
            Return Row.Key
        End Get
        Set(ByVal value As String)
            Row.Key = value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()>
    <mdColumnStyle.NoColumn()>
    Public Overridable Property Owner As String
        Get
            Return Row.Owner
        End Get
        Set(ByVal value As String)
            Row.Owner = value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()>
    <mdColumnStyle.NoColumn()>
    Public ReadOnly Property Identifier() As clRowIdentifier
        Get
            Return Row.Identifier
        End Get
    End Property

    <Xml.Serialization.XmlIgnore()>
    Public Row As clRowData             ' all "properties" are linked to this row
    ''' <summary>
    ''' Only the single-FieldID branch of the parameterless FillObject honours this flag, and the
    ''' field must still be in this table's field map.
    ''' </summary>
    Friend FillAdditionalTables As Boolean = False  ' fill additional tables too?
    ''' <summary>
    ''' Passed to DataBlock.GetRow on every reload and decides in FillObject whether a calculated
    ''' field missing from the row is computed or skipped with a warning.
    ''' </summary>
    Friend FillCalculatedFields As Boolean = False
    Private mstrTableID As String = ""

    ' this constructor is to be used whenever you already have a clRowData object
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock)
        ' The object keeps the clone, not oRow itself. SetDefaults runs before FillObject so row
        ' values override defaults, and AfterFill sees the filled properties.
        Row = oRow.Clone
        SetDefaults()
        FillObject()
        AfterFill()
    End Sub

    ' this constructor is to be used whenever you already have a clRowIdentifier object
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oID As clRowIdentifier)
        MyBase.New(oDataBlock)
        ' Field initializers have run by now, so FillCalculatedFields is False here unless set
        ' otherwise.
        Row = DataBlock.GetRow(oID, True, FillCalculatedFields).Clone
        SetDefaults()
        ' An identifier without a key leaves the properties at their SetDefaults values; AfterFill
        ' still runs.
        If oID.Key IsNot Nothing Then FillObject()
        AfterFill()
    End Sub

    ' This constructor is used whenever the object is being instantiated as
    ' a "blank" object, e.g. to be filled with data and then saved back to
    ' the database.
    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        ' No FillObject here. The PreparedForAdding status later tells Save to consider an
        ' auto-counter key and tells Delete to skip the database.
        Row = New clRowData(Me.Table)
        SetDefaults()
        Row.Status = clRowData.enRowStatus.enPreparedForAdding
    End Sub

    ''' <summary>
    ''' No DataBlock is given, so SetDataBlock or a Save or Delete overload taking a DataBlock must
    ''' supply one before the lock in Save or before Delete.
    ''' </summary>
    Public Sub New()
        Row = New clRowData(Me.Table)
        SetDefaults()
        Row.Status = clRowData.enRowStatus.enPreparedForAdding
    End Sub

    Public Overridable Sub SetDefaults()

    End Sub

    Public Overridable Sub AfterFill()

    End Sub

    ' this Method is to be used whenever you replace the DataBlock
    Public Sub SetDataBlock(ByVal oDataBlock As clDataBlock)
        Me.DataBlock = oDataBlock
    End Sub

    ' This method will take the ordinary Fields() of its class and read them from
    ' the internal row. (There are several constructors).
    Protected Sub FillObject()
        ' Gather all Members of the inheriting class which are Properties.
        ' Then check for which of these Properties a FieldId attribute is being
        ' set and if the FieldId matches this class's TableID.
        ' If so, fill the Property with the value as contained in the row
        ' Go through all Properties
        For Each oPropInfo In Me.GetType().GetProperties
            ' Go through all Attributes of the Property
            For Each oAttr As Attribute In oPropInfo.GetCustomAttributes(False)
                ' Get the FieldID attribute of the property if it has one
                If TypeOf oAttr Is FieldID Then
                    ' with FillAdditionalTables, fields of all tables are filled
                    Dim oField As FieldID = DirectCast(oAttr, FieldID)
                    ' A property is filled only if its attribute allows reading, its field ID
                    ' starts with this TableID (or FillAdditionalTables is set), and the field is
                    ' in this table's map. With TableID "AB", a field "AB012" passes the prefix
                    ' test.
                    If (oField.CanGet AndAlso
                            (oField.GetID.StartsWith(Me.TableID) OrElse FillAdditionalTables) AndAlso
                            Me.Table.FieldMap.ContainsKey(oField.GetID)) Then
                        ' Skips, with a warning, a field absent from a partial row unless it is
                        ' calculated, a DataBlock exists and FillCalculatedFields is set; in that
                        ' case GetFieldData gets the DataBlock to produce the value. A skipped
                        ' property keeps its current value.
                        If Not Row.ContainsField(oField.GetID) AndAlso (mdGlobals.FieldMap.Item(oField.GetID).IsCalculatedField = False OrElse DataBlock Is Nothing OrElse FillCalculatedFields = False) Then
                            mdTracer.Trace("TraceWarn", "FillObject: FieldID" & oField.GetID & " does not exist in partially filled row", "")
                        Else
                            Dim oFieldData = GetFieldData(oField.GetID, DataBlock)
                            SetProperty(oPropInfo, oFieldData, oField.DefaultValue)
                        End If
                    End If
                ElseIf TypeOf oAttr Is FieldIDs Then
                    Dim oField As FieldID

                    ' Of several FieldID entries, only the one for this TableID is used; unlike
                    ' the single FieldID branch, no default value is passed and
                    ' FillAdditionalTables is ignored.
                    oField = DirectCast(oAttr, FieldIDs).GetAttribute(TableID)
                    If oField IsNot Nothing AndAlso oField.CanGet AndAlso oField.GetID.StartsWith(Me.TableID) AndAlso Me.Table.FieldMap.ContainsKey(oField.GetID) Then
                        If Not Row.ContainsField(oField.GetID) AndAlso (mdGlobals.FieldMap.Item(oField.GetID).IsCalculatedField = False OrElse DataBlock Is Nothing OrElse FillCalculatedFields = False) Then
                            mdTracer.Trace("TraceWarn", "FillObject: FieldID" & oField.GetID & " does not exist in partially filled row", "")
                        Else
                            Dim oFieldData = GetFieldData(oField.GetID, DataBlock)
                            SetProperty(oPropInfo, oFieldData)
                        End If
                    End If
                ElseIf TypeOf oAttr Is FieldJoin Then
                    Dim oField = DirectCast(oAttr, FieldJoin)
                    ' A join fills a clRowIdentifier property only when both the key field and the
                    ' owner field belong to this table, the key field ID ends with the joined
                    ' table's ID, and that table is known to the global table map.
                    If oField IsNot Nothing AndAlso
                            oField.CanGet AndAlso
                            oField.GetID.StartsWith(Me.TableID) AndAlso
                            oField.GetOwnerID.StartsWith(Me.TableID) AndAlso
                            oField.GetID.EndsWith(oField.GetTableID) AndAlso
                            Me.Table.FieldMap.ContainsKey(oField.GetID) AndAlso
                            Me.Table.FieldMap.ContainsKey(oField.GetOwnerID) AndAlso
                            mdGlobals.TableMap.ContainsKey(oField.GetTableID) AndAlso
                            oPropInfo.PropertyType Is GetType(clRowIdentifier) Then
                        ' Both join fields must be in the row; unlike the FieldID branches there
                        ' is no fallback for calculated fields.
                        If Not Row.ContainsField(oField.GetID) Then
                            mdTracer.Trace("TraceWarn", "FillObject: FieldID (clRowIdentifier)" & oField.GetID & " does not exist in partially filled row", "")
                        Else
                            Dim oFieldData As clRowData.clFieldData = GetFieldData(oField.GetID, DataBlock)
                            If Not Row.ContainsField(oField.GetOwnerID) Then
                                mdTracer.Trace("TraceWarn", "FillObject: FieldID (clRowIdentifier)" & oField.GetOwnerID & " does not exist in partially filled row", "")
                            Else
                                Dim oOwnerData As clRowData.clFieldData = GetFieldData(oField.GetOwnerID, DataBlock)
                                ' The identifier combines the key field value, the owner field
                                ' value and the joined table ID.
                                Dim objNewRowIdentifierValue As New clRowIdentifier(DirectCast(oFieldData.ValueString, String), DirectCast(oOwnerData.ValueString, String), oField.GetTableID)
                                'fill clRowIdentifier property for ID and Owner
                                oPropInfo.SetValue(Me, objNewRowIdentifierValue, Nothing)
                            End If
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Replaces Row with a clone of oRow. For a partial row only the properties mapped to fields
    ''' that the row contains are refreshed, so properties of absent fields keep their current
    ''' values.
    ''' </summary>
    Public Sub FillObject(ByVal oRow As clRowData)
        ' When using this method to assign a new row to an existing, already
        ' filled object, account for partially filled rows, i.e. rows which
        ' only contain some of the fields of the "full" row.
        Me.Row = oRow.Clone
        If (oRow.FillStyle = clRowData.enRowFillStyle.enPartial) Then
            ' row is not full, so we have to fill the property values individually
            For Each oFieldData In oRow.ToFieldDataArray
                FillObject(oFieldData)
            Next
            Exit Sub
        Else
            FillObject()
        End If
    End Sub


    ' This method is similar to the other FillMethod but is filling the object
    ' to the extent possible with only one field instead of an entire Row.
    ' Private so it can only be called from within the class.
    Private Sub FillObject(ByVal oField As clRowData.clFieldData)
        ' Gather all Members of the inheriting class which are Properties.
        ' Then check for which of these Properties a FieldId attribute is being
        ' set and if the FieldId matches this class's TableID and the given field.
        ' If so, fill the Property with the value of the given field
        For Each oPropInfo In Me.GetType().GetProperties
            ' Go through all Attributes of the Property
            For Each oAttr As Attribute In oPropInfo.GetCustomAttributes(False)
                ' Get the FieldID attribute of the property if it has one
                If TypeOf oAttr Is FieldID Then
                    ' Matches on the exact field ID; FillAdditionalTables plays no part in this
                    ' single-field variant.
                    Dim oNote As FieldID = DirectCast(oAttr, FieldID)
                    If oNote.CanGet AndAlso
                            oNote.GetID.StartsWith(Me.TableID) AndAlso
                            oField.FieldID = oNote.GetID Then
                        SetProperty(oPropInfo, oField, oNote.DefaultValue)
                    End If
                ElseIf TypeOf oAttr Is FieldIDs Then
                    ' Every contained FieldID is checked, not only the one for this TableID, but
                    ' the prefix test still limits matches to this table.
                    For Each oNote In DirectCast(oAttr, FieldIDs).GetAttributes()
                        If oNote IsNot Nothing AndAlso oNote.CanGet AndAlso oNote.GetID.StartsWith(Me.TableID) AndAlso oField.FieldID = oNote.GetID Then
                            SetProperty(oPropInfo, oField)
                        End If
                    Next
                ElseIf TypeOf oAttr Is FieldJoin Then
                    Dim oNote = DirectCast(oAttr, FieldJoin)
                    ' Looser than the row-wide check: either join field may belong to this table.
                    ' The identifier is rebuilt whatever field was given.
                    If oNote.CanGet AndAlso
                            oNote.GetID.EndsWith(oNote.GetTableID) AndAlso
                            (oNote.GetID.StartsWith(Me.TableID) OrElse
                            oNote.GetOwnerID.StartsWith(Me.TableID)) Then
                        If oPropInfo.PropertyType Is GetType(clRowIdentifier) Then
                            'create clRowIdentifier
                            Dim oIDField As clRowData.clFieldData = If(oField.FieldID = oNote.GetID, oField, GetFieldData(oNote.GetID, DataBlock))
                            ' The given field replaces whichever half of the join it matches; the
                            ' other half is read from Row.
                            Dim oOwnerField As clRowData.clFieldData = If(oField.FieldID = oNote.GetOwnerID, oField, GetFieldData(oNote.GetOwnerID, DataBlock))
                            Dim objNewRowIdentifierValue As New clRowIdentifier(DirectCast(oIDField.ValueString, String), DirectCast(oOwnerField.ValueString, String), oNote.GetTableID)
                            'fill clRowIdentifier property for ID
                            oPropInfo.SetValue(Me, objNewRowIdentifierValue, Nothing)
                        End If

                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Picks the typed accessor of the field data from the property type. Other Nullable(Of T)
    ''' types use the raw Value when it is not Nothing, converting enums with Enum.ToObject, so a
    ''' stored 2 becomes the enum member with value 2. A Nothing value for such a type falls through
    ''' to the last branch.
    ''' </summary>
    Private Sub SetProperty(ByVal oProp As PropertyInfo, ByVal oFieldData As clRowData.clFieldData, Optional ByVal def As Object = Nothing)
        Dim oPropValue As Object = Nothing

        ' the def parameter contains the default value of a FieldID

        If oProp.PropertyType.Equals(GetType(String)) Then
            oPropValue = oFieldData.ValueStringNullable
        ElseIf oProp.PropertyType.Equals(GetType(Boolean?)) Then
            oPropValue = oFieldData.ValueBooleanNullable
        ElseIf oProp.PropertyType.Equals(GetType(Boolean)) Then
            oPropValue = oFieldData.ValueBoolean
        ElseIf oProp.PropertyType.Equals(GetType(DateTime?)) Then
            oPropValue = oFieldData.ValueDateNullable
        ElseIf oProp.PropertyType.Equals(GetType(System.DateTime)) Then
            oPropValue = oFieldData.ValueDate
        ElseIf oProp.PropertyType.Equals(GetType(Int32?)) Then
            oPropValue = oFieldData.ValueIntegerNullable
        ElseIf oProp.PropertyType.Equals(GetType(Int32)) Then
            oPropValue = oFieldData.ValueInteger
        ElseIf oProp.PropertyType.Equals(GetType(Decimal)) Then
            oPropValue = oFieldData.ValueDecimal
        ElseIf oProp.PropertyType.Equals(GetType(Decimal?)) Then
            oPropValue = oFieldData.ValueDecimalNullable
        ElseIf oProp.PropertyType.Equals(GetType(System.Double?)) Then
            oPropValue = oFieldData.ValueDoubleNullable
        ElseIf oProp.PropertyType.Equals(GetType(System.Double)) Then
            oPropValue = oFieldData.ValueDouble
        ElseIf oProp.PropertyType.IsGenericType AndAlso oProp.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) AndAlso oFieldData.Value IsNot Nothing Then
            'Remark: complex nullable types like enum require special treatment
            Dim t As Type = Nullable.GetUnderlyingType(oProp.PropertyType)
            If t.IsEnum Then
                oPropValue = [Enum].ToObject(t, oFieldData.Value)
            Else
                oPropValue = oFieldData.Value
            End If
        Else
            oPropValue = oFieldData.Value
        End If
        ' The default replaces only a Nothing result, never a real value such as an empty string.
        If def IsNot Nothing AndAlso oPropValue Is Nothing Then
            oPropValue = def
        End If
        ' Only the attribute's CanGet is checked earlier, so a property without a setter or with a
        ' mismatching value type makes SetValue throw.
        oProp.SetValue(Me, oPropValue, Nothing)

    End Sub


    <Obsolete("use FillRowFromProperties instead")>
    Public Sub FillRow()
        ' Kept as a wrapper; both names do the same work.
        FillRowFromProperties()
    End Sub

    Public Sub FillRowFromProperties()
        ' Gather all Members of the inheriting class which are Properties.
        ' Then check for which of these Properties a FieldId attribute is being
        ' set and if the FieldId matches this class's TableID.
        '
        ' Go through all Properties
        For Each oPropInfo In Me.GetType().GetProperties()
            ' Go through all Attributes of the Property
            For Each oAttr As Attribute In oPropInfo.GetCustomAttributes(False)
                ' Get the FieldID attribute of the property if it has one
                If TypeOf oAttr Is FieldID Then
                    Dim oNote As FieldID = DirectCast(oAttr, FieldID)
                    ' Reverse of FillObject: each attribute decides for itself through
                    ' SetRowDataFromProperty whether and where the property value is written.
                    SetRowDataFromProperty(oPropInfo, oNote)
                ElseIf TypeOf oAttr Is FieldIDs Then
                    For Each oNote In DirectCast(oAttr, FieldIDs).GetAttributes()
                        SetRowDataFromProperty(oPropInfo, oNote)
                    Next
                ElseIf TypeOf oAttr Is FieldJoin Then
                    Dim oNote = DirectCast(oAttr, FieldJoin)
                    ' The property may hold a clRowIdentifier or a whole row object, whose
                    ' Identifier is used. Nothing clears only the key column; otherwise key and
                    ' owner columns are both written.
                    If oNote.CanSet AndAlso oNote.SetID.StartsWith(Me.TableID) Then
                        Dim oID As Object = oPropInfo.GetValue(Me, Nothing)
                        If oID Is Nothing Then
                            Row.SetFieldData(oNote.SetID, Nothing, False)
                        Else
                            If TypeOf oID Is clRowObjectsBase Then
                                oID = DirectCast(oID, clRowObjectsBase).Identifier
                            End If
                            Row.SetFieldData(oNote.SetID, DirectCast(oID, clRowIdentifier).Key, False)
                            'immer werden beide Spalten geschrieben (bei Vererbung z.B. verrechnungab)
                            Row.SetFieldData(oNote.SetOwnerID, DirectCast(oID, clRowIdentifier).Owner, False)
                        End If
                    End If
                End If
            Next

        Next

        ' Sticky flag: once the row was prepared for adding it stays marked as new, and Save
        ' carries it across the reload.
        Row.WasNewRow = Row.WasNewRow OrElse Row.Status = clRowData.enRowStatus.enPreparedForAdding

    End Sub

    Private Sub SetRowDataFromProperty(ByVal oProp As PropertyInfo, ByVal oNote As FieldID)
        ' Writes only for settable attributes whose SetID lies in this table. A mapping to a field
        ' missing from the field map is logged unless the property is marked Obsolete, which
        ' silences the error.
        If oNote IsNot Nothing AndAlso oNote.CanSet AndAlso oNote.SetID.StartsWith(Me.TableID) Then
            If Table.FieldMap.ContainsKey(oNote.SetID) Then
                Row.SetFieldData(New clRowData.clFieldData(Table.FieldMap.Item(oNote.SetID), oProp.GetValue(Me, Nothing)))
            Else
                If oProp.GetCustomAttributes(GetType(ObsoleteAttribute), False).Length <= 0 Then
                    mdLogger.LogError("clRowObjectsBase", "Field " & oNote.SetID & " does not exist but property " & oProp.Name & " on type " & Me.GetType.Name & " is not marked obsolete", Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Items are either ready field data or arrays of field ID and value; anything else is ignored.
    ''' SetField also refreshes the matching property, which matters because Save first copies
    ''' properties into the row and would otherwise overwrite these fields.
    ''' </summary>
    Public Overridable Function Save(arrAdditionalFields As System.Collections.IEnumerable) As String

        If arrAdditionalFields IsNot Nothing Then
            For Each oField In arrAdditionalFields
                If TypeOf oField Is clRowData.clFieldData Then
                    SetField(CType(oField, clRowData.clFieldData))
                ElseIf IsArray(oField) Then
                    Dim arrField = DirectCast(oField, System.Collections.IList)
                    SetField(MakeText(arrField(0)), arrField(1))
                End If
            Next
        End If

        ' Resolves to the parameterless Save, so the current DataBlock, no user name and no save
        ' session are used.
        Save()
        Return Me.Key
    End Function

    Public Overridable Function Save(ByVal oDataBlock As clDataBlock) As String
        ' this overload is usually used to set an existing object's DataBlock
        ' and save it to the DB
        Me.DataBlock = oDataBlock
        ' The DataBlock is replaced before saving, unlike the Friend overload, which ignores
        ' Nothing.
        Return Save()
    End Function

    Public Overridable Sub Delete(ByVal oDataBlock As clDataBlock)
        ' The DataBlock is replaced permanently, not just for this call.
        Me.DataBlock = oDataBlock
        Delete()
    End Sub

    Public Overridable Function Save() As String
        ' Three arguments select the Friend overload, which keeps the current DataBlock because
        ' the first argument is Nothing and then calls the overload with user name and session.
        Return Save(Nothing, Nothing, Nothing)
    End Function

    Public Overridable Function Save(Optional ByVal strUserName As String = Nothing) As String
        ' Two arguments select the overload taking user name and save session.
        Return Save(strUserName, Nothing)
    End Function

    Friend Overridable Function Save(oDataBlock As clDataBlock, Optional ByVal strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        If oDataBlock IsNot Nothing Then Me.DataBlock = oDataBlock
        Return Save(strUserName, oSaveSession)
    End Function

    Public Overridable Function Save(Optional ByVal strUserName As String = Nothing, Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        ' Properties are pushed into the row first, so the saved data is what the properties hold,
        ' not earlier direct row edits to mapped fields.
        FillRowFromProperties()

        ' An empty owner is replaced by the table default except for the two owner types named
        ' here, whose rows keep the empty owner.
        If String.IsNullOrEmpty(Row.Owner) AndAlso Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandator Then
            Row.Owner = Table.DefaultOwner()
        End If

        ' A session already rooted at another record cannot be used to save this one.
        If oSaveSession IsNot Nothing AndAlso oSaveSession.RootObject IsNot Nothing AndAlso oSaveSession.RootObject <> Row.Identifier Then
            Throw New mimevel.common.Exceptions.MimevelException("Das Rootobjekt der Savesession entspricht nicht dem aktuellen Datensatz")
        End If

        ' Serializes key assignment and saving among callers sharing this DataBlock; DataBlock
        ' must not be Nothing.
        SyncLock DataBlock
            If Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
                ' A new row with an auto-counter key gets a generated key when its key is empty or
                ' already taken. Any other status is reset to Ready before saving.
                If Row.Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP AndAlso (String.IsNullOrEmpty(Row.Key) OrElse DataBlock.GetDataEngine.CheckIDExists(Row)) Then
                    Row.SetAutoCounterKey(Row.Table, DataBlock)
                End If
            Else
                Row.Status = clRowData.enRowStatus.enReady
            End If

            ' The first save within a session makes this row its root, so later saves in that
            ' session must belong to the same record.
            If oSaveSession IsNot Nothing AndAlso oSaveSession.RootObject Is Nothing Then
                oSaveSession.RootObject = Row.Identifier
            End If

            ' Without a session, a fresh one rooted at this row is used for this save.
            Row.Save(DataBlock, If(oSaveSession Is Nothing, New clDataBlock.clSaveSession(Row.Identifier), oSaveSession), strUserName)
            Dim wasnewrow As Boolean = Row.WasNewRow
            ' The stored row replaces the local one, and WasNewRow is copied across so callers can
            ' still tell that the save was an insert.
            Row = DataBlock.GetRow(Row, True, FillCalculatedFields).Clone
            Row.WasNewRow = wasnewrow
        End SyncLock

        ' Runs outside the lock and refreshes properties with stored values such as a generated
        ' key.
        FillObject()

        Return Me.Key
    End Function

    ''' <summary>
    ''' Prepares the row like Save but leaves writing to the bulk saver. Key generation and locking
    ''' are not done here; the callback later swaps in the stored row and refills the properties.
    ''' </summary>
    Public Overridable Sub SaveBulk(oBulkSaver As clRowObjectsBulk)
        FillRowFromProperties()

        If String.IsNullOrEmpty(Row.Owner) AndAlso Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandator Then
            Row.Owner = Table.DefaultOwner()
        End If

        oBulkSaver.AddSave(Me, Sub(oRow)
                                   Me.Row = oRow.Clone
                                   FillObject()
                               End Sub)
    End Sub


    ''' <summary>
    ''' Rows still prepared for adding were never stored, so nothing is deleted for them; otherwise
    ''' deletion recurses through DeleteDataRecursive and the row is reloaded without refilling
    ''' properties.
    ''' </summary>
    Public Overridable Sub Delete()
        FillRowFromProperties()
        If Row.Status <> clRowData.enRowStatus.enPreparedForAdding Then
            clDataEngine.DeleteDataRecursive(DataBlock, Row, True, Nothing)
            Row = DataBlock.GetRow(Row, True, FillCalculatedFields).Clone
        End If
    End Sub

    ''' <summary>
    ''' The bulk saver's callback replaces Row but does not refill the properties.
    ''' </summary>
    Public Overridable Sub DeleteBulk(oBulkSaver As clRowObjectsBulk)
        FillRowFromProperties()

        oBulkSaver.AddDelete(Me, Sub(oRow)
                                     Me.Row = oRow.Clone
                                 End Sub)
    End Sub

    ''' <summary>
    ''' The field is looked up in the global field map; the optional DataBlock is handed to
    ''' Row.FieldData, as FillObject does when a calculated field may be needed.
    ''' </summary>
    Public Function GetFieldData(ByVal strFieldID As String, Optional ByVal oDataBlock As clDataBlock = Nothing) As clRowData.clFieldData
        ' return the clFieldData object for the given FieldID
        Dim oFieldInfo As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item(strFieldID)
        Return Row.FieldData(oFieldInfo, oDataBlock)
    End Function

    Public Function GetField(ByVal strFieldID As String, Optional ByVal oDataBlock As clDataBlock = Nothing) As Object
        ' return the Value of the clFieldData object for the given FieldID
        Return GetFieldData(strFieldID, oDataBlock).Value
    End Function

    Public Function FieldIsEmpty(ByVal strFieldID As String, Optional ByVal oDataBlock As clDataBlock = Nothing) As Boolean
        ' Emptiness is judged by mdTypes.IsBad on the raw value.
        Return mdTypes.IsBad(GetFieldData(strFieldID, oDataBlock).Value)
    End Function

    ''' <summary>
    ''' Public instance properties only. An unknown name makes GetProperty return Nothing, and the
    ''' call then fails with a NullReferenceException, whereas SetPropertyByName ignores unknown
    ''' names.
    ''' </summary>
    Public Function GetPropertyByName(ByVal strName As String) As Object
        ' return the Value of a Property with the given name
        Return Me.GetType().GetProperty(strName, Reflection.BindingFlags.Public Or
                Reflection.BindingFlags.Instance).GetValue(Me, Nothing)
    End Function

    Public Sub SetField(ByVal oData As clRowData.clFieldData)
        ' The row is updated first, then the properties mapped to this field, so both stay in
        ' step.
        Row.SetFieldData(oData)
        FillObject(oData)
    End Sub

    Public Sub SetField(ByVal strFieldID As String, ByVal value As Object)
        SetField(New clRowData.clFieldData(strFieldID, value))
    End Sub

    Public Sub SetPropertyByName(ByVal strName As String, ByVal value As Object)
        Dim oP As Reflection.PropertyInfo = Me.GetType().GetProperty(strName, Reflection.BindingFlags.Public Or
                Reflection.BindingFlags.Instance)
        If Not oP Is Nothing Then
            ' The value is wrapped in field data for the dummy table's key field, so SetProperty's
            ' type conversion applies; no default value is used.
            SetProperty(oP, New clRowData.clFieldData(mdFieldmap.DummyTable.KeyField, value))
        End If
    End Sub

    Public Sub ChangeID(ByVal strNewID As String)
        Dim oRow As clRowData = Row.Clone
        ' Only the key changes; owner and table are taken from the current row.
        Dim oIDNew As New clRowIdentifier(strNewID, oRow.Owner, oRow.Table)
        Dim oResult As clDataEngine.clDataChangeResult

        oResult = clDataEngine.ChangeRecordIDEx(DataBlock, oRow, oIDNew, Nothing)
        If oResult.ChangeResult = clDataEngine.enDataChangeResult.enDataChangeOK Then
            ' On success the object is reloaded under the new ID; on failure an error is shown and
            ' Row keeps the old key.
            Row = DataBlock.GetRow(oIDNew, True, FillCalculatedFields).Clone
            FillObject()
        Else
            mdTools.ShowError(mdGlobals._T("Der Primärschlüssel konnte aufgrund einer Inkonsistenz in der Datenbank nicht geändert werden.", Nothing) & vbCrLf &
                              oResult.ErrorMessage)
        End If
    End Sub


    Public Shared Function TryGetProperty(ByVal o As Type, ByVal strPropertyName As String) As PropertyInfo
        ' A real property of that name wins. Otherwise the name is looked up as a field, and the
        ' property carrying a matching single FieldID is searched, stopping at the first property
        ' that matches.
        Dim oProp As PropertyInfo = o.GetProperty(strPropertyName)
        Dim oFieldInfo As mdFieldmap.FieldMap.Entry
        If oProp Is Nothing Then
            oFieldInfo = mdGlobals.FieldMap.FieldLookup(strPropertyName)
            If oFieldInfo IsNot Nothing Then
                For Each oProperty As PropertyInfo In o.GetProperties()
                    For Each oAttr As Attribute In oProperty.GetCustomAttributes(False)
                        If TypeOf oAttr Is FieldID AndAlso oFieldInfo.FieldID = DirectCast(oAttr, FieldID).GetID Then
                            oProp = oProperty
                        End If
                    Next
                    If oProp IsNot Nothing Then Exit For
                Next
                ' A field whose ID has "5" as its third character, or any field of the
                ' master-detail row type, yields a row getter wrapper instead, even when a tagged
                ' property was found.
                If oFieldInfo.FieldID(2) = "5"c Then
                    Return New clRowDataGetterPropertyInfo(oFieldInfo)
                ElseIf o Is GetType(ucMultiRowControl.clMasterDetailRow) Then
                    Return New clRowDataGetterPropertyInfo(oFieldInfo)
                End If
            End If
        End If
        Return oProp
    End Function

    Public Function GetFieldFromProperty(ByVal strPropertyName As String) As mdFieldmap.FieldMap.Entry
        'kruder code...aber damit geht es...
        Dim oProp = TryGetProperty(Me.GetType(), strPropertyName)

        ' The first mapping attribute decides; the several-field forms resolve to the entry for
        ' this TableID. DataBlock's field map is used, so a DataBlock must be set.
        For Each oAttr In oProp.GetCustomAttributes(False)
            If oAttr.GetType() Is GetType(FieldIDs) OrElse oAttr.GetType() Is GetType(FieldIDsSetOnly) Then
                Return DataBlock.FieldMap.Item(DirectCast(oAttr, FieldIDs).GetAttribute(TableID).GetID)
            Else
                If oAttr.GetType() Is GetType(FieldID) OrElse oAttr.GetType() Is GetType(FieldIDSetOnly) Then
                    Return DataBlock.FieldMap.Item(DirectCast(oAttr, FieldID).GetID)
                End If
            End If
        Next
        ' Reached when the property has none of the four mapping attributes; the error is logged
        ' and Nothing returned.
        mdLogger.LogError("clRowObjectsBase", mdGlobals._T("Zum angegebenen Property wird kein Feld in dieser Klasse gefunden.", Nothing), Nothing)
        Return Nothing
    End Function

    Friend Function DMSBarcodeKey() As String
        ' Concatenates table ID, key, a plus sign and owner; table "AB", key "123" and owner "X"
        ' give "AB123+X".
        Return ($"{TableID}{Key}+{Owner}")
    End Function

    Public Function IsVerfied() As Boolean
        Return Row.IsVerfied()
    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Makes repeated Dispose calls do nothing after the first.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Drops the DataBlock and Row references and lets derived classes release their own
        ' objects through DisposeObjects.
        If Not Me.disposedValue Then
            If disposing Then
                DataBlock = Nothing
                Row = Nothing
                DisposeObjects()

            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Overridable Sub DisposeObjects()

    End Sub
#End Region

    ''' <summary>
    ''' Starts from the properties the attribute filter selects. For a type with a TableID
    ''' attribute, copies them into a writable collection, because the collection TypeDescriptor
    ''' returns is read-only, then adds a descriptor for each table field whose ID has "5" as its
    ''' third character, the same fields for which TryGetProperty returns a getter wrapper.
    ''' </summary>
    Friend Shared Function GetPropertyDescriptorCollection(ByVal oType As Type, ByVal gmBrowsableAttributesList As Attribute()) As PropertyDescriptorCollection
        Dim oType_as_type As System.Type = oType

        Dim pdc As PropertyDescriptorCollection = TypeDescriptor.GetProperties(oType_as_type, gmBrowsableAttributesList)

        Dim TDA As TableID = TryCast(oType_as_type.GetCustomAttribute(GetType(TableID)), TableID)

        If TDA IsNot Nothing Then
            Dim TableProps As PropertyDescriptor
            Dim modi As New PropertyDescriptorCollection(Nothing, False)
            For Each TableProps In pdc
                modi.Add(TableProps)
            Next
            pdc = modi
            For Each fi In mdGlobals.TableMap(TDA.ID).Fields
                If fi.FieldID(2) = "5"c Then
                    Dim oProp As New clRowDataGetterPropertyInfo(fi)
                    pdc.Add(New clPropertyInfoPropertyDescriptor(oProp))
                End If
            Next
        End If

        Return pdc
    End Function


    ''' <summary>
    ''' Adapts a row getter property to PropertyDescriptor so binding can read and write table
    ''' fields that have no class property; get, set, type and writability are forwarded to the
    ''' wrapped property.
    ''' </summary>
    Public Class clPropertyInfoPropertyDescriptor
        Inherits PropertyDescriptor

        Private moProp As clRowDataGetterPropertyInfo

        Friend Sub New(ByVal oProp As clRowDataGetterPropertyInfo)

            ' Name comes from the wrapped property; no attributes are attached.
            MyBase.New(oProp.Name, New Attribute() {})
            Me.moProp = oProp

        End Sub
        Public Overrides Function GetValue(component As Object) As Object
            Return moProp.GetValue(component)
        End Function

        Public Overrides Sub SetValue(component As Object, value As Object)
            moProp.SetValue(component, value)
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return moProp.DeclaringType
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return Not moProp.CanWrite
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return moProp.PropertyType
            End Get
        End Property

        ''' <summary>
        ''' Resetting is never offered, which keeps binding from calling ResetValue, since that
        ''' throws.
        ''' </summary>
        Public Overrides Function CanResetValue(component As Object) As Boolean
            Return False
        End Function

        Public Overrides Sub ResetValue(component As Object)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Always reports the value as worth serializing.
        ''' </summary>
        Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
            Return True
        End Function
    End Class

End Class
