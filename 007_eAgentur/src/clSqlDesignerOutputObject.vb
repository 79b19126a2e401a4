' Models the items a user picks in an SQL query designer: a free-formula column, a column bound to
' a field map entry, and a table that is either the query root or left-joined to a parent table.
' Each class writes itself to XML in GetAsXml and reads itself back in LoadFromXml, handing shared
' properties to base helpers, and produces its SQL fragment in GetSql. A selected field attaches
' to a selected table through SetTable, which subscribes its UpdateSelfToTable to the table's
' UpdateSelectedCalculatedFieldList event. The table's GetSql asks the nested join manager for the
' join map entry linking it to its parent and builds the ON clause from it. The join manager
' collects join entries in both directions, plus virtual tables read from form configuration.
Imports System.Xml.Linq

''' <summary>
''' A selected column whose SQL is a formula typed by the user rather than a field map column,
''' optionally wrapped in an aggregate function.
''' </summary>
Public Class clSqlDesignerSelectedCustomField
    Inherits aSqlDesignerSelectedExtendedField

    ''' <summary>
    ''' Name of the root XML element written by GetAsXml.
    ''' </summary>
    Friend Const SAVE_CALCULATED_SELECT As String = "CalculatedSelect"
    Friend Const SAVE_FIELD_NAME As String = "FieldName"
    ''' <summary>
    ''' Child element that holds the formula text, read back by LoadFromXml.
    ''' </summary>
    Friend Const SAVE_FORMEL As String = "Formel"

    ''' <summary>
    ''' Raw SQL formula; when Nothing or empty, GetSubSQL and GetSql both return "" and no alias is
    ''' emitted.
    ''' </summary>
    Private strCustomizedSelect As String

    ''' <summary>
    ''' Dient als Platzhalter, da bei dem Aggregatsfunktion-Button sonst immer die Spaltennamen an den Button gebunden werden. Bei Calculated Column soll aber das Aggregat-Feld geprüft werden
    ''' </summary>
    ''' <param name="generatedSqlName">Zufälliger Spaltenname</param>
    Sub New(generatedSqlName As String)
        MyBase.New(generatedSqlName)
    End Sub

    ''' <summary>
    ''' SelectName is read with a null-conditional, so a missing element hands Nothing to the base
    ''' constructor instead of failing; the formula and base properties follow in LoadFromXml.
    ''' </summary>
    Public Sub New(xmlSelectedCustomField As XElement)
        MyBase.New(xmlSelectedCustomField.Element("SelectName")?.Value)
        Me.LoadFromXml(xmlSelectedCustomField)
    End Sub

    Friend Sub SetCustomSqlQuery(strCustomSqlQuery As String)
        strCustomizedSelect = strCustomSqlQuery
    End Sub

    Friend Function GetCustomSqlQuery() As String
        Return strCustomizedSelect
    End Function

    Friend Overrides Sub LoadFromXml(xmlSelectedField As XElement)
        ' Requires a Formel child element; it is read before the base properties are loaded.
        strCustomizedSelect = xmlSelectedField.Element(SAVE_FORMEL).Value
        Me.LoadBaseFromXml(xmlSelectedField)
    End Sub

    ''' <summary>
    ''' Appends the quoted column name as alias to the sub-SQL, e.g. formula "a+b" with no aggregate
    ''' and custom name Total gives a+b AS "Total"; an empty formula yields "" with no alias at all.
    ''' </summary>
    Friend Overrides Function GetSql() As String
        Dim Result As String
        Result = Me.GetSubSQL

        If String.IsNullOrEmpty(Result) Then
            Result = ""
        Else
            Result &= " AS """ & Me.GetColumnName & """"
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Returns the formula without alias, wrapped by WrapSelectedAggregationFunction only when an
    ''' aggregate other than NONE is chosen, so GetSql and any caller needing the bare expression
    ''' share one result.
    ''' </summary>
    Friend Overrides Function GetSubSQL() As String
        Dim Result As String

        If String.IsNullOrEmpty(Me.strCustomizedSelect) Then
            Result = ""
        Else
            Result = Me.strCustomizedSelect
            If Not Me.eAggreagateFunction = AggregateFunktion.NONE Then
                Result = WrapSelectedAggregationFunction(Result)
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Writes SelectName and Formel, the two elements the XML constructor and LoadFromXml read
    ''' back; the base helper then adds the shared properties to a copy of the element.
    ''' </summary>
    Friend Overrides Function GetAsXml() As XElement
        Dim xmlResult As XElement

        xmlResult = New XElement(SAVE_CALCULATED_SELECT)
        With xmlResult
            ' Sql Name ----------------------------
            .Add(New XElement("SelectName", strGeneratedSqlName))
            .Add(New XElement(SAVE_FORMEL, strCustomizedSelect))
        End With


        Return Me.AddBasePropertiesToXml(New XElement(xmlResult))
    End Function

    ''' <summary>
    ''' Binds the control's UpdateColumnName to CustomizedColumnNameChanged so the control follows
    ''' later renames of this column.
    ''' </summary>
    Friend Overrides Function CreateControl(mbShowSqlName As Boolean) As ISqlSelectedField
        Dim Ctrl As New ucSelectedCustomField(Me)

        AddHandler Me.CustomizedColumnNameChanged, AddressOf Ctrl.UpdateColumnName

        Return Ctrl
    End Function

    ''' <summary>
    ''' A custom name always wins; otherwise the generated name gets the aggregate as a suffix, e.g.
    ''' generated name X1 with an aggregate rendered as SUM gives "X1 SUM".
    ''' </summary>
    Friend Overrides Function GetColumnName() As String
        Dim strColumnName As String

        If Not String.IsNullOrEmpty(strCustomizedColumnName) Then
            strColumnName = strCustomizedColumnName
        Else
            strColumnName = strGeneratedSqlName

            If Me.GetAggregateFunction() <> AggregateFunktion.NONE Then
                strColumnName &= " " & Me.GetSelectedAggregateFunctionAsSql()
            End If
        End If

        Return strColumnName
    End Function

End Class

''' <summary>
''' A selected column taken from the field map, qualified in SQL by the quoted alias of the selected
''' table it belongs to.
''' </summary>
Public Class clSqlDesignerSelectedField
    Inherits clSqlDesignerSelectedFieldBase

    Friend Const SAVE_SELECT As String = "Select"
    Friend Const SAVE_TABLE_ALIAS As String = "TableAlias"
    Friend moField As mdFieldmap.FieldMap.Entry
    Friend moTable As clSqlDesignerSelectedTableBase = Nothing
    ''' <summary>
    ''' The XML constructor leaves moTable as Nothing and keeps only the saved alias here, exposed
    ''' through GetTableAliasForAfterload so the table can be attached later with SetTable.
    ''' </summary>
    Protected mstrTableAliasForAfterload As String = Nothing
    Friend Const TEXTBOX_PLACEHOLDER As String = "Spaltenname"
    Friend Const FUNCTION_PLACEHOLDER As String = "Funktion"
    Friend Const SORT_NONE As Integer = 0
    Friend Const SORT_ASC As Integer = 1
    Friend Const SORT_DESC As Integer = 2
    Friend Event UpdateSelectedCalculatedFieldList(sender As clSqlDesignerSelectedTableBase, e As EventArgs)

    ''' <summary>
    ''' SetTable, not a plain assignment, is used so the field also subscribes to the table's event.
    ''' </summary>
    Public Sub New(field As mdFieldmap.FieldMap.Entry, table As clSqlDesignerSelectedTableBase)
        moField = field
        Me.SetTable(table)
    End Sub

    Public Sub New(xmlSelectedField As XElement)
        Me.LoadFromXml(xmlSelectedField)
    End Sub

    ''' <summary>
    ''' Returns "" when no table is attached yet, e.g. right after loading from XML.
    ''' </summary>
    Friend Function GetTableAlias() As String
        If moTable Is Nothing Then
            Return ""
        Else
            Return moTable.GetAlias
        End If
    End Function

    Friend Function GetGeneratedTableAlias() As String
        If moTable Is Nothing Then
            Return ""
        Else
            Return moTable.GetGeneratedTableAlias
        End If
    End Function

    Friend Overrides Sub LoadFromXml(XmlSelectedField As XElement)
        Dim xmlTmpField As XElement

        ' Modified to be compatible with older versions (enterprise and earlier).
        xmlTmpField = XmlSelectedField.Element("FieldID")
        ' The saved FieldID is resolved through the global field map, so the XML holds only the ID
        ' and not the field definition.
        moField = mdGlobals.FieldMap.Item(xmlTmpField.Value)
        Me.mstrTableAliasForAfterload = XmlSelectedField.Element(SAVE_TABLE_ALIAS)?.Value

        Me.LoadBaseFromXml(XmlSelectedField)
    End Sub

    Friend Overrides Function GetAsXml() As System.Xml.Linq.XElement
        Dim xmlResult As XElement

        xmlResult = New XElement(SAVE_SELECT)
        With xmlResult

            ' ----------------------------
            ' moField
            .Add(New XElement("FieldID", moField.FieldID, ""))

            ' Table alias ----------------------------
            .Add(New XElement(SAVE_TABLE_ALIAS, moTable?.GetAlias(), ""))

        End With

        Return Me.AddBasePropertiesToXml(New XElement(xmlResult))
    End Function

    ''' <summary>
    ''' Builds the column expression, wraps it in the chosen aggregate, then adds an alias; without
    ''' an attached table the alias UNKNOWN_TABLE is used in place of the real one.
    ''' </summary>
    Friend Overrides Function GetSql() As String
        Dim sBuilder As String

        sBuilder = ""

        If moField.IsCalculatedField Then
            ' Calculated fields use the name = expression form, so the alias comes first and no AS
            ' is added later; inside the field's SQL, the regex pattern \s + token + _ and the
            ' TableName. prefix are both rewritten to the quoted selected alias, e.g. token AB,
            ' table TAB, alias x turn " AB_F" into ' "x".AB_F' and "TAB.G" into '"x".G'.
            sBuilder &= If(IsEmpty(Me.GetColumnName()), moField.RealFieldName, """" & Me.GetColumnName() & """") & "= " & (moField.GetSQLEx(enSqlFlags.WithNoLock)).RegexReplace("\s" & moField.Table.Token & "_", " """ & If(Me.moTable?.GetAlias(), "UNKNOWN_TABLE") & """." & moField.Table.Token & "_").Replace(moField.Table.SQLTableName & ".", """" & If(Me.moTable?.GetAlias(), "UNKNOWN_TABLE") & """.")
        Else
            ' Plain fields become "alias".RealFieldName, e.g. "T1".F.
            sBuilder &= """" & If(Me.moTable?.GetAlias(), "UNKNOWN_TABLE") & """." & moField.RealFieldName
        End If


        sBuilder = WrapSelectedAggregationFunction(sBuilder)

        ' An alias is added only when there is a custom name or an aggregate; a bare column keeps
        ' its database name, e.g. "T1".F with SUM becomes the wrapped expression AS "F SUM" if the
        ' suffix is SUM.
        If Not String.IsNullOrEmpty(Me.strCustomizedColumnName) OrElse Not Me.eAggreagateFunction = AggregateFunktion.NONE Then
            If Not moField.IsCalculatedField Then
                sBuilder = sBuilder & " AS """ & Me.GetColumnName() & """"
            End If
        End If

        Return sBuilder.ToString
    End Function

    Friend Function GetTableAliasForAfterload() As String
        Return Me.mstrTableAliasForAfterload
    End Function

    ''' <summary>
    ''' Subscribes to the new table's event; an earlier table's subscription is not touched here.
    ''' </summary>
    Friend Sub SetTable(oTable As clSqlDesignerSelectedTableBase)
        moTable = oTable

        If moTable IsNot Nothing Then
            AddHandler moTable.UpdateSelectedCalculatedFieldList, AddressOf UpdateSelfToTable
        End If

    End Sub

    ''' <summary>
    ''' Removes the handler only from the table currently held in moTable, so it has to run while
    ''' that table is still assigned.
    ''' </summary>
    Friend Sub RemoveHandlerUpdateSelectedCalculatedFieldList()
        If moTable IsNot Nothing Then
            RemoveHandler moTable.UpdateSelectedCalculatedFieldList, AddressOf UpdateSelfToTable
        End If
    End Sub


    ''' <summary>
    ''' Event handler: registers this field's field map entry with the owning table through
    ''' AddSelectedCalculatedFieldsToList.
    ''' </summary>
    Friend Sub UpdateSelfToTable()
        If moTable IsNot Nothing Then
            moTable.AddSelectedCalculatedFieldsToList(Me.moField)
        End If
    End Sub

    Friend Overrides Function CreateControl(mbShowSqlName As Boolean) As ISqlSelectedField
        Dim Ctrl As New ucSqlSelectedField(Me, mbShowSqlName)

        AddHandler Me.CustomizedColumnNameChanged, AddressOf Ctrl.UpdateColumnName

        Return Ctrl
    End Function


    ''' <summary>
    ''' Mit "With" enthält der SQL-String bereits Anführungszeichen
    ''' </summary>
    <Obsolete("Use GetSql() instead")>
    Friend Overrides Function GetSqlName(withTableAlias As Boolean) As String
        ' With the flag set, the result is "alias".RealFieldName, e.g. "T1".F; without it, only
        ' the field name.
        Return (If(withTableAlias, """" & moTable?.GetAlias() & """" & ".", "") & moField.RealFieldName)
    End Function

    ''' <summary>
    ''' Starts from an empty column element and lets the base class fill in the shared column
    ''' settings.
    ''' </summary>
    Friend Overrides Function GetColumnConfiguration(Optional force As Boolean = False) As XElement
        Dim result As New XElement("column")


        Return Me.AddBaseColumnConfiguration(result)
    End Function

    ''' <summary>
    ''' Custom name first; otherwise the field name plus the aggregate suffix, e.g. AMOUNT with a
    ''' suffix of SUM gives "AMOUNT SUM".
    ''' </summary>
    Friend Overrides Function GetColumnName() As String
        Dim result As String = moField.RealFieldName

        If Not String.IsNullOrEmpty(Me.strCustomizedColumnName) Then
            result = strCustomizedColumnName
        ElseIf Not Me.eAggreagateFunction = AggregateFunktion.NONE Then
            result = result & " " & Me.GetSelectedAggregateFunctionAsSql()
        End If

        Return result
    End Function

    Friend Overrides Sub ApplyColumnConfiguration(ColumnConfiguration As XElement)
        Me.ApplyBaseColumnConfiguration(ColumnConfiguration)
    End Sub

End Class


''' <summary>
''' A table chosen in the designer; with a parent it renders as a LEFT JOIN with an ON clause,
''' without one as the plain FROM source.
''' </summary>
Public Class clSqlDesignerSelectedTable
    Inherits clSqlDesignerSelectedTableBase


    Friend Const SAVE_TABLEKEY As String = "TableKey"
    Friend Const SAVE_TABLE As String = "Table"
    Friend Const SAVE_TABLEID As String = "TableID"
    Friend Const SAVE_COLUMN As String = "Column"
    Friend Const SAVE_TABLEALIAS As String = "TableAlias"
    Friend Const SAVE_JOINED_TABLES As String = "JoinedTables"


    Sub New(DataBlock As clDataBlock, table As mdFieldmap.TableMap.Entry)
        Me.New(DataBlock, table, Nothing)
    End Sub

    ''' <summary>
    ''' A parentTable of Nothing makes this the root table, so GetSql emits no LEFT JOIN and no ON
    ''' clause.
    ''' </summary>
    Sub New(DataBlock As clDataBlock, table As mdFieldmap.TableMap.Entry, parentTable As clSqlDesignerSelectedTableBase)
        MyBase.New(DataBlock, table)
        moTable = table
        moParentTable = parentTable
    End Sub

    ''' <summary>
    ''' The base gets Nothing for the table because the table ID is only known after LoadFromXml
    ''' resolves it.
    ''' </summary>
    Sub New(DataBlock As clDataBlock, xmlSelectedTable As XElement)
        MyBase.New(DataBlock, Nothing)

        Me.LoadFromXml(xmlSelectedTable)

    End Sub

    ''' <summary>
    ''' Prefers the table token and falls back to the TableID when the token is empty.
    ''' </summary>
    Friend Overrides Function GetTableShortForm() As String
        If IsNotEmpty(moTable.Token) Then
            Return moTable.Token
        Else
            Return moTable.TableID
        End If
    End Function

    Friend Overrides Sub LoadFromXml(XmlSelectedTable As XElement)
        Dim strTableID As String

        ' Base properties load first; then the saved TableID is looked up in the global table map.
        Me.LoadBaseFromXml(XmlSelectedTable)

        strTableID = XmlSelectedTable.Element(SAVE_TABLEID).Value

        moTable = mdGlobals.TableMap(strTableID)
    End Sub

    Friend Overrides Function GetAsXml() As XElement
        Dim xmlResult As XElement

        xmlResult = New XElement(SAVE_TABLE)
        With xmlResult
            ' ----------------------------
            ' moTable
            .Add(New XElement(SAVE_TABLEID, moTable.TableID, ""))
        End With

        Return Me.AddBasePropertiesToXml(New XElement(xmlResult))
    End Function

    ''' <summary>
    ''' Produces the FROM item for this table, prefixed by LEFT JOIN and followed by an ON clause
    ''' when it has a parent.
    ''' </summary>
    Friend Overrides Function GetSql() As String
        Dim sBuilder As New Text.StringBuilder()
        Dim joinEntry As mdFieldmap.JoinMapEntry

        If moParentTable IsNot Nothing Then
            sBuilder.Append(" LEFT JOIN ")
        End If


        ' The list is cleared and RaiseUpdateSelectedCalculatedFieldList called before
        ' HasCalculatedFieldsInSelectOrWhere, so the check runs after this call's registrations;
        ' fields attached through SetTable take part in this step through UpdateSelfToTable.
        Me.moListOfAllMySelectedFields.Clear()

        RaiseUpdateSelectedCalculatedFieldList()

        ' With calculated fields in play the table is replaced by a subselect; otherwise it is
        ' TableName "alias".
        If HasCalculatedFieldsInSelectOrWhere() Then
            sBuilder.Append(Me.GetSubselectqueryForCalculatedFields())
        Else
            sBuilder.Append(moTable.SQLTableName).Append(" """ & Me.GetAlias() & """")
        End If

        If moParentTable IsNot Nothing Then
            ' The join entry is looked up for each render, which recomputes the joinable tables
            ' for the current table.
            joinEntry = clTableJoinManager.GetJoinMapEntry(Me.moDataBlock, Me.moTable, Me.moParentTable.moTable)

            Dim currentTableField As String = Nothing
            Dim parentTableField As String = Nothing
            Dim currentAlias As String = Nothing
            Dim parentAlias As String = Nothing
            Dim addField As String = joinEntry.Table2Field

            ' Join entries are collected from both sides, so this table may be Table1 or Table2;
            ' the fields and owner fields are swapped to match, e.g. when this table is Table1,
            ' Field1 and Owner1 belong to this alias and Field2 and Owner2 to the parent.
            If moTable.TableID = joinEntry.Table1 Then
                currentTableField = joinEntry.Field1
                currentAlias = joinEntry.Owner1
                parentTableField = joinEntry.Field2
                parentAlias = joinEntry.Owner2
            Else
                currentTableField = joinEntry.Field2
                currentAlias = joinEntry.Owner2
                parentTableField = joinEntry.Field1
                parentAlias = joinEntry.Owner1
            End If

            ' Yields ON "A".f1 = "P".f2 AND "A".o1 = "P".o2 for alias A and parent alias P,
            ' joining on the key field and on the owner field.
            sBuilder.Append(" ON ").Append("""" & Me.GetAlias() & """.").Append(mdGlobals.FieldMap.Item(currentTableField).RealFieldName).Append(" = ").Append("""" & Me.moParentTable.GetAlias() & """.").Append(mdGlobals.FieldMap.Item(parentTableField).RealFieldName)

            sBuilder.Append(" AND ").Append("""" & Me.GetAlias() & """.").Append(mdGlobals.FieldMap.Item(currentAlias).RealFieldName).Append(" = ").Append("""" & Me.moParentTable.GetAlias() & """.").Append(mdGlobals.FieldMap.Item(parentAlias).RealFieldName)

            ' An optional Table2Field adds a further condition comparing that field to the Table2
            ' value as a quoted literal; the field sits on this table when it is Table1, otherwise
            ' on the parent.
            If IsNotEmpty(addField) Then
                sBuilder.Append(" AND ")

                If moTable.TableID = joinEntry.Table1 Then
                    sBuilder.Append("""" & Me.GetAlias() & """.").Append(mdGlobals.FieldMap.Item(addField).RealFieldName)
                Else
                    sBuilder.Append("""" & Me.moParentTable.GetAlias() & """.").Append(mdGlobals.FieldMap.Item(addField).RealFieldName)
                End If

                ' Is always a constant
                sBuilder.Append(String.Format(" = '{0}'", joinEntry.Table2))
            End If
        End If

        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Only for the table whose TableID is "20" does this return entries; for every other table the
    ''' list is empty.
    ''' </summary>
    Friend Overrides Function GetVirtualFieldMapEntries() As List(Of mdFieldmap.FieldMap.Entry)
        Dim result As New List(Of mdFieldmap.FieldMap.Entry)

        If moTable.TableID = "20" Then
            Using sql As New clSQLQueryNew(enSqlFlags.None)
                Dim dt As DataTable
                sql.From.Table = xtbl.SA.Table
                sql.Sort.Add("6C000", Nothing)
                sql.Fields.AddRange({"6C000", "6C800"})
                sql.GroupBy.AddRange({"6C000", "6C800"})
                ' A grouped, sorted query on the SA table yields one row per distinct combination
                ' of the two selected fields.
                dt = Me.moDataBlock.GetDataEngine().GetDataTableFromQuery(sql, True, Nothing, -1)

                For Each row As DataRow In dt.Rows
                    Dim rowData As New clRowData(row)
                    Dim saldo As New clSaldo(Me.moDataBlock, rowData)

                    ' Each row adds a float field on the VT table, e.g. saldo key K1 gives FieldID
                    ' 205FFSaldoK1, RealFieldName VT_SaldoK1 and Parameters saldo,K1.
                    result.Add(New mdFieldmap.FieldMap.Entry() With {.Table = xtbl.VT.Table,
                                                          .FieldID = "205FF" & "Saldo" & saldo.Key,
                                                          .RealFieldName = "VT_" & "Saldo" & saldo.Key,
                                                          .FieldType = mdFieldmap.enFieldType.enFloat,
                                                          .Parameters = "saldo," & saldo.Key,
                                                          .FriendlyName = "Saldo " & saldo.Name,
                                                          .Group = "Salden"})
                Next

            End Using
        End If

        Return result
    End Function

    Public Class clTableJoinManager
        ' Wichtig: das dictionary wird VON ANDEREN Tabellen aus gefüllt, d.h.
        ' der Join-Kopf.

        Friend Shared Function FindJoinableTables(DataBlock As clDataBlock, table As mdFieldmap.TableMap.Entry) As Dictionary(Of mdFieldmap.TableMap.Entry, mdFieldmap.JoinMapEntry)
            Dim dicResult As Dictionary(Of mdFieldmap.TableMap.Entry, mdFieldmap.JoinMapEntry)

            dicResult = New Dictionary(Of mdFieldmap.TableMap.Entry, mdFieldmap.JoinMapEntry)

            Dim TableToFindJoinableTables As mdFieldmap.TableMap.Entry = table

            Dim clmJoin As mdFieldmap.JoinMapCollection
            Dim newTbl As mdFieldmap.TableMap.Entry

            clmJoin = TableToFindJoinableTables.JoinMap

            For Each join As mdFieldmap.JoinMapEntry In clmJoin
                newTbl = mdGlobals.TableMap(join.Table2)
                If Not newTbl.IsHiddenInReportDesigner Then
                    If Not dicResult.ContainsKey(newTbl) Then
                        dicResult.Add(newTbl, join)
                    End If
                End If
            Next

            ' Jetzt die anderen Tabellen durchsuchen, ob die aktuelle Tabelle als Table2 benutzt wird und wenn ja, in die dic aufnehmen
            For Each mapTable As mdFieldmap.TableMap.Entry In mdGlobals.TableMap.Values
                Dim currentJoinList As List(Of mdFieldmap.JoinMapEntry)
                currentJoinList = mapTable.JoinMap.ToList()
                currentJoinList.ForEach(
                        Sub(e As mdFieldmap.JoinMapEntry)
                            If e.Table2 = TableToFindJoinableTables.TableID Then
                                Dim tbl As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(e.Table1)

                                If Not dicResult.ContainsKey(tbl) AndAlso Not tbl.IsHiddenInReportDesigner Then
                                    dicResult.Add(tbl, e)
                                End If
                            End If
                        End Sub)
            Next

            ' Each virtual table definition from configuration is turned into a designer table,
            ' and its embedded table map entry serves as the dictionary key.
            Dim virtualTables As List(Of XElement) = GetVirtualTables(DataBlock)
            For Each virtualTable As XElement In virtualTables
                ' create a virtual table
                Dim tbl As New clSqlDesignerSelectedVirtualTable(DataBlock, virtualTable)

                ' use embedded table map entry to join the enhanced real table of virtual table
                Dim virtualTableTableMapEntry As mdFieldmap.TableMap.Entry = tbl.moTable
                If virtualTableTableMapEntry.IsHiddenInReportDesigner Then
                    Continue For
                End If

                ' find tables, the real table of the virtual table could be joined to
                clmJoin.ToList.ForEach(
                    Sub(joinMapEntry As mdFieldmap.JoinMapEntry)
                        ' This table's own join entries whose Table1 is the virtual table's root
                        ' table make the virtual table joinable like its real table.
                        If joinMapEntry.Table1 = tbl.GetRootTableID Then
                            If Not dicResult.ContainsKey(virtualTableTableMapEntry) Then
                                ' the virtual designer table can be joined like the enhanced real table
                                dicResult.Add(virtualTableTableMapEntry, joinMapEntry)
                            End If
                        End If
                    End Sub)

                ' find other tables, the virtual table could be joined to
                virtualTableTableMapEntry.JoinMap.ToList.ForEach(
                    Sub(joinMapEntry As mdFieldmap.JoinMapEntry)
                        ' The virtual table's own entries pointing at this table also make it
                        ' joinable.
                        If joinMapEntry.Table2 = TableToFindJoinableTables.TableID Then
                            If Not dicResult.ContainsKey(virtualTableTableMapEntry) Then
                                ' we found a possible join of the enhanced real table of the virtual table
                                dicResult.Add(virtualTableTableMapEntry, joinMapEntry)
                            End If
                        End If
                    End Sub)
            Next

            Return dicResult
        End Function

        ''' <summary>
        ''' List of all available vector- and database-tables for querier (like table map) without predefined joins
        ''' </summary>
        ''' <returns>List of table map entries</returns>
        ''' <remarks></remarks>
        Friend Shared Function FindAllAvailableTables(DataBlock As clDataBlock) As List(Of mdFieldmap.TableMap.Entry)
            Dim result As New List(Of mdFieldmap.TableMap.Entry)

            GetVirtualTables(DataBlock).ForEach(Sub(virtualTable) result.Add(New clSqlDesignerSelectedVirtualTable(DataBlock, virtualTable).moTable))

            For Each Tbl In (From oTBl As mdFieldmap.TableMap.Entry In mdGlobals.TableMap.Values
                             Where Not oTBl.IsHiddenInReportDesigner)
                result.Add(Tbl)
            Next

            Debug.Print(result.Count)
            Return result
        End Function

        ''' <summary>
        ''' Reads the VirtualTables setting of the Config_VirtualTables form configuration; each
        ''' child element is one virtual table definition, and a missing setting yields an empty
        ''' list.
        ''' </summary>
        Friend Shared Function GetVirtualTables(DataBlock As clDataBlock) As List(Of XElement)
            Dim result As List(Of XElement)

            result = New List(Of XElement)

            If New clFormConfig(DataBlock, "Config_VirtualTables").GetConfig("VirtualTables") IsNot Nothing Then
                result.AddRange(New clFormConfig(DataBlock, "Config_VirtualTables").GetConfig("VirtualTables").Elements.ToList)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Matches by TableID rather than by entry instance; when no key matches, Find returns a
        ''' default pair, so the result is Nothing.
        ''' </summary>
        Friend Shared Function GetJoinMapEntry(DataBlock As clDataBlock, tableToFindJoinablTables As mdFieldmap.TableMap.Entry, tableToFindJoinWith As mdFieldmap.TableMap.Entry) As mdFieldmap.JoinMapEntry
            Dim condition As mdFieldmap.TableMap.Entry
            condition = tableToFindJoinWith

            Dim joinableTables = FindJoinableTables(DataBlock, tableToFindJoinablTables)
            If joinableTables IsNot Nothing Then
                Return joinableTables.ToList.Find(Function(kv) kv.Key.TableID = condition.TableID).Value
            Else
                Return Nothing
            End If
        End Function
    End Class

End Class
