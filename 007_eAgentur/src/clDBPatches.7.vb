' Holds helpers and patch steps that bring a database's configuration and default data up to date,
' as part of clDBPatches. The default-entry helpers take rows from the Vertrieb default set and
' run a COUNT query to check whether a matching record exists. When none does, they stamp creation
' data and owner and save the row through a data engine and data block opened just for that save.
' The settings helpers edit the list values in mdGlobals.Settings.DBProps in place. Patches come
' in pairs: a Needs... function tests a sign of the old state, and the matching Patch... sub
' performs the change.
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports eAgentur.Net.Tools.Win32Tools
Imports eAgentur.Net.Tools.TaskDialog
Imports eAgentur.xtbl

Partial Public Class clDBPatches


#Region "Needed Datamethods"

  ''' <summary>
  ''' Runs only when the debug flag is off and the DB settings are ready; with the flag set, the
  ''' path checks and the config element update below are both skipped.
  ''' </summary>
  Private Sub CheckConfigAndSettings()

    ' Collects one message per path that is still missing, so the user sees a single dialog
    ' instead of one per path.
    Dim strMessages As New List(Of String)

    ' Testdatenbankpfade sind z.B. bei der Kopie einer Datenbank falsch.
    If Not mdTools.IsDebugFlagTrue("DISABLE_PATH_CHECK_ON_TESTDB") Then

      If mdGlobals.Settings.DBSettingsReady Then

        ' Paths are only checked for filesystem archive storage; the config element update further
        ' down runs for any storage type.
        If mdGlobals.Settings.DBProps.DefaultArchiveStorage.Value = "Filesystem" Then

          TraceInfo("Checking Paths")

          ' Maps a display label to each normalised path; the label is only used in the messages.
          Dim dictPaths As New Dictionary(Of String, String)
          dictPaths.Add("Archivpfad", FixPath(mdGlobals.Settings.DBProps.ArchivePath.Value))
          dictPaths.Add("Datenpfad", FixPath(mdGlobals.Settings.DBProps.DataPath.Value))
          dictPaths.Add("Berichtspfad", FixPath(mdGlobals.Settings.DBProps.ReportPath.Value))
          dictPaths.Add("Temporärepfad", FixPath(mdGlobals.Settings.DBProps.TempPath.Value))
          dictPaths.Add("Bankdateienpfad", FixPath(mdGlobals.Settings.DBProps.PaymentPath.Value))
          dictPaths.Add("Belegpfad", FixPath(mdGlobals.Settings.DBProps.ReceiptsPath.Value))
          dictPaths.Add("CMSpfad", FixPath(mdGlobals.Settings.DBProps.CMSPath.Value))
          dictPaths.Add("Inboxpfad", FixPath(mdGlobals.Settings.DBProps.InboxPath.Value))

          For Each kvp As KeyValuePair(Of String, String) In dictPaths
            If Not Directory.Exists(kvp.Value) Then
              Try
                Directory.CreateDirectory(kvp.Value)
                ' CreateDirectory can return without throwing and still leave no folder, so
                ' existence is checked again.
                If Not Directory.Exists(kvp.Value) Then strMessages.Add(_TF("Der {0} {1} existiert nicht.", kvp.Key, kvp.Value))
              Catch ex As Exception
                Call TraceInfo($"Der {kvp.Key} {kvp.Value} existiert nicht oder kann nicht erstellt werden:  {ex.Message}")
                strMessages.Add(_TF("Der {0} {1} existiert nicht oder kann nicht erstellt werden: {2}", kvp.Key, kvp.Value, ex.Message))
              End Try
            End If
          Next

          ' One message is shown as is; several are joined with carriage returns into one warning
          ' dialog.
          If strMessages.Count = 1 Then
            Call ShowInfo(Nothing, _T("", Nothing), _T("", Nothing), strMessages.First, Nothing, Nothing, TaskDialogIcon.Warning, True, -1, -1)
          ElseIf strMessages.Count > 1 Then
            Call ShowInfo(Nothing, _T("", Nothing), _T("", Nothing), String.Join(vbCr, strMessages.ToArray), Nothing, Nothing, TaskDialogIcon.Warning, True, -1, -1)
          End If

        End If

        ' Uses its own engine and block so the update does not share state with the patch run's
        ' DataEngine; failures are logged and not rethrown, so startup continues.
        Using DataEngineCheckDB As clDataEngine = DataEngineFactory("clDBPatches:CheckDB")
          Using DataBlockCheckDB = New clDataBlock(DataEngineCheckDB, New clCache(), "clDBPatches:CheckDB")
            Try
              mdConfigurationManagement.UpdateConfigElementRecords(DataBlockCheckDB,
                                                                   mdGlobals.StartupProgress)

            Catch ex As Exception
              Call mdLogger.LogException("clDBPatches:CheckDB", ex)
            End Try
          End Using
        End Using

      End If

    End If

  End Sub

  ''' <summary>
  ''' Replaces placeholder tokens in SQL text with real names: "fid" plus a five-character field ID
  ''' becomes the field's RealFieldName, and "tid" plus a two-character table code becomes the
  ''' table's SQLTableName. For example, "fid73679" looks up FieldMap("73679") and "tid73" looks up
  ''' TableMap("73").
  ''' </summary>
  Private Function TranslateFIDandTIDs(strSQL As String) As String

    ' The two-character code is either a digit followed by a digit or letter, or a letter followed
    ' by a digit; a field ID adds one digit and a second such pair. Static keeps one compiled
    ' Regex across calls.
    Static rx As New Regex("(fid(([0-9][0-9a-zA-Z])|([a-zA-Z][0-9]))[0-9](([0-9][0-9a-zA-Z])|([a-zA-Z][0-9]))|tid(([0-9][0-9a-zA-Z])|([a-zA-Z][0-9])))")

    Return rx.Replace(strSQL, Function(match As Match)

                                ' The first character decides the map and Substring(3) strips the
                                ' prefix; a code missing from the map makes Item throw.
                                Return If(match.Value(0) = "f",
                                          FieldMap.Item(match.Value.Substring(3)).RealFieldName,
                                          TableMap.Item(match.Value.Substring(3)).SQLTableName)
                              End Function)

  End Function

  Private Function CheckFieldExist(strTableName As String, strFieldName As String) As Boolean

    Return DataEngine.CheckFieldExist(strTableName, strFieldName)

  End Function

  ''' <summary>
  ''' Searches every default element whose Group or Description is "Hinweisarten" for rows of table
  ''' "2G" whose ID field matches, and adds each match through the row overload.
  ''' </summary>
  Private Sub AddDefaultHintEntry(strHintId As String)

    For Each dgc As clDefaultEntries.clDefaultElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
      If "Hinweisarten".IsAnyOf(dgc.Group, dgc.Description) Then
        For Each rd As clRowData In dgc.Rows
          If rd.TableID = "2G" Then
            If rd.FieldData("2G000").ValueString = strHintId Then
              Call AddDefaultHintEntry(rd)
            End If
          End If
        Next
      End If
    Next dgc

  End Sub

  Private Sub AddDefaultHintEntry(rd As clRowData)

    ' Skips rows whose HA_ID is already present; single quotes are doubled so the ID can sit
    ' inside the SQL literal.
    If Not MakeBool(ExecLayer.ExecuteScalar($"SELECT COUNT(*) FROM Agentur_HA_HinweisArten WHERE HA_ID = '{Replace(rd.FieldData("2G000").ValueString, "'", "''")}'")) Then

      ' The creation date and user are set just before saving, so they reflect this run and not
      ' the default set.
      rd.SetFieldData("2G903", Date.Now)
      rd.SetFieldData("2G904", mdActiveDirectory.GetUserNameWithDomain)
      rd.Status = clRowData.enRowStatus.enPreparedForAdding
      Call mdConfigurationManagement.ChangeOwnerInConfigurationRow(rd, xtbl.HA.Table.DefaultOwner())

      Using ddc As clDataEngine = DataEngineFactory("clDBPatches:AddDefaultHintEntry")
        Using db As New clDataBlock(ddc, New clCache(), "clDBPatches:AddDefaultHintEntry")
          rd.Save(db)
        End Using
      End Using

    End If

  End Sub

  ''' <summary>
  ''' Instance shortcut that passes this object's DataEngine to the shared overload.
  ''' </summary>
  Private Sub AddDefaultLookupListEntries(strGroup As String, ParamArray strKeys() As String)
    AddDefaultLookupListEntries(DataEngine, strGroup, strKeys)
  End Sub

  ''' <summary>
  ''' First makes sure the lookup group exists, then adds list entries of that group. With no keys,
  ''' every default "73" row of the group is added; otherwise only rows whose key field matches one
  ''' of the given keys, processed in key order.
  ''' </summary>
  Public Shared Sub AddDefaultLookupListEntries(DataEngine As clDataEngine, strGroup As String, ParamArray strKeys() As String)

    ' The group rows of table "79" are only looked at when the group is missing from
    ' crm_LG_LookupGruppen.
    If Not MakeBool(DataEngine.ExecLayer.ExecuteScalar("Select COUNT(*) FROM crm_LG_LookupGruppen WHERE LG_Group = '" & Replace(strGroup, "'", "''") & "'")) Then

      For Each dgc As clDefaultEntries.clDefaultElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
        For Each rd As clRowData In dgc.Rows
          If rd.TableID = "79" Then
            If rd.FieldData("79000").ValueString = strGroup Then
              Call AddDefaultLookupGroupEntry(DataEngine.ExecLayer, rd)
            End If
          End If
        Next
      Next dgc

    End If

    If strKeys.Length = 0 Then
      For Each dgc As clDefaultEntries.clDefaultElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
        For Each rd As clRowData In dgc.Rows
          If rd.TableID = "73" Then
            If rd.FieldData("73679").ValueString = strGroup Then
              Call AddDefaultLookupListEntry(DataEngine, rd)
            End If
          End If
        Next
      Next dgc
    Else
      ' The defaults are loaded again for each key; a key with no default row adds nothing.
      For Each strKeyId As String In strKeys
        For Each dgc As clDefaultEntries.clDefaultElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
          For Each rd As clRowData In dgc.Rows
            If rd.TableID = "73" Then
              If rd.FieldData("73679").ValueString = strGroup Then
                If rd.FieldData("73801").ValueString = strKeyId Then
                  Call AddDefaultLookupListEntry(DataEngine, rd)
                End If
              End If
            End If
          Next
        Next dgc
      Next
    End If

  End Sub

  ''' <summary>
  ''' Adds one default lookup list row unless a row already exists with the same group and category
  ''' and either the same key or the same ID. A NULL category counts as an empty string in that
  ''' test.
  ''' </summary>
  Private Shared Sub AddDefaultLookupListEntry(DataEngine As clDataEngine, rd As clRowData)

    If Not MakeBool(DataEngine.ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE " &
                                                       "LL_Group = '" & Replace(rd.FieldData("73679").ValueString, "'", "''") & "' AND " &
                                                       "(LL_Key = '" & Replace(rd.FieldData("73801").ValueString, "'", "''") & "' OR LL_ID = '" & Replace(rd.FieldData("73000").ValueString, "'", "''") & "') AND " &
                                                       "IsNull(LL_Category, '') = '" & Replace(rd.FieldData("73806").ValueString, "'", "''") & "'")) Then

      rd.Owner = xtbl.LL.Table.DefaultOwner()
      ' When the default row's identifier is already taken, the row gets a new key from the "73"
      ' counter before saving.
      If Not DataEngine.CheckUniqueID(rd.Identifier) Then rd.Key = clCounter.GetInstance.CounterValue(DataEngine, "73")

      rd.SetFieldData("73903", Date.Now)
      rd.SetFieldData("73904", mdActiveDirectory.GetUserNameWithDomain)
      ' The second date/user pair is copied from the first, so both pairs hold the same timestamp
      ' and user name.
      rd.SetFieldData("73907", rd.FieldData("73903").ValueDate)
      rd.SetFieldData("73908", rd.FieldData("73904").ValueString)
      rd.Status = clRowData.enRowStatus.enPreparedForAdding
      Call mdConfigurationManagement.ChangeOwnerInConfigurationRow(rd, xtbl.LL.Table.DefaultOwner())

      Using ddc As clDataEngine = DataEngineFactory("clDBPatches:AddDefaultLookupListEntry")
        Using db As New clDataBlock(ddc, New clCache(), "clDBPatches:AddDefaultLookupListEntry")
          rd.Save(db)
        End Using
      End Using

    End If

  End Sub

  ''' <summary>
  ''' Same pattern as the list entry: insert the default group row only if no group with that name
  ''' exists, with both date/user pairs set to the same values.
  ''' </summary>
  Private Shared Sub AddDefaultLookupGroupEntry(ExecLayer As clExecLayer, rd As clRowData)

    If Not MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LG_LookupGruppen WHERE LG_Group = '" & Replace(rd.FieldData("79000").ValueString, "'", "''") & "'")) Then

      rd.Owner = xtbl.LG.Table.DefaultOwner()

      rd.SetFieldData("79903", Date.Now)
      rd.SetFieldData("79904", mdActiveDirectory.GetUserNameWithDomain)
      rd.SetFieldData("79907", rd.FieldData("79903").ValueDate)
      rd.SetFieldData("79908", rd.FieldData("79904").ValueString)
      rd.Status = clRowData.enRowStatus.enPreparedForAdding
      Call mdConfigurationManagement.ChangeOwnerInConfigurationRow(rd, xtbl.LG.Table.DefaultOwner())

      Using ddc As clDataEngine = DataEngineFactory("clDBPatches:AddDefaultLookupGroupEntry")
        Using db As New clDataBlock(ddc, New clCache(), "clDBPatches:AddDefaultLookupGroupEntry")
          rd.Save(db)
        End Using
      End Using

    End If

  End Sub

  ''' <summary>
  ''' Appends the field ID to the comma-separated setting only if it is not already contained in it;
  ''' a Nothing value is left untouched.
  ''' </summary>
  Private Sub AddFieldToAnonymise(strFieldID As String)

    If mdGlobals.Settings.DBProps.FieldsToAnonymise.Value IsNot Nothing Then
      If Not mdGlobals.Settings.DBProps.FieldsToAnonymise.Value.Contains(strFieldID) Then
        mdGlobals.Settings.DBProps.FieldsToAnonymise.Value &= $",{strFieldID}"
      End If
    End If

  End Sub

  ''' <summary>
  ''' Each entry of IgnoreFieldsForCloning has the form "tableCode,field,field...", and the table
  ''' code is the first two characters of the field ID. For example, adding "73806" to {"73,73801"}
  ''' gives {"73,73801,73806"}, and adding "2G000" then appends "2G,2G000".
  ''' </summary>
  Private Sub AddIgnoreFieldForCloning(strFieldID As String)

    Dim strTableCode As String = strFieldID.Substring(0, 2),
        lst As New List(Of String)

    If mdGlobals.Settings.DBProps.IgnoreFieldsForCloning Is Nothing OrElse mdGlobals.Settings.DBProps.IgnoreFieldsForCloning.Length = 0 Then

      mdGlobals.Settings.DBProps.IgnoreFieldsForCloning = {$"{strTableCode},{strFieldID}"}

    Else

      lst.AddRange(mdGlobals.Settings.DBProps.IgnoreFieldsForCloning)

      Dim blnFoundIt As Boolean = False,
          intPosition As Integer = 0,
          strNewString As String = String.Empty

      ' Stops at the first entry for the table code; if that entry already lists the field, the
      ' method returns without changing the setting.
      For Each str As String In lst

        If str.StartsWith($"{strTableCode},") Then
          blnFoundIt = True
          If Not str.Split(",").Skip(1).Contains(strFieldID) Then
            strNewString = $"{str},{strFieldID}"
            Exit For
          Else
            Return
          End If
        End If

        ' Counts the entries before the match, so intPosition indexes the entry that gets
        ' replaced.
        intPosition += 1

      Next

      If blnFoundIt Then
        lst(intPosition) = strNewString
      Else
        lst.Add($"{strTableCode},{strFieldID}")
      End If

      mdGlobals.Settings.DBProps.IgnoreFieldsForCloning = lst.ToArray

    End If

  End Sub

  ''' <summary>
  ''' Creates a user record of kind "group" when no user row carries this group name yet. The group
  ''' name serves as the row key and the patch number labels the insert.
  ''' </summary>
  Private Sub AddUserGroup(strUserGroup As String, strUserFullName As String, strPatchNumber As String)

    If Not DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Config_US_Users WHERE US_Group = '" & Replace(strUserGroup, "'", "''") & "'") Then
      Dim rid As New clRowIdentifier(strUserGroup, mdGlobals.Settings.DBProps.UID.Value, "98"),
          rd As New clRowData(rid) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
      rd.SetFieldData("98801", strUserFullName)
      ' Language and culture are set only when those fields exist in the field map.
      If mdGlobals.FieldMap.ContainsKey("98606") Then rd.SetFieldData("98606", "de")
      If mdGlobals.FieldMap.ContainsKey("98816") Then rd.SetFieldData("98816", "de-DE")
      rd.SetFieldData("98800", "group")
      DataEngine.AddNewData_NoLog({rd}, True, $"Patch {strPatchNumber}")
    End If

  End Sub

  ''' <summary>
  ''' Adds a five-character field ID to the translation field list; any other length, and empty
  ''' input, is ignored.
  ''' </summary>
  Private Sub AddFieldToFieldsForTranslations(strFieldID As String)
    If String.IsNullOrEmpty(strFieldID) Then Return

    If strFieldID.Length <> 5 Then Return


    Dim lst As New List(Of String)
    Dim blnFoundIt As Boolean = False

    ' Every entry that starts with the field's table code gets the field inserted at the front,
    ' unless it already lists it.
    For Each str As String In mdGlobals.Settings.DBProps.FieldsForTranslation

      If str.StartsWith(ExtensionMethods.Left(strFieldID, 2)) Then
        blnFoundIt = True
        Dim sublst As New List(Of String)(str.Split(","))
        If Not sublst.Contains(strFieldID) Then
          sublst.Insert(0, strFieldID)
          str = String.Join(",", sublst)
        End If
      End If

      lst.Add(str)

    Next

    ' With no entry for the table code, the bare field ID starts a new entry; it already begins
    ' with the table code.
    If Not blnFoundIt Then lst.Add(strFieldID)

    mdGlobals.Settings.DBProps.FieldsForTranslation = lst.ToArray

  End Sub

#End Region 'Needed 

  ''' <summary>
  ''' For each source function key, reads all rights rows for that key and creates one clone per
  ''' target function in the value array. For example, with key "mnuA" and targets {"mnuB"}, each
  ''' clone gets "mnuB" in field 99800. If field 99802 contains "ribA", that text becomes "ribB".
  ''' All clones are returned in input order.
  ''' </summary>
  Public Function CloneRightsIfNotExists(dictRights As Dictionary(Of String, String())) As clRowData()

    Dim lstCloned As New List(Of clRowData)
    For Each kvp As KeyValuePair(Of String, String()) In dictRights

      Dim qry As New clSQLQueryNew(RS.Table)
      qry.Where.AddSimplePart("99800", kvp.Key)

      'Lese alle Rechte zu diesem Recht aus
      Dim lst As List(Of clRowData) = DataEngine.GetRowDataList(qry.GetSQL)


      ' A Nothing result means no rights to copy for this key, and the key is skipped.
      If lst IsNot Nothing Then
        'Lege die Rechte für alle anderen neu an
        For Each rd As clRowData In lst
          For Each strFunction As String In kvp.Value

            Dim rdNew As clRowData = rd.CloneRowForAddNew(DataEngine)
            rdNew.SetFieldData("99800", strFunction)
            'Rib aus der Fid
            If rdNew.FieldData("99802").ValueString.Contains(kvp.Key.Replace("mnu", "rib")) Then rdNew.SetFieldData("99802", rdNew.FieldData("99802").ValueString.Replace(kvp.Key.Replace("mnu", "rib"), strFunction.Replace("mnu", "rib")))
            lstCloned.Add(rdNew)

            Dim qry2 As New clSQLQueryNew(RS.Table)
            qry2.Where.AddSimplePart("99800", rdNew.FieldData("99800").ValueString)
            qry2.Where.AddSimplePart("99698", rdNew.FieldData("99698").ValueString)
            qry2.Where.AddSimplePart("99801", rdNew.FieldData("99801").ValueString)
            Dim rd2 As clRowData = DataEngine.GetRowDataFromQuery(qry2.GetSQL)
          Next
        Next
      End If
    Next

    Return lstCloned.ToArray

  End Function

#Region "Negotiations"

  ''' <summary>
  ''' Returns one line per patch set whose stored patch version is below the last version in its
  ''' patch list, or an empty string when none is behind. Versions are compared with the string
  ''' less-than operator.
  ''' </summary>
  Public Function NeedsOnceOnlyPatches() As String

    Dim sb As New StringBuilder(),
        strLast As String

    strLast = GetPatchesXPro.LastOrDefault.Version
    If mdGlobals.Settings.DBProps.PatchVersion.StringValue < strLast Then
      sb.AppendLine($"ixbeRen Patch (Patchnummer aus der Datenbank: {mdGlobals.Settings.DBProps.PatchVersion.StringValue}), mögliche PatchVersion: {strLast}")
    End If

    strLast = GetPatchesAIF.LastOrDefault.Version
    If mdGlobals.Settings.DBProps.PatchVersionAIF.StringValue < strLast Then
      sb.AppendLine($"ixbeRen Patch (Patchnummer aus der Datenbank: {mdGlobals.Settings.DBProps.PatchVersionAIF.StringValue}), mögliche PatchVersion: {strLast}")
    End If

    strLast = GetPatchesDB.LastOrDefault.Version
    If mdGlobals.Settings.DBProps.PatchVersionDB.StringValue < strLast Then
      sb.AppendLine($"Datenbank Patch (Patchnummer aus der Datenbank: {mdGlobals.Settings.DBProps.PatchVersionDB.StringValue}), mögliche PatchVersion: {strLast}")
    End If

    Return sb.ToString

  End Function


#End Region

#Region "Patches"

  ''' <summary>
  ''' For each document table that still has the old creation columns, copies date and user into the
  ''' new columns only where the new date is NULL, and marks the rows as changed.
  ''' </summary>
  Private Sub PatchCopyDocumentCreatedFields()

    If CheckFieldExist(xtbl.PD.Table.SQLTableName, "PD_DateCreated") Then
      ExecLayer.Execute("  UPDATE Fonds_PD_ProduktDokumente  SET PD_Created = PD_DateCreated, PD_CreatedBy = PD_UserCreated, PD_Changed = 1 WHERE PD_Created IS NULL AND PD_DateCreated IS NOT NULL", True, -1, True)
    End If

    If CheckFieldExist(xtbl.VD.Table.SQLTableName, "VD_DateCreated") Then
      ExecLayer.Execute("  UPDATE Fonds_VD_VertragsDokumente SET VD_Created = VD_DateCreated, VD_CreatedBy = VD_UserCreated, VD_Changed = 1 WHERE VD_Created IS NULL AND VD_DateCreated IS NOT NULL", True, -1, True)
    End If

    If CheckFieldExist(xtbl.DO.Table.SQLTableName, "DO_DateCreated") Then
      ExecLayer.Execute("UPDATE Agentur_DO_Dokumente       SET DO_Created = DO_DateCreated, DO_CreatedBy = DO_UserCreated, DO_Changed = 1 WHERE DO_Created IS NULL AND DO_DateCreated IS NOT NULL", True, -1, True)
    End If

    ' Runs whether or not the old columns exist, removing the field map entries for the listed
    ' field IDs.
    ExecLayer.Execute("DELETE FROM Config_FL_FieldMap WHERE FL_FieldID IN ('27805', '27806', '28805', '28806', '55805', '55806')", True, -1, True)

  End Sub

  ''' <summary>
  ''' Tests only the PD table; the VD and DO tables are handled whenever this patch runs.
  ''' </summary>
  Private Function NeedsPatchCopyDocumentCreatedFields() As Boolean

    Return CheckFieldExist(xtbl.PD.Table.SQLTableName, "PD_DateCreated")

  End Function

  Private Sub PatchUpdateField60930WithDefaults()

    FieldMap.Item("60930").UpdateWithDefaults(ExecLayer)

  End Sub

  Private Function NeedsPatchUpdateField60930WithDefaults() As Boolean

    ' The patch is needed as long as the stored parameters differ from the field's default
    ' parameters.
    Return FieldMap.Item("60930").Parameters <> FieldMap.Item("60930").GetDefaultParameters()

  End Function

  Private Sub PatchUpdateB08FieldsWithDefaults()

    FieldMap.Item("B0893").UpdateWithDefaults(ExecLayer)
    FieldMap.Item("B0889").UpdateWithDefaults(ExecLayer)
    FieldMap.Item("B0896").UpdateWithDefaults(ExecLayer)

  End Sub

  Private Function NeedsPatchUpdateB08FieldsWithDefaults() As Boolean

    ' Uses the friendly name of B0893 as the marker that the three fields still carry their old
    ' definitions.
    Return FieldMap.Item("B0893").FriendlyName = "optionale Verw."

  End Function

  Private Sub PatchMoveMgNrToBetNr()

    ' Each move is {field ID, old column, new column}; the table is found from the first two
    ' characters of the field ID.
    Dim arrMoves As String()() = {New String() {"G0610", "WE_MgNr", "WE_BetNr"}}

    For Each arrMove As String() In arrMoves
      Dim strTableName As String = TableMap(ExtensionMethods.Left(arrMove(0), 2)).SQLTableName
      ' Once the old column has been dropped this check fails, so a second run does nothing.
      If CheckFieldExist(strTableName, arrMove(1)) Then
        ExecLayer.Execute(String.Format("DELETE FROM Config_FL_FieldMap WHERE FL_FieldID = '{0}'", arrMove(0)), True, -1, True)
        ' The copy must run before the column is dropped; it fills the new column only where the
        ' old one is non-empty and the new one is NULL or empty, so existing values are kept.
        ExecLayer.Execute(String.Format("UPDATE {0} SET {2} = {1}, WE_Changed = 1 WHERE {1} != '' AND IsNull({2}, '') = ''", strTableName, arrMove(1), arrMove(2)), True, -1, True)
        ExecLayer.Execute(String.Format("ALTER TABLE {0} DROP COLUMN {1}", strTableName, arrMove(1)), True, -1, True)
      End If
    Next

  End Sub

#End Region

End Class
