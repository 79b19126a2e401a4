' Collects the database rows that make up a configuration export and prepares default form and
' lookup elements for comparison. GetObjects walks a map of key tables to their subtables and
' keeps only the tables in the set for the requested configuration type. For each table it builds
' a query through GetDefaultConfigQuery, adds a modified-since filter based on LastUpdateDate and
' gathers the hierarchical rows, with special handling for tables 79 and A0. For a database
' configuration a background thread may ask the user about custom tables and fields, and the main
' loop waits on a shared flag before adding the matching 00 rows. The default lookup groups and
' entries are loaded once into module lists, and IsDefaultLookupList compares rows against them.
Imports System.Data.SqlClient
Imports eAgentur.ConfigurationManagement
Imports eAgentur.fmCustomization
Imports eAgentur.Reporting
Imports System.Data.OleDb
Imports System.IO
Imports eAgentur.ImportDaten

Partial Public Module mdConfigurationManagement

#Region "Get Objects"

  ''' <summary>
  ''' Returns one flat list of top-level rows, each carrying its subrows, for every table that
  ''' passes the type filter. If the progress callback reports that the user terminated, an empty
  ''' list is returned at once.
  ''' </summary>
  Friend Function GetObjects(oDataBlock As clDataBlock, oConfigType As enConfigType, oProgress As clProgressCallback) As List(Of clRowData)
    Dim colAllData As New List(Of clRowData)
    Dim dctObjects As New Dictionary(Of String, Double)

    ' These ignore lists and the completion flag are captured by the background thread's lambda
    ' and read by the main thread after the table loop, so they act as state shared between the
    ' two threads.
    Dim colConfigIgnoreTables As List(Of mdFieldmap.TableMap.Entry)
    Dim colConfigIgnoreFields As List(Of mdFieldmap.FieldMap.Entry)
    Dim colConfigDetectedIgnoreFields As List(Of mdFieldmap.FieldMap.Entry)
    ' Only the background thread sets this flag to True, as its last step. The wait loop after the
    ' table loop polls it.
    Dim blnConfigIgnoreTablesBuildComplete As Boolean

    colConfigIgnoreTables = New List(Of mdFieldmap.TableMap.Entry)
    colConfigIgnoreFields = New List(Of mdFieldmap.FieldMap.Entry)
    colConfigDetectedIgnoreFields = New List(Of mdFieldmap.FieldMap.Entry)
    blnConfigIgnoreTablesBuildComplete = False

    If oConfigType = enConfigType.enDataBaseConfig Then
      ' The prompts and the ignore-list query run on a separate thread, so the table loop below
      ' can start querying at once.
      Dim tmp As New Threading.Thread(New Threading.ThreadStart(
                                    Sub()
                                      Dim colConfigIgnoreTablesBuffer As New List(Of mdFieldmap.TableMap.Entry)

                                      ' The prompt only appears when the ZZ table map has both the
                                      ' config-ignore value column and the config-ignore column.
                                      If TableMap.ContainsKey("ZZ") AndAlso TableMap("ZZ").ContainsConfigIgnoreValueColumn AndAlso TableMap("ZZ").ContainsConfigIgnoreColumn Then
                                        Select Case MsgBox("Die Datenbank enthält einige benutzerdefinierten Tabellen (Tabelle ZZ) mit aktiviertem Konfigmanagement." + vbCrLf +
                                                           "Wollen Sie diese Tabellen und Felder trotzdem in die Konfiguration exportieren? Andernfalls werden nur Struktur (Felder und Entitäten), die im Standard vorhanden sind, exportiert.",
                                                           MsgBoxStyle.YesNoCancel, "Konfigurationsexport")
                                          ' Cancel leaves the lambda at once, and the ignore lists
                                          ' stay empty.
                                          Case MsgBoxResult.Cancel
                                            Exit Sub
                                          Case MsgBoxResult.No
                                            Dim rowFields As List(Of clSQLQueryNew.clAdvancedResultDataEntry)

                                            ' Distinct query over ZB for entry ID and owner,
                                            ' limited to rows whose ZB010 equals Tabelle.Fremd and
                                            ' whose ZZ config-ignore field is False.
                                            Dim sql As New clSQLQueryNew(TableMap("ZB"), enSqlFlags.DistinctData)
                                            sql.Fields.Add(TableMap("ZB").EntryFieldID)
                                            sql.Fields.Add(TableMap("ZB").OwnerField)
                                            sql.Where.AddSimplePart("ZB010", CInt(Tabelle.Fremd))
                                            sql.Where.AddSimplePart(TableMap("ZZ").ConfigIgnoreField, False)

                                            rowFields = sql.GetAdvancedDataList(oDataBlock)
                                            If rowFields Is Nothing OrElse rowFields.Count = 0 Then
                                              Exit Sub
                                            Else
                                              colConfigIgnoreTablesBuffer = New List(Of mdFieldmap.TableMap.Entry)
                                              colConfigDetectedIgnoreFields = New List(Of mdFieldmap.FieldMap.Entry)

                                              For Each oRow As clSQLQueryNew.clAdvancedResultDataEntry In rowFields
                                                Dim strOwner As String = CStr(oRow.FieldDictionary(TableMap("ZB").OwnerField.FieldID))
                                                Dim strTable As String = CStr(oRow.FieldDictionary(TableMap("ZB").EntryFieldID.FieldID))

                                                ' One table map entry per result row; its first
                                                ' argument is True when the owner equals
                                                ' OWNER_STANDARD. For a table value "ABC" the entry
                                                ' is named "ZZABC", with key field "ZZABC001" and
                                                ' the second field "ZZABC003".
                                                colConfigIgnoreTablesBuffer.Add(New mdFieldmap.TableMap.Entry(
                                                                          strOwner = mdFieldmap.OWNER_STANDARD, strTable, "ZZ" + strTable,
                                                                          Tabelle.Fremd, strOwner, Nothing,
                                                                          "ZZ" & strTable & "001", "ZZ" & strTable & "003", ZZ,
                                                                          0, 999, True, "ZZ", "ZZ010", Nothing, Nothing, False, False, False, True, False, False))
                                              Next

                                              colConfigIgnoreFields = New List(Of mdFieldmap.FieldMap.Entry)

                                              ' The same yes/no/cancel choice is offered for the
                                              ' fields, but only when field ZZ012 has both
                                              ' config-ignore columns.
                                              If FieldMap.ContainsKey("ZZ012") AndAlso FieldMap("ZZ012").ContainsConfigIgnoreValueColumn AndAlso FieldMap("ZZ012").ContainsConfigIgnoreColumn Then
                                                Select Case MsgBox("Die Datenbank enthält einige benutzerdefinierten Felder (Feld ZZ012) mit aktiviertem Konfigmanagement." + vbCrLf +
                                                                   "Wollen Sie diese Felder trotzdem in die Konfiguration exportieren? Andernfalls werden nur Feldstrukturen, die im Standard vorhanden sind, exportiert.",
                                                                   MsgBoxStyle.YesNoCancel, "Konfigurationsexport")
                                                  Case MsgBoxResult.Cancel
                                                    Exit Sub
                                                  Case MsgBoxResult.No
                                                    Dim oBuildSql As New clSQLQueryNew(TableMap("ZZ"), enSqlFlags.None)

                                                    oBuildSql.Where.AddSimplePart("ZZ010", 4)
                                                    ' Keeps rows with ZZ010 = 4 whose ZZ013 is compared
                                                    ' with the config-ignore value field using the
                                                    ' equal-or-null operator combined with the NOT
                                                    ' modifier.
                                                    oBuildSql.Where.AddSimplePart("ZZ013", TableMap("ZZ").ConfigIgnoreValueField, (enClause_Operator.Clause_EqualOrNull Or enClause_Operator.Modifier_NOT))
                                                    oBuildSql.Where.AddSimplePart(TableMap("ZZ").ConfigIgnoreField, False)

                                                    ' Each ZZ row becomes a text field entry of length
                                                    ' 255. With key "5" and ZZ011 "X", the ID is "X_5",
                                                    ' the column is "ZZ5", and the reference column is
                                                    ' "ZZ5" followed by REFERENCE_SUFFIX.
                                                    colConfigIgnoreFields.AddRange(From oRow As clRowData In oBuildSql.GetRowDataList(oDataBlock) Select New mdFieldmap.FieldMap.Entry(
                                                                         oRow.FieldData("ZZ011", oDataBlock).ValueString & "_" & oRow.Key, oRow.FieldData("ZZ012", oDataBlock).ValueString, "ZZ" & oRow.Key,
                                                                         TableMap("ZZ"), DatenType.Text, 255, "ZZ" & oRow.Key & mdDataReference.REFERENCE_SUFFIX, Nothing, True, True, True, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing))
                                                End Select
                                              End If

                                              Exit Sub
                                            End If

                                          Case Else

                                        End Select
                                      End If

                                      ' Reached when no prompt was shown or the user answered Yes.
                                      ' The buffer is published first, and the flag is set
                                      ' afterwards so the waiting thread sees a finished list.
                                      colConfigIgnoreTables = colConfigIgnoreTablesBuffer
                                      blnConfigIgnoreTablesBuildComplete = True
                                    End Sub))
      ' From here on the thread runs at the same time as the table loop below.
      tmp.Start()
    End If

    ' AIF config walks DalmeRiaElementConfigTables; every other type walks ElementConfigTables.
    ' Each key table maps to its subtables, or to Nothing when it has none.
    Dim dctToDo As Dictionary(Of mdFieldmap.TableMap.Entry, mdFieldmap.TableMap.Entry()) = If(oConfigType = enConfigType.enAifConfig, DalmeRiaElementConfigTables, ElementConfigTables)

    If Not (oProgress Is Nothing) Then oProgress.ProgressMax += dctToDo.Count
    Dim intElement As Integer = 0

    For Each dctSingle In dctToDo
      ' Termination is checked before any work on the entry, so partial results are dropped.
      If Not (oProgress Is Nothing) AndAlso oProgress.UserTerminated Then Return New List(Of clRowData)
      intElement += 1
      If Not (oProgress Is Nothing) Then oProgress.Increment()

      ' Each configuration type has its own table set; entries outside it are skipped. A type that
      ' is not listed here passes every entry through.
      Select Case oConfigType
        Case enConfigType.enAifConfig
          If Not DalmeRiaElementConfigTables.ContainsKey(dctSingle.Key) Then Continue For
        Case enConfigType.enDataBaseConfig
          If Not mColSettingsConfigTables.Contains(dctSingle.Key) Then Continue For
        Case enConfigType.enSystemConfig
          If Not mColSystemConfigTables.Contains(dctSingle.Key) Then Continue For
        Case enConfigType.enProductConfig
          If Not mColProductConfigTables.Contains(dctSingle.Key) Then Continue For
        Case enConfigType.enAccountingConfig
          If Not mColAccountingConfigTables.Contains(dctSingle.Key) Then Continue For
        Case enConfigType.enCMSConfig
          If Not mColCMSConfigTables.Contains(dctSingle.Key) Then Continue For
        Case enConfigType.eni18nConfig
          If Not mColi18nConfigTables.Contains(dctSingle.Key) Then Continue For
      End Select

      ' The message shows the running index against ElementConfigTables.Count and the translated
      ' friendly name.
      If Not (oProgress Is Nothing) Then oProgress.Message = _TF("Lade Daten {0}/{1} ({2})", intElement, ElementConfigTables.Count, _T(dctSingle.Key.FriendlyName))

      ' Tables with subtables, and the CS table, only scan the cache. All other tables run a
      ' key-only query so they can compare the cache with the database.
      If dctSingle.Value IsNot Nothing OrElse dctSingle.Key Is xtbl.CS.Table Then

        ' Rows not in the database anymore
        ConfigCache(oConfigType).Keys.ToList.FindAll(Function(sRow As clRowIdentifier) sRow.TableID = dctSingle.Key.TableID AndAlso
                                                       Not sRow.Owner = ConfigurationOwner).ForEach(
                                                       Sub(sKey As clRowIdentifier)
                                                         Dim datRow As clRowData = ConfigCache(oConfigType)(sKey)
                                                       End Sub)
      Else

        ' The key-only query returns identifiers that can be compared with the cached
        ' clRowIdentifier keys.
        Dim sql As New clSQLQueryNew(dctSingle.Key, enSqlFlags.None)

        sql.Fields.Add(dctSingle.Key.KeyField)
        If dctSingle.Key.OwnerType = enOwnerType.enOwnerProdukt Then
          sql.Fields.Add(dctSingle.Key.OwnerField)
        Else
          ' For tables whose owner is not a product, the owner column is filled with
          ' ConfigurationOwner as a quoted literal under the owner field's real name. Every
          ' returned row therefore carries that owner.
          sql.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField(String.Format("'{0}'", ConfigurationOwner), dctSingle.Key.OwnerField.RealFieldName))
        End If
        If dctSingle.Key.ContainsKey2Column Then sql.Fields.Add(dctSingle.Key.Key2Field)
        If dctSingle.Key.ContainsConfigIgnoreColumn Then sql.Where.AddSimplePart(dctSingle.Key.ConfigIgnoreField, False)
        ' This key query keeps only rows whose version field is not empty, whereas
        ' GetDefaultConfigQuery keeps rows whose version field is empty.
        If dctSingle.Key.ContainsVersionColumn Then sql.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clConditionEmptyOrNull(dctSingle.Key.VersionField).GetSQL))
        If dctSingle.Key.TableID = "7Q" Then sql.Where.AddSimplePart("7Q809", False, enClause_Operator.Clause_EqualOrNull)
        If dctSingle.Key.TableID = "46" Then
          'Also delete normal entries being replaced by partial entries
          Dim colDataBlock As List(Of clRowIdentifier) = ConfigCache(oConfigType).Keys.ToList.FindAll(Function(sRow As clRowIdentifier) sRow.TableID = dctSingle.Key.TableID).ToList
          ' Result rows are cast to clRowIdentifier, so Except compares them with the cached keys
          ' as identifiers.
          Dim colStandardList As List(Of clRowIdentifier) = sql.GetRowDataList(oDataBlock).Cast(Of clRowIdentifier).ToList
          ' For table 46 every cached identifier of the table is considered, whatever its owner.
          ' Those the query no longer returns end up in the delete list.
          Dim colToDelete As List(Of clRowIdentifier) = colDataBlock.Except(colStandardList).ToList
          colToDelete.ForEach(
                                                         Sub(sKey As clRowIdentifier)
                                                           Dim datRow As clRowData = ConfigCache(oConfigType)(sKey)
                                                         End Sub)
        Else
          ' Rows not in the database anymore
          ConfigCache(oConfigType).Keys.ToList.FindAll(Function(sRow As clRowIdentifier) sRow.TableID = dctSingle.Key.TableID AndAlso Not sRow.Owner = ConfigurationOwner).Except(
                          sql.GetRowDataList(oDataBlock)?.Cast(Of clRowIdentifier)).ToList.ForEach(
                                                         Sub(sKey As clRowIdentifier)
                                                           Dim datRow As clRowData = ConfigCache(oConfigType)(sKey)
                                                         End Sub)

        End If
      End If

      ' The main query joins the subtables and applies the owner, version and ignore filters built
      ' in GetDefaultConfigQuery.
      Dim TwigDownSql As clSQLQueryNew = GetDefaultConfigQuery(dctSingle.Key, dctSingle.Value)

      ' The OR filter selects rows modified after the last update date or whose modified field is
      ' null.
      Dim flt As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
      If dctSingle.Key.ContainsModifiedColumns AndAlso dctSingle.Value Is Nothing AndAlso dctSingle.Key IsNot xtbl.CS.Table Then
        flt.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(dctSingle.Key.ModifiedField, LastUpdateDate(oConfigType)), enClause_Operator.Clause_GreaterThan))
        flt.AddSimplePart(dctSingle.Key.ModifiedField, Nothing, enClause_Operator.Clause_IS)

      End If
      If dctSingle.Value IsNot Nothing Then
        For Each oEntry As mdFieldmap.TableMap.Entry In dctSingle.Value
          If oEntry.ContainsModifiedColumns Then
            flt.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(oEntry.ModifiedField, LastUpdateDate(oConfigType)), enClause_Operator.Clause_GreaterThan))
            flt.AddSimplePart(oEntry.ModifiedField, Nothing, enClause_Operator.Clause_IS)
          End If
        Next
      End If
      ' The modified-date filter is attached only to tables without subtables. Queries for tables
      ' with subtables return every matching row regardless of date.
      If dctSingle.Value Is Nothing Then TwigDownSql.Where.Parts.Add(flt)

      ' Only 9S rows whose 9S803, 9S804 and 9S805 are all empty or null are exported.
      If dctSingle.Key.TableID = "9S" Then
        TwigDownSql.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("9S803"))
        TwigDownSql.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("9S804"))
        TwigDownSql.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("9S805"))
      End If

      If dctSingle.Key.TableID = "79" Then
        ' Lookup groups that still match the shipped defaults are left out of the export.
        For Each datRow As clRowData In TwigDownSql.GetHierarchicalRowDataList(oDataBlock)
          If Not IsDefaultLookupList(datRow) Then
            colAllData.Add(datRow)
          End If
        Next
        Continue For
      End If

      If dctSingle.Key.TableID = "A0" Then
        ' All WR rows are loaded once, sorted by key, and reused for every A0 row.
        Dim sqlWR As New clSQLQueryNew(xtbl.WR.Table, enSqlFlags.None)
        sqlWR.Sort.Add(xtbl.WR.Table.KeyField.FieldID, Nothing)
        Dim datWR As List(Of clRowData) = sqlWR.GetRowDataList(oDataBlock)

        For Each datCT As clRowData In TwigDownSql.GetHierarchicalRowDataList(oDataBlock)
          ' A WR row is attached to an A0 row when the first part of the WR key equals the A0 key.
          For Each datLR As clRowData In datWR.FindAll(Function(L) L.Key(0) = datCT.Key)
            datCT.SubRows.Add(datLR)
          Next
          colAllData.Add(datCT)
        Next
        Continue For
      End If

      ' A failing table is reported, and the loop continues with the next table.
      Try
        colAllData.AddRange(TwigDownSql.GetHierarchicalRowDataList(oDataBlock))
      Catch ex As Exception
        ShowError(ex, _TF("Fehler bei der Abfrage der Element der Tabelle {0} ", TwigDownSql.From.Table.SQLTableName), True)
      End Try
    Next

    If oConfigType = enConfigType.enDataBaseConfig Then
      ' Blocks until the background thread sets the flag, pumping the message queue so the UI
      ' stays responsive meanwhile.
      While Not blnConfigIgnoreTablesBuildComplete
        Application.DoEvents()
      End While

      Dim colDBTableNames As New List(Of String)

      ' SQL table names from both ignore-field lists are collected. Duplicates are kept and passed
      ' into the IN list unchanged.
      colConfigIgnoreFields.ForEach(Sub(oField) colDBTableNames.Add(oField.Table.SQLTableName))
      colConfigDetectedIgnoreFields.ForEach(Sub(oField) colDBTableNames.Add(oField.Table.SQLTableName))

      If colDBTableNames.Count > 0 Then
        ' Adds the 00 rows whose 00999 is "System" and whose 00000 matches one of the collected
        ' table names.
        Dim oTableTableSQL As New clSQLQueryNew(TableMap("00"), enSqlFlags.None)

        oTableTableSQL.Where.AddSimplePart("00999", "System")
        oTableTableSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("00000", colDBTableNames.ToArray))
        For Each oRow As clRowData In oTableTableSQL.GetRowDataList(oDataBlock)
          colAllData.Add(oRow)
        Next
      End If
    End If

    If oConfigType = enConfigType.enSystemConfig Then
      ' A system configuration also gets the PM rows whose 93000 is "InternalCode".
      Dim oSQL As New clSQLQueryNew(xtbl.PM.Table)
      oSQL.Where.AddSimplePart("93000", "InternalCode")
      colAllData.AddRange(oSQL.GetRowDataList(oDataBlock))
    End If

    Return colAllData
  End Function

  ''' <summary>
  ''' Builds the export query for one key table. Each subtable is left-joined and sorted after the
  ''' key table, so GetHierarchicalRowDataList can nest its rows. Key and subtable rows are filtered
  ''' by owner, the config-ignore flag and an empty version.
  ''' </summary>
  Friend Function GetDefaultConfigQuery(oTable As mdFieldmap.TableMap.Entry, arrSubtables() As mdFieldmap.TableMap.Entry) As clSQLQueryNew
    Dim datSQL As New clSQLQueryNew(oTable, enSqlFlags.None)

    If oTable.OwnerType = enOwnerType.enOwnerSystem Then
      ' System-owned tables are limited to their default owner.
      datSQL.Where.AddSimplePart(oTable.OwnerField, oTable.DefaultOwner)
    End If
    ' Ascending sort on the main key comes first, and subtable keys are appended in order. This
    ' groups child rows under their parent.
    datSQL.Sort.Add(oTable.KeyField.FieldID, True)

    If oTable.TableID = "9S" Then
      ' 9S as the main table is left-joined to FI, linking 9S67Q to 7Q813 and owner 9S999 to
      ' 7Q999. Rows with 7Q809 True are excluded both in the join filter and in the WHERE clause.
      datSQL.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry(oTable.TableID, "7Q", "9S67Q", "7Q813", "9S999", "7Q999", Nothing, True, False, True, True, False, False))
      datSQL.From.Joins("7Q").JoinFilter.AddSimplePart("7Q809", False, enClause_Operator.Clause_EqualOrNull)
      datSQL.Where.AddSimplePart("7Q809", False, enClause_Operator.Clause_EqualOrNull)
    End If

    If oTable.OwnerType = enOwnerType.enOwnerProdukt Then
      ' Product-owned tables are limited to the owners in mColConfigProducts.
      datSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(oTable.OwnerField, mColConfigProducts.ToArray))
    End If

    ' The FL table selects every field in its map.
    If oTable.TableID = mdFieldmap.FL.Table.TableID Then datSQL.Fields.AddRange(mdFieldmap.FL.Table.Fields)
    If arrSubtables IsNot Nothing Then
      For Each oEntry As mdFieldmap.TableMap.Entry In arrSubtables
        If oEntry.TableID = "9S" Then
          ' 9S as a subtable joins on the parent key to 9S803 and the parent owner to 9S804, with
          ' 9S805 as an extra join field. FI is then joined to 9S in the same way as above.
          datSQL.From.AddTable(oEntry, mdPublicEnums.JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry(oTable.TableID, oEntry.TableID, oTable.KeyField.FieldID, "9S803", oTable.OwnerField.FieldID, "9S804", "9S805", True, False, True, True, False, False))
          datSQL.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry(oEntry.TableID, "7Q", "9S67Q", "7Q813", "9S999", "7Q999", Nothing, True, False, True, True, False, False))
          datSQL.Where.AddSimplePart("7Q809", False, enClause_Operator.Clause_EqualOrNull)
        Else
          datSQL.From.AddTable(oEntry, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
        End If
        datSQL.Sort.Add(oEntry.KeyField.FieldID, True)
        If oEntry.ContainsConfigIgnoreColumn Then datSQL.Where.AddSimplePart(oEntry.ConfigIgnoreField, False)
        ' Subtable rows also need an empty version, so only unversioned rows take part.
        If oEntry.ContainsVersionColumn Then datSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oEntry.VersionField))
      Next
    End If

    If oTable.ContainsConfigIgnoreColumn Then datSQL.Where.AddSimplePart(oTable.ConfigIgnoreField, False)
    If oTable.ContainsVersionColumn Then datSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oTable.VersionField))

    ' Table-specific filters: 91 rows need 91500 True, 64 rows need the CU default owner, P0 rows
    ' need a non-empty P06Q2, and 98 rows need 98800 to be "UserSpecial" or "group".
    If oTable.TableID = "91" Then
      ' Systemformen
      datSQL.Where.AddSimplePart("91500", True)
    ElseIf oTable.TableID = "64" Then
      ' Lohnarten
      datSQL.Where.AddSimplePart("64999", xtbl.CU.Table.DefaultOwner)
    ElseIf oTable.TableID = "P0" Then
      datSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("P06Q2"))
    ElseIf oTable.TableID = "98" Then
      datSQL.Where.AddSimplePart("98800", {"UserSpecial", "group"}, enClause_Operator.Clause_IN)
    End If

    Return datSQL
  End Function

  ''' <summary>
  ''' Fills the local side of form and lookup elements from the database, so they can be compared
  ''' with the server. The elements in the list are changed in place.
  ''' </summary>
  Friend Sub AddDefaultObjectsToConfiguration(oDataBlock As clDataBlock, ByRef arrElements As List(Of clConfigurationElement))
    ' Only elements whose local file name is not empty and whose name is under the form folder are
    ' handled here.
    For Each oElem As clConfigurationElement In arrElements.FindAll(Function(oE) IsNotEmpty(oE.FileNameLocal) AndAlso oE.FileName.StartsWith("ixberen/form/"))
      ' Strips the folder prefix and the last four characters (the extension); for example,
      ' "ixberen/form/Kunde.xml" gives "Kunde".
      Dim strFormCaption As String = oElem.FileName.Substring("ixberen/form/".Length, oElem.FileName.Length - ("ixberen/form/".Length + 4))
      Dim drSystemForm As clRowData = Nothing
      ' The cache key combines the form caption, ConfigurationOwner and table "91". It stays valid
      ' because the row's owner is changed to ConfigurationOwner before it is cached.
      Dim rid As New clRowIdentifier(strFormCaption, ConfigurationOwner, "91")

      ' A row already in the system configuration cache is reused; otherwise the row is queried
      ' through the CF table.
      If ConfigCache(enConfigType.enSystemConfig).ContainsKey(rid) Then
        drSystemForm = ConfigCache(enConfigType.enSystemConfig)(rid)
      Else
        drSystemForm = oDataBlock.QueryRow(New clRowIdentifier(strFormCaption, xtbl.CF.Table), True)
      End If

      ' Rows that are still only prepared for adding are skipped, and the element keeps its
      ' values.
      If drSystemForm IsNot Nothing AndAlso Not drSystemForm.Status = clRowData.enRowStatus.enPreparedForAdding Then
        ChangeOwnerInConfigurationRow(drSystemForm, ConfigurationOwner)

        If Not ConfigCache(enConfigType.enSystemConfig).ContainsKey(rid) Then ConfigCache(enConfigType.enSystemConfig).Add(rid, drSystemForm)

        oElem.SetLocalRow(drSystemForm)

        Dim fldVersion As clRowData.clFieldData = drSystemForm.FieldData("91001")
        ' A custom form version above zero marks the element as obsolete on the server.
        If mdCustomForm.GetCustomFormVersion(fldVersion.ValueString) > 0 Then oElem.ObsoleteOnServer = True

        oElem.FileNameLocal = oElem.FileNameServer
        ' The hash is taken over the UTF-8 bytes of the row's configuration XML, with CRLF turned
        ' into LF. This keeps the hash independent of Windows line endings.
        oElem.HashLocal = clGitlabApi.CalcBlobHash(System.Text.Encoding.UTF8.GetBytes(drSystemForm.ToConfigXML().Replace(vbCrLf, vbLf)))
      End If
    Next

    ' Lookup elements that are not plain files are handled the same way, using the lookup folder
    ' prefix.
    For Each oElem As clConfigurationElement In arrElements.FindAll(Function(oE) IsNotEmpty(oE.FileNameLocal) AndAlso oE.FileName.StartsWith("ixberen/lookup/") AndAlso Not oE.IsFile)
      ' Same prefix and four-character extension strip as for forms, for example
      ' "ixberen/lookup/Anrede.xml" gives "Anrede".
      Dim strListID As String = oElem.FileName.Substring("ixberen/lookup/".Length, oElem.FileName.Length - ("ixberen/lookup/".Length + 4))
      Dim sql As New clSQLQueryNew(xtbl.LG.Table, enSqlFlags.None)
      sql.Sort.Add(xtbl.LG.Table.KeyField.FieldID, True)

      ' LG is left-joined with LL and filtered on 79000 equal to the list ID. The first
      ' hierarchical row, with its entries as subrows, becomes the local row.
      sql.From.AddTable(xtbl.LL.Table, JOIN_TYPE.LEFT_JOIN)
      sql.Sort.Add(xtbl.LL.Table.KeyField.FieldID, True)
      sql.Where.AddSimplePart("79000", strListID)

      Dim colDefaults As List(Of clRowData) = sql.GetHierarchicalRowDataList(oDataBlock)
      If colDefaults IsNot Nothing AndAlso colDefaults.Count > 0 Then
        Dim datLG As clRowData = colDefaults.First()
        ChangeOwnerInConfigurationRow(datLG, ConfigurationOwner)

        oElem.SetLocalRow(datLG)

        oElem.FileNameLocal = oElem.FileNameServer
        oElem.HashLocal = clGitlabApi.CalcBlobHash(System.Text.Encoding.UTF8.GetBytes(datLG.ToConfigXML().Replace(vbCrLf, vbLf)))
      End If
    Next
  End Sub

  ''' <summary>
  ''' Loads the 79 rows from the defaults once and caches them in mColDefaultLookupGroups. If the
  ''' defaults contain no 79 rows, the list stays empty and the load is repeated on every call.
  ''' </summary>
  Friend Function GetDefaultLookupGroups() As List(Of clRowData)
    If mColDefaultLookupGroups.Count = 0 Then
      clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb).BaseList.ForEach(Sub(oDefaultElement As clDefaultEntries.clDefaultElement) mColDefaultLookupGroups.AddRange(
                                                                 oDefaultElement.Rows.Where(Function(oRow As clRowData) oRow.TableID = "79").ToList)
                                                               )

      For Each oRow As clRowData In mColDefaultLookupGroups
        For Each oField As mdFieldmap.FieldMap.Entry In oRow.Fields
          If oField.FieldType = enFieldType.enString OrElse oField.FieldType = enFieldType.enMemo Then
            ' String and memo values are decoded in place, so later comparisons see plain text.
            ' Decoding happens only once, at load time.
            oRow.SetFieldData(oField.FieldID, mdDeEncode.Decode(oRow.FieldData(oField.FieldID).ValueString), False)
          End If
        Next
      Next
    End If

    Return mColDefaultLookupGroups
  End Function

  Friend Function GetDefaultLookupListEntries() As List(Of clRowData)
    ' Same lazy load as the lookup groups, but for the 73 rows, cached in
    ' mColDefaultLookupEntries.
    If mColDefaultLookupEntries.Count = 0 Then
      clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb).BaseList.ForEach(Sub(oDefaultElement As clDefaultEntries.clDefaultElement) mColDefaultLookupEntries.AddRange(
                                                                 oDefaultElement.Rows.Where(Function(oRow As clRowData) oRow.TableID = "73").ToList)
                                                               )

      For Each oRow As clRowData In mColDefaultLookupEntries
        For Each oField As mdFieldmap.FieldMap.Entry In oRow.Fields
          If oField.FieldType = enFieldType.enString OrElse oField.FieldType = enFieldType.enMemo Then
            oRow.SetFieldData(oField.FieldID, mdDeEncode.Decode(oRow.FieldData(oField.FieldID).ValueString), False)
          End If
        Next
      Next
    End If

    Return mColDefaultLookupEntries
  End Function

  ''' <summary>
  ''' Returns True only when a default group with the same key exists, the diff check passes, no
  ''' subrow is custom or changed, and the subrow count equals DefaultLookuplistCount for that key.
  ''' </summary>
  Friend Function IsDefaultLookupList(oLGRow As clRowData) As Boolean
    Dim datDefaultLookupListGroup As clRowData = GetDefaultLookupGroups.Find(Function(L) L.Key = oLGRow.Key)

    If datDefaultLookupListGroup Is Nothing Then Return False

    'diff path
    Dim datDiff As clRowData = datDefaultLookupListGroup.Diff(oLGRow, False, False)
    oLGRow.Clone().SubRows.Clear()
    ' An empty diff, or one holding only ChangedField, passes. A diff holding ChangedField plus
    ' one other field gives intMatches 1 against a count of 2 and returns False. A diff without
    ' ChangedField passes this step.
    If datDiff.Fields.Count > 0 Then
      If Not datDiff.Fields.ContainsOnly(datDiff.Table.ChangedField) Then
        Dim intMatches As Integer = datDiff.Fields.FindAll(Function(oField As mdFieldmap.FieldMap.Entry) oField.FieldID <> datDiff.Table.ChangedField.FieldID).Count
        If Not intMatches.Equals(datDiff.Fields.Count) Then
          Return False
        End If
      End If
    End If

    For Each datRow As clRowData In oLGRow.SubRows
      If IsCustomOrChangedDefaultLookupListEntry(datRow) Then Return False
    Next

    ' Extra or missing entries compared with the default count also make the list non-default.
    If oLGRow.SubRows.Count <> DefaultLookuplistCount(oLGRow.Key) Then
      Return False
    End If

    Return True
  End Function
#End Region

End Module
