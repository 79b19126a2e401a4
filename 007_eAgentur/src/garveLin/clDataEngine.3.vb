' Maintains field map entries and translates SQL text for the data engine. Changing a field
' updates the in-memory entry, alters the table and writes the config row, but only when the row
' diff holds more than the changed flag. Deleting a field drops dependent indexes, constraints and
' statistics before the column, then removes the entry and logs the deletion. The SQL helpers find
' table and field names by substring search and expand [TIDxx] and [FIDxxxxx] markers into real
' names. Builders return join queries, lookup-list queries and list data for fields and tables.
' Option Compare Text makes plain string comparisons here case-insensitive.
Option Compare Text
Option Explicit On

Imports eAgentur
Imports System.Collections.Generic
Imports garveLin.KB
Imports eAgentur.xtbl
Imports garveLin.Utils.garveLin.Net.Tools
Imports System.Linq
Imports System.Xml.Linq
Imports garveLin.DB
Imports garveLin.Utils

Namespace Global.eAgentur
    Partial Public Class clDataEngine
        Implements IDisposable


        ''' <summary>
        ''' Any argument left at its default (empty string, -1, Nothing) keeps the entry's current
        ''' value and is back-filled from it, so the SQL UPDATE and the row diff always carry
        ''' complete values. strTableID and strTableName are always replaced by the entry's own
        ''' table, whatever the caller passes. The steps run in this order: validate, check rights,
        ''' update the in-memory entry, alter the table, build the SQL, diff the rows, then execute
        ''' and log only when real changes exist, and finally touch the row.
        ''' </summary>
        Protected Sub _ChangeFieldmapField(
                            oAlterTableTransaction As clAlterTablesTransaction,
                            strFieldID As String,
                            Optional strFriendlyName As String = "",
                            Optional strRealFieldName As String = "",
                            Optional strTableID As String = "",
                            Optional strTableName As String = "",
                            Optional lFType As Integer = -1,
                            Optional strFFormat As String = "",
                            Optional strGroup As String = "",
                            Optional strFParameter As String = "",
                            Optional dtReplicationDate As Date? = Nothing,
                            Optional bChanged As Boolean = True,
                            Optional strModifiedBy As String = Nothing,
                            Optional bDeprecated As Boolean? = Nothing)
            'Fehler abfangen:
            If Not FieldMap.ContainsKey(strFieldID) Then Throw New mimevel.common.Exceptions.MimevelException("Field-ID '" & strFieldID & "' nicht gefunden!")
            ' This runs after the existence check, so an unknown ID raises the not-found exception
            ' before any rights check.
            RequiresFieldmapChangeRight()

            'Eintrag auffüllen:
            Dim oEntry As mdFieldmap.FieldMap.Entry = FieldMap(strFieldID)

            'Eintragswerte übergeben:
            If mdTools.IsNotEmpty(strFriendlyName) Then oEntry.FriendlyName = strFriendlyName Else strFriendlyName = oEntry.FriendlyName
            ' An empty string means "keep", so a text property can't be cleared through these
            ' arguments. For example, strGroup = "" leaves Group unchanged and copies the current
            ' group into strGroup for the SQL.
            If mdTools.IsNotEmpty(strRealFieldName) Then oEntry.RealFieldName = strRealFieldName Else strRealFieldName = oEntry.RealFieldName
            ' -1 is the "keep" marker for the field type. Any other integer is cast to enFieldType
            ' unchecked.
            If lFType <> -1 Then oEntry.FieldType = CType(lFType, mdFieldmap.enFieldType) Else lFType = CInt(oEntry.FieldType)
            If mdTools.IsNotEmpty(strFFormat) Then oEntry.FieldFormat = strFFormat Else strFFormat = oEntry.FieldFormat
            If mdTools.IsNotEmpty(strGroup) Then oEntry.Group = strGroup Else strGroup = oEntry.Group
            If mdTools.IsNotEmpty(strFParameter) Then oEntry.Parameters = strFParameter Else strFParameter = oEntry.Parameters
            ' The nullable arguments use HasValue, so an explicit False for bDeprecated is
            ' applied, while Nothing keeps the stored value.
            If dtReplicationDate.HasValue Then oEntry.ReplicationDate = dtReplicationDate Else dtReplicationDate = oEntry.ReplicationDate
            If mdTools.IsNotEmpty(strModifiedBy) Then oEntry.ModifiedBy = strModifiedBy Else strModifiedBy = oEntry.ModifiedBy
            If bDeprecated.HasValue Then oEntry.Deprecated = bDeprecated Else bDeprecated = oEntry.Deprecated

            ' The table ID and table name always come from the entry's table and override the
            ' arguments.
            strTableID = oEntry.Table.TableID
            strTableName = oEntry.Table.SQLTableName

            'Eintrag zum Feldkatalog und zur Datenbanktabelle hinzufügen (Evt. ändern)
            _AddOrChangeField(oAlterTableTransaction, oEntry, True)

            'Ausführung des Statements:
            Dim strSQL As String = "UPDATE Config_FL_Fieldmap " &
                "SET FL_TableID = " & mdGlobals.DBLayer.SQLStringValue(strTableID) &
                ",FL_FieldType = " & lFType &
                ",FL_Format = " & mdGlobals.DBLayer.SQLStringValue(strFFormat) &
                ",FL_FriendlyName = " & mdGlobals.DBLayer.SQLStringValue(strFriendlyName) &
                ",FL_FieldName = " & mdGlobals.DBLayer.SQLStringValue(strRealFieldName) &
                ",FL_TableName = " & mdGlobals.DBLayer.SQLStringValue(strTableName) &
                ",FL_Group = " & mdGlobals.DBLayer.SQLStringValue(strGroup) &
                ", FL_Parameters = " & mdGlobals.DBLayer.SQLStringValue(strFParameter) &
                ", FL_Deprecated = " & If(bDeprecated, 1, 0)

            ' On an XML transfer server the replication date is forced to now and FL_Changed is
            ' not written. Elsewhere FL_Changed gets bChanged, and the date keeps the argument or
            ' the stored value.
            If Settings.DBProps.ActAsXmltransferServer.Value Then
                dtReplicationDate = DateTime.Now
            Else
                strSQL &= ", FL_Changed = " & If(bChanged, 1, 0)
            End If

            ' A missing date becomes the default Date (year 1) and fails the year test, so
            ' FL_ReplicationDate is written only for real dates.
            If dtReplicationDate.GetValueOrDefault().Year > 2000 Then strSQL &= ", FL_ReplicationDate=" & mdGlobals.DBLayer.SQLDateValue(dtReplicationDate)
            If mdTools.IsNotEmpty(strModifiedBy) Then strSQL &= ", FL_ModifiedBy=" & mdGlobals.DBLayer.SQLStringValue(strModifiedBy)
            strSQL &= " WHERE FL_FieldID = " & mdGlobals.DBLayer.SQLStringValue(strFieldID)

            Dim strUsername = GetUsernameForLogging()
            ' This addresses the field map's own row for this field (table "00", system owner) in
            ' the transaction's data block. The clone receives the same values as the SQL SET
            ' list, so the diff mirrors the UPDATE column by column.
            Dim ri As New clRowIdentifier(strFieldID, constSystemOwner, "00")
            Dim rowOld = oAlterTableTransaction.Datablock.GetRow(ri)
            Dim rowNew = rowOld.Clone()
            rowNew.SetFieldData("00800", strTableID, False)
            rowNew.SetFieldData("00801", lFType, False)
            rowNew.SetFieldData("00802", strFFormat, False)
            rowNew.SetFieldData("00803", strFriendlyName, False)
            rowNew.SetFieldData("00805", strRealFieldName, False)
            rowNew.SetFieldData("00804", strTableName, False)
            rowNew.SetFieldData("00807", strGroup, False)
            rowNew.SetFieldData("00806", strFParameter, False)
            rowNew.SetFieldData("00808", bDeprecated, False)

            ' The changed flag and the replication date use the two-argument SetFieldData call,
            ' unlike the descriptive fields above.
            Dim changedNo As Object = bChanged
            rowNew.SetFieldData("00900", changedNo)
            If dtReplicationDate.HasValue Then
                rowNew.SetFieldData("00901", dtReplicationDate)
            End If
            If mdTools.IsNotEmpty(strModifiedBy) Then
                rowNew.SetFieldData("00908", strModifiedBy, False)
            End If
            ' Diffing new against old yields only the fields whose values differ.
            Dim newChanges = rowNew.Diff(rowOld, False)

            ' The UPDATE runs only when something other than the table's changed-flag field
            ' differs. A call that just flips bChanged writes nothing to the config table,
            ' although the in-memory entry and _AddOrChangeField have already been applied.
            If newChanges.Fields.Count > 0 AndAlso Not newChanges.Fields.ContainsOnly(newChanges.Table.ChangedField) Then
                ExecLayer.Execute(strSQL, True)

                ' The reverse diff holds the old values of the same fields. The two diffs become
                ' the new and old XML of the update event.
                Dim oldChanges = rowOld.Diff(rowNew, False)

                Dim changesNewStr = newChanges.ToXML(True)
                Dim changesOldStr = oldChanges.ToXML(True)
                Try
                    ' The event time is the replication date if set, otherwise now.
                    clDataChangeEvent_Logger.LogEvent(ExecLayer, ri, clDataChangeEventMgr.enChangeEventMessageType.Update, strUsername, changesNewStr, changesOldStr, dtReplicationDate.GetValueOrDefault(Date.Now), Nothing)
                Catch ex As Exception
                    ' A logging failure is recorded but not rethrown, so the executed UPDATE
                    ' stands.
                    LogException("clDataEngine.ChangeFieldmapField.LogChanges", ex)
                End Try
            End If

            ' Default fields are never touched. The touch happens whether or not the UPDATE ran.
            If Not mdGlobals.FieldMap.IsDefaultField(strFieldID) Then
                Touch(oAlterTableTransaction.Datablock, New clRowIdentifier(strFieldID, mdGlobals.TableMap("00")))
            End If
        End Sub

        ''' <summary>
        ''' An unknown field ID is ignored. Indexes, constraints and statistics that reference the
        ''' column are dropped first, so the DROP COLUMN isn't blocked by objects still depending on
        ''' it.
        ''' </summary>
        Protected Sub _DeleteFieldMapField(
                           oAlterTableTransaction As clAlterTablesTransaction,
                           strFieldID As String)
            ' Every exception in this method goes to Trace and is swallowed. Steps already done
            ' (dropped indexes, removed map entries) stay done, and the caller gets no error.
            Try
                'Existenz des Feldes checken, falls es nicht vorhanden ist,
                'einfach ignorieren:
                If Not FieldMap.ContainsKey(strFieldID) Then Exit Sub

                Dim oEntry As mdFieldmap.FieldMap.Entry = FieldMap(strFieldID)

                'Falls Indexe mit einbezogen sind, diese auch löschen:                
                Dim IndexesKatalog As Dictionary(Of String, ArrayList) = GetIndizesFromTable(oEntry.Table.TableID, strFieldID)
                For Each Index In IndexesKatalog
                    _DropIndex(oAlterTableTransaction, oEntry.Table.TableID, Index.Key)
                Next

                'Constraints checken und ggf löschen
                Dim ConstraintsKatalog As List(Of String) = GetConstraintsFromField(strFieldID)
                For Each constraint In ConstraintsKatalog
                    _DropConstraint(oAlterTableTransaction, oEntry.Table.SQLTableName, constraint)
                Next

                'Statistiken prüfen und ggf löschen
                Dim StatisticsKatalog As List(Of String) = GetStatisticsWithReferenceToField(oEntry.Table.TableID, strFieldID)
                For Each statistics In StatisticsKatalog
                    _DropStatistics(oAlterTableTransaction, oEntry.Table.SQLTableName, statistics)
                Next

                'SQL-Statement erstellen:
                Dim strSQL As String = ""
                ' A calculated field has no physical column, so only the catalog is cleaned up.
                If oEntry.IsCalculatedField = False Then
                    strSQL = "ALTER TABLE " & oEntry.Table.SQLTableName & " DROP COLUMN " & oEntry.RealFieldName
                    ExecLayer.Execute(strSQL)
                End If

                ' The entry is detached from its table's field list and from FieldMap, but oEntry
                ' stays referenced, so its FieldID and table remain usable for the statements
                ' below.
                oEntry.Table.Fields.Remove(oEntry)

                'Fieldmap von der Variable trennen:
                FieldMap.Remove(strFieldID)

                'Fieldmap anpassen:
                strSQL = "DELETE FROM Config_FL_FieldMap WHERE FL_FieldID = " & mdGlobals.DBLayer.SQLStringValue(oEntry.FieldID)
                ExecLayer.Execute(strSQL)

                ' Logging needs a data block and an initialized engine. Without them the deletion
                ' is still carried out, just not logged.
                If oAlterTableTransaction.Datablock IsNot Nothing And clSystemBoot.IsDataEngineInitialized Then
                    ' At this point strSQL holds the DELETE from the config table, not the DROP
                    ' COLUMN. That DELETE is what gets embedded as the first child "Changes"
                    ' element of the logged row XML.
                    Dim ri As New clRowIdentifier(oEntry.FieldID, constSystemOwner, mdFieldmap.FL.Table())

                    'RowIdentifier aus der Tabelle laden
                    Dim xmlRow As XElement = XElement.Parse(oAlterTableTransaction.Datablock.GetRow(ri, False).ToXML(True))

                    'Und im XML einen zusätzlichen Block für das SQL-Statement einfügen
                    xmlRow.AddFirst(New XElement("Changes", strSQL))

                    'Protokoll:
                    clDataChangeEvent_Logger.LogEvent(oAlterTableTransaction.Datablock, ri, clDataChangeEventMgr.enChangeEventMessageType.Delete, GetUsernameForLogging(), xmlRow.ToString(), Nothing, Date.Now, Nothing)
                End If

            Catch ex As Exception
                ' Failures are reported only through Trace.
                Trace("DeleteFieldMapField", ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Walks the FieldMap values in their enumeration order and returns the last ID that is
        ''' smaller than strFieldID, stopping at the first one that is greater or equal. With IDs
        ''' 00100, 00200, 00300 and input 00250, the result is 00200. If no ID is smaller, the
        ''' result is "". The comparison is a text comparison under Option Compare Text.
        ''' </summary>
        Public Function GetNearestFieldID(strFieldID As String)
            'Sucht das Feld mit der nächstoberen ID (z.B. um das Einsetzen des
            'entsprechenden Datensatzes an der richtigen Stelle vorzunehmen
            Dim strTempFieldID As String, strResult = ""

            For Each strTempFieldID In FieldMap.Values.Select(Function(fme) fme.FieldID)
                If strTempFieldID >= strFieldID Then Exit For
                strResult = strTempFieldID
            Next


            Return strResult
        End Function

        ''' <summary>
        ''' Upper-cases the SQL and every table name, then does a binary InStr, which makes the
        ''' search case-insensitive. A table counts when its name appears anywhere as a substring,
        ''' including inside a longer name.
        ''' </summary>
        Public Function RetrieveTablesOutOfSQL(strSQL As String) As List(Of String)
            RetrieveTablesOutOfSQL = New List(Of String)
            Dim Tables As New List(Of (String, Integer))
            strSQL = UCase(strSQL)

            For Each oTable In TableMap.Values
                Dim lPos = InStr(1, strSQL, oTable.SQLTableName.ToUpper, CompareMethod.Binary)
                If lPos > 0 Then Tables.Add((oTable.TableID, lPos))
            Next

            ' Table IDs are returned in order of the first occurrence of their name in the SQL.
            ' OrderBy is stable, so equal positions keep TableMap order.
            RetrieveTablesOutOfSQL = Tables.OrderBy(Function(item) item.Item2).Select(Function(item) item.Item1).ToList()
        End Function

        ''' <summary>
        ''' Uses the same case-insensitive substring test on each field's real name, defaulting to
        ''' the global field map. Matching field IDs come back in the order of Fields, not their
        ''' order in the SQL.
        ''' </summary>
        Public Function RetrieveFieldsOutOfSQL(strSQL As String, Optional Fields As IEnumerable(Of mdFieldmap.FieldMap.Entry) = Nothing) As List(Of String)
            Dim strTableName As String

            If Fields Is Nothing Then Fields = mdGlobals.FieldMap.Values
            RetrieveFieldsOutOfSQL = New List(Of String)
            strSQL = UCase(strSQL)

            For Each oField In Fields
                ' strTableName holds the field's real name here.
                strTableName = oField.RealFieldName
                If InStr(1, strSQL, strTableName.ToUpper, CompareMethod.Binary) > 0 Then
                    RetrieveFieldsOutOfSQL.Add(oField.FieldID)
                End If
            Next
        End Function


        ''' <summary>
        ''' Each real field name is used as a case-insensitive regex pattern, without word
        ''' boundaries. It therefore matches anywhere, including inside longer names, and later
        ''' replacements run over the output of earlier ones.
        ''' </summary>
        Public Function ReplaceFieldNamesWithFieldIDs(strSQL As String) As String
            For Each oField In FieldMap.Values()
                strSQL = System.Text.RegularExpressions.Regex.Replace(strSQL, oField.RealFieldName, oField.FieldID, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Next
            ReplaceFieldNamesWithFieldIDs = strSQL

        End Function

        ''' <summary>
        ''' Runs two passes. First, the SQL is split on "[TID". A piece whose third character is "]"
        ''' starts with a two-character table ID. For example, "SELECT * FROM [TID01] x" yields
        ''' "SELECT * FROM " and "01] x", and the second piece becomes the SQL name of table 01
        ''' followed by " x". Second, "[FID" markers are expanded the same way.
        ''' </summary>
        Public Function ReplaceFieldAndTableIDs(strSQL As String, Optional eFlags As enSqlFlags = Nothing) As String
            Dim strTemp As String
            Dim SQLSplitTable As String() = mdToolsPrivate.Split(strSQL, "[TID", -1, CompareMethod.Text)
            Dim strTemp2 As String

            strSQL = ""
            For Each strTemp In SQLSplitTable
                strTemp2 = strTemp
                If mdToolsPrivate.Mid(strTemp, 3, 1) = "]" Then
                    strTemp = mdToolsPrivate.Left(strTemp, 2)
                    strTemp = TableMap(strTemp).SQLTableName
                    ' An empty SQL table name leaves the marker in place by restoring "[TID".
                    If Not strTemp = "" Then
                        If mdTools.IsFlagSet(eFlags, enSqlFlags.ReadUncommited) Then

                            ' With ReadUncommited, the hint is added when the trimmed last ten
                            ' characters of this piece end with " FROM" or " JOIN". Pieces of ten
                            ' characters or fewer never qualify, and neither does a table followed
                            ' directly by ".*".
                            Dim tmp As String = If(strTemp2.Length > 10, strTemp2.Substring(strTemp2.Length - 10), "").TrimEnd.ToUpper
                            If tmp.EndsWith(" FROM") OrElse tmp.EndsWith(" JOIN") Then
                                Dim tmp2 = mdToolsPrivate.Mid(strTemp2, 4)
                                If Not tmp2.StartsWith(".*") Then strTemp &= " WITH (NOLOCK)"
                            End If
                        End If
                        ' Mid from position 4 keeps everything after the closing bracket.
                        strTemp2 = strTemp & mdToolsPrivate.Mid(strTemp2, 4)
                    Else
                        strTemp2 = "[TID" & strTemp2
                    End If
                Else
                    ' Restores the marker that Split removed from pieces that aren't table tokens.
                    ' The first piece is the text before any marker and gets no prefix.
                    If strSQL <> "" Then strTemp2 = "[TID" & strTemp2
                End If
                strSQL = strSQL & strTemp2
            Next

            ' Field tokens are five-character IDs with "]" at position 6. Known IDs are replaced,
            ' and unknown ones keep their "[FID" marker.
            Dim SQLSplitField As String() = mdToolsPrivate.Split(strSQL, "[FID", -1, CompareMethod.Text)
            Dim bSKIP As Boolean
            bSKIP = False

            strSQL = ""
            For Each strPart As String In SQLSplitField
                strTemp2 = strPart
                If mdToolsPrivate.Mid(strPart, 6, 1) = "]" Then
                    strTemp = mdToolsPrivate.Left(strPart, 5)
                    If Me.FieldMap.ContainsKey(strTemp) Then
                        ' When the text before the token ends with "." (as in "t.[FID00803]"), the
                        ' qualifier is already present, so only the bare real name is inserted.
                        ' Otherwise GetSQLEx supplies the field's full SQL for the given flags.
                        If bSKIP Then
                            strTemp = Me.FieldMap(strTemp).RealFieldName
                        Else
                            strTemp = Me.FieldMap(strTemp).GetSQLEx(eFlags)
                        End If
                        strTemp2 = strTemp & mdToolsPrivate.Mid(strTemp2, 7)
                    Else
                        strTemp2 = "[FID" & strTemp2
                    End If
                Else
                    If strSQL <> "" Then strTemp2 = "[FID" & strTemp2
                End If
                strSQL = strSQL & strTemp2

                ' The flag is taken from the raw piece and applies to the token that starts the
                ' next piece.
                bSKIP = strPart.EndsWith("."c)
            Next

            ReplaceFieldAndTableIDs = strSQL
        End Function

        ''' <summary>
        ''' vTables is indexed from 1. Every pair (t1, t2) with t1 &lt; t2 is looked up in both
        ''' directions through GetJoinData. Only the first join entry found contributes, adding
        ''' equality clauses on its field pair and its owner pair, combined with AND.
        ''' </summary>
        Public Function GetJoinedQuery(vTables As clSCollection) As clSQLQuery

            Dim SQLQuery As New clSQLQuery(Me)

            SQLQuery.AddTable(vTables(1), "")

            If vTables.Count > 1 Then
                'Innere schleife durchlaufen, um Join-Clauses zu definieren:
                For t1 = 1 To vTables.Count - 1
                    SQLQuery.AddTable(vTables(t1), "")

                    For t2 = t1 + 1 To vTables.Count
                        With GetJoinData(vTables(t1), False, vTables(t2))
                            If .Count > 0 Then
                                SQLQuery.AddSimpleWhereClause(.Item(0).Field2, .Item(0).Field1, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
                                SQLQuery.AddSimpleWhereClause(.Item(0).Owner2, .Item(0).Owner1, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
                            End If
                        End With
                        With GetJoinData(vTables(t2), False, vTables(t1))
                            If .Count > 0 Then
                                SQLQuery.AddSimpleWhereClause(.Item(0).Field1, .Item(0).Field2, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
                                SQLQuery.AddSimpleWhereClause(.Item(0).Owner1, .Item(0).Owner2, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
                            End If
                        End With
                    Next
                Next
            End If
            Return SQLQuery
        End Function

        ''' <summary>
        ''' The DataBlock argument is ignored; the call just forwards to the shared overload.
        ''' </summary>
        <Obsolete("use overload without DataBlock")>
        Public Function GetLookupList(DataBlock As clDataBlock, strGroup As String, Optional Fields() As String = Nothing, Optional bIncludeHidden As Boolean = False) As clSQLQueryNew
            Return GetLookupList(strGroup, Fields, bIncludeHidden)
        End Function

        ''' <summary>
        ''' Builds a query on the LL table that always selects 73801. If no fields are given, it
        ''' adds 73802 and 73805, and it filters 73679 by the group. With bIncludeHidden, 73804 is
        ''' selected instead of being filtered to 0. Results are sorted by 73803, then 73802.
        ''' </summary>
        Public Shared Function GetLookupList(strGroup As String, Optional Fields() As String = Nothing, Optional bIncludeHidden As Boolean = False) As clSQLQueryNew
            Dim eSql As New clSQLQueryNew(enSqlFlags.None)

            eSql.From.Table = xtbl.LL.Table
            eSql.Fields.Add("73801")

            If Fields Is Nothing OrElse Fields.Length = 0 Then
                Fields = {"73802", "73805"}
            End If

            For Each Field In Fields
                eSql.Fields.Add(Field)
            Next

            eSql.Where.AddSimplePart(New Global.eAgentur.clRowData.clFieldData("73679", strGroup))
            If bIncludeHidden Then
                eSql.Fields.Add("73804")
            Else
                eSql.Where.AddSimplePart(New Global.eAgentur.clRowData.clFieldData("73804", 0))
            End If

            eSql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("73803", True, True, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
            eSql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("73802", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

            Return eSql

        End Function

        ''' <summary>
        ''' strTable is either a table ID or "tableID,fieldType". For example, "01,3" filters on
        ''' FL_TableID '01' AND FL_FieldType '3'. Without a filter, a default filter built from the
        ''' table ID goes to ParseWhereClause. The rows are sorted by friendly name.
        ''' </summary>
        Public Function GetFieldList(DataBlock As clDataBlock, strTable As String, strFilter As String, ByRef lReturnTimeStamp As Integer) As clGetListData
            Dim eResult As New clGetListData()
            Dim lCounter As Integer
            Dim db As Object(,)
            ' The timestamp is set before the query, so the ByRef value is set even when the
            ' method returns Nothing.
            lReturnTimeStamp = mdTypes.RightNow
            Dim strWhereClause As String
            Dim strTableName As String
            If InStr(strTable, ",") > 0 Then
                Dim strTemp = mdToolsPrivate.Split(strTable, ",", -1, CompareMethod.Text)
                strTableName = strTemp(0)
                strWhereClause = "FL_TableID = " & mdGlobals.DBLayer.SQLStringValue(strTableName) & " AND "
                strWhereClause &= "FL_FieldType = " & mdGlobals.DBLayer.SQLStringValue(strTemp(1)) & " "
            Else
                strTableName = strTable
                strWhereClause = "FL_TableID = " & mdGlobals.DBLayer.SQLStringValue(strTableName) & " "
            End If
            If String.IsNullOrEmpty(strFilter) Then strFilter = "00000,<" & strTableName & "900"
            strWhereClause &= " AND " & ParseWhereClause(DataBlock, strFilter, , Nothing)
            strWhereClause = "select fl_Fieldid, fl_Friendlyname from config_fl_fieldmap WHERE " & strWhereClause
            strWhereClause &= " order by fl_friendlyname"

            Try
                Dim lReturnCount As Integer
                db = GetListFromQuery(strWhereClause, False, lReturnCount)
                If Not (db Is Nothing) Then
                    ' The first dimension of db is the row; column 0 holds the field ID and column
                    ' 1 the friendly name. Each row is keyed by the field ID.
                    For lCounter = 0 To UBound(db, 1)
                        Dim newrow As New clRowData(New clRowIdentifier(mdTypes.MakeText(db(lCounter, 0)), DummyTable.DefaultOwner, DummyTable))
                        eResult.Rows.Add(newrow)
                        newrow.RawData = New String() {mdTypes.MakeText(db(lCounter, 0)), mdTypes.MakeText(db(lCounter, 1))}
                    Next
                End If

                eResult.Timestamp = lReturnTimeStamp

                GetFieldList = eResult


            Catch
                ' Any failure in the query or the row building returns Nothing instead of partial
                ' data.
                Return Nothing
            End Try

        End Function


        ''' <summary>
        ''' The filter is split on commas and spaces. The keywords TAG, OBJECT, EVENT and DOCUMENT
        ''' (with or without the TABLES suffix, any case) expand to their table categories, and any
        ''' other part is taken as a literal table ID. For example, "tag, 05" gives all tag tables
        ''' plus "05". An empty filter returns every table.
        ''' </summary>
        Public Function GetTableList(DataBlock As clDataBlock, strFilter As String, ByRef lReturnTimeStamp As Integer) As clGetListData
            Dim eResult As New clGetListData()
            lReturnTimeStamp = mdTypes.RightNow

            Dim lstTables As New List(Of String)

            If mdTools.IsNotEmpty(strFilter) Then
                Dim pFilterParts = strFilter.Split(New String() {",", " "}, StringSplitOptions.RemoveEmptyEntries)

                For Each strFilterPart In pFilterParts
                    Select Case strFilterPart.ToUpper()
                        Case "TAG", "TAGTABLES"
                            lstTables.AddRange(mdGlobals.TableMap.TagTables)

                        Case "OBJECT", "OBJECTTABLES"
                            lstTables.AddRange(mdGlobals.TableMap.ObjectTables)

                        Case "EVENT", "EVENTTABLES"
                            lstTables.AddRange(mdGlobals.TableMap.EventTables)

                        Case "DOCUMENT", "DOCUMENTTABLES"
                            lstTables.AddRange(mdGlobals.TableMap.DocumentTables)

                        Case Else
                            lstTables.Add(strFilterPart)
                    End Select
                Next
            End If

            Try
                Dim oTable As KeyValuePair(Of String, mdFieldmap.TableMap.Entry)
                For Each oTable In mdGlobals.TableMap
                    Dim newrow As New clRowData(New clRowIdentifier(oTable.Key, DummyTable.DefaultOwner, DummyTable))

                    ' Output follows TableMap enumeration order, not filter order. Literal IDs in
                    ' the filter are compared with the row's Key by List.Contains, and IDs absent
                    ' from TableMap simply never match.
                    If lstTables.Count <= 0 OrElse lstTables.Contains(newrow.Key) Then
                        eResult.Rows.Add(newrow)
                        newrow.RawData = New String() {oTable.Key, oTable.Value.FriendlyName}
                    End If
                Next

                eResult.Timestamp = lReturnTimeStamp

                GetTableList = eResult

            Catch
                ' Any exception returns Nothing, while lReturnTimeStamp is already set.
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
