' Collects the parts of a SQL statement and turns them into SQL text only when SQL is read. The
' parts are selected fields, tables or joins, WHERE and HAVING conditions, sort order, and insert
' or update values, kept in parallel collections and arrays. Field and table IDs are translated to
' server names through the data engine's FieldMap and TableMap, and values are formatted by
' GetCorrectValue as they are added, so the collections already hold SQL snippets. MakeStatement
' picks the statement shape from StatementType and the FROM source in this order: complex FROM
' text, then the added table list, then the join from SetupJoin. Execute reads SQL, runs it
' through the engine's execution layer, and after data changes empties the engine cache for the
' touched tables. Adding tables, joins or a complex FROM resets the others, so the order of those
' calls decides the FROM clause.
Option Compare Text

Imports System.Text
Imports mimevel.common.Exceptions

''' <summary>
''' Option Compare Text makes every string = and InStr in this class case-insensitive. So
''' TablePresent treats "Person" and "person" as the same table, and the ComplexFromClause setter
''' also strips a lowercase "from".
''' </summary>
Public Class clSQLQuery
    ''' <summary>
    ''' Aggregate applied to a selected field in TYPE_SELECTGROUP statements or to a where field.
    ''' GROUPFUNC_GROUP applies none: a selected field is then added to GROUP BY, and a where field
    ''' keeps its condition in WHERE instead of HAVING.
    ''' </summary>
    Public Enum GROUPFUNC
        GROUPFUNC_DOMSum
        GROUPFUNC_DOMMin
        GROUPFUNC_DOMMax
        GROUPFUNC_DOMFirst
        GROUPFUNC_DOMCount
        GROUPFUNC_GROUP
    End Enum

    ''' <summary>
    ''' Only the first five values produce statements. The StatementType setter keeps values up to
    ''' TYPE_DELETE and turns TYPE_NONE and TYPE_OTHER into TYPE_SELECT.
    ''' </summary>
    Public Enum STATEMENT_TYPE
        TYPE_SELECT
        TYPE_SELECTGROUP
        TYPE_INSERT
        TYPE_UPDATE
        TYPE_DELETE
        TYPE_NONE
        TYPE_OTHER
    End Enum

    ''' <summary>
    ''' Dialect switch read when rendering join keywords, TOP and LIMIT. It is set only through
    ''' SQLType and survives Reset_Renamed.
    ''' </summary>
    Public Enum SQL_TYPE
        SQL_TYPE_ACCESS
        SQL_TYPE_SQL_SERVER
        SQL_TYPE_MySQL
        SQL_TYPE_PostgreSQL
    End Enum

    ''' <summary>
    ''' Tells AddField how to treat its FieldName. NormalField is looked up in the FieldMap, RawData
    ''' becomes a quoted string literal, and PreparedData is emitted exactly as given.
    ''' </summary>
    Public Enum enExpressionType
        NormalField
        RawData
        PreparedData
    End Enum

    ''' <summary>
    ''' Supplies FieldMap, TableMap, DBInfo and the execution layer. Every name translation, every
    ''' value format and Execute go through it, so both constructors set it before init runs.
    ''' </summary>
    Private moDataEngine As clDataEngine

    Private Const GROUPFUNCTEXT_DOMSum As String = "sum"
    Private Const GROUPFUNCTEXT_DOMMin As String = "min"
    Private Const GROUPFUNCTEXT_DOMMax As String = "max"
    ''' <summary>
    ''' Same text as GROUPFUNCTEXT_DOMMin, so GROUPFUNC_DOMFirst is rendered as min(...).
    ''' </summary>
    Private Const GROUPFUNCTEXT_DOMFirst As String = "min"
    Private Const GROUPFUNCTEXT_DOMCount As String = "count"
    ''' <summary>
    ''' Empty text, so a GROUP field in a grouped SELECT is rendered as "(field)": parentheses with
    ''' no function name.
    ''' </summary>
    Private Const GROUPFUNCTEXT_GROUP As String = ""


    ''' <summary>
    ''' Message of the exception MakeStatement throws when an INSERT's first table name is blank.
    ''' </summary>
    Private Const ERR_TABLE_REQUIRED_DESC As String = "Table Name property must be set"
    Private Const ERR_LIST_REQUIRED_DESC As String = "Invalid argument; array or collection required."
    Private Const ERR_INVALID_VALUE_DESC As String = "Invalid argument type"
    Private Const ERR_INVALID_LISTITEM_DESC As String = "At least one element in the argument list is invalid"

    Private Enum ERR_NUMBERS
        ERR_TABLE_REQUIRED = 25000
        ERR_LIST_REQUIRED = 25010
        ERR_INVALID_VALUE = 25020
        ERR_INVALID_LISTITEM = 25030
    End Enum

    ''' <summary>
    ''' Sort expressions at 1-based positions, matched by index to pbOrderByDesc, whose slot 0 is a
    ''' placeholder that is never read.
    ''' </summary>
    Private pColOrderClause As clSCollection
    ''' <summary>
    ''' Each entry is a two-element String array: the rendered SQL expression, and the group
    ''' function number as text. Positions line up with pColFieldIDs and, for UPDATE and INSERT,
    ''' with pColValues; RemoveFieldAndValue and MakeStatement depend on that alignment.
    ''' </summary>
    Private pColFieldNames As clSCollection
    ''' <summary>
    ''' Raw field IDs as passed to AddField. The ID is used as key only on the first add, so
    ''' Fields.Exists tells whether an ID was ever added.
    ''' </summary>
    Private pColFieldIDs As clSCollection
    ''' <summary>
    ''' SQL-formatted values keyed by field name. They are emitted in order for INSERT VALUES and
    ''' paired by position with pColFieldNames for UPDATE.
    ''' </summary>
    Private pColValues As clSCollection
    ''' <summary>
    ''' Previous values, formatted like pColValues; filled by AddOldValue and read back by
    ''' GetRawOldValue.
    ''' </summary>
    Private pColOldValues As clSCollection
    ''' <summary>
    ''' SQL text of another query, used as the source of INSERT ... SELECT. It is emitted only when
    ''' pColValues is empty, and neither ClearValues nor Reset_Renamed empties it.
    ''' </summary>
    Private pInsertIntoSelect As String
    ''' <summary>
    ''' WHERE clause texts at 1-based positions, paired by index with piWhereLogic.
    ''' </summary>
    Private pColWhereClauses As clSCollection
    Private pColHavingClauses As clSCollection
    ''' <summary>
    ''' Field IDs and original, unformatted values of simple where clauses, keyed by field ID. Only
    ''' the first clause on each field is recorded; GetRawValue falls back to these values.
    ''' </summary>
    Private pColWhereFields As clSCollection
    Private pColWhereValues As clSCollection


    ''' <summary>
    ''' FROM text set through ComplexFromClause or SetupJoin(JoinMapEntry). When it is not empty it
    ''' wins over both the table list and the packed join.
    ''' </summary>
    Private psFromClause As String
    ''' <summary>
    ''' Table display forms ("sqlname alias"), 0-based. ReDim to -1 empties the array, so UBound =
    ''' -1 means no tables. INSERT, UPDATE and DELETE read only slot 0.
    ''' </summary>
    Private psTableNames() As String
    ''' <summary>
    ''' Raw table IDs as given to AddTable, kept apart from display names. SetupJoin and
    ''' ComplexFromClause leave them in place, so rights checks and cache clearing still see the
    ''' tables.
    ''' </summary>
    Private psTableIDs() As String
    Private pColTableIDs As clSCollection

    ''' <summary>
    ''' Holds "table1@*table2" from the most recent SetupJoin(string) call.
    ''' </summary>
    Private psJoinTables As String
    ''' <summary>
    ''' Join field pairs accumulated across SetupJoin calls. Pairs are separated by "||" and the two
    ''' fields of a pair by "@*"; for example "a@*b||c@*d" for two conditions.
    ''' </summary>
    Private psJoinFields As String

    ''' <summary>
    ''' One comparison operator shared by every pair in psJoinFields; the latest SetupJoin call sets
    ''' it.
    ''' </summary>
    Private piJoinOp As mdPublicEnums.enClause_Operator

    Private piJoinType As mdPublicEnums.JOIN_TYPE

    ''' <summary>
    ''' Logic of each where and having clause at the clause's 1-based position. The Clear methods
    ''' create slot 0, which is never read.
    ''' </summary>
    Private piWhereLogic() As mdPublicEnums.WHERE_CLAUSE_LOGIC
    Private piHavingLogic() As mdPublicEnums.WHERE_CLAUSE_LOGIC
    Private pbOrderByDesc() As Boolean

    Private piStatementType As STATEMENT_TYPE
    Private piSQLType As SQL_TYPE

    Private psSQL As String
    Private psOrderClause As String

    ''' <summary>
    ''' init sets -1. The TOP branch and the final PostgreSQL LIMIT branch act only when the value
    ''' is above zero.
    ''' </summary>
    Private plMaxRecords As Integer

    Private pbAutoQuote As Boolean
    Private pbAutoLike As Boolean
    Private pbAutoBracket As Boolean
    Private pbSkipDataBaseRightCheck As Boolean

    ''' <summary>
    ''' Separators that pack join tables and fields into single strings. A table or field name
    ''' containing either sequence would be split in the wrong place when MakeStatement unpacks
    ''' them.
    ''' </summary>
    Private Const Delimiter As String = "@*"
    Private Const Delimiter2 As String = "||"


    ''' <summary>
    ''' Decoded form of one pColFieldNames entry, produced by GetColFieldNameAndGroupType.
    ''' </summary>
    Public Structure FieldNameAndGroupFunction
        Public Fieldname As String
        Public GroupFunction As GROUPFUNC
    End Structure

    ''' <summary>
    ''' Both constructors differ only in where the data engine comes from; each ends in init.
    ''' </summary>
    Public Sub New(DataEngine As clDataEngine)
        moDataEngine = DataEngine
        init()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        ' Takes the engine from the data block, so the query translates names with that block's
        ' maps.
        moDataEngine = DataBlock.GetDataEngine
        init()
    End Sub


    Private Sub init()
        ' Reset_Renamed clears every part first. The flags and limit are set afterwards, and since
        ' Reset_Renamed never touches them, later resets keep whatever the caller chose.
        Reset_Renamed()
        pbAutoLike = True
        pbAutoQuote = True
        pbAutoBracket = True
        plMaxRecords = -1
    End Sub



    'adds a where clause that isn't necessarily just field = value.
    Public Sub AddComplexWhereClause(clause As String, Value As String, FieldNameForValue As String, Optional op As mdPublicEnums.enClause_Operator = mdPublicEnums.enClause_Operator.Clause_Equals, Optional logic As mdPublicEnums.WHERE_CLAUSE_LOGIC = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        ' Appends a free-form WHERE condition: the clause text in parentheses, the operator from
        ' TransformSQLOp, then the value. The logic flag goes into piWhereLogic at the same index
        ' the clause takes in pColWhereClauses. Unlike AddSimpleWhereClause, it records nothing in
        ' WhereFields or WhereValues and never routes to HAVING.
        Dim lIndex As Integer
        Dim sClause As String
        Dim sValue As String = ""
        ' UBound + 1 is the next 1-based slot because slot 0 is the placeholder. For example, with
        ' two clauses present UBound is 2 and the new logic goes to 3, matching the third clause.
        lIndex = UBound(piWhereLogic) + 1
        ReDim Preserve piWhereLogic(lIndex)
        piWhereLogic(lIndex) = logic
        sClause = " ( " & clause & ") " & mdPublicEnums.TransformSQLOp(op)
        ' An IN value is inserted exactly as given, so it must already be a complete list or
        ' subquery text.
        If op = mdPublicEnums.enClause_Operator.Clause_IN Then
            sValue = Value
        Else
            If FieldNameForValue <> "" Then
                ' The value is formatted as that field's SQL literal; NULL is allowed only for the
                ' IS operator. The operator passed on is always Clause_Equals, whatever op was.
                sValue = GetCorrectValue(FieldNameForValue, Value, (op = mdPublicEnums.enClause_Operator.Clause_IS), mdPublicEnums.enClause_Operator.Clause_Equals)
            Else
                sValue = Value
            End If
        End If
        sValue = " " & sValue
        sClause &= sValue
        pColWhereClauses.Add(sClause)
    End Sub

    Public Overloads Sub AddField(oField As mdFieldmap.FieldMap.Entry)
        ' Only the ID is passed on, so the entry is handled as a NormalField with no table name.
        AddField(oField.FieldID)
    End Sub

    'Add field to sql statement.  Table Name is important when adding tables with aliases.
    Public Overloads Sub AddField(FieldName As String, Optional TableName As String = "", _
                                  Optional GroupFunction As GROUPFUNC = GROUPFUNC.GROUPFUNC_GROUP, _
                                  Optional ExpressionType As enExpressionType = enExpressionType.NormalField, _
                                  Optional strAlias As String = "")
        ' Records the raw ID in pColFieldIDs and the rendered expression with its group function
        ' in pColFieldNames, then registers a table. IDs ending in "905" are skipped and leave the
        ' query unchanged.
        If Not FieldName.EndsWith("905") Then
            Dim sField As String = ""
            ' The ID becomes a key only the first time. A second add of the same ID is appended
            ' without a key, so positions stay aligned with pColFieldNames.
            If Not mdTools.IsValidMember(pColFieldIDs, FieldName) Then
                pColFieldIDs.Add(FieldName, FieldName)
            Else
                pColFieldIDs.Add(FieldName)
            End If
            Select Case ExpressionType
                Case enExpressionType.PreparedData
                    'don't prepare and alias to prevent errors in sql
                    sField = FieldName
                Case enExpressionType.RawData
                    sField = prepStringForSQL(FieldName)
                ' TableName is passed twice: by value as the alias and by reference as the return
                ' slot, so afterwards it holds the first two characters of FieldName. For example,
                ' FieldName "xy1234" with TableName "" leaves TableName as "xy", and
                ' AddTable("xy") follows.
                Case enExpressionType.NormalField
                    ' This is the most common use of the addfield method.
                    sField = GetCorrectFieldName(FieldName, TableName, TableName)
            End Select
            If strAlias <> "" Then
                ' The alias is trimmed and bracketed; for example alias " Total " gives "expr as
                ' [Total]".
                sField &= " as [" & mdToolsPrivate.Trim(strAlias) & "]"
            End If
            ' The group function is stored as its number in text form; GetColFieldNameAndGroupType
            ' converts it back.
            pColFieldNames.Add(New String() {sField, MakeInt(GroupFunction).ToString})
            ' AddTable clears any complex FROM text and any SetupJoin join. So adding a
            ' NormalField with a non-empty ID after SetupJoin or ComplexFromClause discards that
            ' join; only PreparedData or RawData fields with an empty TableName skip this call.
            If TableName <> "" Then AddTable(TableName)
        End If
    End Sub

    Public Overloads Sub AddFields(fields As System.Collections.Generic.List(Of mdFieldmap.FieldMap.Entry))
        ' Each entry is added by ID alone, as in the single-entry overload.
        For Each oField In fields
            AddField(oField.FieldID)
        Next
    End Sub

    Public Overloads Sub AddFields(ParamArray Args() As String)
        For Each sField In Args
            AddField(sField)
        Next
    End Sub

    Public Overloads Sub AddOrderClause(oField As mdFieldmap.FieldMap.Entry)
        AddOrderClause(oField.FieldID)
    End Sub

    ''' <summary>
    ''' The direction goes into pbOrderByDesc at the same 1-based index the expression takes in
    ''' pColOrderClause, and MakeStatement reads both by that index.
    ''' </summary>
    Public Overloads Sub AddOrderClause(FieldName As String, Optional OrderDesc As Boolean = False, Optional TableName As String = "")
        Dim lIndex As Integer
        Dim sField As String      'field name and group function BEFORE clause addition..

        'this will set the sort order of the field.
        'default sort order is ASC.  Set desc = TRUE to reverse it
        lIndex = UBound(pbOrderByDesc) + 1
        ReDim Preserve pbOrderByDesc(lIndex)
        pbOrderByDesc(lIndex) = OrderDesc

        ' TableName is overwritten through the ByRef parameter but not read afterwards. No table
        ' is registered, so the sort field's table has to come from the FROM source already set
        ' up.
        sField = GetCorrectFieldName(FieldName, TableName)
        pColOrderClause.Add(sField)
    End Sub

    Public Overloads Sub AddSimpleWhereClause(oField As mdFieldmap.FieldMap.Entry, Value As Object, Optional TableName As String = "", Optional GroupFunction As GROUPFUNC = GROUPFUNC.GROUPFUNC_GROUP, _
                     Optional op As mdPublicEnums.enClause_Operator = mdPublicEnums.enClause_Operator.Clause_Equals, _
                     Optional logic As mdPublicEnums.WHERE_CLAUSE_LOGIC = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, _
                     Optional bValueIsField As Boolean = False)
        AddSimpleWhereClause(oField.FieldID, Value, TableName, GroupFunction, op, logic, bValueIsField)
    End Sub

    'Adds a very simple where clause (FieldName = Value)
    'Note that the where clauses are ANDed
    Public Overloads Sub AddSimpleWhereClause(FieldName As String, Value As Object, Optional TableName As String = "", _
                         Optional GroupFunction As GROUPFUNC = GROUPFUNC.GROUPFUNC_GROUP, _
                         Optional op As mdPublicEnums.enClause_Operator = mdPublicEnums.enClause_Operator.Clause_Equals, _
                         Optional logic As mdPublicEnums.WHERE_CLAUSE_LOGIC = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, _
                         Optional bValueIsField As Boolean = False)


        ' Builds "field op value" from the FieldMap name and GetCorrectValue, optionally wrapping
        ' the field in an aggregate. With GROUPFUNC_GROUP the clause goes to WHERE; any other
        ' group function sends it to HAVING. The NOT modifier may be combined into op as a bit; it
        ' is split off first and later negates the whole clause.
        Dim lIndex As Integer
        Dim sField As String      'field name and group function BEFORE clause addition..
        Dim sClause As String     ' the full where string
        Dim sValue As String      ' the correct sql for the value
        Dim bNot As Boolean

        ' For example, op = Clause_Equals Or Modifier_NOT gives bNot True and op Clause_Equals,
        ' producing " NOT field = value".
        bNot = ((op And mdPublicEnums.enClause_Operator.Modifier_NOT) <> 0)
        op = op And (Not mdPublicEnums.enClause_Operator.Modifier_NOT)

        ' Only the first clause on a field is recorded, and its value is stored unformatted for
        ' GetRawValue.
        If Not mdTools.IsValidMember(pColWhereFields, FieldName) Then
            pColWhereFields.Add(FieldName, FieldName)
            pColWhereValues.Add(Value, FieldName)
        End If

        VarType(Value)


        ' The original TableName serves as the alias; the ByRef slot then receives the first two
        ' characters of FieldName.
        sField = GetCorrectFieldName(FieldName, TableName, TableName)
        If GroupFunction = GROUPFUNC.GROUPFUNC_GROUP Then
            sClause = sField
        Else
            ' This method will handle all group functions except "group"
            ' that case is trivial.  "group" is the only one that doesn't
            ' get applied to the field name in the where clause..
            sClause = GetCorrectGroupFunction(sField, GroupFunction)
        End If
        sClause &= " " & mdPublicEnums.TransformSQLOp(op)

        'convert the value into correct SQL notation
        If bValueIsField Then
            ' The value is read as a field ID, so a column is compared with a column, for example
            ' a.x = b.y.
            sValue = GetCorrectFieldName(CStr(Value), "")
        ElseIf (op = mdPublicEnums.enClause_Operator.Clause_EqualorGreaterorNull) OrElse (op = mdPublicEnums.enClause_Operator.Clause_EqualorLessorNull) OrElse (op = mdPublicEnums.enClause_Operator.Clause_EqualOrNull) Then
            ' These operators build their own complete clause, shaped "((fld is null) or
            ' (fld<op>val))", and leave sValue empty so only a trailing space is added.
            sValue = ""
            sClause = "((" & sField & " is null) or (" & sField & mdPublicEnums.TransformSQLOp(op) & GetCorrectValue(FieldName, Value, False) & "))"
        Else
            If op <> mdPublicEnums.enClause_Operator.Clause_IN AndAlso op <> mdPublicEnums.enClause_Operator.Clause_Between Then
                sValue = GetCorrectValue(FieldName, Value, (op = mdPublicEnums.enClause_Operator.Clause_IS), op)
            Else
                If op = mdPublicEnums.enClause_Operator.Clause_Between Then
                    ' BETWEEN expects Value to be an Object array with at least two items; the
                    ' result is " lo AND hi ". The first item is converted to text before
                    ' formatting; the second is passed as it is.
                    sValue = " " & GetCorrectValue(FieldName, CStr(CType(Value, Object())(0))) & " AND " & GetCorrectValue(FieldName, CType(Value, Object())(1)) & " "
                Else
                    ' Only IN reaches here. An array is formatted by GetCorrectValue; any other
                    ' value is taken as ready list or subquery text and put in parentheses
                    ' unchanged.
                    If op <> mdPublicEnums.enClause_Operator.Clause_IN OrElse IsArray(Value) Then
                        sValue = GetCorrectValue(FieldName, Value, (op = mdPublicEnums.enClause_Operator.Clause_IS), op)
                    Else
                        'Expression is a string
                        sValue = " ( " & CStr(Value) & " ) "
                    End If
                End If
            End If
        End If

        sValue = " " & sValue

        sClause &= sValue
        If bNot Then
            sClause = " NOT " & sClause
        End If
        ' The logic flag is stored in the array that belongs to the target collection, so
        ' MakeStatement finds it at the clause's own position.
        If GroupFunction = GROUPFUNC.GROUPFUNC_GROUP Then
            lIndex = UBound(piWhereLogic) + 1
            ReDim Preserve piWhereLogic(lIndex)
            piWhereLogic(lIndex) = logic
            pColWhereClauses.Add(sClause)
        Else
            lIndex = UBound(piHavingLogic) + 1
            ReDim Preserve piHavingLogic(lIndex)
            piHavingLogic(lIndex) = logic
            pColHavingClauses.Add(sClause)
        End If
    End Sub

    ''' <summary>
    ''' Registers a table in two places. The display form "sqlname alias" goes into psTableNames,
    ''' deduplicated by text; the raw ID goes into psTableIDs and pColTableIDs, deduplicated by ID.
    ''' So the same ID added with two aliases gives two FROM entries but one ID.
    ''' </summary>
    Public Sub AddTable(TableName As String, Optional Alias_Renamed As String = "")
        Dim sTable As String
        Dim lIndex As Integer
        ' Trim removes the trailing space when no alias is given, so adding "Person" twice, once
        ' with an empty alias, counts as one table.
        sTable = mdToolsPrivate.Trim(GetCorrectTableName(TableName) & " " & Alias_Renamed)

        'add to table list (usually one for Update, insert, delete and many for select)
        If Not TablePresent(sTable) Then
            lIndex = UBound(psTableNames) + 1
            ReDim Preserve psTableNames(lIndex)
            psTableNames(lIndex) = sTable
        End If
        If Not TableIDPresent(TableName) Then
            lIndex = UBound(psTableIDs) + 1
            ReDim Preserve psTableIDs(lIndex)
            psTableIDs(lIndex) = TableName
            pColTableIDs.Add(TableName, TableName)
        End If

        'if a table is added after a join is specified, the auto generated
        'sql joins are no longer desired.
        psFromClause = ""
        psJoinTables = ""
        psJoinFields = ""
        piJoinOp = mdPublicEnums.enClause_Operator.Clause_Equals
        piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN
    End Sub

    Public Overloads Sub AddOldValue(Value As Object, Optional FieldName As String = "")
        'add a field/value to the update clause.. (Update tablename set fieldname = value)
        If mdTools.IsValidMember(pColOldValues, FieldName) Then
            pColOldValues.Add(GetCorrectValue(FieldName, Value))
        Else
            pColOldValues.Add(GetCorrectValue(FieldName, Value), FieldName)
        End If
    End Sub


    Public Overloads Sub AddValue(Value As Object, Optional FieldName As String = "", Optional bRaw As Boolean = False)
        'add a field/value to the update clause.. (Update tablename set fieldname = value)
        If TypeOf Value Is clSQLQuery Then
            'Assume we want an Insert into (...) Select ...
            pInsertIntoSelect = DirectCast(Value, clSQLQuery).SQL
        Else
            If bRaw Then
                ' Raw text is wrapped in parentheses with no quoting or escaping; for example "a +
                ' 1" becomes "(a + 1)".
                pColValues(FieldName) = "(" & CStr(Value) & ")"
            Else
                pColValues(FieldName) = GetCorrectValue(FieldName, Value)
            End If
        End If
    End Sub

    Public Overloads Sub AddFieldAndValue(FieldName As String, Value As Object, _
                                          Optional ExpressionType As enExpressionType = enExpressionType.NormalField)
        ' Checking Fields first keeps a field from being listed twice when only its value is
        ' replaced.
        If Not Fields.Exists(FieldName) Then
            AddField(FieldName, , , ExpressionType)
        End If
        AddValue(Value, FieldName)
    End Sub

    Public Overloads Sub AddFieldAndValue(oFieldData As clRowData.clFieldData)
        ' The clFieldData object itself is passed as the value, so GetCorrectValue uses its own
        ' GetSQL output.
        AddFieldAndValue(oFieldData.Field, oFieldData)
    End Sub

    Public Overloads Sub AddFieldAndValue(oField As mdFieldmap.FieldMap.Entry, Value As Object)
        AddFieldAndValue(oField.FieldID, Value)
    End Sub

    Public Overloads Sub AddFieldsAndValues(vFieldData As IEnumerable)
        Dim oFieldData As clRowData.clFieldData
        For Each oItem In vFieldData
            ' Every item must be a clRowData.clFieldData; CType raises an InvalidCastException on
            ' any other type.
            oFieldData = CType(oItem, clRowData.clFieldData)
            AddFieldAndValue(oFieldData.FieldID, oFieldData)
        Next
    End Sub

    Public Overloads Sub AddValues(Args() As Object)
        Dim Value As Object

        For Each Value In Args
            ' Keys are built from the current count. For example, with two values already stored
            ' the next key is "auto_2"; no fields are added.
            AddValue(Value, "auto_" & Values.Count.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Besides the FROM text and join, this also empties the table IDs. Tables and TablesCol then
    ''' report nothing, and Execute skips cache clearing.
    ''' </summary>
    Public Sub ClearFromClause()
        'clear the from clause
        psFromClause = ""
        psJoinTables = ""
        psJoinFields = ""
        piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN
        piJoinOp = mdPublicEnums.enClause_Operator.Clause_Equals
        ReDim psTableNames(-1)
        ReDim psTableIDs(-1)
        pColTableIDs = New clSCollection
    End Sub

    Public Sub ClearWhereClause()
        pColWhereClauses = New clSCollection
        pColWhereFields = New clSCollection
        pColWhereValues = New clSCollection
        ' ReDim(0) leaves one placeholder slot, so logic indices stay 1-based like the clause
        ' collection.
        ReDim piWhereLogic(0)
    End Sub

    Public Sub ClearHavingClause()
        pColHavingClauses = New clSCollection
        ReDim piHavingLogic(0)
    End Sub

    Public Sub ClearOrderClause()
        pColOrderClause = New clSCollection
        ReDim pbOrderByDesc(0)
    End Sub

    Public Sub ClearFields()
        pColFieldNames = New clSCollection
        pColFieldIDs = New clSCollection
    End Sub

    Public Sub ClearValues()
        pColValues = New clSCollection
        pColOldValues = New clSCollection
    End Sub

    Public Sub RemoveFieldAndValue(oField As mdFieldmap.FieldMap.Entry)
        ' Acts only for UPDATE and INSERT. It finds the first 1-based position whose ID matches,
        ' removes that position from field IDs, field names and values (and old values for
        ' UPDATE), then calls itself again until no match remains. This depends on those
        ' collections being aligned by position.
        If piStatementType = STATEMENT_TYPE.TYPE_UPDATE OrElse piStatementType = STATEMENT_TYPE.TYPE_INSERT Then
            Dim lIdx As Integer = -1
            For i As Integer = 1 To pColFieldIDs.Count
                If mdTypes.MakeText(pColFieldIDs.Item(i)) = oField.FieldID Then
                    lIdx = i
                    Exit For
                End If
            Next
            If lIdx > -1 Then
                pColFieldIDs.Remove(lIdx)
                pColFieldNames.Remove(lIdx)
                pColValues.Remove(lIdx)
                If piStatementType = STATEMENT_TYPE.TYPE_UPDATE Then
                    pColOldValues.Remove(lIdx)
                End If
                RemoveFieldAndValue(oField)
            End If
        End If
    End Sub

    'resets the query object without resetting the object
    'itself.. this way, recreating the object does not need
    ' to be done.. just set some stuff and go
    Public Sub Reset_Renamed()
        ' Clears all parts and sets the statement type back to SELECT. MaxRecords, SQLType, the
        ' Auto flags, the rights-check flag and any INSERT ... SELECT source are kept.
        ClearFromClause()
        ClearWhereClause()
        ClearHavingClause()
        ClearOrderClause()
        ClearFields()
        ClearValues()
        piStatementType = STATEMENT_TYPE.TYPE_SELECT
    End Sub

    Public Sub SetupJoin(oJME As mdFieldmap.JoinMapEntry, Optional JoinType As mdPublicEnums.JOIN_TYPE = mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        ' The FieldMap, ObjectMap and TableMap are required for SetupJoin to
        ' function properly.
        '
        ' SetupJoin uses the fields, objects and tables to set up joins correctly
        ' BE CAREFUL: if you add a table with addtable(tablename, alias), this will override
        ' the SetupJoin() table name and join info if you call addtable() AFTER setupjoin().
        Dim sFrom As String
        ' Builds a complete FROM text "table1 <join> table2 ON f1 = f2 AND owner1 = owner2", plus
        ' "AND t2field = <dest>" when Table2Field is set. The text is stored through
        ' ComplexFromClause, which clears the table list and any packed join. JoinType goes
        ' straight to TransformJoinString, without the dialect adjustments of the other overload.
        sFrom = moDataEngine.TableMap(oJME.Table1).SQLTableName & mdPublicEnums.TransformJoinString(JoinType)
        sFrom &= moDataEngine.TableMap(oJME.Table2).SQLTableName & " ON "
        sFrom &= moDataEngine.FieldMap(oJME.Field1).RealFieldName & " = " & moDataEngine.FieldMap(oJME.Field2).RealFieldName
        sFrom &= " AND " & moDataEngine.FieldMap(oJME.Owner1).RealFieldName & " = " & moDataEngine.FieldMap(oJME.Owner2).RealFieldName
        If mdTools.IsNotEmpty(oJME.Table2Field) Then
            sFrom &= " AND " & moDataEngine.FieldMap(oJME.Table2Field).RealFieldName & String.Format(" = {0} ", oJME.GetJoinDestTable)
        End If

        ComplexFromClause = sFrom
    End Sub

    'sets up join table information:
    'Table1 is the first table in the join statement.
    'Table2 is the second table.
    'Field1 is the field in Table1 to join by
    'Field2 is the field in Table2 to join by...
    'Example:
    '
    '    Select * from person left join course on Course_ID = person_id.
    '
    'Becomes:
    '    qry.setupjoin("person", "person_id", "course", "course_id")
    '
    'Extended join types are now accepted - for all except for Access. You can now define left/right/full join with this function :).

    Public Sub SetupJoin(Table1 As String, Field1 As String, _
                         Table2 As String, Field2 As String, _
                         Optional op As mdPublicEnums.enClause_Operator = mdPublicEnums.enClause_Operator.Clause_Equals, _
                         Optional JoinType As mdPublicEnums.JOIN_TYPE = mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        ' The FieldMap, ObjectMap and TableMap are required for SetupJoin to
        ' function properly.
        '
        ' SetupJoin uses the fields, objects and tables to set up joins correctly
        ' BE CAREFUL: if you add a table with addtable(tablename, alias), this will override
        ' the SetupJoin() table name and join info if you call addtable() AFTER setupjoin().

        Dim sTable1 As String
        ' Stores the join in packed strings rather than text. Each call adds one field pair to
        ' psJoinFields but replaces psJoinTables, so repeated calls give an AND list of conditions
        ' between the tables of the last call. For example, calls with fields (a, b) and then (x,
        ' y) give "a@*b||x@*y".
        Dim sTable2 As String
        Dim sField1 As String
        Dim sField2 As String
        'get the info from the fieldmap and other maps
        sTable1 = GetCorrectTableName(Table1)
        sTable2 = GetCorrectTableName(Table2)
        ' GetCorrectFieldName overwrites Table1 and Table2 through ByRef. This has no effect here
        ' because the table names were already resolved above.
        sField1 = GetCorrectFieldName(Field1, Table1)
        sField2 = GetCorrectFieldName(Field2, Table2)

        'allow joining on the same field in different tables
        'but don't allow it in the same table
        'also don't allow joining the same tables two times.
        If psJoinTables = "" Then
            psJoinFields = sField1 & Delimiter & sField2
        Else
            psJoinFields = psJoinFields & Delimiter2 & sField1 & Delimiter & sField2
        End If
        psJoinTables = sTable1 & Delimiter & sTable2
        piJoinOp = op

        ' LEFT and RIGHT are taken as given. FULL is taken only for SQL_SERVER; for any other
        ' dialect the current join type is kept, so an Access query already set to LEFT stays
        ' LEFT. Values outside the range also keep the current type.
        If JoinType >= mdPublicEnums.JOIN_TYPE.LEFT_JOIN AndAlso JoinType <= mdPublicEnums.JOIN_TYPE.FULL_JOIN Then
            If JoinType = mdPublicEnums.JOIN_TYPE.FULL_JOIN Then
                piJoinType = IIf(piSQLType = SQL_TYPE.SQL_TYPE_SQL_SERVER, mdPublicEnums.JOIN_TYPE.FULL_JOIN, IIf(piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN, mdPublicEnums.JOIN_TYPE.INNER_JOIN, piJoinType))
            Else
                piJoinType = JoinType
            End If
        Else
            If piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN Then
                piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN
            End If
        End If

        ' Clearing the table list and the complex FROM lets MakeStatement fall through to this
        ' join; the table IDs are kept.
        ReDim psTableNames(-1)
        psFromClause = ""
    End Sub


    'properties

    Public Property AutoBracket() As Boolean
        Get
            AutoBracket = pbAutoBracket
        End Get
        Set(Value As Boolean)
            pbAutoBracket = Value
        End Set
    End Property

    Public Property AutoLike() As Boolean
        Get
            AutoLike = pbAutoLike
        End Get
        Set(Value As Boolean)
            pbAutoLike = Value
        End Set
    End Property

    Public Property AutoQuote() As Boolean
        Get
            AutoQuote = pbAutoQuote
        End Get
        Set(Value As Boolean)
            pbAutoQuote = Value
        End Set
    End Property

    Public Property ComplexFromClause() As String
        Get
            ComplexFromClause = psFromClause
        End Get
        Set(Value As String)
            Dim aTmp() As String
            Dim sTmp As String
            'If someone puts FROM in the line, the resulting SQL statement
            'does not function true.. if its there, remove it..
            sTmp = mdToolsPrivate.Trim(Value)
            ' Text starting with FROM, in any case, loses that keyword; for example "from a join b
            ' on x = y" becomes "a join b on x = y".
            If mdToolsPrivate.Left(Value, 4) = "FROM" Then
                aTmp = mdToolsPrivate.Split(sTmp, "FROM", -1, CompareMethod.Text)
                psFromClause = mdToolsPrivate.Trim(aTmp(1))
            Else
                psFromClause = sTmp
            End If
            ' Setting the property always clears the table list and join state. Assigning an empty
            ' string therefore leaves no FROM source, and SELECT statements then render no head.
            ReDim psTableNames(-1)
            psJoinTables = ""
            psJoinFields = ""
            piJoinOp = mdPublicEnums.enClause_Operator.Clause_Equals
            piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN
        End Set
    End Property

    Public Property JoinType() As mdPublicEnums.JOIN_TYPE
        Get
            JoinType = piJoinType
        End Get
        Set(Value As mdPublicEnums.JOIN_TYPE)
            ' Only values from LEFT_JOIN to FULL_JOIN are accepted; anything else is ignored. FULL
            ' is refused only when SQLType is Access and the current type is INNER, which then
            ' stays INNER.
            If Value >= mdPublicEnums.JOIN_TYPE.LEFT_JOIN AndAlso Value <= mdPublicEnums.JOIN_TYPE.FULL_JOIN Then
                If Value = mdPublicEnums.JOIN_TYPE.FULL_JOIN Then
                    If piSQLType = SQL_TYPE.SQL_TYPE_ACCESS AndAlso piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN Then
                        piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN
                    Else
                        piJoinType = Value
                    End If
                Else
                    piJoinType = Value
                End If
            End If
        End Set
    End Property

    Public Property StatementType() As STATEMENT_TYPE
        Get
            StatementType = piStatementType
        End Get
        Set(Value As STATEMENT_TYPE)
            ' TYPE_NONE and TYPE_OTHER, which lie above TYPE_DELETE, are stored as TYPE_SELECT.
            piStatementType = IIf(Value <= STATEMENT_TYPE.TYPE_DELETE, Value, STATEMENT_TYPE.TYPE_SELECT)
        End Set
    End Property

    Public Property SQLType() As SQL_TYPE
        Get
            SQLType = piSQLType
        End Get
        Set(Value As SQL_TYPE)
            piSQLType = Value
        End Set
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            ' Returns the internal array itself, with IDs in the order they were added.
            Tables = psTableIDs
        End Get
    End Property

    Public ReadOnly Property TablesCol() As clSCollection
        Get
            TablesCol = pColTableIDs
        End Get
    End Property

    Public ReadOnly Property Fields() As clSCollection
        Get
            Fields = pColFieldIDs
        End Get
    End Property

    Public ReadOnly Property Values() As clSCollection
        Get
            Values = pColValues
        End Get
    End Property

    Public ReadOnly Property OldValues() As clSCollection
        Get
            OldValues = pColOldValues
        End Get
    End Property

    Public ReadOnly Property WhereFields As clSCollection
        Get
            Return pColWhereFields
        End Get
    End Property

    Public ReadOnly Property WhereValues As clSCollection
        Get
            Return pColWhereValues
        End Get
    End Property

    Public ReadOnly Property SQL() As String
        Get
            ' The statement is rebuilt on every read, so it reflects the latest changes. Reading
            ' SQL can also throw, for example on an INSERT whose first table name is blank.
            MakeStatement()
            SQL = psSQL
        End Get
    End Property

    Public ReadOnly Property TableCount() As Integer
        Get
            ' Counts display names, which SetupJoin and ComplexFromClause clear. So it can be 0
            ' while Tables still lists IDs.
            TableCount = UBound(psTableNames) + 1
        End Get
    End Property

    Public Property MaxRecords() As Integer
        Get
            MaxRecords = plMaxRecords
        End Get
        Set(Value As Integer)
            plMaxRecords = Value
        End Set
    End Property

    Friend WriteOnly Property SkipDataBaseRightCheck() As Boolean
        Set(value As Boolean)
            ' When True, MakeStatement skips RequiresDatabaseChangeRight for INSERT, UPDATE and
            ' DELETE.
            pbSkipDataBaseRightCheck = value
        End Set
    End Property

    ' private:
    Private ReadOnly Property LikeCharacter() As String
        Get
            ' "%" is the wildcard for every dialect except Access, which gets "*".
            If piSQLType <> SQL_TYPE.SQL_TYPE_ACCESS Then
                Return "%"
            End If
            Return "*"
        End Get
    End Property


    ' method that extract the data from pColFieldNames... 
    Private Function GetColFieldNameAndGroupType(number As Integer) As FieldNameAndGroupFunction
        Dim result As FieldNameAndGroupFunction
        ' Entries are stored as String arrays; DirectCast to Object() works through array
        ' covariance. arr(1) holds the group function number as text and is converted back to the
        ' enum.
        Dim arr() As Object = DirectCast(pColFieldNames.Item(number), Object())
        result.Fieldname = CType(arr(0), String)
        result.GroupFunction = CType(arr(1), GROUPFUNC)
        Return result
    End Function

    ''' <summary>
    ''' Renders psSQL in three stages. First comes the statement head: SELECT with its FROM, or the
    ''' target table for INSERT, UPDATE and DELETE. Then WHERE (all but INSERT), HAVING (SELECTGROUP
    ''' only) and ORDER BY (both SELECT types) are built in separate builders. Finally they are
    ''' appended in that order, each on a new line. When the head is empty, for example a SELECT
    ''' with no FROM source, no WHERE or HAVING is added.
    ''' </summary>
    Private Sub MakeStatement()
        Dim sSelect As StringBuilder
        Dim sOrder As StringBuilder
        Dim sGroupBy As StringBuilder
        Dim sHaving As StringBuilder
        Dim sFinal As StringBuilder

        Dim ParaCount, lCount As Integer
        Dim lOpenGroups As Integer
        Dim wlWhereLogicType As mdPublicEnums.WHERE_CLAUSE_LOGIC
        Dim jc() As String
        Dim jf() As String
        Dim sTmp() As String

        sSelect = New StringBuilder
        sOrder = New StringBuilder

        sHaving = New StringBuilder
        sGroupBy = New StringBuilder

        sFinal = New StringBuilder

        Select Case piStatementType
            Case STATEMENT_TYPE.TYPE_SELECTGROUP
                ' A grouped select renders only when it has a FROM source: tables, a packed join
                ' or complex text.
                If (UBound(psTableNames) >= 0) OrElse (psJoinTables <> "") OrElse (psFromClause <> "") Then


                    sFinal.Append("SELECT ")
                    If pColFieldNames.Count = 0 Then
                        sFinal.Append("* ")
                    Else
                        For lCount = 1 To pColFieldNames.Count
                            Dim o = GetColFieldNameAndGroupType(lCount)
                            Dim gf = o.GroupFunction
                            ' Every field is wrapped in its function. For example, field a with
                            ' DOMSum and field b with GROUP give "SELECT sum(a),  (b) " and "GROUP
                            ' BY b".
                            sFinal.Append(GetGroupFunction(gf) & "(" & o.Fieldname & ")")
                            If gf = GROUPFUNC.GROUPFUNC_GROUP Then
                                If sGroupBy.Length = 0 Then
                                    sGroupBy.Append("GROUP BY ")
                                Else
                                    sGroupBy.Append(", ")
                                End If
                                sGroupBy.Append(o.Fieldname)
                            End If
                            If lCount <> pColFieldNames.Count Then sFinal.Append(", ")
                            sFinal.Append(" ")
                        Next lCount
                    End If

                    'add from clause
                    sFinal.Append(vbCrLf & "FROM ")
                    If Len(psFromClause) > 0 Then
                        'complex from statements are given preference over
                        'auto generated from statements
                        sFinal.Append(psFromClause)
                    Else
                        'add generic auto generated joins or tables first.
                        If UBound(psTableNames) >= 0 Then
                            For lCount = 0 To UBound(psTableNames)
                                sFinal.Append(psTableNames(lCount))
                                If lCount <> UBound(psTableNames) Then sFinal.Append(", " & vbCrLf)
                            Next lCount
                        Else

                            ' jc receives the two table names and jf one entry per field pair.
                            jc = mdToolsPrivate.Split(psJoinTables, Delimiter, -1, CompareMethod.Text)
                            jf = mdToolsPrivate.Split(psJoinFields, Delimiter2, -1, CompareMethod.Text)

                            'Now this method uses the setupjoin() 
                            sFinal.Append(jc(0))
                            sFinal.Append(" ")

                            'make sure pijointype is nonzero
                            If piJoinType < mdPublicEnums.JOIN_TYPE.LEFT_JOIN OrElse piJoinType > mdPublicEnums.JOIN_TYPE.FULL_JOIN Then
                                piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN
                            End If

                            Select Case piJoinType
                                Case mdPublicEnums.JOIN_TYPE.INNER_JOIN
                                    sFinal.Append(" INNER ")
                                Case mdPublicEnums.JOIN_TYPE.LEFT_JOIN
                                    sFinal.Append(" LEFT ")
                                Case mdPublicEnums.JOIN_TYPE.RIGHT_JOIN
                                    sFinal.Append(" RIGHT ")
                                Case mdPublicEnums.JOIN_TYPE.FULL_JOIN
                                    ' FULL on Access is rendered as INNER here as well.
                                    sFinal.Append(IIf(piSQLType = SQL_TYPE.SQL_TYPE_ACCESS, " INNER ", " FULL "))
                            End Select

                            sFinal.Append("JOIN " & jc(1) & " ON ")

                            ' Each pair becomes "left op right", with unqualified names prefixed
                            ' by their table, and pairs are joined by AND. For example, tables
                            ' "P@*C" and fields "id@*pid" give "P  INNER JOIN C ON P.id <op>
                            ' C.pid".
                            For ParaCount = LBound(jf) To UBound(jf)
                                sTmp = mdToolsPrivate.Split(jf(ParaCount), Delimiter, -1, CompareMethod.Text)
                                If InStr(sTmp(0), ".") > 0 Then
                                    sFinal.Append(sTmp(0))
                                Else
                                    sFinal.Append(jc(0) & "." & sTmp(0))
                                End If
                                sFinal.Append(" " & mdPublicEnums.TransformSQLOp(piJoinOp) & " ")
                                If InStr(sTmp(1), ".") > 0 Then
                                    sFinal.Append(sTmp(1))
                                Else
                                    sFinal.Append(jc(1) & "." & sTmp(1))
                                End If
                                If ParaCount < UBound(jf) Then
                                    sFinal.Append(" AND ")
                                End If
                            Next ParaCount
                        End If
                    End If
                End If
            Case STATEMENT_TYPE.TYPE_SELECT
                If (UBound(psTableNames) >= 0) OrElse (psJoinTables <> "") OrElse (psFromClause <> "") Then

                    sFinal.Append("SELECT ")
                    ' TOP requires the engine's database type to be SQL Server, MaxRecords above
                    ' zero and SQLType not MySQL or PostgreSQL. For example, MaxRecords 10 gives
                    ' "SELECT  TOP 10 ".
                    If moDataEngine.DBInfo.DBType = clDataEngine.enDBType.SQL_SQLSERVER AndAlso plMaxRecords > 0 AndAlso piSQLType <> SQL_TYPE.SQL_TYPE_MySQL AndAlso piSQLType <> SQL_TYPE.SQL_TYPE_PostgreSQL Then
                        sFinal.Append(" TOP " & CStr(plMaxRecords) & " ")
                    End If
                    If pColFieldNames.Count = 0 Then
                        sFinal.Append("* ")
                    Else
                        For lCount = 1 To pColFieldNames.Count
                            ' A plain select ignores the group functions stored with the fields
                            ' and lists only the expressions.
                            sFinal.Append(GetColFieldNameAndGroupType(lCount).Fieldname)
                            If lCount <> pColFieldNames.Count Then sFinal.Append(",")
                            sFinal.Append(" ")
                        Next lCount
                    End If

                    'add from clause
                    sFinal.Append(vbCrLf & "FROM ")
                    If Len(psFromClause) > 0 Then
                        'complex from statements are given preference over
                        'auto generated from statements
                        sFinal.Append(psFromClause)
                    Else
                        'add generic auto generated joins or tables first.
                        If UBound(psTableNames) >= 0 Then
                            For lCount = 0 To UBound(psTableNames)
                                sFinal.Append(psTableNames(lCount))
                                If lCount <> UBound(psTableNames) Then sFinal.Append(", " & vbCrLf)
                            Next lCount
                        Else

                            ' The join is rendered exactly as in the grouped branch, so a change
                            ' to the join format has to be made in both.
                            jc = mdToolsPrivate.Split(psJoinTables, Delimiter, -1, CompareMethod.Text)

                            jf = mdToolsPrivate.Split(psJoinFields, Delimiter2, -1, CompareMethod.Text)

                            'Now this method uses the setupjoin() 
                            sFinal.Append(jc(0))
                            sFinal.Append(" ")

                            'make sure pijointype is nonzero
                            If piJoinType < mdPublicEnums.JOIN_TYPE.LEFT_JOIN OrElse piJoinType > mdPublicEnums.JOIN_TYPE.FULL_JOIN Then
                                piJoinType = mdPublicEnums.JOIN_TYPE.INNER_JOIN
                            End If
                            Select Case piJoinType
                                Case mdPublicEnums.JOIN_TYPE.INNER_JOIN
                                    sFinal.Append(" INNER ")
                                Case mdPublicEnums.JOIN_TYPE.LEFT_JOIN
                                    sFinal.Append(" LEFT ")
                                Case mdPublicEnums.JOIN_TYPE.RIGHT_JOIN
                                    sFinal.Append(" RIGHT ")
                                Case mdPublicEnums.JOIN_TYPE.FULL_JOIN
                                    'The access ODBC driver does not understand the full JOIN syntax, so default to inner join
                                    sFinal.Append(IIf(piSQLType = SQL_TYPE.SQL_TYPE_ACCESS, " INNER ", " FULL "))
                            End Select

                            sFinal.Append("JOIN " & jc(1) & " ON ")

                            For ParaCount = LBound(jf) To UBound(jf)
                                sTmp = mdToolsPrivate.Split(jf(ParaCount), Delimiter, -1, CompareMethod.Text)
                                If InStr(sTmp(0), ".") > 0 Then
                                    sFinal.Append(sTmp(0))
                                Else
                                    sFinal.Append(jc(0) & "." & sTmp(0))
                                End If
                                sFinal.Append(" " & mdPublicEnums.TransformSQLOp(piJoinOp) & " ")
                                If InStr(sTmp(1), ".") > 0 Then
                                    sFinal.Append(sTmp(1))
                                Else
                                    sFinal.Append(jc(1) & "." & sTmp(1))
                                End If
                                If ParaCount < UBound(jf) Then
                                    sFinal.Append(" AND ")
                                End If
                            Next ParaCount
                        End If
                    End If
                End If
            Case STATEMENT_TYPE.TYPE_INSERT
                ' An INSERT needs a table added first; a blank first table name raises an
                ' exception with ERR_TABLE_REQUIRED_DESC.
                If mdToolsPrivate.Trim(psTableNames(0)) = "" Then
                    'can't make an insert statement until table is added to query object
                    Throw New MimevelException(ERR_TABLE_REQUIRED_DESC)
                End If
                ' The rights check uses the first table ID and runs before any INSERT text is
                ' built.
                If Not pbSkipDataBaseRightCheck Then clDataEngine.RequiresDatabaseChangeRight(psTableIDs(0))
                sFinal.Append("INSERT INTO " & psTableNames(0))
                If pColFieldNames.Count > 0 Then
                    sFinal.Append(" (")
                    For ParaCount = 1 To pColFieldNames.Count
                        sFinal.Append(GetColFieldNameAndGroupType(ParaCount).Fieldname)
                        If ParaCount <> pColFieldNames.Count Then sFinal.Append(", ")
                    Next ParaCount
                    sFinal.Append(")")
                End If
                ' VALUES wins over INSERT ... SELECT: pInsertIntoSelect is used only when no
                ' values were added.
                If pColValues.Count > 0 Then
                    sFinal.Append(vbCrLf & " VALUES (")
                    For ParaCount = 1 To pColValues.Count
                        sFinal.Append(pColValues.Item(ParaCount))
                        If ParaCount <> pColValues.Count Then sFinal.Append(", ")
                    Next ParaCount
                    sFinal.Append(")")
                ElseIf pInsertIntoSelect <> "" Then
                    sFinal.Append(" " & pInsertIntoSelect)
                End If
            Case STATEMENT_TYPE.TYPE_UPDATE
                ' The rights check for UPDATE runs even when nothing is rendered afterwards.
                If Not pbSkipDataBaseRightCheck Then clDataEngine.RequiresDatabaseChangeRight(psTableIDs(0))
                If pColFieldNames.Count > 0 AndAlso pColValues.Count > 0 AndAlso psTableNames(0) <> "" Then
                    ' Fields and values are paired by position up to the shorter count. For
                    ' example, 3 fields and 2 values give "SET f1 = v1, f2 = v2".
                    Dim lMin As Integer = IIf(pColFieldNames.Count > pColValues.Count, pColValues.Count, pColFieldNames.Count)
                    sFinal.Append("UPDATE " & psTableNames(0) & vbCrLf & " SET ")
                    For ParaCount = 1 To lMin
                        sFinal.Append(GetColFieldNameAndGroupType(ParaCount).Fieldname & " = " & CStr(pColValues.Item(ParaCount)))
                        If ParaCount <> lMin Then sFinal.Append(", ")
                    Next ParaCount
                End If
            Case STATEMENT_TYPE.TYPE_DELETE
                If Not pbSkipDataBaseRightCheck Then clDataEngine.RequiresDatabaseChangeRight(psTableIDs(0))
                If psTableNames(0) <> "" Then
                    sFinal.Append("DELETE FROM " & psTableNames(0))
                End If
            Case Else
        End Select

        ' Where clauses are skipped for INSERT and whenever no head was rendered.
        If (piStatementType <> STATEMENT_TYPE.TYPE_INSERT) AndAlso (sFinal.Length > 0) Then
            'add where clauses.
            For ParaCount = 1 To pColWhereClauses.Count
                If ParaCount = 1 Then sSelect.Append("WHERE")
                ' A SUB_OR clause opens a parenthesized group joined to what precedes by AND;
                ' SUB_AND opens one joined by OR. Later clauses with the same logic stay in the
                ' group, and the first clause with different logic closes it. Groups do not nest.
                ' For example, logics AND, SUB_OR, SUB_OR, AND on c1..c4 give "WHERE (c1) AND (
                ' (c2) OR (c3) ) AND (c4)".
                If lOpenGroups = 0 AndAlso piWhereLogic(ParaCount) = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR Then
                    wlWhereLogicType = piWhereLogic(ParaCount)
                    lOpenGroups += 1
                    If ParaCount > 1 Then sSelect.Append(" AND " & vbCrLf)
                    sSelect.Append(" ( ")
                ElseIf lOpenGroups = 0 AndAlso piWhereLogic(ParaCount) = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_AND Then
                    wlWhereLogicType = piWhereLogic(ParaCount)
                    lOpenGroups += 1
                    If ParaCount > 1 Then sSelect.Append(" OR " & vbCrLf)
                    sSelect.Append(" ( ")
                ElseIf ParaCount > 1 Then

                    If lOpenGroups <> 0 AndAlso piWhereLogic(ParaCount) <> wlWhereLogicType Then
                        lOpenGroups -= 1
                        sSelect.Append(" ) ")
                    End If

                    ' Inside a SUB_AND group the clauses are joined by AND, and inside a SUB_OR
                    ' group by OR. Outside groups, AND or OR follows each clause's own logic; the
                    ' first clause's logic adds no connector.
                    Select Case piWhereLogic(ParaCount)
                        Case mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_AND
                            sSelect.Append(" AND" & vbCrLf)
                        Case mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_NOR
                            sSelect.Append(" OR" & vbCrLf)
                    End Select
                End If

                ' LOGIC_NOR joins the clause with OR and negates it, giving " ( NOT (c))".
                If piWhereLogic(ParaCount) = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_NOR Then
                    sSelect.Append(" ( NOT (" & pColWhereClauses.StringItem(ParaCount) & "))")
                Else
                    sSelect.Append(" (" & pColWhereClauses.StringItem(ParaCount) & ")")
                End If
            Next ParaCount
            If lOpenGroups > 0 Then
                While lOpenGroups > 0
                    lOpenGroups -= 1
                    sSelect.Append(" ) ")
                End While
            End If
        End If

        'add having clauses.
        If piStatementType = STATEMENT_TYPE.TYPE_SELECTGROUP AndAlso sFinal.Length > 0 Then
            ' In HAVING, a later clause is joined by AND only for LOGIC_AND; every other logic,
            ' SUB_AND included, becomes OR, and no groups are formed.
            For ParaCount = 1 To pColHavingClauses.Count
                If ParaCount = 1 Then sHaving.Append(vbCrLf & "Having") Else _
                sHaving.Append((IIf(piHavingLogic(ParaCount) = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, " AND", " OR") & vbCrLf))
                sHaving.Append(" (" & pColHavingClauses.StringItem(ParaCount) & ")")
            Next ParaCount
        End If

        'add the order by clause..
        If piStatementType = STATEMENT_TYPE.TYPE_SELECT OrElse piStatementType = STATEMENT_TYPE.TYPE_SELECTGROUP Then
            For ParaCount = 1 To pColOrderClause.Count
                ' pbOrderByDesc is read at the same index; ascending order is left implicit.
                If ParaCount = 1 Then sOrder.Append("ORDER BY ")
                sOrder.Append(pColOrderClause.Item(ParaCount))
                If pbOrderByDesc(ParaCount) Then sOrder.Append(" DESC")
                If ParaCount <> pColOrderClause.Count Then sOrder.Append(", ")
            Next ParaCount
            ' By operator precedence the test reads (ORDER BY present and MySQL) or (PostgreSQL
            ' and MaxRecords above zero).
            If sOrder.Length > 0 AndAlso piSQLType = SQL_TYPE.SQL_TYPE_MySQL OrElse (piSQLType = SQL_TYPE.SQL_TYPE_PostgreSQL AndAlso plMaxRecords > 0) Then
                sOrder.Append(" LIMIT " & CStr(plMaxRecords) & " ")
            End If
        End If

        'now assemble the final statement
        If sSelect.Length > 0 Then sFinal.Append(vbCrLf & sSelect.ToString)
        If sGroupBy.Length > 0 Then sFinal.Append(vbCrLf & sGroupBy.ToString)
        If sHaving.Length > 0 Then sFinal.Append(vbCrLf & sHaving.ToString)
        If sOrder.Length > 0 Then sFinal.Append(vbCrLf & sOrder.ToString)

        ' This LIMIT depends on the engine's database type rather than SQLType, and is skipped
        ' only when SQLType is MySQL.
        If moDataEngine.DBInfo.DBType = clDataEngine.enDBType.SQL_Postgres AndAlso plMaxRecords > 0 AndAlso piSQLType <> SQL_TYPE.SQL_TYPE_MySQL Then
            sFinal.Append(" LIMIT " & CStr(plMaxRecords) & " ")
        End If

        psOrderClause = sOrder.ToString
        psSQL = sFinal.ToString

    End Sub

    Private Function GetCorrectTableName(TableName As String) As String
        'Returns the table name in SQL useable format
        'takes the internal tablename and returns the table
        'name on the server.  If the TableName does not exist
        'in the table mapper, assume it is already a sql table name

        Dim retval As String = ""
        If moDataEngine.TableMap.ContainsKey(TableName) Then
            retval = moDataEngine.TableMap(TableName).SQLTableName
        Else
            retval = TableName
        End If
        Return retval

    End Function

    ''' <summary>
    ''' The ByRef return slot is filled from the first two characters of the ID, not from the mapped
    ''' entry; "xy1234" gives "xy". Callers pass the same variable as alias and return slot, so the
    ''' alias value is taken before the overwrite.
    ''' </summary>
    Private Function GetCorrectFieldName(FieldName As String, ByRef TableNameReturn As String, Optional Alias_Renamed As String = "") As String
        'Returns the sql column name for a field name.
        'Returns the table name if that is required for sorting.

        'Note: The AddField() and AddSimpleWhereClause() use this function
        'thus the syntax is standardized throughout the class.
        Dim sResult As String = moDataEngine.FieldMap(FieldName).GetSQLWithAlias(False, Alias_Renamed, enSqlFlags.None)

        'length of a field name is 2 (fk) + tablecode (2) + fieldcode(3)
        TableNameReturn = mdToolsPrivate.Left(FieldName, 2)
        Return sResult
    End Function

    'Turn a value into a correct SQL snippet. Often called by a field-enabled function (recursion)
    Private Function GetCorrectValue(FieldName As String, Value As Object, Optional bAllowNULL As Boolean = False, Optional lOperator As mdPublicEnums.enClause_Operator = mdPublicEnums.enClause_Operator.Clause_Equals) As String
        'Checks if the fieldname is in the fieldmap
        If IsNothing(Value) AndAlso (bAllowNULL) Then
            ' The checks run in order. Nothing becomes NULL only when bAllowNULL is set, and
            ' otherwise falls through to the later checks. A clFieldData renders itself; an ID
            ' known to the FieldMap is formatted by clDataEngine.GetSQLPart with the operator; any
            ' other value is taken as text, encoded and wrapped as N'...'.
            Return "NULL"
        ElseIf TypeOf (Value) Is clRowData.clFieldData Then
            Return DirectCast(Value, clRowData.clFieldData).GetSQL("", "")
        ElseIf moDataEngine.FieldMap.ContainsKey(FieldName) Then
            Return clDataEngine.GetSQLPart(FieldName, Value, True, lOperator, -1)
        Else
            'Try to encode the value. Very often, EncodeForSQL will return the value itself
            Return "N'" & mdDeEncode.EncodeForSQL(mdTypes.MakeText(Value)) & "'"
        End If

    End Function

    Private Function prepStringForSQL(sValue As String) As String
        ' Quotes are doubled and the text is wrapped in N'...'; for example O'Neil becomes
        ' N'O''Neil'.
        Dim sTmp As String = mdToolsPrivate.Replace(sValue, "'", "''", StringComparison.InvariantCulture)
        sTmp = "N'" & sTmp & "'"
        Return sTmp
    End Function

    Private Function TablePresent(TableName As String) As Boolean
        Dim ParaCount As Integer
        ' A linear, case-insensitive comparison of display forms, so the same table under another
        ' alias counts as a different entry.
        If UBound(psTableNames) = -1 Then
            TablePresent = False
            Exit Function
        End If
        For ParaCount = 0 To UBound(psTableNames)
            If TableName = psTableNames(ParaCount) Then
                TablePresent = True
                Exit Function
            End If
        Next ParaCount
        TablePresent = False
    End Function

    Private Function TableIDPresent(TableName As String) As Boolean
        ' A keyed lookup on raw IDs, independent of aliases.
        TableIDPresent = pColTableIDs.Exists(TableName)
    End Function


    Public Shared Function GetCorrectGroupFunction(sfield As String, GroupFunction As GROUPFUNC) As String
        'This method will take a values created from the field function
        '(sfield, the name of the field then group function added.) and
        'apply the chosen group function.. i.e. convert a...
        'fieldname into sum(fieldname)  ., min(fieldname)

        'NOTE: the GROUPFUNC_GROUP is NOT applied in this function!!!
        GetCorrectGroupFunction = GetGroupFunction(GroupFunction) & "(" & sfield & ")"
    End Function

    Private Shared Function GetGroupFunction(GC As GROUPFUNC) As String
        ' Values not listed fall to Case Else and are rendered like GROUP, with no function name.
        Select Case GC
            Case GROUPFUNC.GROUPFUNC_DOMCount
                GetGroupFunction = GROUPFUNCTEXT_DOMCount
            Case GROUPFUNC.GROUPFUNC_DOMFirst
                GetGroupFunction = GROUPFUNCTEXT_DOMFirst
            Case GROUPFUNC.GROUPFUNC_DOMMax
                GetGroupFunction = GROUPFUNCTEXT_DOMMax
            Case GROUPFUNC.GROUPFUNC_DOMMin
                GetGroupFunction = GROUPFUNCTEXT_DOMMin
            Case GROUPFUNC.GROUPFUNC_DOMSum
                GetGroupFunction = GROUPFUNCTEXT_DOMSum
            Case Else   'do nothing
                GetGroupFunction = GROUPFUNCTEXT_GROUP
        End Select
    End Function


    ' Executes the (valid) query by cracking open the statement and actually 
    'running it.  Again, passing the sql statement to the database engine's
    'execute function (clDataEngine.execute).

    Public Function Execute() As clError
        ' Reading SQL rebuilds the statement, which is traced before it runs. After DELETE, INSERT
        ' or UPDATE, the engine cache for every table ID is emptied whatever the execution result.
        Dim sSQL As String
        sSQL = SQL
        mdTracer.TraceInfo(sSQL)
        Execute = moDataEngine.ExecLayer.Execute(sSQL, False, -1, True)

        If (StatementType = STATEMENT_TYPE.TYPE_DELETE) _
        OrElse (StatementType = STATEMENT_TYPE.TYPE_INSERT) _
        OrElse (StatementType = STATEMENT_TYPE.TYPE_UPDATE) Then
            ' TablesCol holds the same IDs as Tables; after ClearFromClause both are empty and no
            ' cache is cleared.
            If TablesCol.Count > 0 Then
                moDataEngine.EmptyCache(Tables)
            End If
        End If
    End Function

    Public Function GetRawValue(strFieldID As String) As String
        Dim sValue As String
        sValue = ""
        ' Looks first in Values, which hold SQL snippets, then in WhereValues, which hold original
        ' values, and returns "" when neither has the ID. One layer of N'...' or '...' quoting is
        ' stripped. For example, "N'abc'" (6 characters) gives Substring(2, 3) = "abc"; doubled
        ' quotes inside stay doubled.
        If Values.Exists(strFieldID) Then
            sValue = mdToolsPrivate.Trim(Values.Item(strFieldID))
        ElseIf WhereValues.Exists(strFieldID) Then
            sValue = mdToolsPrivate.Trim(WhereValues.Item(strFieldID))
        End If

        ' Remove delimiting Ns and quotes....
        If sValue.StartsWith("N'") AndAlso sValue.EndsWith("'"c) Then
            sValue = sValue.Substring(2, sValue.Length - 3)
        ElseIf sValue.StartsWith("'"c) AndAlso sValue.EndsWith("'"c) Then
            sValue = sValue.Substring(1, sValue.Length - 2)
        End If
        Return sValue
    End Function


    Public Function GetRawOldValue(strFieldID As String) As String
        Dim sValue As String

        sValue = ""
        ' Old values are stored as SQL snippets, so the same quote stripping as GetRawValue
        ' applies here.
        If OldValues.Exists(strFieldID) Then
            sValue = mdToolsPrivate.Trim(OldValues.Item(strFieldID))
        End If

        ' Remove delimiting Ns and quotes....
        If sValue.StartsWith("N'") AndAlso sValue.EndsWith("'"c) Then
            sValue = sValue.Substring(2, sValue.Length - 3)
        ElseIf sValue.StartsWith("'"c) AndAlso sValue.EndsWith("'"c) Then
            sValue = sValue.Substring(1, sValue.Length - 2)
        End If
        Return sValue
    End Function

End Class
