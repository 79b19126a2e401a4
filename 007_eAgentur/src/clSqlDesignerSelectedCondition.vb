''' <summary>
''' Models one field-based WHERE condition for a SQL designer: a field-map entry, the selected table
''' it belongs to, a condition kind and an ordered list of compare values. It round-trips through
''' XML via GetAsXml and LoadFromXml. When loading from XML, the table alias is held aside until the
''' owner attaches the table with SetTable. GetSql merges the user's values with generated field
''' arguments, sorts them all by their order number, formats each one by the field's type and passes
''' the strings to the nested FieldCondition, which knows each operator's SQL shape and argument
''' count. CompareValue holds one value with its type and order, and AddValue uses its equality on
''' all three to skip duplicates.
''' </summary>
Public Class clSqlDesignerSelectedCondition
    Inherits clSqlDesignerSelectedConditionBase
    ''' <summary>
    ''' Field being tested; its RealFieldName, FieldType and Table drive how GetSql formats values
    ''' and builds subqueries.
    ''' </summary>
    Friend oField As mdFieldmap.FieldMap.Entry
    ''' <summary>
    ''' Supplies the alias used to qualify the field; after an XML load it stays Nothing until
    ''' SetTable is called, and GetSql returns an empty string while it is missing.
    ''' </summary>
    Friend oTable As clSqlDesignerSelectedTableBase
    ''' <summary>
    ''' Starts as NONE, so a new condition is invalid until a kind is chosen; SetCondition keeps
    ''' this from ever becoming Nothing.
    ''' </summary>
    Private condition As FieldCondition = FieldCondition.NONE()
    ''' <summary>
    ''' Position in the generated SQL comes from each value's order number, not from its index in
    ''' this list.
    ''' </summary>
    Private listOfCompareValues As New List(Of CompareValue)
    Private DataBlock As clDataBlock = Nothing
    ''' <summary>
    ''' Alias read from XML, kept because the table object cannot be resolved while this condition
    ''' is being deserialized.
    ''' </summary>
    Private mstrTableAliasForAfterload As String = Nothing
    Sub New(ByVal DataBlock As clDataBlock, ByVal field As mdFieldmap.FieldMap.Entry, ByVal table As clSqlDesignerSelectedTableBase)
        Me.DataBlock = DataBlock
        Me.oField = field
        Me.oTable = table
    End Sub
    ''' <summary>
    ''' The table is not set here; the owner reads GetTableAliasForAfterload and then calls
    ''' SetTable.
    ''' </summary>
    Friend Sub New(ByVal DataBlock As clDataBlock, ByVal conditionXmL As XElement)
        Me.DataBlock = DataBlock
        LoadFromXml(conditionXmL)
    End Sub

    Friend Sub SetTable(ByVal table As clSqlDesignerSelectedTableBase)
        oTable = table
    End Sub

    Friend Function GetTableAliasForAfterload() As String
        Return Me.mstrTableAliasForAfterload
    End Function

    ''' <summary>
    ''' Null or empty values are ignored. With the default order of -1, the order becomes one more
    ''' than the current maximum, e.g. existing orders 0 and 2 give 3, and an empty list gives 0.
    ''' </summary>
    Friend Sub AddValue(value As String, type As ValueType, Optional ByVal order As Integer = -1)
        If String.IsNullOrEmpty(value) Then
            Exit Sub
        End If
        If order = -1 Then
            If listOfCompareValues.Count <> 0 Then
                order = listOfCompareValues.Select(Function(c) c.GetOrder()).Max() + 1
            Else
                order = 0
            End If
        End If
        Dim cValue As New CompareValue(value, type, order)
        ' Contains relies on CompareValue.Equals (text, type and order). An auto-assigned order
        ' never matches an existing one, so only an explicit order can hit an existing entry.
        If listOfCompareValues.Contains(cValue) Then
            Exit Sub
        End If
        listOfCompareValues.Add(cValue)
    End Sub
    Friend Sub RemoveValue(value As CompareValue)
        If value IsNot Nothing Then
            RemoveValue(value.GetValue)
        End If
    End Sub
    ''' <summary>
    ''' Removes the first entry with this text, whatever its type or order; if none matches, Find
    ''' yields Nothing and Remove simply returns False.
    ''' </summary>
    Friend Sub RemoveValue(value As String)
        Dim valueObject As CompareValue = listOfCompareValues.Find(Function(cValue) cValue.GetValue() = value)
        listOfCompareValues.Remove(valueObject)
    End Sub
    Friend Sub ClearValues()
        listOfCompareValues.Clear()
    End Sub
    ''' <summary>
    ''' Returns an empty string instead of failing when no table is attached.
    ''' </summary>
    Friend Function GetTableAlias() As String
        If oTable Is Nothing Then
            Return ""
        Else
            Return oTable.GetAlias()
        End If
    End Function
    Friend Function GetField() As mdFieldmap.FieldMap.Entry
        Return oField
    End Function

    ''' <summary>
    ''' The base properties load first, then the condition kind, the field, the optional table alias
    ''' and finally the values with their saved order numbers.
    ''' </summary>
    Friend Overrides Sub LoadFromXml(xmlCondition As XElement)
        LoadBaseFromXml(xmlCondition)

        ' The stored name is resolved by reflection to the FieldCondition factory of the same
        ' name.
        Call SetCondition(FieldCondition.GetConditionStatusFromString(xmlCondition.Element(SAVE_CONDITION).Value()))

        Dim id As String = xmlCondition.Element("FieldID").Value

        Me.oField = FieldMap.Item(id)

        'The Table-Name for loading after the object containing this condition is instantiated
        Me.mstrTableAliasForAfterload = xmlCondition.Element("TableAlias")?.Value
        ' Each child element is one value: its element name encodes the value type, its text is
        ' the value and an attribute carries the order.
        Dim compareValuesXml As XElement = xmlCondition.Element(SAVE_CONDITION_VALUES)
        For Each compareValueXmL As XElement In compareValuesXml.Elements()
            ' GetValueTypeAsEnum reverses the GetValueTypeAsSql naming used by GetAsXml; the order
            ' attribute goes through Integer.Parse, so non-numeric text throws.
            Dim compareValue As New CompareValue(compareValueXmL.Value(), GetValueTypeAsEnum(compareValueXmL.Name.ToString()), Integer.Parse(compareValueXmL.Attribute(SAVE_CONDITION_ORDER).Value()))
            listOfCompareValues.Add(compareValue)
        Next
    End Sub
    ''' <summary>
    ''' Needs both oField and oTable set, because their FieldID and alias are read directly.
    ''' </summary>
    Friend Overrides Function GetAsXml() As XElement
        ' XML-3a wichtig bei Client/Service: immer sub-elements in Variablen speichern
        Dim _whereXml As New XElement(SAVE_WHERE)
        Dim fieldIdXml As New XElement("FieldID")
        fieldIdXml.Add(oField.FieldID)
        _whereXml.Add(fieldIdXml)
        Dim tableAliasXml As New XElement("TableAlias")
        tableAliasXml.Add(oTable.GetAlias)
        tableAliasXml.Add("")
        _whereXml.Add(tableAliasXml)
        Dim conditionXml As New XElement(SAVE_CONDITION)
        conditionXml.Add(condition.GetName())
        _whereXml.Add(conditionXml)
        ' The XElement copy constructor makes a deep copy; the value container is added to that
        ' copy, which is what gets returned.
        Dim whereXml As XElement = New XElement(_whereXml)
        Dim newWhereValues As New XElement(SAVE_CONDITION_VALUES)
        newWhereValues.Add("")
        Dim newWhereValueContainer As XElement = New XElement(newWhereValues)
        For Each cValue In listOfCompareValues
            ' Element name is the value type's SQL name, so LoadFromXml can restore the type from
            ' it.
            Dim _whereValueVar As New XElement(GetValueTypeAsSql(cValue.GetValueType))
            _whereValueVar.Add(cValue.GetValue)
            Dim whereValueVar As XElement = New XElement(_whereValueVar)
            whereValueVar.SetAttributeValue(SAVE_CONDITION_ORDER, cValue.GetOrder)
            newWhereValueContainer.Add(whereValueVar)
        Next
        whereXml.Add(newWhereValueContainer)
        ' The base class adds its own shared properties to the element before it is returned.
        Return AddBasePropertiesToXml(whereXml)
    End Function

    ''' <summary>
    ''' Returns an empty string for an invalid condition or a missing table; otherwise builds a
    ''' predicate whose shape depends on the condition kind.
    ''' </summary>
    Friend Overrides Function GetSql() As String
        If IsValidCondition() = False Then
            Return ""
        End If
        If oTable Is Nothing Then
            Return ""
        End If

        ' The Where-Command needs to have a construct like dbo.IsInState(ADR_NR,'BY')=1
        ' So the entries need tobe generated here and cannot be created in the field-map
        Dim sqlCommand As String = ""
        ' Quotes the alias as an identifier, e.g. alias A and field NAME give "A".NAME followed by
        ' a space.
        Dim conditionFieldTable As String = """" + oTable.GetAlias() + """."
        Dim conditionField As String = conditionFieldTable + oField.RealFieldName + " "


        ' #### fill arguments list seperately to distinguish between conditionField and userValues ####
        Dim values As New List(Of CompareValue)
        Dim argumentList As New List(Of CompareValue)
        Dim conditionArguments As New List(Of String)

        ' Function-style and null checks put the qualified field into the argument list with a
        ' fixed order, so sorting places it where GetAsSql expects it; plain operators prefix the
        ' field instead.
        If condition.GetName() = FieldCondition.IN_RADIUS_OF().GetName() Then
            ' Order 3 puts the field after user values ordered 0 and 1, so the arguments become
            ' value0, value1, field and GetAsSql writes func(field, value1) < value0.
            Dim conditionFieldArg As New CompareValue(conditionField, ValueType.FIELDMAP_ENTRY, 3)
            argumentList.Add(conditionFieldArg)
        ElseIf condition.GetName() = FieldCondition.IN_STATE().GetName() Then
            ' The subquery maps the field back to its own table's key, which is what the state
            ' function receives as its first argument.
            Dim entry As String =
                "(" +
                    "SELECT TOP 1 " + oField.Table.KeyField.RealFieldName +
                    " FROM " + oField.Table.SQLTableName +
                    " WHERE " + oField.RealFieldName + " = " +
                    conditionField +
                ")"
            ' Order 1 follows a user value at order 0, e.g. 'BY' gives 1 = dbo.IsInState((SELECT
            ' TOP 1 ...), 'BY').
            Dim conditionFieldArg As New CompareValue(entry, ValueType.FIELDMAP_ENTRY, 1)
            argumentList.Add(conditionFieldArg)
        ElseIf condition.GetName() = FieldCondition.EMPTY().GetName() Then
            ' For string-like fields an empty-string literal is added at order 1 before the field
            ' at order 2, producing IsNull("A".NAME , '') = ''.
            If oField.FieldType.IsAnyOf(enFieldType.enString, enFieldType.enMemo, enFieldType.enAutoCounterXP) Then
                Dim conditionFieldArg As New CompareValue(conditionField, ValueType.FIELDMAP_ENTRY, 2)
                Dim emptyVarArg As New CompareValue("", ValueType.STRING, 1)
                argumentList.Add(conditionFieldArg)
                argumentList.Add(emptyVarArg)
            Else
                Dim conditionFieldArg As New CompareValue(conditionField, ValueType.FIELDMAP_ENTRY, 1)
                argumentList.Add(conditionFieldArg)
                ' Replaces the stored condition itself, so after this call GetCondition and
                ' GetAsXml report IS_NULL instead of EMPTY.
                condition = FieldCondition.IS_NULL()
            End If
        ElseIf condition.GetName() = FieldCondition.ONLY_EMPTY().GetName() Then
            ' Both branches pass the same field argument; string-like fields render as field = ''
            ' while other types switch to IS_NULL.
            If oField.FieldType.IsAnyOf(enFieldType.enString, enFieldType.enMemo, enFieldType.enAutoCounterXP) Then
                Dim conditionFieldArg As New CompareValue(conditionField, ValueType.FIELDMAP_ENTRY, 1)
                argumentList.Add(conditionFieldArg)
            Else
                Dim conditionFieldArg As New CompareValue(conditionField, ValueType.FIELDMAP_ENTRY, 1)
                argumentList.Add(conditionFieldArg)
                condition = FieldCondition.IS_NULL()
            End If
        ElseIf condition.GetName() = FieldCondition.IS_NULL().GetName() Then
            Dim conditionFieldArg As New CompareValue(conditionField, ValueType.FIELDMAP_ENTRY, 1)
            argumentList.Add(conditionFieldArg)
        Else
            ' Operator conditions start with the field; GetAsSql then appends the operator and the
            ' formatted values.
            sqlCommand &= conditionField
        End If
        values.AddRange(listOfCompareValues)
        values.AddRange(argumentList)
        ' Sorts ascending by order number; the subtraction is enough for the small orders AddValue
        ' assigns.
        values.Sort(
            Function(cValue1, cValue2)
                Return (cValue1.GetOrder() - cValue2.GetOrder())
            End Function
            )
        For Each conditionValue As CompareValue In values
            ' Field arguments are ready-made SQL fragments and are passed through without quoting.
            If conditionValue.GetValueType() = ValueType.FIELDMAP_ENTRY Then
                conditionArguments.Add(conditionValue.GetValue)
            Else
                Dim intOut As Integer
                Dim dblOut As Double
                ' A parsable integer is emitted unquoted; anything else falls through and ends up
                ' quoted by the final branch.
                If oField.FieldType = enFieldType.enInt OrElse oField.FieldType = enFieldType.enAutoCounterInt Then
                    If Integer.TryParse(conditionValue.GetValue, intOut) Then
                        conditionArguments.Add(conditionValue.GetValue)
                        Continue For
                    End If
                End If
                ' Parses with the current culture and writes with the invariant one, e.g. "3,5"
                ' under a comma-decimal culture becomes 3.5.
                If oField.FieldType = enFieldType.enFloat AndAlso Double.TryParse(conditionValue.GetValue(), dblOut) Then
                    conditionArguments.Add(dblOut.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf oField.FieldType = enFieldType.enDate Then
                    ' Dates and timestamps are rendered by DBLayer helpers; timestamps go through
                    ' MakeDate first.
                    conditionArguments.Add(DBLayer.SQLDateValue(conditionValue.GetValue))
                ElseIf oField.FieldType = enFieldType.enTimeStamp Then
                    conditionArguments.Add(DBLayer.SQLTIMESTAMP(MakeDate(conditionValue.GetValue)))
                Else
                    ' Every other value becomes a string literal with embedded single quotes
                    ' doubled, e.g. it's becomes 'it''s'.
                    conditionArguments.Add("'" + conditionValue.GetValue.Replace("'", "''") + "'")
                End If
            End If
        Next


        ' #### insert conditionField and userValues into command ####
        sqlCommand &= condition.GetAsSql(conditionArguments)


        ' The base class wraps the predicate with its shared properties.
        Return AddBasePropertiesToSql(sqlCommand)
    End Function
    ''' <summary>
    ''' Nothing is replaced with NONE, so later calls can use condition without a null check.
    ''' </summary>
    Sub SetCondition(ByVal condition As FieldCondition)
        Me.condition = condition
        If Me.condition Is Nothing Then
            Me.condition = FieldCondition.NONE()
        End If
    End Sub
    Public Function GetCondition() As FieldCondition
        Return condition
    End Function
    ''' <summary>
    ''' Returns a new list so callers cannot change membership, though the CompareValue entries are
    ''' the same objects.
    ''' </summary>
    Friend Function GetConditionValues() As List(Of CompareValue)
        Return New List(Of CompareValue)(listOfCompareValues)
    End Function
    ''' <summary>
    ''' Subscribes the strip to BracketLevelChanged so bracket changes on this condition update its
    ''' bracket buttons and indentation.
    ''' </summary>
    Friend Overrides Function CreateControl(ByVal mbShowSqlName As Boolean) As ISqlCondition
        Dim ctrlCondition As ucWhereStrip = New ucWhereStrip(DataBlock, Me, mbShowSqlName)
        AddHandler Me.BracketLevelChanged, AddressOf ctrlCondition.UpdateBtnBrackets
        AddHandler Me.BracketLevelChanged, AddressOf ctrlCondition.UpdateInset
        Return ctrlCondition
    End Function

    ''' <summary>
    ''' Valid when a kind is set and it either needs no values (EMPTY, IS_NULL, ONLY_EMPTY) or at
    ''' least one value exists.
    ''' </summary>
    Friend Overrides Function IsValidCondition() As Boolean
        Return Not (condition.IsNone()) AndAlso (condition.GetName() = FieldCondition.EMPTY().GetName() OrElse condition.GetName() = FieldCondition.IS_NULL().GetName() OrElse condition.GetName() = FieldCondition.ONLY_EMPTY().GetName OrElse Not (listOfCompareValues.Count = 0))
    End Function

    ''' <summary>
    ''' Each kind is three strings; factories build new instances, so kinds are compared by GetName
    ''' and never by reference.
    ''' </summary>
    Public Class FieldCondition
        ''' <summary>
        ''' Index 0 is the persisted name, index 1 the SQL operator or function fragment and index 2
        ''' the translated display text.
        ''' </summary>
        Private ReadOnly moCondition() As String
        Friend Shared Function NONE() As FieldCondition
            Return New FieldCondition(New String() {"NONE", "", _T("--")})
        End Function
        Friend Shared Function ONE_OF() As FieldCondition
            Return New FieldCondition(New String() {"ONE_OF", "IN", _T("eines von")})
        End Function
        Friend Shared Function BETWEEN() As FieldCondition
            Return New FieldCondition(New String() {"BETWEEN", "BETWEEN", _T("zwischen")})
        End Function
        Friend Shared Function EQUALS() As FieldCondition
            Return New FieldCondition(New String() {"EQUALS", "=", _T("gleich")})
        End Function
        Friend Shared Function GREATER_THAN() As FieldCondition
            Return New FieldCondition(New String() {"GREATER_THAN", ">", _T("größer als")})
        End Function
        Friend Shared Function GREATER_EQUALS() As FieldCondition
            Return New FieldCondition(New String() {"GREATER_EQUALS", ">=", _T("größer gleich")})
        End Function
        Friend Shared Function LESS_THAN() As FieldCondition
            Return New FieldCondition(New String() {"LESS_THAN", "<", _T("kleiner als")})
        End Function
        Friend Shared Function LESS_EQUALS() As FieldCondition
            Return New FieldCondition(New String() {"LESS_EQUALS", "<=", _T("kleiner gleich")})
        End Function
        Friend Shared Function ONLY_EMPTY() As FieldCondition
            Return New FieldCondition(New String() {"ONLY_EMPTY", "=", _T("ist leer")})
        End Function
        ''' <summary>
        ''' The brackets only escape the identifier; reflection still sees the method name EMPTY,
        ''' matching the stored name.
        ''' </summary>
        Friend Shared Function [EMPTY]() As FieldCondition
            Return New FieldCondition(New String() {"EMPTY", "IsNull", _T("ist null oder leer")})
        End Function
        Friend Shared Function BEGINNS_WITH() As FieldCondition
            Return New FieldCondition(New String() {"BEGINNS_WITH", "LIKE", _T("beginnt mit")})

        End Function
        Friend Shared Function ENDS_WITH() As FieldCondition
            Return New FieldCondition(New String() {"ENDS_WITH", "LIKE", _T("endet mit")})

        End Function
        Friend Shared Function CONTAINS() As FieldCondition
            Return New FieldCondition(New String() {"CONTAINS", "LIKE", _T("enthält")})

        End Function
        Friend Shared Function IN_RADIUS_OF() As FieldCondition
            ' The operator slot is empty because GetAsSql builds the whole distance expression
            ' itself.
            Return New FieldCondition(New String() {"IN_RADIUS_OF", "", _T("im Umkreis von")})

        End Function
        Friend Shared Function IN_STATE() As FieldCondition
            Return New FieldCondition(New String() {"IN_STATE", "", _T("inerhalb Bundesland")})

        End Function
        Friend Shared Function IS_NULL() As FieldCondition
            Return New FieldCondition(New String() {"IS_NULL", "IS NULL", _T("is null")})

        End Function
        Friend Function IsNone() As Boolean
            Return GetName() = NONE().GetName()
        End Function

        Friend Sub New()
        End Sub
        Private Sub New(ByVal strCondition() As String)
            Me.moCondition = strCondition
        End Sub
        ''' <summary>
        ''' Searches the static non-public methods for one named exactly like the stored name and
        ''' invokes it without arguments. An unknown name finds no method, so the Invoke call
        ''' throws.
        ''' </summary>
        Friend Shared Function GetConditionStatusFromString(ByVal conditionName As String) As FieldCondition
            Dim miConditionCreator As Reflection.MethodInfo = New List(Of Reflection.MethodInfo)(GetType(FieldCondition).GetMethods(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)).Find(Function(mi) mi.Name = conditionName)
            Return miConditionCreator.Invoke(Nothing, Nothing)
        End Function

        ''' <summary>
        ''' A Nothing list is treated as empty; most kinds check the argument count and throw an
        ''' ArgumentException on a mismatch.
        ''' </summary>
        Friend Function GetAsSql(Optional ByVal listOfArguments As List(Of String) = Nothing) As String
            If listOfArguments Is Nothing Then
                listOfArguments = New List(Of String)()
            End If
            Dim command As String
            Dim conditionName As String = moCondition(0)
            If conditionName = ONE_OF.GetName() Then
                If listOfArguments.Count = 0 Then
                    ' ThrowArgumentException always throws, so the command below is never built
                    ' with a wrong count.
                    Call ThrowArgumentException(listOfArguments)
                End If
                ' Example: values 'a' and 'b' give IN ('a','b').
                command = moCondition(1) + " (" + String.Join(",", listOfArguments) + ")"
            ElseIf conditionName = BETWEEN.GetName() Then
                If listOfArguments.Count <> 2 Then
                    Call ThrowArgumentException(listOfArguments)
                End If
                command = moCondition(1) + " " + listOfArguments(0) + " And " + listOfArguments(1)
            ElseIf conditionName = EMPTY.GetName() Then
                If listOfArguments.Count <> 2 Then
                    Call ThrowArgumentException(listOfArguments)
                End If
                ' Example: arguments '' and "A".NAME give IsNull("A".NAME , '') = ''.
                command = moCondition(1) + "(" + listOfArguments(1) + ", " + listOfArguments(0) + ") = " + listOfArguments(0)
            ElseIf conditionName = BEGINNS_WITH.GetName() Then
                If listOfArguments.Count <> 1 Then
                    Call ThrowArgumentException(listOfArguments)
                End If
                ' The already-quoted value has every apostrophe stripped before wrapping, e.g.
                ' 'abc' becomes LIKE 'abc%'.
                command = moCondition(1) + " '" + listOfArguments(0).Replace("'", "") + "%'"
            ElseIf conditionName = ENDS_WITH.GetName() Then
                If listOfArguments.Count <> 1 Then
                    Call ThrowArgumentException(listOfArguments)
                End If
                command = moCondition(1) + " '%" + listOfArguments(0).Replace("'", "") + "'"
            ElseIf conditionName = CONTAINS.GetName() Then
                If listOfArguments.Count <> 1 Then
                    Call ThrowArgumentException(listOfArguments)
                End If
                command = moCondition(1) + " '%" + listOfArguments(0).Replace("'", "") + "%'"
            ElseIf conditionName = IN_RADIUS_OF.GetName() Then
                If listOfArguments.Count <> 3 Then
                    Call ThrowArgumentException(listOfArguments)
                End If
                ' The first argument is both the radius bound and the selector: if it matches a
                ' five-digit pattern after trimming, the postcode distance function is used.
                Dim sqlFunctionName As String = If(listOfArguments(0).Trim().Match("^[0-9]{5}$").Success(), "dbo.GetDistancePlzAddressId", "dbo.GetDistanceWohnortAddressId")
                command = sqlFunctionName + "(" + listOfArguments(2) + ", " + listOfArguments(1) + ") < " + listOfArguments(0)
            ElseIf conditionName = IN_STATE.GetName() Then
                If listOfArguments.Count <> 2 Then
                    Call ThrowArgumentException(listOfArguments)
                End If
                ' Emits the comparison as 1 = function, with the field subquery first and the
                ' state value second.
                command = "1 = dbo.IsInState(" + listOfArguments(1) + ", " + listOfArguments(0) + ")"
            ElseIf conditionName = IS_NULL.GetName() Then
                If listOfArguments.Count <> 1 Then
                    Call ThrowArgumentException(listOfArguments)
                End If
                command = listOfArguments(0) + " " + moCondition(1)
            ElseIf conditionName = ONLY_EMPTY.GetName() Then
                ' No count check here; only the first argument is used.
                command = listOfArguments(0) + " " + moCondition(1) + " ''"
            Else
                ' Plain operators use only the first argument, e.g. > 5 after the field prefix.
                command = moCondition(1) + " " + listOfArguments(0)
            End If
            Return command
        End Function
        Friend Function GetAsFriendlyName() As String
            Return Me.moCondition(2)
        End Function
        Friend Function GetName() As String
            Return Me.moCondition(0)
        End Function
        ''' <summary>
        ''' Declared as a Function but always throws, so it never returns a value.
        ''' </summary>
        Private Function ThrowArgumentException(argumentList As List(Of String)) As Exception
            Throw New ArgumentException("The Condition """ + GetAsFriendlyName() + """ requires a different number of arguments. Given Arguments: " + String.Join(", ", argumentList))
        End Function
    End Class
    ''' <summary>
    ''' One compare value with its type and order; Equals and GetHashCode cover all three fields
    ''' together.
    ''' </summary>
    Public Class CompareValue
        Private value As String
        Private valueType As clSqlDesignerSelectedConditionBase.ValueType
        Private valueOrder As Integer

        Friend Sub New(value As String, valueType As clSqlDesignerSelectedConditionBase.ValueType, ByVal valueOrder As Integer)
            Me.value = value
            Me.valueType = valueType
            Me.valueOrder = valueOrder
        End Sub

        Friend Function GetValue() As String
            Return value
        End Function

        Friend Function GetValueType() As clSqlDesignerSelectedConditionBase.ValueType
            Return valueType
        End Function
        Friend Function GetOrder() As Integer
            Return valueOrder
        End Function
        ''' <summary>
        ''' Combines the same three fields as Equals in a Long, then folds the Long to an Integer
        ''' hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim hash As Long = 7
            hash = 13 * hash + value.GetHashCode()
            hash = 13 * hash + valueOrder
            hash = 13 * hash + valueType.GetHashCode()
            Return hash.GetHashCode()
        End Function
        ''' <summary>
        ''' Equal only to another CompareValue with the same text, type and order.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            ElseIf TypeOf (obj) Is CompareValue Then
                Dim cValue As CompareValue = CType(obj, CompareValue)
                Return (value = cValue.GetValue() AndAlso Me.valueType = cValue.GetValueType AndAlso valueOrder = cValue.GetOrder())
            End If
            Return False
        End Function

    End Class


End Class
