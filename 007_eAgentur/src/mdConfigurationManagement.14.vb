' Runs configuration consistency checks over a data block and records each finding as a
' clConfigError in the supplied clConfigCheck. The checks cover report queries, missing
' translations, duplicate process names, lookup and select lists, duplicate auto-counter files in
' the configuration repository, and duplicate lookup keys. Every check takes the same data block,
' collector and optional progress callback, and returns a Boolean that starts True and is usually
' cleared when an error record is added. When the user cancels through the callback, a check
' returns the flag as far as it got. Most queries are built with clSQLQueryNew and then combined
' with raw SQL text such as UNION ALL wrappers or HAVING clauses appended to the generated string.
Imports System.Text
Imports System.Xml
Imports eAgentur.SettingKeys
Imports Newtonsoft.Json
Imports mimevel
Imports mimevel.common
Imports mimevel.crypto

Partial Public Module mdConfigurationManagement

#Region "Konfigurationsdaten prüfen"

    ''' <summary>
    ''' Test-runs every report query (field 90003) and its filter (field 90004) against sample rows,
    ''' one per table, so that placeholders in the query can be resolved when the query is built.
    ''' </summary>
    Private Function CheckReportQueries(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        ' Stays True unless an SQL or P-SQL part throws; a filter that cannot be parsed is
        ' recorded further down but leaves this flag unchanged.
        Dim bOK = True

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then

            Return bOK
        End If

        ' Only report rows with a non-empty 90003 are checked; the listed fields are the ones read
        ' from each row below.
        Dim oSQLQuery As New clSQLQueryNew(xtbl.RE.Table)
        oSQLQuery.Fields.AddRange(New String() {"90000", "90003", "90004", "90827", "90801", "90999"})
        oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90003"))

        ' Zuerst einen Dummyrow einfügen
        Using oNewData As clDataBlock = oDataBlock.Clone("mdConfigurationManagement:CheckReportQueries", clDataBlock.enCloneFlags.UniqueIDs, True)

            ' The sample rows are written into the clone oNewData, never into oDataBlock, and the
            ' clone is disposed by the Using block. nCount is only used for the "(n/total)"
            ' progress text.
            Dim nCount = 1
            ' The maximum grows by one step per table so that the per-table Increment calls below
            ' fill exactly that range.
            If oProgress IsNot Nothing Then oProgress.ProgressMax += mdGlobals.TableMap.Count

            ' Wir bauen für jede Tabelle einen Standard-Zeile, die Checks sollten immer funktionieren
            For Each oMap In mdGlobals.TableMap.Values
                ' Abbruch?
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                    ' Cancelling while sample rows are collected ends the whole check, so no
                    ' report query is tested at all.
                    Return bOK
                End If

                If oProgress IsNot Nothing Then
                    If mdTools.IsNotEmpty(oMap.FriendlyName) Then
                        oProgress.Increment(1, _TF("Hole DummyRow für Tabelle {0} ({1}/{2})", oMap.FriendlyName, nCount, mdGlobals.TableMap.Count))
                    Else
                        oProgress.Increment(1, "")
                    End If
                End If

                'Wenn es eine Dummy-Row gibt, müssen wir die nicht holen
                If Not oNewData.Rows.ContainsKey(oMap) OrElse oNewData.Rows(oMap) Is Nothing Then
                    ' Tables whose IDs are in this list, plus the dummy table, get no sample row;
                    ' queries that refer to them are built without one.
                    If Not oMap.TableID.IsAnyOf({"9C", "9F", "94", "C8", DUMMYTABLE.TableID}) Then ' Wir versuchen es für Mandant nicht
                        Try
                            ' The first row of the table, read WITH NOLOCK, becomes the sample;
                            ' when the table is empty, nothing is stored and the table has no
                            ' sample row.
                            Dim oSQLQueryFirst As New clSQLQueryNew(oMap, enSqlFlags.WithNoLock)

                            Dim oFirstRowData = oSQLQueryFirst.GetFirstRowData(oNewData)
                            If oFirstRowData IsNot Nothing Then
                                oNewData.Rows(oMap) = oFirstRowData
                            End If

                        Catch ex As Exception
                            ' A failing sample read is only logged, not recorded as a
                            ' configuration error, and the loop continues with the next table.
                            LogException("mdConfigurationManagement:CheckReportQueries", ex)
                        End Try
                    End If
                End If
                nCount += 1
            Next

            If oProgress IsNot Nothing Then oProgress.Increment(1, _T("", Nothing))

            ' The report rows come from oDataBlock, while the queries are built and executed
            ' against the clone that holds the sample rows.
            For Each oRow In oSQLQuery.GetRowDataList(oDataBlock)
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                    Return bOK
                End If

                Dim sQuery As String = oRow.FieldData("90003").ValueString
                ' A query text can hold a plain SQL part and a P-SQL part; both are extracted from
                ' the same text and tested separately, and either may be empty.
                Dim sSQLPart As String = RemovePSQLStatements(sQuery)
                Dim sPSQLpart As String = GetPSQLStatements(sQuery)

                If mdTools.IsNotEmpty(sSQLPart) Then
                    ' Jetzt SQL-Part ausführen 
                    Try
                        ' A new parameter cache is passed for each report, so no parameter values
                        ' carry over between reports.
                        Dim sSQL As String = mdReport.BuildReportQueryForSQLTest(oNewData, sSQLPart, oRow.FieldData("90004").ValueString, New mdReport.ReportParameterCache)

                        ' Only for reports whose 90801 value is 11 is the built SQL split; a limit
                        ' is written only when the query has none, and an existing limit is kept.
                        If oRow.FieldData("90801").ValueInteger = 11 Then
                            Dim oQueryold = New clSQLSplit(sSQL)

                            If IsEmpty(oQueryold.SQLLimit) Then
                                oQueryold.SQLLimit = "0"

                                sSQL = oQueryold.SQLOutputString
                            End If
                        End If

                        ' The returned table is discarded; the only outcome that matters is
                        ' whether execution throws.
                        oNewData.ExecLayer.ExecuteDataTable(sSQL)
                    Catch ex As Exception
                        ' Any exception from building or executing the query counts as a faulty
                        ' report query, so a failure inside BuildReportQueryForSQLTest is reported
                        ' the same way.
                        oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.WrongReportQuery, _TF("Die Abfrage {2} vom Bericht {0} ist fehlerhaft ({1}) ", oRow.Key, oRow.WebFullID, sSQLPart), oRow.Identifier))
                        bOK = False
                    End Try
                End If

                If mdTools.IsNotEmpty(sPSQLpart) Then
                    ' Dann den P-SQL Part, mit dem Hostende testen
                    Try
                        ' With a middleware version below 1.0.5840, the P-SQL part is not executed
                        ' and no error is raised for it.
                        If GetMwVersion() >= New Version(1, 0, 5840) Then
                            Dim sResult As String = String.Empty
                            ' The P-SQL part is sent with the report key, its filter and the 90827
                            ' value; sResult is never inspected, so only an exception marks the
                            ' query as faulty.
                            Call mdReport.ExecuteAtWebserver(oNewData, oRow.Key, sPSQLpart, oRow.FieldData("90004").ValueString, oRow.FieldData("90827").ValueInteger, "query", sResult)
                        End If

                    Catch ex As Exception
                        oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.WrongMiddlewareQuery, _TF("Die P-SQL Abfrage {2} vom Bericht {0} ist fehlerhaft ({1}) ", oRow.Key, oRow.WebFullID, sPSQLpart), oRow.Identifier))
                        bOK = False

                    End Try

                End If

                ' Independently of the query parts, a non-empty filter must parse to a non-empty
                ' WHERE clause against the clone.
                If Not oRow.FieldData("90004").Empty Then

                    Dim oTableList As Collection = Nothing
                    Dim oFieldDataList As List(Of clRowData.clFieldData) = Nothing

                    If IsEmpty(clDataEngine.ParseWhereClause(oNewData, oRow.FieldData("90004").ValueString, oTableList, oFieldDataList)) Then
                        oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.WrongReportQuery, _TF("Der Filter ""{0}"" vom Bericht {0} ist fehlerhaft ({1}) konnte nicht geparst werden. Es kam ein leerer WHERE-Teil für die Abfrage zurück.", oRow.Key, oRow.WebFullID, oRow.FieldData("90004").ValueString), oRow.Identifier))
                    End If

                End If

            Next
        End Using

        Return bOK
    End Function

    ''' <summary>
    ''' Prüft ob für alle Systemübersetzungs-Keys eine Übersetzung vorhanden ist.
    ''' </summary>
    ''' <param name="oDataBlock">Datenblock, der geprüft werden soll. Es wird über alle Informationen des Datenblocks abgefragt.</param>
    ''' <param name="oCheckData">oCheckData-Klasse, in der die Fehler eingetragen werden.</param>
    ''' <param name="oProgress">Callback-Klasse, über die der Fortschritt übermittelt wird.</param>
    Private Function CheckTranslationsMimevelOnline(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        ' Two passes: i18n keys from the edit forms that lack a translation in any portal
        ' language, then process names used by more than one PZ row.
        Dim bOK = True
        'First we check for 18nkeys without entries for each language

        'First we need a list of all 18nkeys again
        Dim colSystem = GetPortalLanguages(oDataBlock)
        ' Both collections must be non-empty; with no portal languages or no keys, the translation
        ' pass is skipped entirely.
        Dim colI18nKeys = Geti18nKeysFromXForms(oDataBlock)

        ' One UNION ALL query per language keeps the number of database round trips equal to the
        ' number of languages, not languages times keys.
        If colSystem.Count > 0 AndAlso colI18nKeys.Count > 0 Then
            For Each sLang In colSystem.Keys
                'We need a union of 18n-Words for each language

                Dim colKeyQueries As New List(Of clSQLQueryNew)
                For Each s18nKey In colI18nKeys
                    ' Inner query: counts IN rows of this language whose 46000 value matches
                    ' "key/language", e.g. key btnSave and language de give the pattern
                    ' btnSave/de.
                    Dim oCountSQL As New clSQLQueryNew(xtbl.[IN].Table)
                    oCountSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("46000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                    oCountSQL.Where.AddSimplePart("46100", sLang)
                    oCountSQL.Where.AddSimplePart("46000", s18nKey & "/" & sLang, mdPublicEnums.enClause_Operator.Clause_Like)

                    ' Outer query: one row per key holding the count and the key as a constant. It
                    ' scans IN, so Distinct collapses its identical rows to one, and if IN has no
                    ' rows at all, the key produces no row.
                    Dim oKeySQL As New clSQLQueryNew(xtbl.[IN].Table)
                    oKeySQL.Fields.Add(New clSQLQueryNew.clSubQueryField(oCountSQL, "Count"))
                    ' Doubling single quotes keeps the constant a valid SQL literal, e.g. O'Neil
                    ' becomes 'O''Neil'.
                    oKeySQL.Fields.Add(New clSQLQueryNew.clConstantField("'" & s18nKey.Replace("'", "''") & "'", "i18nKey"))
                    oKeySQL.Distinct = True

                    colKeyQueries.Add(oKeySQL)
                Next

                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                    Return bOK
                End If

                ' The wrapper keeps only keys whose count is 0; the reader below therefore sees
                ' column 0 = count and column 1 = key.
                Dim sSQL As String = "SELECT * FROM ( " & vbCrLf &
                                     String.Join(vbCrLf & "UNION ALL" & vbCrLf, colKeyQueries.Select(Function(oCountSQL) (oCountSQL.GetSQL())).ToArray()) &
                    ") tmp WHERE Count = 0"

                Using oDataReader = oDataBlock.GetDataEngine().GetDataReaderFromQuery(sSQL)
                    While oDataReader.Read()
                        ' The count is checked again on the client; only zero counts are reported.
                        If MakeInt(oDataReader.GetValue(0)) = 0 Then
                            ' The key is read through MakeText, and the identifier is built for
                            ' the IN table so the error can point at the missing record.
                            Dim oID = New clRowIdentifier(MakeText(oDataReader.GetValue(1)), xtbl.[IN].Table)

                            'Check for key existens first
                            If mdGlobals.FieldMap.ContainsKey(oID.Key) Then
                                ' A key that is also a field ID in FieldMap is not reported as
                                ' missing.
                                Continue For
                            End If

                            ' Key2 carries the language, so the same key missing in two languages
                            ' gives two distinct error identifiers.
                            oID.Key2 = sLang
                            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingTranslation, _TF("Die Übersetzung für den Übersetzungs-Key {0} für die Sprache {1} fehlt ({2})", oID.Key, sLang, oID.WebFullID), New clRowIdentifier(sLang, xtbl.SR.Table), oID))
                            bOK = False
                        End If
                    End While
                End Using
            Next
        End If

        'Now we check for multiple processnames. They are crappy anyways and we won't allow them to break the whole system
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then

            Return bOK
        End If

        ' Groups PZ rows by A0800 and counts them; the HAVING clause is appended as text because
        ' the builder output ends with the GROUP BY.
        Dim oProcessMultipleSQL = New clSQLQueryNew(xtbl.PZ.Table)
        oProcessMultipleSQL.Fields.Add("A0800")
        oProcessMultipleSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("A0800", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))

        oProcessMultipleSQL.GroupBy.Add("A0800")

        Dim colProcessNames = New List(Of String)
        ' The real column name is looked up because the appended SQL text bypasses the builder's
        ' field mapping.
        Using colReader = oDataBlock.GetDataEngine().GetDataReaderFromQuery(oProcessMultipleSQL.GetSQL() & " HAVING COUNT(" & mdGlobals.FieldMap("A0800").RealFieldName & ") > 1")
            While colReader.Read()
                colProcessNames.Add(colReader.GetString(0))
            End While
        End Using

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then

            Return bOK
        End If

        ' Each duplicated name is queried again and every row using it is reported, so a name used
        ' three times gives three error records.
        For Each sProcessName In colProcessNames
            Dim oProcessSQL = New clSQLQueryNew(xtbl.PZ.Table)
            oProcessSQL.Fields.AddRange({"A0000", "A0800", "A0903", "A0904", "A0907", "A0908", "A0900", "A0901", "A0999"})
            oProcessSQL.Where.AddSimplePart("A0800", sProcessName)

            For Each oRow In oProcessSQL.GetRowDataList(oDataBlock)
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.ProcessNameMultipleUse, _TF("Der Prozessname {0} wird öfter als einmal verwendet (Beispiel: {1})", oRow.FieldData("A0800").ValueString, oRow.WebFullID), oRow.Identifier))
                bOK = False
            Next
        Next

        Return bOK
    End Function

    ''' <summary>
    ''' Prüft ob für Selectoptions die Select-Listen bzw. Lookupgruppen vorhanden sind und nicht leer sind.
    ''' </summary>
    ''' <param name="oDataBlock">Datenblock, der geprüft werden soll. Es wird über alle Informationen des Datenblocks abgefragt.</param>
    ''' <param name="oCheckData">oCheckData-Klasse, in der die Fehler eingetragen werden.</param>
    ''' <param name="oProgress">Callback-Klasse, über die der Fortschritt übermittelt wird.</param>
    Private Function CheckSelectOptionsMimevelOnline(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        ' Dispatches each select-option usage found in the XML forms to the lookup-list or
        ' select-list check, depending on its kind.
        Dim bOK = True
        'First get a list of all select-options usages
        Dim colSelectOptions = GetSelectOptionsFromXForms(oDataBlock)

        ' Each entry pairs a kind ("lookup" or "list") with the names it uses.
        For Each oSelectOptionEntry In colSelectOptions
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                Exit For
            End If

            Select Case oSelectOptionEntry.Key
                Case "lookup"
                    ' AndAlso short-circuits: once bOK is False, this and the list check are no
                    ' longer called for later entries, so only findings up to the first failure
                    ' are recorded.
                    bOK = bOK AndAlso CheckLookupLists(oDataBlock, oCheckData, oProgress,
                                                       oSelectOptionEntry.Value, True)
                Case "list"
                    bOK = bOK AndAlso CheckSelectLists(oDataBlock, oCheckData, oProgress,
                                                       oSelectOptionEntry.Value, True)
                Case Else
                    'Should not happen but just in case...
                    bOK = False
                    ' An unknown kind is recorded without an identifier and also stops the
                    ' following lookup and list checks through the short-circuit above.
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.UndefinedSelectOption, _TF("Die Select-Option {0} ist nicht definiert.", oSelectOptionEntry.Key)))
            End Select
        Next

        Return bOK
    End Function

    ''' <summary>
    ''' Prüft ob die Lookuplisten nicht leer sind
    ''' </summary>
    ''' <param name="oDataBlock">Datenblock, der geprüft werden soll. Es wird über alle Informationen des Datenblocks abgefragt.</param>
    ''' <param name="oCheckData">oCheckData-Klasse, in der die Fehler eingetragen werden.</param>
    ''' <param name="oProgress">Callback-Klasse, über die der Fortschritt übermittelt wird.</param>
    ''' <param name="colLookupGroups">Liste mit Lookupgruppen, die überprüft werden sollen.</param>
    ''' <param name="bCheckTranslations">Gibt an, ob die Übersetzungen (LA) überprüft werden oder nicht.</param>
    Private Function CheckLookupLists(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing, Optional ByVal colLookupGroups As List(Of String) = Nothing, Optional ByVal bCheckTranslations As Boolean = False) As Boolean
        ' With a group list, checks that each named group exists in LG, is not empty and not fully
        ' hidden; without one, checks only emptiness and hiddenness of all groups.
        Dim bOK = True

        Dim colDuplicateSQLs = New List(Of String)

        If colLookupGroups IsNot Nothing Then

            ' One SELECT per group pairs the group name with its LG row count; the name is quoted
            ' with doubled single quotes.
            Dim colMissingLookuplistsqls = New List(Of String)

            For Each sLookupGroup In colLookupGroups
                Dim oMissingLookuplistSQL = New clSQLQueryNew(xtbl.LG.Table)
                oMissingLookuplistSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("79000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))

                oMissingLookuplistSQL.Where.AddSimplePart("79000", sLookupGroup)

                colMissingLookuplistsqls.Add("SELECT i18nKey =  '" & sLookupGroup.Replace("'", "''") & "', COUNT = (" & oMissingLookuplistSQL.GetSQL() & ")")


            Next

            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                Return bOK
            End If


            ' With an empty group list, no UNION query is built, because joining zero parts would
            ' leave an invalid FROM ( ) tmp.
            If colMissingLookuplistsqls.Count > 0 Then

                Dim sSQL As String = "SELECT * FROM ( " & vbCrLf &
                                     String.Join(vbCrLf & "UNION ALL" & vbCrLf, colMissingLookuplistsqls.ToArray()) &
                    ") tmp WHERE Count = 0"


                Using oDataReader = oDataBlock.GetDataEngine().GetDataReaderFromQuery(sSQL)
                    While oDataReader.Read()
                        ' Column 0 is the group name and column 1 its count, matching the alias
                        ' order of the SELECTs built above.
                        Dim sLookupListGroup As String = MakeText(oDataReader.GetString(0))

                        Dim nCount As Integer = MakeInt(oDataReader.GetValue(1))

                        If nCount = 0 Then
                            Dim oID = New clRowIdentifier(sLookupListGroup, xtbl.LG.Table)
                            ' The same identifier is passed twice to the error record.
                            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingLookupList, _TF("Die Lookupliste {0} fehlt ({1})", oID.Key, oID.WebFullID), oID, oID))
                            bOK = False

                        End If
                    End While
                End Using

            End If

            ' Hierarchical read: each LG row comes with its LL entries as SubRows; the LEFT JOIN
            ' keeps groups that have no entries.
            Dim oLookupListSQL = New clSQLQueryNew(xtbl.LG.Table)
            oLookupListSQL.From.AddTable(xtbl.LL.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
            oLookupListSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("79000", colLookupGroups.ToArray))

            ' For an empty group, the hidden-elements test below also holds (0 hidden = 0
            ' entries), so an empty group is recorded under both errors.
            For Each oRow In oLookupListSQL.GetHierarchicalRowDataList(oDataBlock)
                'Check for empty lookuplists
                If oRow.SubRows.Count = 0 Then
                    'Lookuplist invalid
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.EmptyLookupList, _TF("Die Lookupliste {0} hat keine Elemente. ({1})", oRow.Key, oRow.WebFullID), oRow))
                    bOK = False
                End If

                ' Check ob alle Sichtbarkeitstage versteckt sind
                If oRow.SubRows.Where(Function(rdLL) rdLL.FieldData("73804").ValueBoolean).Count = oRow.SubRows.Count Then
                    'Lookuplist invalid
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.LookupListOnlyHiddenElements, _TF("Die Lookupliste {0} hat nur versteckte Elemente. ({1})", oRow.Key, oRow.WebFullID), oRow.Identifier))

                    bOK = False
                End If
            Next

            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                Return bOK
            End If
        Else

            ' Same two tests as above, but over every lookup group, without filtering or checking
            ' for missing groups.
            Dim oLookupListSQL = New clSQLQueryNew(xtbl.LG.Table)
            oLookupListSQL.From.AddTable(xtbl.LL.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)

            For Each oRow In oLookupListSQL.GetHierarchicalRowDataList(oDataBlock)
                'Check for empty lookuplists
                If oRow.SubRows.Count = 0 Then
                    'Lookuplist invalid
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.EmptyLookupList, _TF("Die Lookupliste {0} hat keine Elemente. ({1})", oRow.Key, oRow.WebFullID), oRow))
                    bOK = False
                End If

                ' Check ob alle Sichtbarkeitstage versteckt sind
                If oRow.SubRows.Where(Function(rdLL) rdLL.FieldData("73804").ValueBoolean).Count = oRow.SubRows.Count Then
                    'Lookuplist invalid
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.LookupListOnlyHiddenElements, _TF("Die Lookupliste {0} hat nur versteckte Elemente. ({1})", oRow.Key, oRow.WebFullID), oRow.Identifier))

                    bOK = False
                End If
            Next

            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                Return bOK
            End If

        End If

        Return bOK
    End Function

    ''' <summary>
    ''' Prüft ob Select-Listen vorhanden sind und nicht leer sind.
    ''' </summary>
    ''' <param name="oDataBlock">Datenblock, der geprüft werden soll. Es wird über alle Informationen des Datenblocks abgefragt.</param>
    ''' <param name="oCheckData">oCheckData-Klasse, in der die Fehler eingetragen werden.</param>
    ''' <param name="oProgress">Callback-Klasse, über die der Fortschritt übermittelt wird.</param>
    ''' <param name="colListTags">Liste mit Select-Listen, die überprüft werden sollen.</param>
    ''' <param name="bCheckTranslations">Gibt an, ob die Übersetzungen (LA) überprüft werden oder nicht.</param>
    Private Function CheckSelectLists(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing, Optional ByVal colListTags As List(Of String) = Nothing, Optional ByVal bCheckTranslations As Boolean = False) As Boolean
        ' Signature matches CheckLookupLists so that CheckSelectOptionsMimevelOnline can call both
        ' the same way.
        Dim bOK = True

        Dim colMissingLookuplistsqls = New List(Of String)


        Return bOK
    End Function

    ''' <summary>
    ''' Finds records of system-owned or unowned base tables with an auto-counter key that appear
    ''' under more than one file name in the same branch of the CE table.
    ''' </summary>
    Private Function CheckGitRepository(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing, Optional ByVal colListTags As List(Of String) = Nothing, Optional ByVal bCheckTranslations As Boolean = False) As Boolean
        Dim bOK = True
        Dim colDeletedAutoCounterBaseSQLs = New List(Of String)
        For Each sTableID In BaseConfigTableIDs
            ' Only tables present in TableMap with an enAutoCounterXP key field and system or
            ' unknown owner are included.
            If mdGlobals.TableMap.ContainsKey(sTableID) AndAlso mdGlobals.TableMap(sTableID).KeyField.FieldType = enFieldType.enAutoCounterXP AndAlso (mdGlobals.TableMap(sTableID).OwnerType = enOwnerType.enOwnerSystem OrElse mdGlobals.TableMap(sTableID).OwnerType = enOwnerType.enUnknown) Then

                ' Files of a table are expected under its mapped path followed by a slash.
                Dim sRootPath As String = TablePathMapping(mdGlobals.TableMap(sTableID)) & "/"

                Dim oConfigElementSQL = New clSQLQueryNew(xtbl.CE.Table)
                ' With a start of 0, T-SQL SUBSTRING returns LEN(root)+9 characters: the root path
                ' plus the nine-character ID, so names that differ only after the ID become equal
                ' and can be grouped.
                oConfigElementSQL.Fields.Add(New clSQLQueryNew.clSubQueryField("SubString(" & mdGlobals.FieldMap("9V800").RealFieldName & ", 0 , LEN('" & sRootPath & "') + 10)", mdGlobals.FieldMap("9V800").RealFieldName))
                oConfigElementSQL.Fields.Add("9V802")
                oConfigElementSQL.Fields.Add(New clSQLQueryNew.clConstantField("'" & sTableID & "'", "TableId"))
                ' LIKE pattern: root path, one letter A-Z, eight characters each 0-9 or A-E, then
                ' a literal underscore, then anything.
                oConfigElementSQL.Where.AddSimplePart("9V800", sRootPath & "[A-Z][0-9A-E][0-9A-E][0-9A-E][0-9A-E][0-9A-E][0-9A-E][0-9A-E][0-9A-E][_]%", mdPublicEnums.enClause_Operator.Clause_Like)

                colDeletedAutoCounterBaseSQLs.Add(oConfigElementSQL.GetSQL())

            End If
        Next

        ' Grouping by the shortened element, branch and table ID and keeping counts above 1 yields
        ' one row per ID that has more than one file in a branch.
        Dim sDuplicateFilesSQL As String = "SELECT * FROM (" & vbCrLf & String.Join(vbCrLf & vbCrLf & "UNION ALL" & vbCrLf & vbCrLf, colDeletedAutoCounterBaseSQLs.ToArray) & vbCrLf & ") tmp GROUP BY CE_Element, CE_Branch , TableId HAVING COUNT (CE_Element)> 1"


        'Look for duplicate base files and add them to the error-file
        Using oReader = oDataBlock.GetDataEngine().GetDataReaderFromQuery(sDuplicateFilesSQL)
            While oReader.Read()
                Dim sFileName As String = oReader.GetString(0)
                Dim sBranchName As String = oReader.GetString(1)
                Dim sTableID As String = oReader.GetString(2)
                ' The last nine characters of the shortened element are the record key, which is
                ' paired with the table from column 2 to build the identifier.
                Dim oID = New clRowIdentifier(sFileName.Substring(sFileName.Length - 9), mdGlobals.TableMap(sTableID))
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.ConfigGitDuplicateAutoCounterFile, _TF("Der Datensatz {0} der Tabelle {1} ist im Branch {2} mit unterschiedlichen Namen vorhanden. ({3})", oID.Key, oID.Table.FriendlyName, sBranchName, oID.WebFullID), oID))
                bOK = False

            End While
        End Using


        Return bOK
    End Function

    ''' <summary>
    ''' Reports every key that occurs more than once within the same lookup group and category,
    ''' across all lookup lists.
    ''' </summary>
    Private Function CheckLookuplistsGeneral(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing, Optional ByVal colListTags As List(Of String) = Nothing, Optional ByVal bCheckTranslations As Boolean = False) As Boolean
        Dim bOK = True

        ' The HAVING text is appended after the GROUP BY that the base query ends with; rows with
        ' count 1 are dropped.
        Dim sDuplicateKeySQL = GetLookupListCheckBaseQuery().GetSQL() & vbCrLf & "HAVING COUNT(" & mdGlobals.FieldMap("73801").RealFieldName & ") > 1"

        Using oReader = oDataBlock.GetDataEngine().GetDataReaderFromQuery(sDuplicateKeySQL)
            While oReader.Read()

                ' Column order comes from the base query: 0 = group (73679), 1 = key (73801).
                Dim sGroup As String = oReader.GetString(0)
                Dim sKey As String = oReader.GetString(1)

                ' The record points at the group in LG, not at the individual LL entries.
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.LookupListDuplicateKeys, _TF("Die Lookupliste {0} enthält den Key {1} doppelt. ({2})", sGroup, sKey, New clRowIdentifier(sGroup, xtbl.LG.Table).WebFullID), New clRowIdentifier(sGroup, xtbl.LG.Table)))
                bOK = False

            End While
        End Using

        Return bOK
    End Function


    ''' <summary>
    ''' Prüft eine Lookupliste auf doppelte Keys.
    ''' </summary>
    ''' <param name="strGroup">Lookupliste, die geprüft werden soll.</param>
    Public Sub CheckLookupList(oDataBlock As clDataBlock, strGroup As String, oResult As clControlValidatorResult)
        ' Starts as not checked with an empty message; an empty group name leaves it that way.
        oResult.Result = clControlValidatorResult.enValidationResult.enNotChecked
        oResult.Message = String.Empty

        If IsNotEmpty(strGroup) Then
            'First Check for duplicate Keys
            Dim colDuplicates As New List(Of String)

            Dim oDuplicateKeySQL = GetLookupListCheckBaseQuery()
            ' Restricts the shared duplicate query to the given group.
            oDuplicateKeySQL.Where.AddSimplePart("73679", strGroup)

            Dim sDuplicateKeySQL = oDuplicateKeySQL.GetSQL() & vbCrLf & "HAVING COUNT(" & mdGlobals.FieldMap("73801").RealFieldName & ") > 1"

            Using oReader = oDataBlock.GetDataEngine().GetDataReaderFromQuery(sDuplicateKeySQL)
                While oReader.Read()
                    ' Only column 1 (the key) is kept; the group is already known.
                    Dim strKey As String = oReader.GetString(1)

                    colDuplicates.Add(strKey)
                End While
            End Using


            ' Without duplicates, Result stays enNotChecked; only enError is ever set here.
            If colDuplicates.Count > 0 Then
                oResult.Result = clControlValidatorResult.enValidationResult.enError
                ' One duplicate uses the singular text, several are joined with ", ", e.g. RED,
                ' BLUE.
                If colDuplicates.Count = 1 Then
                    oResult.Message = _TF("Die Nachschlagsliste {0} enthält den Key {1} doppelt.", strGroup, colDuplicates.Item(0))
                Else
                    oResult.Message = _TF("Die Nachschlagsliste {0} enthält die Keys {1} doppelt.", strGroup, String.Join(", ", colDuplicates.ToArray))

                End If

            End If
        End If

    End Sub

    Private Function GetLookupListCheckBaseQuery() As clSQLQueryNew
        ' Lists each (key, category, group) combination of LL; callers append a HAVING clause, so
        ' this query must end with its GROUP BY.
        Dim oSQLQuery As New clSQLQueryNew(xtbl.LL.Table)
        ' The field order fixes the reader columns the callers use: 0 = 73679, 1 = 73801.
        oSQLQuery.Fields.AddRange({"73679", "73801"})

        oSQLQuery.GroupBy.Add("73801")
        ' IsNull maps a NULL category to '', so entries with no category and with an empty
        ' category fall in the same group.
        oSQLQuery.GroupBy.Add(New clSQLQueryNew.clConstantField("IsNull(LL_Category, '')", ""))
        oSQLQuery.GroupBy.Add("73679")

        Return oSQLQuery
    End Function

    ''' <summary> 
    ''' Liest die i18nKeys aus allen XML-Formularen
    ''' </summary>
    Public Function Geti18nKeysFromXForms(oDataBlock As clDataBlock) As List(Of String)
        ' Only CF rows whose 91802 value is one of these two are read.
        Const EDITPORTAL = 4
        Const MOBILE_EDITPORTAL = 5

        Dim colOut As New List(Of String)
        Dim oSQL = New clSQLQueryNew(xtbl.CF.Table)
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("91802", New Integer() {EDITPORTAL, MOBILE_EDITPORTAL}))
        For Each oRow In oSQL.GetRowDataList(oDataBlock)
            ' The XML of each form (field 91001) is scanned for keys; the same key may come from
            ' several forms.
            colOut.AddRange(Geti18nKeysFromXML(oRow.FieldData("91001").ValueString))
        Next

        ' Distinct removes keys found in more than one form; first-seen order is kept.
        Return colOut.Distinct.ToList
    End Function

    ''' <summary>
    ''' Gibt die Sprachen des Portals zurück.
    ''' </summary>
    Public Function GetPortalLanguages(oDataBlock As clDataBlock) As Dictionary(Of String, String)
        ' Key and value are both the locale key; callers only use the keys.
        Dim colOut As New Dictionary(Of String, String)

        ' Without a Locale list, an empty dictionary is returned, and the translation check then
        ' does nothing.
        Dim colLocales = LookupList.GetList("Locale")
        If colLocales IsNot Nothing Then
            ' Assigning through the indexer lets a repeated locale key overwrite its earlier entry
            ' instead of throwing.
            colLocales.ForEach(Sub(oLocale As clLookupList.clLookupEntry) colOut(oLocale.Key) = oLocale.Key)
        End If

        Return colOut
    End Function
#End Region

End Module
