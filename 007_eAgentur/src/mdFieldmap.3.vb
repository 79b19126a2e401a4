' Holds the metadata of one mapped database field (ID, display and SQL names, type, owning table,
' parameter string) and turns it into SQL text for queries. The Parameters setter stores the raw
' string, keeps the first non-empty value in ParametersOriginal and loads it into a locked tag
' handler that GetParameter, GetIntParameter, Lookup and the derived flags read. GetSQL, GetSQLEx
' and GetSQLWithAlias either emit a plain column reference or, for calculated fields, call
' GetCalculation, which rewrites prefixed parameter strings into SQL and stores the result back
' into Parameters. FieldID must be set before FieldType, and Table before Parameters, because the
' setters read them.
Imports System.Text.RegularExpressions
Imports eAgentur

Namespace Global.garveLin

Partial Public Module mdFieldmap
  Partial Public Class FieldMap
    Inherits Dictionary(Of String, Entry)
    <DebuggerDisplay("FieldMap.Entry fieldid={FieldID} fieldname={RealFieldName}")>
    Partial Public Class Entry
      Implements ISQLEx


      ''' <summary>
      ''' Owning table; supplies the alias prefix, key field and joins for generated SQL, and
      ''' receives TableFriendlyName and TableIcon from the parameters.
      ''' </summary>
      Public Table As TableMap.Entry

      ''' <summary>
      ''' Parsed view of Parameters, shared by the setter and every parameter reader; all access
      ''' goes through SyncLock on this object so parsing and lookups never interleave.
      ''' </summary>
      Private mParameterHandler As New clTagHandler
      Public ConnectedField As Entry
      Public TypicalLength As Integer = -1
      ''' <summary>
      ''' When True the field counts as calculated even if its ID alone would not make it one.
      ''' </summary>
      Public ForceCalculation As Boolean = False

#Disable Warning BC40000 ' Typ oder Element ist veraltet.
      Public Sub New()
      End Sub

      ''' <summary>
      ''' FieldID is assigned before FieldType because the FieldType setter reads FieldID through
      ''' IsSpecialField, and Table before Parameters so the Parameters setter can push table name
      ''' and icon.
      ''' </summary>
      Public Sub New(FieldID As String, RealFieldName As String, FieldType As enFieldType, Table As TableMap.Entry,
                     Optional Parameters As String = Nothing,
                     Optional FriendlyName As String = Nothing,
                     Optional Group As String = Nothing,
                     Optional ReplicationDate As Date? = Nothing,
                     Optional ModifiedBy As String = Nothing)
        Me.FieldID = FieldID
        Me.RealFieldName = RealFieldName
        Me.FieldType = FieldType
        Me.Table = Table
        Owner = FieldmapTable.DefaultOwner()
        Me.Parameters = Parameters
        Me.Group = Group
        Me.FriendlyName = FriendlyName
        Me.ModifiedBy = ModifiedBy
        Me.ReplicationDate = ReplicationDate
      End Sub

      ''' <summary>
      ''' Feld einer benutzerdefinierten Tabelle (ZZ): Kennung, Anzeigename, SQL-Name, Typ und Länge;
      ''' strReferenceFieldID nennt das Feld mit dem Anzeigewert einer Referenz.
      ''' </summary>
      Public Sub New(strFieldID As String, strFriendlyName As String, strRealFieldName As String, oTable As TableMap.Entry, lType As fmCustomization.DatenType, nLength As Integer,
                     strReferenceFieldID As String, strParameters As String, bVisible As Boolean, bEditable As Boolean, bCustom As Boolean, nMin As Integer, nMax As Integer,
                     strGroup As String, strFormat As String, strDefault As String, strDescription As String, strModifiedBy As String)
        ' Forwards to the main constructor with no replication date; the visibility, range,
        ' format, default and description arguments are not stored here.
        Me.New(strFieldID, strRealFieldName, CType(lType, enFieldType), oTable, strParameters, strFriendlyName, strGroup, Nothing, strModifiedBy)
      End Sub

      ''' <summary>Hat die Tabelle dieses Felds die Spalten des Konfigurationsausschlusses?</summary>
      Public ReadOnly Property ContainsConfigIgnoreColumn As Boolean
        Get
          Return Table IsNot Nothing AndAlso Table.ContainsConfigIgnoreColumn
        End Get
      End Property
      ''' <summary>
      ''' False when the field has no table, so callers need not check Table themselves.
      ''' </summary>
      Public ReadOnly Property ContainsConfigIgnoreValueColumn As Boolean
        Get
          Return Table IsNot Nothing AndAlso Table.ContainsConfigIgnoreValueColumn
        End Get
      End Property

      ''' <summary>
      ''' Copies the other entry field by field but takes the default owner rather than the other
      ''' owner. Assigning Parameters also sets ParametersOriginal, which the next assignment then
      ''' overwrites with the other entry's original. Table is assigned last, so the Parameters
      ''' setter does not push table name or icon here.
      ''' </summary>
      Public Sub New(otherEntry As Entry)
        Me.FieldID = otherEntry.FieldID
        Owner = FieldmapTable.DefaultOwner()
        Me.FriendlyName = otherEntry.FriendlyName
        Me.RealFieldName = otherEntry.RealFieldName
        Me.WebFieldName = otherEntry.WebFieldName
        Me.FieldType = otherEntry.FieldType
        Me.FieldFormat = otherEntry.FieldFormat
        Me.Parameters = otherEntry.Parameters
        Me.ParametersOriginal = otherEntry.ParametersOriginal
        Me.Group = otherEntry.Group
        Me.ModifiedBy = otherEntry.ModifiedBy
        Me.ReplicationDate = otherEntry.ReplicationDate
        Me.Deprecated = otherEntry.Deprecated
        Me.Comment = otherEntry.Comment
        Me.Size = otherEntry.Size
        Me.Table = otherEntry.Table
      End Sub

#Enable Warning BC40000 ' Typ oder Element ist veraltet.

      <ColumnStyle(Width:=50)>
      Public Property FieldID As String
      Public Property Owner As String
      Public Property FriendlyName As String = ""
      Public Property RealFieldName As String = ""
      Public Property WebFieldName As String = Nothing
      ''' <summary>
      ''' Defaults to FieldID; derived classes may override it.
      ''' </summary>
      Public Overridable ReadOnly Property RealFieldID As String
          Get
              Return FieldID
          End Get
      End Property

      Private mFieldType As enFieldType = 0

      Public Property FieldType As enFieldType
        Get
          Return mFieldType
        End Get
        Set(value As enFieldType)
          ' A special field whose ID ends in the replication-date postfix is stored as a timestamp
          ' even when declared as a plain date.
          If IsSpecialField AndAlso FieldID.EndsWith(enPostfixFM_Replicationdate) AndAlso value = enFieldType.enDate Then
            mFieldType = enFieldType.enTimeStamp
          Else
            mFieldType = value
          End If
        End Set
      End Property

      <NoColumn>
      Public ReadOnly Property DotNetType As System.Type
        Get
          Select Case FieldType
            Case enFieldType.enString
              Return GetType(String)
            Case enFieldType.enInt
              Return GetType(Integer)
            Case enFieldType.enBool
              Return GetType(Boolean)
            Case enFieldType.enAutoCounterInt
              Return GetType(Integer)
            Case enFieldType.enDate
              Return GetType(Date)
            Case enFieldType.enFloat
              Return GetType(Double)
            Case enFieldType.enAutoCounterXP
              Return GetType(String)
            Case enFieldType.enMemo
              Return GetType(String)
            Case enFieldType.enBLOB
              Return GetType(String)
            Case enFieldType.enTimeStamp
              Return GetType(Date)
            Case Else
              Return GetType(String)
          End Select
        End Get
      End Property

      Public Property FieldFormat As String = ""
      Private mParameters As String = ""
      Public Property Parameters As String
        Get
          ' Never returns Nothing, so the StartsWith and Contains checks elsewhere can run on
          ' fields without parameters.
          Return If(mParameters, "")
        End Get
        Set(value As String)
          mParameters = value
          ' Only the first non-empty value is kept, so ParametersOriginal survives the rewrites
          ' that GetCalculation writes back into Parameters.
          If String.IsNullOrEmpty(ParametersOriginal) Then ParametersOriginal = value
          SyncLock mParameterHandler
            mParameterHandler.Tag = value
            If Table IsNot Nothing Then
              ' Table-level settings can ride along in a field's parameter string; they are
              ' applied only when Table is already set.
              If mParameterHandler.Exists("TableFriendlyName") Then Table.FriendlyName = mParameterHandler("TableFriendlyName")
              If mParameterHandler.Exists("TableIcon") Then Table.Icon = mParameterHandler("TableIcon")
            End If
          End SyncLock
        End Set
      End Property
      Public Property ParametersOriginal As String

      Public ReadOnly Property TableID As String
        Get
          If Table IsNot Nothing Then
            Return Table.TableID
          Else
            Return Nothing
          End If
        End Get
      End Property

      Public Property Group As String = ""

      Public Property ModifiedBy As String = Nothing
      Public Property ReplicationDate As Date? = Nothing
      Public Property Deprecated As Boolean = False
      Public Comment As String
      Public ReadOnly Property FriendlyHeader As String
        Get
          ' Appends the group in parentheses when present, e.g. FriendlyName "Name" with Group
          ' "Main" gives "Name (Main)"; with an empty group it is just the name.
          Return FriendlyName & IIf(IsNotEmpty(Group), " (" & Group & ")", Nothing)
        End Get
      End Property

      Public Function Purpose() As String
        ' Builds a key from FieldID and the field's SQL; for a calculated field this runs
        ' GetCalculation and may rewrite Parameters.
        Return "PURP" & Me.FieldID & "_" & GetSQL()
      End Function

      Public Function GetParameter(strParamName As String, Optional strDefault As String = Nothing) As String
        SyncLock mParameterHandler
          If mParameterHandler.Exists(strParamName) Then
            Return mParameterHandler.Item(strParamName)
          End If
          Return strDefault
        End SyncLock
      End Function

      Public Function GetIntParameter(strParamName As String, nDefault As Integer) As Integer
        SyncLock mParameterHandler
          If mParameterHandler.Exists(strParamName) Then
            ' A present parameter is converted with MakeInt; nDefault is used only when the key is
            ' absent.
            Return MakeInt(mParameterHandler(strParamName))
          End If
          Return nDefault
        End SyncLock
      End Function

      <ColumnStyle(Width:=30)>
      Public ReadOnly Property SearchMode As enSearchMode
        Get
          Return GetIntParameter("SearchMode", enSearchMode.enDefault)
        End Get
      End Property

      <ColumnStyle(Width:=30)>
      Public ReadOnly Property SearchWeight As Integer
        Get
          Return GetIntParameter("SearchWeight", MAX_SIZE_OWNER_FIELD)
        End Get
      End Property

      Private mEncodeData As Boolean? = Nothing
      <ColumnStyle(Width:=0)>
      Public ReadOnly Property EncodeData() As Boolean
        Get
          If mEncodeData Is Nothing Then
            ' Defaults to 1, i.e. True. The result is cached on first read and is not reset by
            ' later Parameters changes.
            mEncodeData = MakeBool(GetIntParameter("EncodeData", 1))
          End If
          Return mEncodeData.Value
        End Get
      End Property

      Private mnSize As Integer = -1

#Disable Warning BC40002 ' Typ oder Element ist veraltet.
      ''' <summary>
      ''' Returns -1 for every non-string type regardless of the stored value. String fields whose
      ''' ID ends in the owner postfix always report MAX_SIZE_OWNER_FIELD; other strings return the
      ''' stored size, -1 until set.
      ''' </summary>
      Friend Property Size As Integer
#Enable Warning BC40002 ' Typ oder Element ist veraltet.
        Get
          If Me.FieldType <> enFieldType.enString Then Return -1
          If Me.FieldID.EndsWith(enPostfixFM_Owner) Then
            Return MAX_SIZE_OWNER_FIELD
          Else
            Return mnSize
          End If
        End Get
        Set(value As Integer)
          mnSize = value
        End Set
      End Property

      Public ReadOnly Property IsReferenceField As Boolean
        Get
          ' Tests the third character of FieldID, e.g. "10301" has "3" and counts as a reference
          ' field. IDs shorter than three characters throw from Substring.
          Return {"3", "6", "7"}.Contains(FieldID.Substring(2, 1))
        End Get
      End Property

      Public ReadOnly Property IsSpecialField As Boolean
        Get
          ' True for IDs ending in the ID postfix, with "5" as third character, or with "9" as
          ' third character unless they end in the external-ID postfix.
          Return Me.FieldID.EndsWith(enPostfixFM_ID) OrElse (FieldID.Substring(2, 1) = "5") OrElse (FieldID.Substring(2, 1) = "9" AndAlso Not Me.FieldID.EndsWith(enPostfixFM_ExtID))
        End Get
      End Property

      Public ReadOnly Property IsCalculatedField As Boolean
        Get
          Return FieldMap.IsCalculatedField(FieldID) OrElse ForceCalculation
        End Get
      End Property

      Public ReadOnly Property IsLocalProxyField As Boolean
        Get
          ' Local proxy fields copy another field of the same record through a get or getset
          ' parameter string.
          Return IsCalculatedField AndAlso (Parameters.StartsWith("get,", StringComparison.InvariantCultureIgnoreCase) OrElse Parameters.StartsWith("getset,", StringComparison.InvariantCultureIgnoreCase))
        End Get
      End Property

      Public ReadOnly Property IsTableProxyField As Boolean
        Get
          ' Reads ParametersOriginal because GetCalculation replaces a "proxy," string in
          ' Parameters with generated SQL.
          Return IsCalculatedField AndAlso ParametersOriginal.StartsWith("proxy,", StringComparison.InvariantCultureIgnoreCase)
        End Get
      End Property

      Public ReadOnly Property IsInformationalField As Boolean
        Get
          Return Parameters.Contains("Informational")
        End Get
      End Property

      Public ReadOnly Property HasLookup As Boolean
        Get
          ' Lookup and enum fields both count as having a lookup; HasEnum only checks for the enum
          ' form.
          Return Parameters.ContainsAnyOfCI("lookup,", "enum,")
        End Get
      End Property

      Public ReadOnly Property HasEnum As Boolean
        Get
          Return Parameters.ContainsCI("enum,")
        End Get
      End Property

      Public ReadOnly Property Lookup As String
        Get
          SyncLock mParameterHandler
            ' A lookup key wins over an enum key when both are present; Nothing when neither
            ' exists.
            If mParameterHandler.Exists("lookup") Then
              Return mParameterHandler("lookup")
            ElseIf mParameterHandler.Exists("enum") Then
              Return mParameterHandler("enum")
            End If
          End SyncLock
          Return Nothing
        End Get
      End Property

      Public ReadOnly Property MinYear As Integer
        Get
          Return GetIntParameter("MinYear", 1899)
        End Get
      End Property
      Public ReadOnly Property MaxYear As Integer
        Get
          Return GetIntParameter("MaxYear", 2200)
        End Get
      End Property


      <ColumnStyle(Width:=0)>
      <Obsolete("Use .GetSQL, .GetSQLWithAlias or .RealFieldName, problematic with virtual Fields.")>
      Public ReadOnly Property SQLFieldName(Optional ByVal TableAlias As String = "") As String
        Get
          If Me.IsCalculatedField Then
            ' Calculated fields are emitted as "Name = (expression)", the SQL Server column-alias
            ' form, so callers get a named column.
            Return Me.RealFieldName & " = (" & GetCalculation() & ")"
          Else
            If TableAlias = "" Then
              Return Me.Table.SQLFieldPrefixTableAlias & "." & Me.RealFieldName
            Else
              Return TableAlias & "." & Me.RealFieldName
            End If
          End If
        End Get
      End Property
      ''' <summary>
      ''' Rewrites a prefixed parameter string into a SQL expression and stores it back into
      ''' Parameters, so a later call starts from the generated SQL rather than from the prefix.
      ''' Each branch checks the current Parameters text, so only the rewrite matching its prefix
      ''' applies.
      ''' </summary>
      Private Function GetCalculation(Optional eSqlFlags As enSqlFlags = enSqlFlags.None) As String
        If Me.Parameters.StartsWith("adresse,", StringComparison.InvariantCultureIgnoreCase) Then
          ' Builds a function call that takes the text after "adresse," and the table's key
          ' column.
          Parameters = "dbo.GetAdressePR('" & Me.Parameters.Split(",", 2)(1) & "', " & Table.KeyField.RealFieldName & ", 1, NULL, NULL, NULL)"
        End If

        If Me.Parameters.StartsWith("saldo,", StringComparison.InvariantCultureIgnoreCase) Then
          ' Only table IDs "20", "80" and "10" are rewritten and switched to a float type; for any
          ' other table the "saldo," string stays unchanged.
          If Me.TableID = "20" Then
            Parameters = "dbo.Saldo(VT_VertragsNr, VT_Owner, " & Me.Parameters.Split(",", 2)(1) & ", GetDate(), NULL)"
            FieldType = enFieldType.enFloat
          End If
          If Me.TableID = "80" Then
            Parameters = "dbo.SaldoBet(BN_BetNr, BN_Owner, " & Me.Parameters.Split(",", 2)(1) & ", GetDate(), NULL)"
            FieldType = enFieldType.enFloat
          End If
          If Me.TableID = "10" Then
            Parameters = "dbo.SaldoBet(KU_MgNr, NULL, " & Me.Parameters.Split(",", 2)(1) & ", GetDate(), NULL)"
            FieldType = enFieldType.enFloat
          End If
        End If
        If Me.Parameters.StartsWith("lookuptext,", StringComparison.InvariantCultureIgnoreCase) Then
          Dim strFieldID = Me.Parameters.Split(",", 2)(1)
          ' The referenced field is resolved through the global field map; its lookup definition
          ' decides the SQL through the DB layer.
          Dim oField = mdGlobals.FieldMap(strFieldID)
          If oField.HasLookup Then
            Parameters = mdGlobals.DBLayer.LookupParameter(oField.Lookup, oField.RealFieldName)
          End If
        End If
        If Me.Parameters.StartsWith("enumtext,", StringComparison.InvariantCultureIgnoreCase) Then
          Dim strFieldID = Me.Parameters.Split(",", 2)(1)
          Dim oField = mdGlobals.FieldMap(strFieldID)
          If oField.HasLookup Then
            Dim cases = ""
            For Each oRow In GetEnumAsListData(oField.Lookup).Rows
              ' Builds one WHEN branch per enum row; single quotes in the text are doubled so they
              ' stay valid inside SQL string literals.
              cases &= $"WHEN {oRow.Key} THEN '{oRow.Col1Text?.Replace("'", "''")}' "
            Next

            Me.Parameters = $"(CASE {oField.RealFieldName} {cases} ELSE 'unkown' END)"
          End If
        End If

        Try
          If (Me.Parameters?.StartsWith("proxy,", StringComparison.InvariantCultureIgnoreCase)).GetValueOrDefault Then
            Dim nAdressFieldID As List(Of String)
            Dim strEntryKey As String
            Dim oEntry As Entry
            Dim strCalc As String
            If Me.Parameters.EqualsCI("proxy,b0890") Then
              ' The substitution applies only when UseNewAddresses is False,
              ' and only for tables 10, 50 and 13.
              If mdGlobals.Settings.DBProps.UseNewAddresses.Value = False Then
                Select Case Table.TableID
                  Case "10"
                    Parameters = "proxy,10870,10800,10801"
                  Case "50"
                    Parameters = "proxy,50870,50801,50800"
                  Case "13"
                    Parameters = "proxy,13800,13802,13803"
                End Select
              End If
            End If
            ' Splits on commas and spaces and drops the proxy keyword, leaving the field IDs whose
            ' SQL is concatenated.
            nAdressFieldID = New List(Of String)(Me.Parameters.Split({","c, " "c}, StringSplitOptions.RemoveEmptyEntries))
            nAdressFieldID.Remove("proxy")
            nAdressFieldID.Remove("Proxy")
            strEntryKey = Nothing
            ' A first ID longer than five characters carries a second ID after one separator
            ' character, e.g. "12345x67890" yields field "12345" and join key "67890". Anything
            ' shorter than eleven characters makes Substring throw, and the Catch turns that into
            ' the error literal.
            If nAdressFieldID(0).Length > 5 Then
              With nAdressFieldID(0)
                nAdressFieldID(0) = .Substring(0, 5)
                strEntryKey = .Substring(6, 5)
              End With
            End If
            oEntry = mdGlobals.FieldMap(nAdressFieldID(0))
            ' Joins each field's SQL so that every part except the last gets a trailing space and
            ' NULL parts become empty, e.g. for fields a and b: IsNull((a) + ' ', '') +
            ' IsNull((b), '').
            strCalc = "IsNull((" & String.Join(") + ' ', '') + IsNull((", nAdressFieldID.ConvertAll(Of String)(Function(s) mdGlobals.FieldMap(s).GetSQL()).ToArray()) & "), '')"
            ' Fields of the same table are inlined; otherwise a correlated subquery reads them
            ' through the join between this table and the source table, or through the join named
            ' by the entry key when one was given.
            If Me.TableID = oEntry.TableID Then
              Me.Parameters = strCalc
            Else
              Dim nJoin As JoinMapEntry = Table.GetRelevantJoin(oEntry.Table)
              If IsNotEmpty(strEntryKey) Then nJoin = Table.GetRelevantJoin(mdGlobals.FieldMap(strEntryKey))
              Me.Parameters = "SELECT " & strCalc & " FROM " & oEntry.Table.SQLTableName & If(IsFlagSet(eSqlFlags, enSqlFlags.NoLock), " WITH (NOLOCK) ", "") & " WHERE " & nJoin.SQL & ""
            End If
          End If

          If Me.Parameters.StartsWith("get,", StringComparison.InvariantCultureIgnoreCase) OrElse Me.Parameters.StartsWith("getset,", StringComparison.InvariantCultureIgnoreCase) Then
            Dim strFieldID = Me.Parameters.Split(",", 4)
            Dim oField = mdGlobals.FieldMap(strFieldID(1))
            ' With two parts the field is a plain alias of another field. With three parts it
            ' tests one bit, e.g. "get,X,3" gives nPow 8 and CASE WHEN x & 8=8 THEN 1 ELSE 0 END.
            ' With four parts Parameters is left unchanged.
            Select Case strFieldID.Length
              Case 2
                Me.Parameters = oField.GetSQL()
              Case 3
                Dim nPow As Integer = MakeInt(2 ^ MakeInt(strFieldID(2)))
                Me.Parameters = "CASE WHEN " & oField.GetSQL() & " & " & nPow.ToString() & "=" & nPow.ToString() & " THEN 1 ELSE 0 END"
            End Select
          End If
        Catch ex As Exception
          ' Any failure leaves a quoted SQL string literal describing the error in place of the
          ' expression, so the query still parses.
          Me.Parameters = "'ERROR in " & Me.Parameters.Replace("'", "''") & "'"
        End Try

        If IsFlagSet(eSqlFlags, enSqlFlags.NoLock) Then
          If mdGlobals.Settings.DBProps.InjectNolockIntoQueries.Value Then
            ' Adds WITH (NOLOCK) after each table that follows FROM or JOIN, unless a WITH already
            ' follows it; targets starting with "(" are not matched. Only the returned text
            ' carries the hints; Parameters keeps the version without them.
            Return Me.Parameters.RegexReplace("\b(?<op>FROM|JOIN)\s+(?<table_name>[^\(].*?)\s+(?:(?:(?<keyword>WITH|ON|INNER|OUTER|LEFT|JOIN|GROUP|WHERE)\b|(?:(\bAS\b)?\s*(?<table_alias>.*?\s))))?(?<with>WITH\b)?",
                                              Function(x)
                                                If x.Groups("with").Success OrElse x.Groups("keyword").Value.EqualsCI("WITH") Then Return x.Value
                                                Return x.Groups("op").Value & " " & x.Groups("table_name").Value & If(x.Groups("table_alias").Success, " AS " & x.Groups("table_alias").Value, "") & " WITH (NOLOCK) " & x.Groups("keyword").Value
                                              End Function,
                                              Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Multiline)
          End If
        End If

        Return Me.Parameters
      End Function

      Public Overridable Function [GetSQL]() As String Implements ISQL.GetSQL
        Return GetSQLEx(enSqlFlags.None)
      End Function
      Public Overridable Function GetSQLEx(eSqlFlags As enSqlFlags) As String Implements ISQLEx.GetSQLEx
        If IsCalculatedField Then
          ' The leading comment carries the field name into the generated SQL for readability; the
          ' expression itself is parenthesised.
          Return "/*" & Me.RealFieldName & "*/ (" & GetCalculation(eSqlFlags) & ")"
        Else
          ' On SQL Server the column is written as prefix.name directly; other servers go through
          ' the DB layer's naming.
          If mdGlobals.DBLayer.SQLServer() Then
            Return Me.Table.SQLFieldPrefixTableAlias & "." & Me.RealFieldName
          Else
            Return mdGlobals.DBLayer.MakeRealFieldName(Me.Table.SQLFieldPrefixTableAlias, Me.RealFieldName)
          End If
        End If
      End Function


      Public Overridable Function GetSQLEx(eSqlFlags As enSqlFlags, bForPostgresDeletedUpload As Boolean) As String
        If IsCalculatedField Then
          Return "/*" & RealFieldName & "*/ (" & GetCalculation(eSqlFlags) & ")"
        Else
          ' Non-calculated fields here always go through the DB layer's naming, whatever server is
          ' in use.
          Return mdGlobals.DBLayer.MakeRealFieldName(Me.Table.SQLFieldPrefixTableAlias, Me.RealFieldName)
        End If
      End Function

      Public Overridable Function GetSQLWithAlias(bFieldAlias As Boolean, TableAlias As String, Optional eSqlFlags As enSqlFlags = enSqlFlags.None) As String
        If IsCalculatedField Then
          ' bFieldAlias only matters for calculated fields, where the DB layer attaches
          ' RealFieldName as the column alias.
          If bFieldAlias = True Then
            Return mdGlobals.DBLayer.FieldForSQLCalculated(RealFieldName, GetCalculation(eSqlFlags))
          Else
            Return "/*" & RealFieldName & "*/ (" & GetCalculation(eSqlFlags) & ")"
          End If
        ElseIf String.IsNullOrEmpty(TableAlias) Then
          Return mdGlobals.DBLayer.MakeRealFieldName(Table.SQLFieldPrefixTableAlias, RealFieldName)
        Else
          Return mdGlobals.DBLayer.MakeRealFieldName(TableAlias, RealFieldName)
        End If
      End Function

      ''' <summary>
      ''' Only integer and float fields get a default display format; all others return Nothing.
      ''' </summary>
      Public Function GetDefaultFormat() As String
        Select Case FieldType
          Case enFieldType.enInt
            Return "#0"
          Case enFieldType.enFloat
            Return "#,##0.00"
        End Select
        Return Nothing
      End Function


      ''' <summary>
      ''' Like DotNetType, except that BLOB fields map to an image type here.
      ''' </summary>
      Public Function GetNETType() As System.Type
        Select Case FieldType

          Case enFieldType.enBLOB
            Return GetType(System.Drawing.Image)
          Case enFieldType.enBool
            Return GetType(Boolean)
          Case enFieldType.enInt, enFieldType.enAutoCounterInt
            Return GetType(Integer)
          Case enFieldType.enString, enFieldType.enAutoCounterXP, enFieldType.enMemo
            Return GetType(String)
          Case enFieldType.enDate, enFieldType.enTimeStamp
            Return GetType(Date)
          Case enFieldType.enFloat
            Return GetType(Double)
          Case Else
            Return GetType(String)
        End Select

      End Function

      ''' <summary>
      ''' Matches exactly five characters: a two-character part (digit then letter or digit, or
      ''' letter then digit), one digit, and a second such part. E.g. "1a2b3" matches, while "AB123"
      ''' fails because its first two characters are both letters.
      ''' </summary>
      Public Shared ReadOnly goFieldIdPattern As New Regex("^(([0-9][0-9a-zA-Z])|([a-zA-Z][0-9]))[0-9](([0-9][0-9a-zA-Z])|([a-zA-Z][0-9]))$", RegexOptions.Singleline)
      Public Const cstrMimevelDecimalIdPattern As String = "(([0-9][0-9a-zA-Z])|([a-zA-Z][0-9]))"
      Public Const cstrTableIdPattern As String = cstrMimevelDecimalIdPattern
      ''' <summary>
      ''' The same shape as goFieldIdPattern without anchors, for embedding in larger patterns.
      ''' </summary>
      Public Const cstrFieldIdPattern As String = cstrTableIdPattern & "[0-9]" & cstrTableIdPattern

      Private moFormatProvider As clFormatProvider = Nothing

      Public Joins() As JoinMapEntry
    End Class
  End Class
End Module
End Namespace
