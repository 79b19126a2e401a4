' Collects helpers for managing configuration rows. One builds a SQL condition that leaves out CMS
' issuer config paths, one maps configuration types to table IDs, and one parses row XML and
' rewrites row owners. Others delete field-map entries after asking the user, look up local
' configuration rows by path across every config table, and import git hashes per configured
' repository. Rows from XML get their owner via ReplaceConfigurationOwnerInRow, which chooses it
' from the table's owner type. Rows found by path are passed through ChangeOwnerInConfigurationRow
' with ConfigurationOwner. DeleteFieldMapRow fills the module field moXMLFieldMap lazily and
' reuses it.
Imports System.Xml
Imports eAgentur.Net.Tools

Partial Public Module mdConfigurationManagement


   ''' <summary>
   ''' Builds a parenthesised chain of CONFIG_PATH != conditions from two queries, or returns an
   ''' empty string when neither query yields anything. For example, flagged issuers A and B with no
   ''' content-system files give "(CONFIG_PATH != '...cms_A.xml' AND CONFIG_PATH !=
   ''' '...cms_B.xml')", wrapped in CRLFs.
   ''' </summary>
   Private Function GetCMSIssuerIgnoreCondition(oDataBlock As clDataBlock) As String

      Dim strSQL = "SELECT GS_Kuerzel FROM Agentur_GS_Gesellschaften WITH (NOLOCK) WHERE GS_ConfigIgnore = 1"

      Dim colGesellschaften As Object(,) = oDataBlock.GetDataEngine().GetListFromQuery(strSQL)

      Dim colIgnorePaths As New List(Of String)

      If colGesellschaften IsNot Nothing Then
         ' For Each over an Object(,) visits every cell, and the query selects one column, so each
         ' element is one issuer abbreviation.
         For Each objKuerzel As Object In colGesellschaften
            ' First source: each issuer flagged with GS_ConfigIgnore = 1 is mapped to the fixed
            ' path pattern issuer/cms/cms_<name>.xml.
            colIgnorePaths.Add("CONFIG_PATH != 'ixberen/issuer/cms/cms_" & BeautifyName(MakeText(objKuerzel)) & ".xml'")
         Next
      End If

      strSQL = "SELECT '''' + FI_ConfigPath + '''' FROM crm_FI_Files 
INNER JOIN Config_CS_ContentSystem On CS_FileSequence = FI_Sequence And CS_Owner = FI_Owner
WHERE (CS_TargetID In (Select GS_Kuerzel FROM Agentur_GS_Gesellschaften With (NOLOCK) WHERE GS_ConfigIgnore = 1) And CS_TargetTable = '2A' AND CS_TargetOwner = '" & xtbl.GS.Table.DefaultOwner & "')"

      colGesellschaften = oDataBlock.GetDataEngine().GetListFromQuery(strSQL)
      If colGesellschaften IsNot Nothing Then
         For Each objKuerzel As Object In colGesellschaften
            colIgnorePaths.Add("CONFIG_PATH != " & MakeText(objKuerzel))
         Next
      End If

      If colIgnorePaths.Count > 0 Then
         ' Conditions are joined with AND, so a path is excluded only if it matches none of the
         ' ignored paths.
         Return vbCrLf & "(" & String.Join(vbCrLf & " AND " & vbCrLf, colIgnorePaths.ToArray()) & ")" & vbCrLf
      Else
         Return ""
      End If


   End Function

   ''' <summary>
   ''' Returns the table IDs that belong to one configuration type. enNone yields an empty list, and
   ''' unlisted types fall back to BaseConfigTableIDs.
   ''' </summary>
   Public Function TableIDsForConfigType(oConfigType As enConfigType) As List(Of String)
      Select Case oConfigType
         Case enConfigType.enNone
            Return New List(Of String)
         Case enConfigType.enCMSConfig
            Return {"9S", "7Q", "9R"}.ToList
         Case enConfigType.enDataBaseConfig
            Return {"00"}.ToList
         Case enConfigType.eni18nConfig
            Return {"46"}.ToList
         Case enConfigType.enProductConfig
            ' Product configuration is every base config table whose owner type is product.
            Return BaseConfigTableIDs.Where(Function(strTableID) TableMap(strTableID).OwnerType = enOwnerType.enOwnerProdukt).ToList
         Case enConfigType.enAccountingConfig
            ' Accounting configuration is every mandant-owned base table plus "24". The union
            ' means "24" appears once even if it is already a base table.
            Return BaseConfigTableIDs.Where(Function(strTableID) TableMap(strTableID).OwnerType = enOwnerType.enOwnerMandant).ToList.Union(New String() {"24"}).Distinct.ToList
         Case enConfigType.enSettingsConfig
            Return {"93"}.ToList
         Case enConfigType.enSystemConfig
               ' System configuration is what remains of the base tables after removing product-
               ' and mandant-owned tables and the CMS, database and i18n IDs, plus "93". These
               ' recursive calls end because those three cases return constants. "93" is therefore
               ' in both the settings and the system sets.
               Return BaseConfigTableIDs.Where(Function(strTableID) TableMap(strTableID).OwnerType <> enOwnerType.enOwnerProdukt AndAlso
                                                                TableMap(strTableID).OwnerType <> enOwnerType.enOwnerMandant AndAlso
                                                                 Not strTableID.IsAnyOf(TableIDsForConfigType(enConfigType.enCMSConfig).ToArray()) AndAlso
                                                                 Not strTableID.IsAnyOf(TableIDsForConfigType(enConfigType.enDataBaseConfig).ToArray()) AndAlso
                                                                 Not strTableID.IsAnyOf(TableIDsForConfigType(enConfigType.eni18nConfig).ToArray())).Union(New String() {"93"}).Distinct.ToList

         Case enConfigType.enAifConfig
            ' Keeps only the base tables that are keys of DalmeRiaElementConfigTables, in
            ' BaseConfigTableIDs order.
            Return BaseConfigTableIDs.Where(Function(strTableID) DalmeRiaElementConfigTables.Keys.Select(Function(oTable) oTable.TableID).Contains(strTableID)).ToList
         Case Else
            Return BaseConfigTableIDs
      End Select
   End Function

   ''' <summary>
   ''' XML starting with "&lt;rowset&gt;" is parsed as a list of rows, and anything else as one row.
   ''' Leading whitespace or an XML declaration therefore routes a rowset into the single-row
   ''' parser.
   ''' </summary>
   Friend Function GetRowsFromXML(strXML As String, Optional bReplaceConfigurationOwner As Boolean = True) As List(Of clRowData)
      Dim colRowData As New List(Of clRowData)
      If strXML.StartsWith("<rowset>") Then
         For Each oRowFromXML In clRowData.RowListFromValidXML(strXML)
            ' Owner replacement is on by default; pass False to keep owners as stored in the XML.
            If bReplaceConfigurationOwner Then
               ReplaceConfigurationOwnerInRow(oRowFromXML)
            End If
            colRowData.Add(oRowFromXML)
         Next
      Else
         Dim oRow As New clRowData
         oRow.FromValidXML(strXML)
         If bReplaceConfigurationOwner Then
            ReplaceConfigurationOwnerInRow(oRow)
         End If
         colRowData.Add(oRow)
      End If
      Return colRowData

   End Function

   Friend Sub ReplaceConfigurationOwnerInRows(colRows As List(Of clRowData))
      For Each oRow In colRows
         ReplaceConfigurationOwnerInRow(oRow)
      Next
   End Sub
   ''' <summary>
   ''' Chooses the new owner from the table's owner type: system tables get "System", Vertrieb
   ''' tables get Settings.UID, and product tables are passed their own current Owner. Other owner
   ''' types, such as mandant, are left untouched.
   ''' </summary>
   Friend Sub ReplaceConfigurationOwnerInRow(oRow As clRowData)
      If oRow.Table.OwnerType = enOwnerType.enOwnerSystem Then
         Call ChangeOwnerInConfigurationRow(oRow, "System")
      ElseIf oRow.Table.OwnerType = enOwnerType.enOwnerVertrieb Then
         Call ChangeOwnerInConfigurationRow(oRow, Settings.UID)
      ElseIf oRow.Table.OwnerType = enOwnerType.enOwnerProdukt Then
         Call ChangeOwnerInConfigurationRow(oRow, oRow.Owner)
      End If
   End Sub

   ''' <summary>
   ''' Has three branches, chosen by looking up the local row in the field-map XML. With no standard
   ''' field of the same ID and RealName, the row is treated as a custom field. A field or table
   ''' marked Deprecated has its column dropped only when no data remains. Any other standard field
   ''' is reset to its defaults. Returns True only when an entry or column was deleted, and sets
   ''' bIsDeprecated when a deprecated column still holds data.
   ''' </summary>
   Friend Function DeleteFieldMapRow(oDataBlock As clDataBlock, rdLocal As clRowData, oProgress As clProgressCallback, Optional ByRef bIsDeprecated As Boolean = False) As Boolean
      Dim bFieldDeleted As Boolean = False
      Dim strFieldID As String = rdLocal.Key
      ' Field "00805" of the field-map row holds the column name. "00804" supplies the value given
      ' to BeginAlterTable later.
      Dim strColumn As String = rdLocal.FieldData("00805").ValueString
      ' The XmlDocument form is loaded once and kept in the module field. The XElement lookups
      ' below use GetFMEntries2 separately.
      If moXMLFieldMap Is Nothing Then
         moXMLFieldMap = GetFMEntries()
      End If
      Dim xnFM As XElement = GetFMEntries2.Descendants("Field").FirstOrDefault(Function(oField) oField.Attribute("ID")?.Value = strFieldID AndAlso oField.Attribute("RealName")?.Value = strColumn)
      Dim xnTable As XmlNode = Nothing
      For Each xnStdTable As XmlNode In moXMLFieldMap.GetElementsByTagName("Table")
         ' Tables are matched by the two-character prefix of the field ID, so "7Q809" matches a
         ' table whose ID starts with "7Q". The key must have at least two characters.
         If xnStdTable.Attributes("ID").Value.StartsWith(strFieldID.Substring(0, 2)) Then
            xnTable = xnStdTable
            Exit For
         End If
      Next

      If xnFM Is Nothing Then
         ' A second lookup ignores the ID and compares RealName case-insensitively. A custom entry
         ' pointing at a standard field's column must never drop that column, so the user may only
         ' remove the entry (option 1000).
         xnFM = GetFMEntries2.Descendants("Field").FirstOrDefault(Function(oField) StringComparer.OrdinalIgnoreCase.Compare(oField.Attribute("RealName")?.Value, strColumn) = 0)
         If xnFM IsNot Nothing Then
            If ShowInfo(Nothing, _T("Referenz auf den Feldnamen eines Standardfeldes"), _TF("Das Löschen der Spalte {0} ist nicht möglich da sie die Spalte eines Standardfeldes referenziert." & vbCrLf &
              "Soll der Field-Map Eintrag gelöscht werden, ohne das die Spalte in der Datenbank gelöscht wird?", strColumn), Nothing, Nothing, {_Option("FieldMap Eintrag löschen", 1000), _Option("Keine Daten löschen", 2000)}, TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
               ' The row is rewritten to the FL table's default owner and the row returned by that
               ' call is deleted. The column itself is kept.
               ChangeOwnerInConfigurationRow(rdLocal, FL.Table.DefaultOwner).Delete(oDataBlock)
               Return True
            Else
               Return False
            End If
         End If
         ' Counts FL rows whose column ("00805") and key ("00000") match the local row. Any
         ' positive count stops the column drop and offers the same entry-only deletion.
         Dim sqlCountFieldMap As New clSQLQueryNew(FL.Table, enSqlFlags.None)
         sqlCountFieldMap.Where.AddSimplePart("00805", strColumn)
         sqlCountFieldMap.Fields.Add(New clSQLQueryNew.clGroupFunctionField("00000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
         sqlCountFieldMap.Where.AddSimplePart("00000", rdLocal.Key)
         If oDataBlock.GetDataEngine().GetIntFromQuery(sqlCountFieldMap) > 0 Then
            If ShowInfo(Nothing, _T("Doppelte Feld-Referenz"), _TF("Das Löschen der Spalte {0} ist nicht möglich da sie noch von einem anderen Fieldmap-Eintrag referenziert wird." & vbCrLf &
                        "Soll der Field-Map Eintrag gelöscht werden, ohne das die Spalte in der Datenbank gelöscht wird?", strColumn), Nothing, Nothing, {_Option("FieldMap Eintrag löschen", 1000), _Option("Keine Daten löschen", 2000)}, TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
               ChangeOwnerInConfigurationRow(rdLocal, FL.Table.DefaultOwner).Delete(oDataBlock)
               Return True
            Else
               Return False
            End If
         End If
         ' IDs ending in "000" (key, e.g. "00000") or "999" (owner, e.g. "77999") are refused
         ' outright.
         If strFieldID.EndsWith("000") OrElse strFieldID.EndsWith("999") Then
            ShowInfo(_T("ID oder Owner Spalte"), _T("Das Löschen einer ID oder Ownerspalte ist über das Konfigurationsmanagement nicht möglich."))
            Return False
         End If
         Dim oPart As New clUserInteraction.clPart(DELETE_LOCAL_CUSTOM_FIELD_AND_COLUMN_QUESTION) With {
            .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion,
            .Title = _TF("Customfeld {0} am Server nicht vorhanden.", rdLocal.Key),
            .Message = _TF("Das Customfeld {0} ist am Server nicht vorhanden. Soll es gelöscht werden ?" & vbCrLf &
                        "Achtung es können Daten verloren gehen", rdLocal.Key)
         }
         Dim oUserAction = New clUserInteraction With {
               .Parts = {oPart},
               .Style = New clUserInteraction.clStyle With {.Icon = "info"}
            }
         ' The async dialog is awaited synchronously through .Result. Any answer other than OK
         ' throws UserAbortedException, which aborts the caller's whole run rather than just
         ' skipping this field.
         If oProgress IsNot Nothing Then
            If oProgress.ShowUserActionAsync(oUserAction).Result <> DialogResult.OK Then
               Throw New UserAbortedException()
            End If
         Else
            ' Without a progress callback, a modal dialog is used instead, and any choice other
            ' than the first option (1000) returns False.
            If ShowInfo(Form.ActiveForm, _TF("Löschen eines Customfeldes", rdLocal.Key), _TF("Soll das Customfeld mit der FieldID {0} gelöscht werden ?" & vbCrLf &
                        "Achtung es können Daten verloren gehen", rdLocal.Key), Nothing, Nothing, {_T("Ja"), _T("Nein")}, TaskDialog.TaskDialogIcon.Information, False, -1, -1) <> 1000 Then
               Return False
            End If
         End If
         ' The column and its entry are dropped only when the question part's result converts to
         ' 1000.
         If MakeInt(oPart.Result) = 1000 Then
            ' The alter-table scope is disposed by Using after the field-map field is removed.
            Using fieldMapCleanup = oDataBlock.DataEngine.BeginAlterTable(rdLocal.FieldData("00804").ValueString)
               fieldMapCleanup.DeleteFieldMapField(rdLocal.Key)
               bFieldDeleted = True
            End Using
         End If
      ElseIf MakeBool(xnFM.Attribute("Deprecated")?.Value) OrElse (xnTable IsNot Nothing AndAlso MakeBool(xnTable.Attributes("Deprecated")?.Value)) Then
         ' Deprecated branch: a deprecated field, or any field of a deprecated table, is dropped
         ' only once the table holds no values for it.
         Dim oTable As mdFieldmap.TableMap.Entry = TableMap(strFieldID.Substring(0, 2))
         ' Key and owner columns of the table are never dropped; the function returns False.
         If strFieldID.IsAnyOf(oTable.KeyField.FieldID, oTable.OwnerField.FieldID) Then
            Return False
         End If
         Dim sqlCountData As New clSQLQueryNew(oTable, enSqlFlags.None)
         sqlCountData.Fields.Add(New clSQLQueryNew.clGroupFunctionField(oTable.KeyField, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
         ' String-like columns count rows that are neither empty nor NULL, and other types count
         ' non-NULL rows. A text column holding only '' therefore counts 0 and is dropped.
         If FieldMap(strFieldID).FieldType.IsAnyOf(enFieldType.enAutoCounterXP, enFieldType.enString, enFieldType.enMemo) Then
            sqlCountData.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clConditionEmptyOrNull(strFieldID).GetSQL))
         Else
            sqlCountData.Where.AddSimplePart(strFieldID, Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
         End If

         Dim iCount As Integer = oDataBlock.GetDataEngine().GetIntFromQuery(sqlCountData)
         If iCount = 0 Then
            Using fieldMapCleanup = oDataBlock.DataEngine.BeginAlterTable(rdLocal.FieldData("00804").ValueString)
               fieldMapCleanup.DeleteFieldMapField(strFieldID)
               bFieldDeleted = True
            End Using
         Else
            ' Data still present: the column is kept and the caller is told through the ByRef
            ' flag.
            bIsDeprecated = True
         End If
      Else
         ' A standard, non-deprecated field is never deleted; its defaults are reapplied and False
         ' is returned.
         FieldMap(strFieldID).UpdateWithDefaults(oDataBlock.ExecLayer)
      End If
      Return bFieldDeleted
   End Function

   ''' <summary>
   ''' Returns Nothing, a single clRowData, or a List(Of clRowData), hence As Object. First one
   ''' query per base config table plus "7Q" finds rows whose config path equals strPath; these are
   ''' combined with UNION ALL. The full rows are then loaded.
   ''' </summary>
   Public Function FindLocalConfigElement(oDataBlock As clDataBlock, strPath As String) As Object
      If IsEmpty(strPath) Then
         Return Nothing
      End If
      Dim colUnionList As New List(Of String)
      Try
         For Each strTableID In BaseConfigTableIDs.Union(New String() {"7Q"})
            Dim oConfigTable = TableMap(strTableID)
            Dim sqlSingleConfigQuery As New clSQLQueryNew(oConfigTable, enSqlFlags.None)
            sqlSingleConfigQuery.Fields.Add(New clSQLQueryNew.clAdvancedField(oConfigTable.ConfigHashField, "CONFIG_HASH"))
            sqlSingleConfigQuery.Fields.Add(New clSQLQueryNew.clAdvancedField(oConfigTable.ConfigPathField, "CONFIG_PATH"))
            ' Integer keys are converted to varchar(250), and tables without a second key supply
            ' NULL as ID2. This keeps every UNION ALL branch the same shape and column types.
            If oConfigTable.KeyField.FieldType.IsAnyOf(enFieldType.enAutoCounterInt, enFieldType.enInt) Then
               sqlSingleConfigQuery.Fields.Add(New clSQLQueryNew.clConstantField($"CONVERT( varchar(250), {oConfigTable.KeyField.GetSQL()}) ", "ID"))
            Else
               sqlSingleConfigQuery.Fields.Add(New clSQLQueryNew.clAdvancedField(oConfigTable.KeyField, "ID"))
            End If
            If oConfigTable.ContainsKey2Column Then
               sqlSingleConfigQuery.Fields.Add(New clSQLQueryNew.clAdvancedField(oConfigTable.Key2Field, "ID2"))
            Else
               sqlSingleConfigQuery.Fields.Add(New clSQLQueryNew.clConstantField("NULL", "ID2"))
            End If
            ' The table ID literal tells later code which table each matched row came from.
            sqlSingleConfigQuery.Fields.Add(New clSQLQueryNew.clConstantField($"'{oConfigTable.TableID}'", "TABLE_ID"))
            sqlSingleConfigQuery.Fields.Add(New clSQLQueryNew.clAdvancedField(oConfigTable.OwnerField, "OWNER"))
            sqlSingleConfigQuery.Where.AddSimplePart(oConfigTable.ConfigPathField, strPath)

            colUnionList.Add(sqlSingleConfigQuery.GetSQLEx(enSqlFlags.WithNoLock))
         Next
         ' Result column indexes used below: 0 ID, 1 ID2, 2 TABLE_ID, 3 OWNER.
         Dim strSQL As String = $"SELECT ID, ID2, TABLE_ID, OWNER, CONFIG_HASH, CONFIG_PATH FROM 
 (
 (" & String.Join(")
UNION ALL
(
", colUnionList.ToArray) & ")
 )temp "
         Dim dtResult As DataTable = Nothing
         ' A failing union query is only logged; dtResult stays Nothing and the function returns
         ' Nothing.
         Try
            dtResult = oDataBlock.GetDataEngine().GetDataTableFromQuery(strSQL)
         Catch ex As Exception
            LogException("mdConfigurationManagement:FindLocalRow", ex)
         End Try

         If dtResult Is Nothing OrElse dtResult.Rows.Count = 0 Then
            Return Nothing
         End If
         ' The table of the first matched row decides which path below is taken.
         Dim oTable As mdFieldmap.TableMap.Entry = TableMap(MakeText(dtResult.Rows(0)(2)))

         ' Settings rows ("93") are re-read by identifier (ID, owner, table) and returned as a
         ' single owner-rewritten row.
         If oTable.TableID = "93" Then
            Dim oRowDataAFWSettings = dtResult.Rows.Item(0)
            Dim oSingleResultRow As clRowData = oDataBlock.QueryRow(New clRowIdentifier(MakeText(oRowDataAFWSettings.Item(0)), MakeText(oRowDataAFWSettings.Item(3)), MakeText(oRowDataAFWSettings.Item(2))))
            Return ChangeOwnerInConfigurationRow(oSingleResultRow, ConfigurationOwner)
         End If

         ' Single-element path: exactly one match in an element config table or "7Q", excluding
         ' "9S" rows under the product or issuer base paths.
         If dtResult Is Nothing OrElse (dtResult.Rows.Count = 1 AndAlso
                                       (ElementConfigTables.ContainsKey(oTable) OrElse DalmeRiaElementConfigTables.ContainsKey(oTable) OrElse oTable.TableID = "7Q") AndAlso
                                       Not (oTable.TableID = "9S" AndAlso (strPath.StartsWith(ProductConfigurationBasePath) OrElse strPath.StartsWith(IssuerConfigurationBasePath)))) Then
            Dim oRowData As DataRow = dtResult.Rows.Item(0)
            Dim oQuery As clSQLQueryNew
            If ElementConfigTables.ContainsKey(oTable) Then
               oQuery = GetDefaultConfigQuery(oTable, ElementConfigTables(oTable))
            ElseIf DalmeRiaElementConfigTables.ContainsKey(oTable) Then
               oQuery = GetDefaultConfigQuery(oTable, DalmeRiaElementConfigTables(oTable))
            ElseIf oTable.TableID = "7Q" Then
               oQuery = GetDefaultConfigQuery(oTable, Nothing)
            Else
               Return Nothing
            End If

            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(mdDeEncode.Decode(MakeText(oRowData(0))), MakeText(oRowData(3)), MakeText(oRowData(2)))))

            Dim oRoreData As clRowData
            oRoreData = oQuery.GetHierarchicalRowDataList(oDataBlock).FirstOrDefault
            If oRoreData IsNot Nothing Then
               ' For "A0" rows, the WR rows with matching key ("776A0") and owner ("77999") are
               ' attached as sub-rows in key order. Each of them is owner-rewritten too.
               If oRoreData.TableID = "A0" Then
                  Dim oWRQ As New clSQLQueryNew(xtbl.WR.Table)
                  oWRQ.Where.AddSimplePart("776A0", oRoreData.Key)
                  oWRQ.Where.AddSimplePart("77999", oRoreData.Owner)
                  oWRQ.Sort.Add(xtbl.WR.Table.KeyField.FieldID)
                  For Each oWRRow In oWRQ.GetRowDataList(oDataBlock)
                     oWRRow = ChangeOwnerInConfigurationRow(oWRRow, ConfigurationOwner)
                     oRoreData.SubRows.Add(oWRRow)
                  Next

               End If
               Return ChangeOwnerInConfigurationRow(oRoreData, ConfigurationOwner)
            End If
            ' When the element query finds nothing, Exit Try skips the row-set path and the
            ' function returns Nothing.
            Exit Try
         End If
         Dim colResultRows As New List(Of clRowData)
         ' For "G2", if any matched row came from "6P", the row-set query is built for "6P"
         ' instead.
         If oTable.TableID = "G2" Then
            For Each oObjectRow As DataRow In dtResult.Rows
               Dim oTableCheck As mdFieldmap.TableMap.Entry = TableMap(MakeText(oObjectRow(2)))
               If oTableCheck.TableID = "6P" Then
                  oTable = oTableCheck
                  Exit For
               End If
            Next
         End If
         Dim oRowSetQuery As clSQLQueryNew = GetRowSetBaseQuery(oTable, RowSetConfigTables(oTable))
         ' CMS rows ("9S") are limited to those where "7Q809" is False or NULL.
         If oTable.TableID = "9S" Then
            Dim CMSFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
            CMSFilter.AddSimplePart("7Q809", False)
            CMSFilter.AddSimplePart("7Q809", Nothing, enClause_Operator.Clause_IS)
            oRowSetQuery.Where.Parts.Add(CMSFilter)
         End If
         ' One OR filter over the identifiers of every matched row, so all matches are loaded in a
         ' single hierarchical query.
         Dim rowIDFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
         For Each oObjectRow As DataRow In dtResult.Rows
            rowIDFilter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(MakeText(oObjectRow(0)), MakeText(oObjectRow(3)), MakeText(oObjectRow(2)))))
         Next
         oRowSetQuery.Where.Parts.Add(rowIDFilter)
         colResultRows = oRowSetQuery.GetHierarchicalRowDataList(oDataBlock)
         ' Owners are rewritten on the returned rows, and the function returns the list.
         For Each oRoreData As clRowData In colResultRows
            ChangeOwnerInConfigurationRow(oRoreData, ConfigurationOwner)
         Next
         Return colResultRows
      Catch ex As Exception
         LogException("mdConfigurationMangement:FindLocalConfigElement", ex)
      End Try
      Return Nothing
   End Function

   ''' <summary>
   '''    Imports the actual git-hashes for all dependend repos
   ''' </summary>
   ''' <param name="oDataBlock">required to access some db-tables</param>
   ''' <param name="oProgress">to pass info to current worker</param>
   ''' <param name="bForce">action is triggerd by user or task </param>
   Public Sub ImportGitHashes(oDataBlock As clDataBlock, oProgress As clProgressCallback, Optional bForce As Boolean = False)
      ' License data is read once and shared by every repository. ConfigurationType lists
      ' repository names separated by commas, spaces or semicolons, with empty entries dropped, so
      ' "core, cms;extra" gives three repositories. Each gets its own API client, using
      ' ConfigurationRepositoryOwner or, when that is empty, Settings.UID. The repositories are
      ' imported one after another.
      Dim oLicenseData As mdLicense.LicenseDataClient = GetLicenseData()
      If IsNotEmpty(Settings.DBProps.ConfigurationType.Value) Then
         For Each strRepoName In Settings.DBProps.ConfigurationType.Value.Split({","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim gitLabApi As New clGitlabApi(oLicenseData.ConfigurationApiUrl, oLicenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), strRepoName, "customer")
            ImportGitHash(oDataBlock, oProgress, gitLabApi, bForce)
         Next
      End If
   End Sub

End Module
