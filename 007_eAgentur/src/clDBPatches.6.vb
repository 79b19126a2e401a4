Imports System.Runtime.InteropServices
Imports eAgentur.Net.Tools


Partial Public Class clDBPatches

  Private Function GetPatchesConfig() As clPatchList
    Dim oPatches As clPatchList = New clPatchList()

    oPatches.AddPatch("1.24.0001",
      Sub()
        ' Each config patch opens and disposes its own data engine and block, so no cache or
        ' connection is shared between patches.
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.24.0001")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.24.0001")
            AddDescToGlobalCMSFileNames(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    oPatches.AddPatch("1.24.0002",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.24.0002")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.24.0002")
            RemoveTransferRulesFromFondsValueTypes(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    oPatches.AddPatch("1.24.0003",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.24.0003")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.24.0003")
            RemoveSettingForceNewAppStyle(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    oPatches.AddPatch("1.26.0004",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.26.0004")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.26.0004")
            RemoveSettingUseNewAppStyle(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    oPatches.AddPatch("1.28.0005",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.28.0005")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.28.0005")
            RemoveMandatorCarer(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    oPatches.AddPatch("1.29.0006",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.29.0006")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.29.0006")
            ChangeProcessstepTranslationkey(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    oPatches.AddPatch("1.29.0007",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.29.0007")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.29.0007")
            ChangeProductConfigurationDocumentTranslationkey(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    oPatches.AddPatch("1.29.0008",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.29.0008")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.29.0008")
            MoveProductAccountingDataToAccountingPath(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    oPatches.AddPatch("1.29.0009",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.29.0009")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.29.0009")
            RenameCommonTablesToTabellenInBatchJobParameters(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub, Nothing)

    Return oPatches
  End Function

  Private Function GetPatchesPreFieldMapUpdate() As clPatchList
    Dim oPatches As clPatchList = New clPatchList()

    oPatches.AddPatch("1.27.0001",
      Sub()
        If DataEngine.CheckSQLObjectExists("Asset_IA_ImmoAsset") AndAlso DBLayer.SQLServer Then
          Dim lColIDCount As Integer = DataEngine.GetIntFromQuery("Select COUNT(IA_ID) FROM dbo.Asset_IA_ImmoAsset", False, Nothing)
          ' The table is dropped only when it holds no rows. Otherwise data would be lost, so the
          ' patch only logs and leaves the table.
          If lColIDCount = 0 Then
            Try
              ' The field map rows and the in-memory maps are cleared only if the DROP succeeded.
              ' The definitions then still match the database.
              If ExecLayer.Execute("DROP TABLE dbo.Asset_IA_ImmoAsset", False, -1, True).IsOk Then
                ExecLayer.Execute("DELETE FROM " & FieldmapTable.SQLTableName & " WHERE FL_TableID = 'L0'", True, -1, True)
                mdGlobals.TableMap.Remove("L0")
                ' ToArray copies the keys first, because removing entries while enumerating the
                ' dictionary's own Keys would throw.
                For Each strKey As String In mdGlobals.FieldMap.Keys.Where(Function(strFieldID) strFieldID.StartsWith("L0")).ToArray()
                  mdGlobals.FieldMap.Remove(strKey)
                Next
              End If
            Catch ex As Exception
              LogException("PreFieldMapPatch_1.27.0001", ex)
            End Try
          Else
            LogInfo("PreFieldMapPatch_1.27.0001", "Patch-Info", "Die IA-Tabelle konnte nicht gelöscht und neu angelegt werden weil noch Datensätze vorhanden waren.")
          End If
        End If
      End Sub, Nothing)

    oPatches.AddPatch("1.27.0002",
      Sub()
        If DataEngine.CheckSQLObjectExists("Asset_IY_LeaseRateType") AndAlso DBLayer.SQLServer Then
          Try
            ' The column must exist and its field definition must match ID, type and name exactly
            ' once. Only then are the column and the row removed. On a later run the check fails,
            ' so the patch does nothing.
            If DataEngine.CheckFieldExist("Asset_IY_LeaseRateType", "IY_BaseRate", Nothing) AndAlso DataEngine.GetIntFromQuery("SELECT COUNT(FL_FieldID) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3802' AND FL_FieldType = 3 AND FL_FieldName = 'IY_BaseRate'", False, Nothing) = 1 Then
              ' SQL Server will not drop a column while a default constraint references it. The
              ' generated constraint name is looked up first, and the drop is skipped when the
              ' column has no default.
              ExecLayer.Execute("DECLARE @constraintName NVARCHAR(MAX)
																	SELECT TOP 1 @constraintName = obj.name FROM sys.objects obj INNER JOIN sys.default_constraints dc ON dc.object_id = obj.object_id INNER JOIN sys.TABLES tab ON tab.object_id = obj.parent_object_id INNER JOIN sys.COLUMNS col ON col.object_id = tab.object_id AND dc.parent_column_id = col.column_id WHERE col.name = 'IY_BaseRate' AND tab.name = 'Asset_IY_LeaseRateType'
																	IF EXISTS (SELECT 1 FROM sys.objects WHERE name = @constraintName) BEGIN
																	EXEC('ALTER TABLE Asset_IY_LeaseRateType DROP CONSTRAINT ' + @constraintName);
																END", True, -1, True)
              ExecLayer.Execute("ALTER TABLE Asset_IY_LeaseRateType DROP COLUMN IY_BaseRate", True, -1, True)
              ExecLayer.Execute("DELETE FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3802'", True, -1, True)
            End If
          Catch ex As Exception
            LogException("PreFieldMapPatch_1.27.0002", ex)
          End Try
          ' This uses its own Try so a failure on IY_BaseRate does not stop the IY_Indexed
          ' cleanup.
          Try
            If DataEngine.CheckFieldExist("Asset_IY_LeaseRateType", "IY_Indexed", Nothing) AndAlso DataEngine.GetIntFromQuery("SELECT COUNT(FL_FieldID) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3803' AND FL_FieldType = 3 AND FL_FieldName = 'IY_Indexed'", False, Nothing) = 1 Then
              ExecLayer.Execute("DECLARE @constraintName NVARCHAR(MAX)
																	SELECT TOP 1 @constraintName = obj.name FROM sys.objects obj INNER JOIN sys.default_constraints dc ON dc.object_id = obj.object_id INNER JOIN sys.TABLES tab ON tab.object_id = obj.parent_object_id INNER JOIN sys.COLUMNS col ON col.object_id = tab.object_id AND dc.parent_column_id = col.column_id WHERE col.name = 'IY_Indexed' AND tab.name = 'Asset_IY_LeaseRateType'
																	IF EXISTS (SELECT 1 FROM sys.objects WHERE name = @constraintName) BEGIN
																	EXEC('ALTER TABLE Asset_IY_LeaseRateType DROP CONSTRAINT ' + @constraintName);
																END", True, -1, True)
              ExecLayer.Execute("ALTER TABLE Asset_IY_LeaseRateType DROP COLUMN IY_Indexed", True, -1, True)
              ExecLayer.Execute("DELETE FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3803'", True, -1, True)
            End If
          Catch ex As Exception
            LogException("PreFieldMapPatch_1.27.0002", ex)
          End Try
        End If
      End Sub, Nothing)

    oPatches.AddPatch("1.30.0003",
      Sub()
        Try
          ' Unlike 1.27.0002, this needs neither the column nor field type 3. A leftover
          ' definition with this ID and name is deleted either way.
          If DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3802' AND FL_FieldName = 'IY_BaseRate'", False, Nothing) > 0 Then
            ExecLayer.Execute("DELETE FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3802'", True, -1, True)
          End If
        Catch ex As Exception
            LogException("PreFieldMapPatch_1.27.0003", ex)
        End Try
        Try
          If DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3803' AND FL_FieldName = 'IY_Indexed'", False, Nothing) > 0 Then
            ExecLayer.Execute("DELETE FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3803'", True, -1, True)
          End If
        Catch ex As Exception
            LogException("PreFieldMapPatch_1.27.0003", ex)
        End Try
      End Sub, Nothing)

    oPatches.AddPatch("1.31.0004",
       Sub()
         If DataEngine.CheckSQLObjectExists("Receipt_FT_PaymentTerms") AndAlso DBLayer.SQLServer Then
           ' Both conditions are required: the table must be empty and the V4800 definition must
           ' carry this exact name once. Otherwise nothing is dropped.
           If DataEngine.GetIntFromQuery("SELECT COUNT(FT_ID) FROM dbo.Receipt_FT_PaymentTerms", False, Nothing) = 0 AndAlso
              DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM Config_FL_Fieldmap WHERE FL_FieldID = N'V4800' AND FL_FieldName = 'FT_Decription'", False, Nothing) = 1 Then
             Try
               If ExecLayer.Execute("DROP TABLE dbo.Receipt_FT_PaymentTerms", False, -1, True).IsOk Then
                 ExecLayer.Execute("DELETE FROM " & FieldmapTable.SQLTableName & " WHERE FL_TableID = 'V4'", True, -1, True)
                 mdGlobals.TableMap.Remove("V4")
                 For Each strKey As String In mdGlobals.FieldMap.Keys.Where(Function(strFieldID) strFieldID.StartsWith("V4")).ToArray()
                   mdGlobals.FieldMap.Remove(strKey)
                 Next
               End If
             Catch ex As Exception
               LogException("PreFieldMapPatch_1.31.0004", ex)
             End Try
           Else
             LogInfo("PreFieldMapPatch_1.31.0004", "Patch-Info", "Die FT-Tabelle konnte nicht gelöscht und neu angelegt werden weil noch Datensätze vorhanden waren.")
           End If
         End If
       End Sub, Nothing)

    Return oPatches
  End Function

  Public Shared Sub EncryptAllPasswords(oDataEngine As clDataEngine)
    ' verschlüsselt alle noch unverschlüsselten Kennwortfelder

    Dim lCount As Integer = 0
    ' The first two characters of each field ID are its table ID, e.g. "10802" belongs to table
    ' "10". Fields missing from the field map are skipped.
    Dim strPasswordFields() = {"10802", "50802", "98809", "45805"}

    For Each strPasswordField As String In strPasswordFields

      If mdGlobals.FieldMap.ContainsKey(strPasswordField) Then

        Dim strTableID As String = strPasswordField.Substring(0, 2)
        Dim tableMapEntry As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(strTableID)
        Dim strPasswordSQL As String = tableMapEntry.FieldMap(strPasswordField).GetSQL

        ' Empty values and values already prefixed $BCRYPT$ or $MD5$ are excluded, so running this
        ' again only picks up plain-text passwords.
        Dim strQry As String = "Select " & tableMapEntry.KeyField.GetSQL & ", " & strPasswordSQL & " FROM " & tableMapEntry.SQLTableName & " WHERE COALESCE(" & strPasswordSQL & ",'')!='' AND " & strPasswordSQL & " NOT LIKE '$BCRYPT$%' AND " & strPasswordSQL & " NOT LIKE '$MD5$%'"
        Dim oData As DataTable = oDataEngine.ExecLayer.ExecuteDataTable(strQry, Nothing, Nothing, True, -1)

        Dim lCountInner As Integer = oData.Rows.Count
        Dim lCounterInner As Integer = 0
        For Each DR As DataRow In oData.Rows

          ' With no rows the loop body never runs, so the percentage never divides by zero. lCount
          ' counts finished fields, not rows.
          StartupProgress.SubMessage = $"({lCounterInner.IncAfter(1) / lCountInner * 100:N0}%{"/" & lCount.ToString("N0")})"

          Dim strID As String = MakeText(DR(0))
          Dim strPWD As String = EncryptPassword(MakeText(DR(1)))
          ' The update also sets the changed flag and is limited to rows whose owner is
          ' Settings.UID.
          oDataEngine.ExecLayer.ExecuteWithParametersNoTrace("UPDATE " & tableMapEntry.SQLTableName & " SET " & tableMapEntry.ChangedField.GetSQL & "=1, " & strPasswordSQL & "=@CryptedPWD" & " WHERE " & tableMapEntry.KeyField.GetSQL & "=@ID" & " AND " & tableMapEntry.OwnerField.GetSQL & "=@Owner",
            {SqlParam("@ID", strID), SqlParam("@Owner", Settings.UID), SqlParam("@CryptedPWD", strPWD)}, True, 0)
        Next

        lCount += 1
      End If

    Next

  End Sub


  Private Sub ExecuteOnceOnlyPatches(ByVal bIsNewDatabase As Boolean,
                                     ByRef strLastPatchVersion As String)

    If bIsNewDatabase Then

      ' A new database starts at the last version of each list, so none of these patches run on
      ' it. Each list must hold at least one patch, or LastOrDefault returns Nothing and .Version
      ' throws.
      Settings.DBProps.PatchVersion.StringValue = GetPatchesXPro.LastOrDefault.Version
      Settings.DBProps.PatchVersionAIF.StringValue = GetPatchesAIF.LastOrDefault.Version
      Settings.DBProps.PatchVersionDB.StringValue = GetPatchesDB.LastOrDefault.Version
      Settings.DBProps.PatchVersionConfigManagement.StringValue = GetPatchesConfig.LastOrDefault.Version

    End If

    ' An empty stored version is treated as up to date. Otherwise every patch would run, because
    ' any version compares greater than "".
    If IsEmpty(Settings.DBProps.PatchVersion.StringValue) Then Settings.DBProps.PatchVersion.StringValue = GetPatchesXPro.LastOrDefault.Version
    If IsEmpty(Settings.DBProps.PatchVersionAIF.StringValue) Then Settings.DBProps.PatchVersionAIF.StringValue = GetPatchesAIF.LastOrDefault.Version
    If IsEmpty(Settings.DBProps.PatchVersionDB.StringValue) Then Settings.DBProps.PatchVersionDB.StringValue = GetPatchesDB.LastOrDefault.Version


    ' Geburtsfehler des ersten O!Agent - Release

    If Settings.DBProps.PatchVersion.StringValue = "3.05.???" Then Settings.DBProps.PatchVersion.StringValue = "3.05.0000"

    ' Datenbankversionierung für O!Agent betraf
    ' alle Systeme mit AIF und XP - statt XP => Korrektur
    ' Für reine XP Installationen gibt es nur nur die
    ' Version 3.05.xxxx, die mit dem 3.16.1269 angepasst
    ' wurde - Version 3.16.1499_01 brachte den nächsten
    ' Versionierungsschritt 

    If Settings.DBProps.PatchVersion.StringValue.IsAnyOf("3.16.1997_01", "3.16.1998_01", "3.16.1998_02", "3.16.1998_03", "3.16.1999_01") Then Settings.DBProps.PatchVersion.StringValue = "3.16.1699_01"
    ' This maps stored versions that would sort above the real patch list back to the value they
    ' stand for. Without it later patches would be skipped.
    If Settings.DBProps.PatchVersionDB.StringValue.IsAnyOf("1.26.2087", "1.26.2088") Then Settings.DBProps.PatchVersionDB.StringValue = "1.26.0288"

    ' ############ Ab hier für jede neue Version anzupassen #################################################

    Select Case Software
      Case enSoftware.enIxbeRen
        RunPatches(GetPatchesXPro, Settings.DBProps.PatchVersion, strLastPatchVersion)
      Case enSoftware.enMimevelLive
        RunPatches(GetPatchesXPro, Settings.DBProps.PatchVersion, strLastPatchVersion)
        RunPatches(GetPatchesAIF, Settings.DBProps.PatchVersionAIF, strLastPatchVersion)

      Case enSoftware.enDalmeRia
        RunPatches(GetPatchesAIF, Settings.DBProps.PatchVersionAIF, strLastPatchVersion)

      ' For any other product, no patch runs, including the DB patches below.
      Case Else
        Return

    End Select
    RunPatches(GetPatchesDB, Settings.DBProps.PatchVersionDB, strLastPatchVersion)

  End Sub

  Private Sub ExecuteOnceOnlyPatchesPreFieldMapUpdate(ByVal bIsNewDatabase As Boolean,
                                                       ByRef strLastPatchVersion As String)

    ' New databases skip these patches. An existing database with an empty stored version runs all
    ' of them, which the existence and count checks inside each patch allow.
    If Not bIsNewDatabase AndAlso Settings.DBProps IsNot Nothing Then
      RunPatches(GetPatchesPreFieldMapUpdate, Settings.DBProps.PatchVersionPreFieldMapUpdate, strLastPatchVersion)
    End If

  End Sub

  Friend Sub RunConfigManagementPatches(bAskForUpdate As Boolean)

    ' This runs only with a configuration API URL in the license and only when the last config
    ' patch is newer than the stored version.
    If GetLicenseData() IsNot Nothing AndAlso IsNotEmpty(GetLicenseData.ConfigurationApiUrl) Then
      If GetPatchesConfig.LastOrDefault.Version > Settings.DBProps.PatchVersionConfigManagement.StringValue Then

        ' With bAskForUpdate set, a dialog result of 2000 skips the update. Without it, the
        ' patches run unasked.
        If Not bAskForUpdate OrElse ShowInfo(Nothing, _T("Update des Konfigurationsmanagements", Nothing), _T("Soll die Logik im Konfigurationsmanagement aktualisiert werden?", Nothing), _T("Die Aktualisierung kann später auch manuell über das Konfigurationsmanagement durchgeführt werden.", Nothing),
                            Nothing, {_T("Ja", Nothing), _T("Nein", Nothing)}, TaskDialog.TaskDialogIcon.Information, False, -1, -1) <> 2000 Then

          Dim strLastPatchVersion As String = ""
          Try
            Using oDataEngine As clDataEngine = DataEngineFactory("ConfigManagementPatches")
              Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigManagementPatche")
                ImportGitHashes(odbDataBlock, StartupProgress, False)
              End Using
            End Using
            ' Muss erste Patch sein, da die die alten GIT_Hashes den Timestamp - Hash haben, welche die liecht anzupassen sind.

            RunPatches(GetPatchesConfig(), Settings.DBProps.PatchVersionConfigManagement, strLastPatchVersion)
          Catch ex As Exception
            Dim strSQL As String = Nothing
            ' The last command text is added to the message to show which statement failed. The
            ' error becomes a startup warning and is not rethrown, so startup goes on.
            strSQL = DataEngine?.ExecLayer?.moCommand?.CommandText

            Dim strError As String = _TF("Fehler bei Datenbanküberprüfung" & vbCrLf & "(Patch (Konfigurationsmanagament-Patch) {0})({1})",
                                         strLastPatchVersion, If(IsNotEmpty(strSQL), vbCrLf & "Last SQL Statement:" & vbCrLf & "---" & vbCrLf & strSQL & vbCrLf & "---", ""))
            StartUpInfo.AddStartUpWarning("DBPatches", strError)
            ShowError(ex, strError, False)
          End Try

        End If

      End If
    End If

  End Sub


  ''' <summary>
  ''' Patches run in list order. Versions are compared as plain strings, so each part must keep a
  ''' fixed width, e.g. "1.29.0009" &gt; "1.29.0008". A width change such as "1.29.10" would sort
  ''' below "1.29.9".
  ''' </summary>
  Private Sub RunPatches(oPatches As clPatchList,
                         ByRef oDBProp As clDBProperties.clDBPropertyString,
                         ByRef strLastPatchVersion As String)

    ' The start version is read once. Every patch above it runs, even if an earlier patch in this
    ' call raised the stored value past it.
    Dim strCurrentDBVersion As String = oDBProp.StringValue

    For Each oPatch As clPatchList.clPatch In oPatches

      If oPatch.Version > strCurrentDBVersion Then
        ' This is set before Apply, so when a patch throws, the caller's message names the failing
        ' version.
        strLastPatchVersion = oPatch.Version
        oPatch.Apply(ExecLayer)

        ' This is written only after Apply succeeds, so a failed patch is not recorded and runs
        ' again on the next start. The stored version only ever moves up.
        If oPatch.Version > oDBProp.StringValue Then oDBProp.StringValue = oPatch.Version
      End If

    Next

  End Sub

End Class
