' Describes database tables for the data layer: each TableMap entry ties a table ID to its SQL
' table name, owner type, token, field list and a field map whose keys are the table ID plus a
' postfix. Well-known system columns (owner, key, created, modified and others) are found by
' joining TableID with a postfix constant, and most have a Contains property that tests the same
' key. Entries build SELECT text from their field lists and add key and owner conditions for
' single-row reads. The map resolves table IDs, entity names, shortcuts and aliases through the
' global mdGlobals.TableMap. It can also emit PostgreSQL DDL for a web copy of a table, asking the
' user for any web field name it cannot derive.
Imports System.Xml.Linq
Imports eAgentur.Net.Tools
Imports Newtonsoft.Json.Linq
Imports eAgentur.eAgenturEnums
Imports eAgentur

Namespace Global.garveLin

Partial Public Module mdFieldmap

#Region "Classes"

    Partial Public Class TableMap
        Inherits Dictionary(Of String, Entry)


        <DebuggerDisplay("TableMap.Entry id={TableID} token={Token} table={SQLTableName}")>
        Partial Public Class Entry
            Implements IComparable


            ''' <summary>
            ''' TableID is the prefix of every system-field key used below, so changing it after
            ''' construction changes which FieldMap entries the field properties resolve to.
            ''' </summary>
            Public Property TableID() As String
                Get
                    Return _TableID
                End Get
                Set(Value As String)
                    _TableID = Value
                End Set
            End Property

            ''' <summary>
            ''' Unique name for system purposes
            ''' </summary>
            Public Property FriendlyName() As String
                Get
                    Return _FriendlyName
                End Get
                Set(Value As String)
                    _FriendlyName = Value
                End Set
            End Property
            Private _TableID As String, _FriendlyName As String
            ''' <summary>
            ''' Set by the constructor; in the customization constructor it may be the base table's
            ''' FieldMap object, so both entries then read the same map.
            ''' </summary>
            Public FieldMap As FieldMap
            Public SQLTableName As String
            Public OwnerType As enOwnerType
            Public JoinMap As New JoinMapCollection
            Public LogType As enLogType = enLogType.enFull
            ''' <summary>
            ''' Columns used to build SELECT text when calculated fields are requested; lookups by
            ''' key go through FieldMap instead.
            ''' </summary>
            Public Fields As New List(Of FieldMap.Entry)

            ''' <summary>
            ''' Example: TableID "D1" with SQLTableName "T_AB_X" gives "PURPD1_T_AB_X".
            ''' </summary>
            Public Function Purpose() As String
                Return "PURP" & TableID & "_" & SQLTableName
            End Function
            ''' <summary>
            ''' Derived from the SQL table name in the basic constructor, but overwritten with the
            ''' caller's value (even Nothing) by the customization constructor.
            ''' </summary>
            Public Token As String

            Private mlLastFieldCount As Integer = 0
            Private mCachedValues As New Dictionary(Of String, Object)
            Public Icon As String
            Public Entity As String

            Public Description As String
            ''' <summary>
            ''' Returns the SQL table name itself; subclasses can override it to prefix columns with
            ''' an alias.
            ''' </summary>
            Public Overridable ReadOnly Property SQLFieldPrefixTableAlias() As String
                Get
                    Return SQLTableName
                End Get
            End Property

            Public Overridable ReadOnly Property OwnerField() As FieldMap.Entry
                Get
                    ' Looks up TableID plus the owner postfix; unlike the Contains properties,
                    ' this does not test for the key before reading it.
                    OwnerField = Me.FieldMap.Item(TableID & enPostfixFM_Owner)
                End Get
            End Property
            Public Overridable ReadOnly Property KeyField() As FieldMap.Entry
                Get
                    KeyField = Me.FieldMap.Item(TableID & enPostfixFM_ID)
                End Get
            End Property
            Public Overridable ReadOnly Property Key2Field() As FieldMap.Entry
                Get
                    ' Static locals in an instance property are kept per instance, so the key-2
                    ' field is resolved once per entry and reused afterwards.
                    Static oReturn As New FieldMap.Entry
                    Static bInited As Boolean = False
                    If Not bInited Then
                        bInited = True
                        ' Without a key-2 column, a placeholder entry with an empty FieldID that
                        ' points back to this table is returned instead of a FieldMap lookup.
                        If Not Me.ContainsKey2Column Then
                            oReturn.FieldID = ""
                            oReturn.Table = Me
                        Else
                            oReturn = Me.FieldMap.Item(TableID & enPostfixFM_ID2)
                        End If
                    End If
                    Return oReturn
                End Get
            End Property
            Public Overridable ReadOnly Property ChangedField() As FieldMap.Entry
                Get
                    ChangedField = Me.FieldMap.Item(TableID & enPostfixFM_Changed)
                End Get
            End Property
            Public Overridable ReadOnly Property ReplicationDateField() As FieldMap.Entry
                Get
                    ReplicationDateField = Me.FieldMap.Item(TableID & enPostfixFM_Replicationdate)
                End Get
            End Property
            Public Overridable ReadOnly Property CreatedField() As FieldMap.Entry
                Get
                    CreatedField = Me.FieldMap.Item(TableID & enPostfixFM_Created)
                End Get
            End Property
            ''' <summary>
            ''' Returns the User that created the row. In most cases the creator is different than the owner!
            ''' </summary>
            Public Overridable ReadOnly Property CreatedUserField() As FieldMap.Entry
                Get
                    CreatedUserField = Me.FieldMap.Item(TableID & enPostfixFM_CreatedBy)
                End Get
            End Property
            Public Overridable ReadOnly Property ReadOnlyField() As FieldMap.Entry
                Get
                    ReadOnlyField = Me.FieldMap.Item(TableID & enPostfixFM_ReadOnly)
                End Get
            End Property
            Public Overridable ReadOnly Property ModifiedField() As FieldMap.Entry
                Get
                    ModifiedField = Me.FieldMap.Item(TableID & enPostfixFM_Modified)
                End Get
            End Property
            ''' <summary>
            ''' Returns the User that changed the row. In most cases the change is different than the owner!
            ''' </summary>
            Public Overridable ReadOnly Property ModifiedUserField() As FieldMap.Entry
                Get
                    ModifiedUserField = Me.FieldMap.Item(TableID & enPostfixFM_ModifiedBy)
                End Get
            End Property
            Public Overridable ReadOnly Property VerifiedField() As FieldMap.Entry
                Get
                    VerifiedField = Me.FieldMap.Item(TableID & enPostfixFM_Verified)
                End Get
            End Property
            Public Overridable ReadOnly Property VerifiedUserField() As FieldMap.Entry
                Get
                    VerifiedUserField = Me.FieldMap.Item(TableID & enPostfixFM_VerifiedBy)
                End Get
            End Property

            Public Overridable ReadOnly Property ExtIDField() As FieldMap.Entry
                Get
                    ExtIDField = Me.FieldMap.Item(TableID & enPostfixFM_ExtID)
                End Get
            End Property
            Public Overridable ReadOnly Property HideLogField() As FieldMap.Entry
                Get
                    HideLogField = Me.FieldMap.Item(TableID & enPostfixFM_HideLog)
                End Get
            End Property
            Public Overridable ReadOnly Property ConfigHashField() As FieldMap.Entry
                Get
                    ConfigHashField = Me.FieldMap.Item(TableID & enPostfixFM_ConfigHash)
                End Get
            End Property
            ''' <summary>Feld mit dem Wert, der eine Zeile vom Konfigurationsexport ausnimmt (Postfix 919).</summary>
            Public Overridable ReadOnly Property ConfigIgnoreValueField() As FieldMap.Entry
                Get
                    Return Me.FieldMap.Item(TableID & enPostfixFM_ConfigIgnoreValue)
                End Get
            End Property
            ''' <summary>
            ''' Tests the same key that ConfigIgnoreValueField reads, so callers can check before
            ''' reading.
            ''' </summary>
            Public Overridable ReadOnly Property ContainsConfigIgnoreValueColumn() As Boolean
                Get
                    Return Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ConfigIgnoreValue)
                End Get
            End Property
            ''' <summary>Feld, das einen Eintrag der Tabelle benennt: ihr Schlüsselfeld.</summary>
            Public ReadOnly Property EntryFieldID() As FieldMap.Entry
                Get
                    Return KeyField
                End Get
            End Property

            ''' <summary>
            ''' Eintrag einer benutzerdefinierten Tabelle (ZZ/ZB): Kennung, SQL-Name, Schlüssel- und Owner-Feld;
            ''' ohne eigene FieldMap teilt er die der Basistabelle.
            ''' </summary>
            Public Sub New(bStandardOwner As Boolean, strTableID As String, strSQLTableName As String, lTableType As fmCustomization.Tabelle, strOwner As String, oFieldMap As FieldMap,
                           strKeyFieldID As String, strOwnerFieldID As String, oBaseTable As Entry, nCounterMin As Integer, nCounterMax As Integer, bCustom As Boolean,
                           strToken As String, strTypeFieldID As String, strFriendlyName As String, strDescription As String,
                           bReadOnly As Boolean, bHidden As Boolean, bSystem As Boolean, bConfigIgnore As Boolean, bNoLog As Boolean, bNoSync As Boolean)
                ' Picks the field map in order: the one passed in, else the base table's, else a
                ' new empty one; bStandardOwner selects the system owner type, otherwise the
                ' sales-owner type.
                Me.New(strTableID, strSQLTableName, If(oFieldMap, If(oBaseTable IsNot Nothing, oBaseTable.FieldMap, New FieldMap())),
                       If(bStandardOwner, enOwnerType.enOwnerSystem, enOwnerType.enOwnerVertrieb))
                Token = strToken
                ' FriendlyName falls back to the table ID, so entries made here are never hidden
                ' by the Nothing test in IsHiddenInReportDesigner.
                FriendlyName = If(strFriendlyName, strTableID)
                Description = strDescription
                ' Logging stays at the field default enFull unless bNoLog is set.
                If bNoLog Then LogType = enLogType.enNone
            End Sub

            Public Overridable ReadOnly Property ConfigIgnoreField() As FieldMap.Entry
                Get
                    ConfigIgnoreField = Me.FieldMap.Item(TableID & enPostfixFM_ConfigIgnore)
                End Get
            End Property
            Public Overridable ReadOnly Property VersionField() As FieldMap.Entry
                Get
                    VersionField = Me.FieldMap.Item(TableID & enPostfixFM_Version)
                End Get
            End Property
            Public Overridable ReadOnly Property ACLField() As FieldMap.Entry
                Get
                    ACLField = Me.FieldMap.Item(TableID & enPostfixFM_ACL)
                End Get
            End Property
            Public Overridable ReadOnly Property ConfigPathField() As FieldMap.Entry
                Get
                    ConfigPathField = Me.FieldMap.Item(TableID & enPostfixFM_ConfigPath)
                End Get
            End Property
            Public Overridable ReadOnly Property ConfigGroupField() As FieldMap.Entry
                Get
                    ConfigGroupField = Me.FieldMap.Item(TableID & enPostfixFM_ConfigGroup)
                End Get
            End Property

            Public Overridable ReadOnly Property SearchField() As FieldMap.Entry
                Get
                    SearchField = Me.FieldMap.Item(TableID & enPostfixFM_Search)
                End Get
            End Property

            Public Overridable ReadOnly Property ContainsCreatedColumns() As Boolean
                Get
                    ' True only if both the created timestamp and the created-by key exist; either
                    ' one alone gives False.
                    ContainsCreatedColumns = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_Created) AndAlso
                                    Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_CreatedBy)
                End Get
            End Property

            Public Overridable ReadOnly Property ContainsReadOnlyColumn() As Boolean
                Get
                    ContainsReadOnlyColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ReadOnly)
                End Get
            End Property

            Public Overridable ReadOnly Property ContainsModifiedColumns() As Boolean
                Get
                    ' Like the created check, both the modified timestamp and the modified-by key
                    ' must exist.
                    ContainsModifiedColumns = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_Modified) AndAlso
                                    Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ModifiedBy)
                End Get
            End Property

            Public Overridable ReadOnly Property ContainsVerifiedColumns() As Boolean
                Get
                    ' Requires both the verified and verified-by keys.
                    ContainsVerifiedColumns = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_Verified) AndAlso
                        Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_VerifiedBy)
                End Get
            End Property

            Public Overridable ReadOnly Property ContainsConfigGroupColumn() As Boolean
                Get
                    ContainsConfigGroupColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ConfigGroup)
                End Get
            End Property

            Public Overridable ReadOnly Property ContainsVersionColumn() As Boolean
                Get
                    ContainsVersionColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_Version)
                End Get
            End Property

            Public Overridable ReadOnly Property ContainsACLColumn() As Boolean
                Get
                    ContainsACLColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ACL)
                End Get
            End Property
            Public Overridable ReadOnly Property ContainsSearchColumn() As Boolean
                Get
                    ContainsSearchColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_Search)
                End Get
            End Property
            Public Overridable ReadOnly Property ContainsExtIDColumn() As Boolean
                Get
                    ContainsExtIDColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ExtID)
                End Get
            End Property
            Public Overridable ReadOnly Property ContainsHideLogColumn() As Boolean
                Get
                    ContainsHideLogColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_HideLog)
                End Get
            End Property

            Public Overridable ReadOnly Property ContainsConfigHashColumn() As Boolean
                Get
                    ContainsConfigHashColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ConfigHash)
                End Get
            End Property
            Public Overridable ReadOnly Property ContainsConfigIgnoreColumn() As Boolean
                Get
                    ContainsConfigIgnoreColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ConfigIgnore)
                End Get
            End Property
            Public Overridable ReadOnly Property ContainsConfigPathColumn() As Boolean
                Get
                    ContainsConfigPathColumn = Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ConfigPath)
                End Get
            End Property
            Public Overridable ReadOnly Property ContainsKey2Column() As Boolean
                Get
                    ' The Static initializer runs once per instance, so the result is fixed at
                    ' first read: True only when TableID equals "46" and the map holds that
                    ' table's ID2 key. Key2Field depends on this value.
                    Static bReturn As Boolean = (Me.TableID = "46") AndAlso Me.FieldMap.ContainsKey(Me.TableID & enPostfixFM_ID2)
                    Return bReturn
                End Get
            End Property

            Public Overridable ReadOnly Property IsHiddenInReportDesigner() As Boolean
                Get
                    ' An entry whose FriendlyName was never set counts as hidden, whatever the
                    ' flag holds.
                    Return Me.FriendlyName Is Nothing OrElse Me.mbIsHiddenInReportDesigner
                End Get
            End Property
            Private mbIsHiddenInReportDesigner As Boolean

            ''' <summary>
            ''' Delegates to mdLocalizer with the table ID.
            ''' </summary>
            Public ReadOnly Property TranslationContext As String
                Get
                    Return mdLocalizer.GetTranslationContext(TableID)
                End Get
            End Property

            Public Sub New(TableID As String, TableName As String, oFieldMap As FieldMap, Optional ByVal nOwnerType As enOwnerType = enOwnerType.enUnknown)
                Me.TableID = TableID
                SQLTableName = TableName
                Me.FieldMap = oFieldMap
                OwnerType = nOwnerType
                ' The Like pattern needs an underscore, two letters or digits, and another
                ' underscore somewhere in the name. InStr is 1-based, so its result used as a
                ' 0-based Substring start points just past the first underscore: "x_ab_kunde"
                ' gives InStr 2 and Token "AB".
                If TableName.ToUpper Like "*[_][A-Z0-9][A-Z0-9][_]*" Then
                    Token = TableName.Substring(InStr(TableName, "_"), 2).ToUpper
                End If
                ' For IDs of one letter D, E or F followed by one digit, a three-part name such as
                ' "x_ab_kunde" yields the entity "kunde", but only if the global map exists and no
                ' table is already found under that name.
                If TableID Like "[DEF][0-9]" Then
                    Dim si() = TableName.Split("_")
                    If si.Length = 3 Then
                        Dim sEntityName = si(2).ToLower
                        If Not mdGlobals.TableMap Is Nothing AndAlso mdGlobals.TableMap.FindTable(sEntityName) Is Nothing Then
                            Entity = sEntityName
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Default property; the cache key differs by the calculated-fields flag and, when
            ''' extra fields are given, by their hash, so each field combination has its own key.
            ''' Example: flag False and no extra fields give key "SQLWCF". CreateSqlSelectString is
            ''' passed as a factory rather than called directly.
            ''' </summary>
            Default Public Overridable ReadOnly Property SQLSelectString(DataBlock As clDataBlock, bWithCalculatedFields As Boolean, Optional arrAdditionalFields As IEnumerable(Of FieldMap.Entry) = Nothing) As String
                Get
                    Dim strCacheKey = If(bWithCalculatedFields, "SQL", "SQLWCF")
                    ' The null-conditional Count yields Nothing for a null list, and Nothing > 0
                    ' is not True, so null and empty lists add nothing to the key.
                    If arrAdditionalFields?.Count > 0 Then
                        strCacheKey &= CStr(GetFieldmapEntryArrayHashCode(arrAdditionalFields))
                    End If

                    Return GetCachedValue(Of String)(strCacheKey, Function() CreateSqlSelectString(DataBlock, bWithCalculatedFields, arrAdditionalFields))
                End Get
            End Property

            ''' <summary>
            ''' Seeds with count times 32749, then for each entry masks the running value to 27 bits
            ''' before multiplying by 13, so the product stays within Integer range: 134217727 * 13
            ''' = 1744830451. Order matters, so the same fields in a different order give a
            ''' different value. The sequence is enumerated twice, once for Count and once for the
            ''' loop.
            ''' </summary>
            Public Shared Function GetFieldmapEntryArrayHashCode(arr As IEnumerable(Of FieldMap.Entry)) As Integer
                Dim key = arr.Count * 32749
                For Each o In arr
                    key = ((key And &H7FFFFFF) * 13) Xor o.FieldID.GetHashCode()
                Next
                Return key
            End Function

            ''' <summary>
            ''' With calculated fields, all entries in Fields go into the query; otherwise only
            ''' NormalFields. Extra fields are appended in both cases, and clSQLQueryNew produces
            ''' the final text.
            ''' </summary>
            Private Function CreateSqlSelectString(DataBlock As clDataBlock, bWithCalculatedFields As Boolean, Optional arrAdditionalFields As IEnumerable(Of FieldMap.Entry) = Nothing) As String
                If bWithCalculatedFields Then
                    Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
                    oQuery.Fields.AddRange(Me.Fields)
                    If arrAdditionalFields IsNot Nothing Then
                        oQuery.Fields.AddRange(arrAdditionalFields)
                    End If
                    Return oQuery.GetSQL
                Else

                    Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
                    oQuery.Fields.AddRange(Me.NormalFields)
                    If arrAdditionalFields IsNot Nothing Then
                        oQuery.Fields.AddRange(arrAdditionalFields)
                    End If
                    Return oQuery.GetSQL
                End If
            End Function

            ''' <summary>
            ''' Returns a select (without distinct, without order by) for exactly one key and one owner
            ''' </summary>
            ''' <param name="DataBlock">The data block</param>
            ''' <param name="bWithCalculatedFields">Select with calculated fields</param>
            Public ReadOnly Property SQLFullSelect(DataBlock As clDataBlock, strKey As String, strKey2 As String,
                               strOwner As String, bWithCalculatedFields As Boolean,
                               Optional arrAdditionalFields As IEnumerable(Of FieldMap.Entry) = Nothing) As String
                Get
                    ' Builds "<select> WHERE key = ... [AND key2 = ...] AND owner = ...", each
                    ' condition made by clDataEngine.GetSQLPart with the equals operator.
                    Dim sb As New Text.StringBuilder
                    sb _
                        .Append(Me.SQLSelectString(DataBlock, bWithCalculatedFields, arrAdditionalFields)) _
                        .Append(" WHERE ").Append(clDataEngine.GetSQLPart(KeyField, strKey, , enClause_Operator.Clause_Equals))
                    ' Nothing skips the key-2 condition; an empty string still adds it.
                    If strKey2 IsNot Nothing Then
                        sb.Append(" AND ").Append(clDataEngine.GetSQLPart(Key2Field, strKey2, , enClause_Operator.Clause_Equals))
                    End If
                    sb.Append(" AND ").Append(clDataEngine.GetSQLPart(OwnerField, strOwner, , enClause_Operator.Clause_Equals))
                    Return sb.ToString
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Builds PostgreSQL DDL for table "t" plus TableID: fixed system columns, reference
        ''' columns, mapped data columns, primary key, check, grants, a creator index and a matching
        ''' _deleted table. A list of FieldID=webname lines is appended after the DDL. Returns "" if
        ''' the user leaves a prompted field name empty.
        ''' </summary>
        Public Shared Function GenerateWebTableCreateStatement(oDataBlock As clDataBlock, oTable As TableMap.Entry) As String
            Dim oFMEntries = GetFMEntries2()
            Dim vba As New clVBA(oDataBlock, "Generate webtablecreate")

            ' Every column name is the table name plus a suffix, e.g. TableID "D1" gives table
            ' "tD1" and column "tD1owner".
            Dim strTableName = "t" & oTable.TableID
            Dim strReturn As String,
                strQuestions = "#***********************************************" & vbNewLine & vbNewLine
            strReturn = "-- " & oTable.FriendlyName & vbNewLine
            strReturn &= "create table " & strTableName & " (" & vbNewLine

            AddField(strReturn, strTableName & "owner", "varchar(256)", "not null")
            AddField(strReturn, strTableName & "id", "text", "not null")
            AddField(strReturn, strTableName & "changed", "timestamp(0)", "default current_timestamp")
            AddField(strReturn, strTableName & "created", "timestamp(0)", "default current_timestamp")
            AddField(strReturn, strTableName & "createdby", "text")
            AddField(strReturn, strTableName & "creator", "varchar(256)", "not null")
            AddField(strReturn, strTableName & "modified", "timestamp(0)", "default current_timestamp")
            AddField(strReturn, strTableName & "modifiedby", "text")

            ' The external-ID column is added only when exactly one field ends with the ext-ID
            ' postfix; zero or several add none.
            If oTable.Fields.FindAll(Function(oFM As FieldMap.Entry) oFM.FieldID.EndsWith(enPostfixFM_ExtID)).Count = 1 Then
                AddField(strReturn, strTableName & "externalid", "text")
            End If

            'the connections/references to other tables:
            For Each oFM As FieldMap.Entry In oTable.Fields.FindAll(Function(i) i.FieldID.Match("..6..").Success OrElse i.FieldID.Match("..3..").Success)
                ' Fields whose ID matches the "6" pattern become "...id" columns, the rest from
                ' the filter become "...id2"; both take the FieldID from its fourth character on.
                If oFM.FieldID.Match("..6..").Success Then
                    AddField(strReturn, strTableName & "t" & oFM.FieldID.Substring(3) & "id", "text")
                Else
                    AddField(strReturn, strTableName & "t" & oFM.FieldID.Substring(3) & "id2", "text")
                End If
            Next

            For Each field In oTable.Fields.FindAll(Function(i) i.FieldID.Match("..0..").Success OrElse i.FieldID.Match("..1..").Success OrElse i.FieldID.Match("..2..").Success OrElse i.FieldID.Match("..4..").Success OrElse i.FieldID.Match("..8..").Success)

                ' Key and key-2 fields are skipped here because the owner/id columns above already
                ' cover them.
                If Not field.FieldID.EndsWithAnyOf(enPostfixFM_ID, enPostfixFM_ID2) Then

                    ' Drops the first three characters of the real column name and lower-cases the
                    ' rest, e.g. "D1_F123NAME" becomes "f123name".
                    Dim strWebFieldName As String = field.RealFieldName.Substring(3).ToLower
                    Dim strWebType As String = ""
                    Dim strWebDefault As String = ""
                    Try
                        'firmeninhalte: f...
                        'stammdaten: m...
                        If strWebFieldName.Length >= 4 AndAlso (strWebFieldName.Substring(0, 4).Match("f\d\d\d").Success OrElse
                            strWebFieldName.Substring(0, 4).Match("m\d\d\d").Success) Then
                            ' Names starting with f or m and three digits keep only those four
                            ' characters ("f123name" becomes "f123"); p and two digits keep three.
                            strWebFieldName = strWebFieldName.Substring(0, 4)
                            'personaldaten: p...
                        ElseIf strWebFieldName.Substring(0, 3).Match("p\d\d").Success Then
                            strWebFieldName = strWebFieldName.Substring(0, 3)
                        Else
                            ' Otherwise the field's entry in the XML field list supplies the web
                            ' name (from its fourth character on), plus optional web type and
                            ' default; without a usable WebName the user is prompted, with the
                            ' derived name as the default answer.
                            Dim xField = oFMEntries.Descendants("Field").
                                    Where(Function(xf) xf.Attribute("FieldID").Value = field.RealFieldName).FirstOrDefault
                            If xField IsNot Nothing AndAlso xField.Attribute("WebName") IsNot Nothing AndAlso
                                MakeText(xField.Attribute("WebName").Value).IsNotEmpty Then
                                strWebFieldName = xField.Attribute("WebName").Value.Substring(3)
                                If xField.Attribute("WebType") IsNot Nothing AndAlso xField.Attribute("WebType").Value.IsNotEmpty Then
                                    strWebType = xField.Attribute("WebType").Value
                                End If
                                If xField.Attribute("WebDefaults") IsNot Nothing AndAlso xField.Attribute("WebDefaults").Value.IsNotEmpty Then
                                    strWebDefault = xField.Attribute("WebDefaults").Value
                                End If
                            Else
                                strWebFieldName = vba.ParamInputBox(0, _TF("Neuen Webfeldnamen für {0} : {1}", field.RealFieldName, field.FriendlyName), strWebFieldName).ToString
                            End If
                        End If
                        ' An empty name ends the whole generation with "", discarding everything
                        ' built so far.
                        If strWebFieldName = "" Then Return ""
                    Catch ex As System.Exception
                        ' Any exception above, such as Substring(0, 3) on a name shorter than
                        ' three characters or a Field element without a FieldID attribute, leads
                        ' to the same prompt.
                        strWebFieldName = vba.ParamInputBox(0, _TF("Neuen Webfeldnamen für {0} : {1}", field.RealFieldName, field.FriendlyName), strWebFieldName).ToString
                    End Try
                    ' The list line uses the XML web type when given, else GetWebType; the DDL
                    ' column below always takes GetWebType.
                    strQuestions = strQuestions & field.FieldID & "=" & strWebFieldName & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & (If(strWebType.IsEmpty, GetWebType(field.FieldType), strWebType) & If(strWebDefault.IsNotEmpty, " " & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & strWebDefault, "")) & vbNewLine
                    AddField(strReturn, strTableName & strWebFieldName, GetWebType(field.FieldType))
                End If
            Next field

            ' Every AddField line ends with a comma, so the constraint lines can follow the last
            ' column directly.
            strReturn &= "	" & vbNewLine
            strReturn &= "	primary key (" & strTableName & "owner, " & strTableName & "id)," & vbNewLine
            ' Rejects change timestamps more than five seconds in the future.
            strReturn &= "	check (" & strTableName & "changed <= current_timestamp + '00:00:05'::time)" & vbNewLine
            strReturn &= ");" & vbNewLine
            strReturn &= "grant all on " & strTableName & " to front, services, batch, xmltransfer, soap, middleware;" & vbNewLine

            strReturn &= "create index " & strTableName & "_creator on " & strTableName & " (" & strTableName & "creator);" & vbNewLine

            ' The id column is declared not null, so the "id is null" filter copies no rows and
            ' creates only the column layout.
            strReturn &= "create table " & strTableName & "_deleted as select * from " & strTableName & " where " & strTableName & "id is null;" & vbNewLine
            ' CREATE TABLE AS does not copy keys, defaults or checks, so they are added again for
            ' the _deleted table.
            strReturn &= "alter table " & strTableName & "_deleted add primary key (" & strTableName & "owner, " & strTableName & "id);" & vbNewLine
            strReturn &= "alter table " & strTableName & "_deleted alter column " & strTableName & "changed set default current_timestamp;" & vbNewLine
            strReturn &= "alter table " & strTableName & "_deleted add check (" & strTableName & "changed <= current_timestamp + '00:00:05'::time);" & vbNewLine
            strReturn &= "grant all on " & strTableName & "_deleted to front, services, batch, xmltransfer, soap, middleware;" & vbNewLine

            Return strReturn & vbNewLine & vbNewLine & vbNewLine & "FieldNames.properties" & vbNewLine & vbNewLine & _
                    vbNewLine & vbNewLine & strQuestions
        End Function

        ''' <summary>
        ''' Appends one tab-separated column line to the statement passed ByRef, with the optional
        ''' clause only when it is non-empty.
        ''' </summary>
        Private Shared Sub AddField(ByRef strStatement As String, strField As String, strType As String, Optional strZusatz As String = "")
            strStatement &= vbTab & strField & vbTab & vbTab &
                strType & If(String.IsNullOrEmpty(strZusatz), "", vbTab & vbTab & strZusatz) & "," & vbNewLine
        End Sub

        ''' <summary>
        ''' Field types outside this list give the text "UndefType" in the generated DDL.
        ''' </summary>
        Private Shared Function GetWebType(type As enFieldType) As String
            Select Case type
                Case enFieldType.enString
                    Return "text"
                Case enFieldType.enInt
                    Return "integer"
                Case enFieldType.enBool
                    Return "boolean"
                Case enFieldType.enAutoCounterInt
                    Return "integer"
                Case enFieldType.enDate
                    Return "date"
                Case enFieldType.enFloat
                    Return "double precision"
                Case enFieldType.enAutoCounterXP
                    Return "text"
                Case enFieldType.enMemo
                    Return "text"
                Case enFieldType.enBLOB
                    Return "bytea"
                Case enFieldType.enTimeStamp
                    Return "timestamp(0)"
                Case Else
                    Return "UndefType"
            End Select
        End Function

        ''' <summary>
        ''' All lookups go through the global mdGlobals.TableMap, not this instance. Order: strip an
        ''' alias, map an entity name to its table ID, try the ID directly, then try it as a
        ''' shortcut. Example: "kunde.k" becomes "kunde", then the table ID of that entity. Returns
        ''' Nothing if every step fails.
        ''' </summary>
        Public Function FindTable(strTableIDOrEntity As String) As Entry
            If String.IsNullOrEmpty(strTableIDOrEntity) Then Return Nothing
            'remove any alias
            If strTableIDOrEntity.Contains(".") Then
                strTableIDOrEntity = strTableIDOrEntity.Split(".")(0)
            End If
            Dim oReturn As Entry = Nothing

            'is this a entity?
            Dim strTableByEntity = mdGlobals.TableMap.TableIDbyEntity(strTableIDOrEntity)
            If Not String.IsNullOrEmpty(strTableByEntity) Then
                strTableIDOrEntity = strTableByEntity
            End If

            If (Not mdGlobals.TableMap.TryGetValue(strTableIDOrEntity, oReturn)) Then
                'try shortcuts
                mdGlobals.TableMap.TryGetValue(mdGlobals.TableMap.TableIDbyShortCut(strTableIDOrEntity), oReturn)
            End If
            Return oReturn

        End Function

        ''' <summary>
        ''' Returns the text after the first dot: "kunde.k" gives "k", "a.b.c" gives "b.c"; no dot,
        ''' null or empty gives Nothing.
        ''' </summary>
        Public Function FindAlias(strEnityWithAlias As String) As String
            If String.IsNullOrEmpty(strEnityWithAlias) Then Return Nothing
            If Not strEnityWithAlias.Contains(".") Then Return Nothing
            Return strEnityWithAlias.Substring(strEnityWithAlias.IndexOf("."c) + 1)
        End Function

        ''' <summary>
        ''' Case-insensitive substring match returning the first entry enumerated whose SQL table
        ''' name occurs in the given name, so "T_AB_X_OLD" matches an entry named "T_AB_X". InStr
        ''' returns the start position for an empty search string, so an entry with an empty SQL
        ''' name matches any input.
        ''' </summary>
        Friend Function TablebyRealName(tableName As String) As TableMap.Entry
            tableName = tableName.ToUpper
            For Each entrie In Me.Values
                If InStr(1, tableName, entrie.SQLTableName.ToUpper) > 0 Then Return entrie
            Next
            Return Nothing
        End Function

    End Class

#End Region
End Module
End Namespace
