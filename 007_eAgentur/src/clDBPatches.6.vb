' Builds ordered lists of database upgrade steps for three tracks: configuration management,
' pre-field-map and general DB. It then runs them against version strings stored in
' Settings.DBProps. RunPatches walks a list and applies every entry whose version string sorts
' after the stored value, raising that value as each entry completes. Through a ByRef string it
' also reports which version is running, and callers put that into their error text.
' ExecuteOnceOnlyPatches seeds or corrects the stored versions and picks the lists to run for the
' current Software value. The pre-field-map runner and RunConfigManagementPatches drive their own
' lists separately, and EncryptAllPasswords is a standalone helper that rewrites password columns
' through EncryptPassword.
Imports System.Runtime.InteropServices
Imports eAgentur.Net.Tools


Partial Public Class clDBPatches

  ''' <summary>
  ''' Each config step creates its own data engine and a data block with a fresh clCache, both named
  ''' after the step's version, and Using disposes them even when the step throws. No engine or
  ''' cache is shared between steps. Entries must be added in ascending string order, so a new one
  ''' has to sort after "1.29.0009". The last entry's version is what a new database is stamped with
  ''' and what RunConfigManagementPatches compares against to decide whether an update is pending.
  ''' </summary>
  Private Function GetPatchesConfig() As clPatchList
    Dim oPatches As clPatchList = New clPatchList()

    oPatches.AddPatch("1.24.0001",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.24.0001")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.24.0001")
            ' Every step in this list calls its worker with the data block and Nothing as the
            ' second argument; the worker does the actual change.
            AddDescToGlobalCMSFileNames(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    oPatches.AddPatch("1.24.0002",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.24.0002")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.24.0002")
            RemoveTransferRulesFromFondsValueTypes(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    oPatches.AddPatch("1.24.0003",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.24.0003")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.24.0003")
            RemoveSettingForceNewAppStyle(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    oPatches.AddPatch("1.26.0004",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.26.0004")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.26.0004")
            RemoveSettingUseNewAppStyle(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    oPatches.AddPatch("1.28.0005",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.28.0005")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.28.0005")
            RemoveMandatorCarer(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    oPatches.AddPatch("1.29.0006",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.29.0006")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.29.0006")
            ChangeProcessstepTranslationkey(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    oPatches.AddPatch("1.29.0007",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.29.0007")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.29.0007")
            ChangeProductConfigurationDocumentTranslationkey(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    oPatches.AddPatch("1.29.0008",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.29.0008")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.29.0008")
            MoveProductAccountingDataToAccountingPath(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    oPatches.AddPatch("1.29.0009",
      Sub()
        Using oDataEngine As clDataEngine = DataEngineFactory("ConfigPatch_1.29.0009")
          Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigPatch_1.29.0009")
            RenameCommonTablesToTabellenInBatchJobParameters(odbDataBlock, Nothing)
          End Using
        End Using
      End Sub)

    Return oPatches
  End Function

  ''' <summary>
  ''' These steps work through DataEngine and ExecLayer directly rather than through a data block.
  ''' Their drop and delete calls sit inside Try blocks that log and swallow exceptions, so a
  ''' failure there still lets RunPatches record the version and move on. Two steps also prune
  ''' mdGlobals.TableMap and FieldMap in memory, so those maps match the field map rows deleted from
  ''' the database.
  ''' </summary>
  Private Function GetPatchesPreFieldMapUpdate() As clPatchList
    Dim oPatches As clPatchList = New clPatchList()

    oPatches.AddPatch("1.27.0001",
      Sub()
        ' Runs only on SQL Server and only when the table exists. Otherwise the step does nothing,
        ' yet RunPatches still records its version.
        If DataEngine.CheckSQLObjectExists("Asset_IA_ImmoAsset") AndAlso DBLayer.SQLServer Then
          Dim lColIDCount As Integer = DataEngine.GetIntFromQuery("Select COUNT(IA_ID) FROM dbo.Asset_IA_ImmoAsset", False, Nothing)
          ' The table is dropped only while it holds no rows. With any row present, the else
          ' branch logs a German notice saying the table could not be dropped and recreated
          ' because records were still there.
          If lColIDCount = 0 Then
            Try
              ' Field map rows and in-memory entries are removed only when the DROP reports IsOk.
              ' A failed drop therefore leaves the table and its mapping consistent with each
              ' other.
              If ExecLayer.Execute("DROP TABLE dbo.Asset_IA_ImmoAsset", False, -1, True).IsOk Then
                ExecLayer.Execute("DELETE FROM " & FieldmapTable.SQLTableName & " WHERE FL_TableID = 'L0'", True, -1, True)
                mdGlobals.TableMap.Remove("L0")
                ' ToArray copies the matching keys first, because removing entries from a
                ' dictionary while enumerating its Keys throws InvalidOperationException. Every
                ' key beginning with "L0" is removed, matching the rows deleted above by
                ' FL_TableID.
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
      End Sub)

    oPatches.AddPatch("1.27.0002",
      Sub()
        ' The two columns are handled in separate Try blocks, so a failure while removing the
        ' first one does not stop the second.
        If DataEngine.CheckSQLObjectExists("Asset_IY_LeaseRateType") AndAlso DBLayer.SQLServer Then
          Try
            ' The column is dropped only if it still exists and exactly one field map row
            ' describes it with this ID, type 3 and name. A count of 0 or 2 leaves everything
            ' unchanged.
            If DataEngine.CheckFieldExist("Asset_IY_LeaseRateType", "IY_BaseRate", Nothing) AndAlso DataEngine.GetIntFromQuery("SELECT COUNT(FL_FieldID) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3802' AND FL_FieldType = 3 AND FL_FieldName = 'IY_BaseRate'", False, Nothing) = 1 Then
              ' SQL Server refuses to drop a column that a default constraint is bound to. This
              ' batch therefore looks up the constraint's generated name through the catalog views
              ' and drops it with dynamic SQL. If the column has no default, the variable stays
              ' NULL, the EXISTS test matches nothing and the batch makes no change.
              ExecLayer.Execute("DECLARE @constraintName NVARCHAR(MAX)
																	SELECT TOP 1 @constraintName = obj.name FROM sys.objects obj INNER JOIN sys.default_constraints dc ON dc.object_id = obj.object_id INNER JOIN sys.TABLES tab ON tab.object_id = obj.parent_object_id INNER JOIN sys.COLUMNS col ON col.object_id = tab.object_id AND dc.parent_column_id = col.column_id WHERE col.name = 'IY_BaseRate' AND tab.name = 'Asset_IY_LeaseRateType'
																	IF EXISTS (SELECT 1 FROM sys.objects WHERE name = @constraintName) BEGIN
																	EXEC('ALTER TABLE Asset_IY_LeaseRateType DROP CONSTRAINT ' + @constraintName);
																END", True, -1, True)
              ' This must come after the constraint drop above. If it throws, the catch skips the
              ' field map delete below; step 1.30.0003 later removes such a leftover row.
              ExecLayer.Execute("ALTER TABLE Asset_IY_LeaseRateType DROP COLUMN IY_BaseRate", True, -1, True)
              ExecLayer.Execute("DELETE FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L3802'", True, -1, True)
            End If
          Catch ex As Exception
            LogException("PreFieldMapPatch_1.27.0002", ex)
          End Try
          Try
            ' Same sequence as above, for the second column and its field ID.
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
      End Sub)

    oPatches.AddPatch("1.30.0003",
      Sub()
        Try
          ' Removes field map rows for the two IDs whether or not their columns still exist.
          ' Unlike 1.27.0002 it has no SQL Server check, no column check and no type filter, and
          ' any count above zero triggers the delete.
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
      End Sub)

    oPatches.AddPatch("1.31.0004",
       Sub()
         ' Same pattern as step 1.27.0001, applied to another table and the V4 table ID, with one
         ' extra guard.
         If DataEngine.CheckSQLObjectExists("Receipt_FT_PaymentTerms") AndAlso DBLayer.SQLServer Then
           ' Both tests must pass: the table is empty, and exactly one field map row has ID V4800
           ' with that field name. If either fails, the else branch logs the German notice about
           ' remaining records. This happens even for an empty table whose field map row does not
           ' match.
           If DataEngine.GetIntFromQuery("SELECT COUNT(FT_ID) FROM dbo.Receipt_FT_PaymentTerms", False, Nothing) = 0 AndAlso
              DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM Config_FL_Fieldmap WHERE FL_FieldID = N'V4800' AND FL_FieldName = 'FT_Decription'", False, Nothing) = 1 Then
             Try
               If ExecLayer.Execute("DROP TABLE dbo.Receipt_FT_PaymentTerms", False, -1, True).IsOk Then
                 ExecLayer.Execute("DELETE FROM " & FieldmapTable.SQLTableName & " WHERE FL_TableID = 'V4'", True, -1, True)
                 mdGlobals.TableMap.Remove("V4")
                 ' The keys are copied to an array before removal, for the same reason as in step
                 ' 1.27.0001.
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
       End Sub)

    Return oPatches
  End Function

  ''' <summary>
  ''' The DB patches of the methods Patch_1_xx_nnnn, in version order. Where a patch is written
  ''' in two methods, both run under its version.
  ''' </summary>
  Private Function GetPatchesDB() As clPatchList
    ' Entries are kept in ascending string order so that the stored version rises step by step. A
    ' suffix sorts after its bare version but before the next number: "1.25.0222_02" >
    ' "1.25.0222", yet "1.25.0222_02" < "1.25.0223".
    Dim oPatches As clPatchList = New clPatchList()

    oPatches.AddPatch("1.00.0009", AddressOf Patch_1_00_0009)
    oPatches.AddPatch("1.01.0023", AddressOf _Patch_1_01_0023, AddressOf _Patch_1_01_0023_Check)
    oPatches.AddPatch("1.01.0032", AddressOf _Patch_1_01_0032)
    oPatches.AddPatch("1.01.0037", AddressOf _Patch_1_01_0037)
    oPatches.AddPatch("1.01.0042", AddressOf _Patch_1_01_0042)
    oPatches.AddPatch("1.01.0045", AddressOf _Patch_1_01_0045)
    oPatches.AddPatch("1.01.0058", AddressOf _Patch_1_01_0058)
    oPatches.AddPatch("1.01.0060", AddressOf _Patch_1_01_0060)
    oPatches.AddPatch("1.01.0069", AddressOf _Patch_1_01_0069)
    oPatches.AddPatch("1.01.0074", AddressOf _Patch_1_01_0074)
    oPatches.AddPatch("1.01.0093", AddressOf _Patch_1_01_0093)
    oPatches.AddPatch("1.01.0098", AddressOf _Patch_1_01_0098)
    oPatches.AddPatch("1.01.0121", AddressOf _Patch_1_01_0121)
    oPatches.AddPatch("1.01.0122", AddressOf _Patch_1_01_0122)
    oPatches.AddPatch("1.01.0132", AddressOf _Patch_1_01_0132)
    oPatches.AddPatch("1.01.0133", AddressOf _Patch_1_01_0133)
    oPatches.AddPatch("1.01.0134", AddressOf _Patch_1_01_0134)
    oPatches.AddPatch("1.01.0135", AddressOf _Patch_1_01_0135)
    oPatches.AddPatch("1.01.0150", AddressOf _Patch_1_01_0150)
    oPatches.AddPatch("1.01.0185", AddressOf _Patch_1_01_0185)
    oPatches.AddPatch("1.01.0247", AddressOf _Patch_1_01_0247)
    oPatches.AddPatch("1.01.0250", AddressOf _Patch_1_01_0250)
    oPatches.AddPatch("1.01.0252", AddressOf _Patch_1_01_0252)
    oPatches.AddPatch("1.01.0256", AddressOf _Patch_1_01_0256)
    oPatches.AddPatch("1.01.0257", AddressOf _Patch_1_01_0257)
    oPatches.AddPatch("1.01.0268", AddressOf _Patch_1_01_0268)
    oPatches.AddPatch("1.01.0270", AddressOf _Patch_1_01_0270)
    oPatches.AddPatch("1.01.0280", AddressOf _Patch_1_01_0280)
    oPatches.AddPatch("1.01.0284", AddressOf _Patch_1_01_0284)
    oPatches.AddPatch("1.01.0285", AddressOf _Patch_1_01_0285)
    oPatches.AddPatch("1.01.0287", AddressOf _Patch_1_01_0287)
    oPatches.AddPatch("1.01.0291", AddressOf _Patch_1_01_0291)
    ' The lambda calls both methods in this order within one Apply. If the first throws, the
    ' second never runs and RunPatches does not advance the stored version, so both are attempted
    ' again on the next start.
    oPatches.AddPatch("1.01.0293", Sub()
                              _Patch_1_01_0293()
                              _Patch_1_01_0293_Fields()
                            End Sub)
    oPatches.AddPatch("1.01.0296", AddressOf _Patch_1_01_0296)
    oPatches.AddPatch("1.01.0322", AddressOf _Patch_1_01_0322)
    oPatches.AddPatch("1.01.0325", AddressOf _Patch_1_01_0325)
    oPatches.AddPatch("1.01.0330", AddressOf _Patch_1_01_0330)
    oPatches.AddPatch("1.01.0334", AddressOf _Patch_1_01_0334)
    oPatches.AddPatch("1.02.0025_02", AddressOf Patch_1_02_0025_2)
    oPatches.AddPatch("1.03.0034", AddressOf Patch_1_03_0034)
    oPatches.AddPatch("1.06.0040_01", AddressOf Patch_1_06_0040_01)
    oPatches.AddPatch("1.19.0120", AddressOf Patch_1_19_120)
    oPatches.AddPatch("1.19.0121", AddressOf Patch_1_19_121)
    oPatches.AddPatch("1.19.0122", AddressOf Patch_1_19_122)
    oPatches.AddPatch("1.19.0123", AddressOf Patch_1_19_123)
    oPatches.AddPatch("1.19.0124", AddressOf Patch_1_19_124)
    oPatches.AddPatch("1.19.0125", AddressOf Patch_1_19_125)
    oPatches.AddPatch("1.19.0126", AddressOf Patch_1_19_126)
    oPatches.AddPatch("1.19.0127", AddressOf Patch_1_19_127)
    oPatches.AddPatch("1.19.0128", AddressOf Patch_1_19_128)
    oPatches.AddPatch("1.19.0129", AddressOf Patch_1_19_129)
    oPatches.AddPatch("1.19.0130", AddressOf Patch_1_19_130)
    oPatches.AddPatch("1.19.0131", AddressOf Patch_1_19_131)
    oPatches.AddPatch("1.19.0132", AddressOf Patch_1_19_132)
    oPatches.AddPatch("1.19.0133", AddressOf Patch_1_19_133)
    oPatches.AddPatch("1.19.0134", AddressOf Patch_1_19_134)
    oPatches.AddPatch("1.19.0135", AddressOf Patch_1_19_135)
    oPatches.AddPatch("1.19.0136", AddressOf Patch_1_19_136)
    oPatches.AddPatch("1.19.0137", AddressOf Patch_1_19_137)
    oPatches.AddPatch("1.19.0138", AddressOf Patch_1_19_138)
    oPatches.AddPatch("1.19.0141", AddressOf Patch_1_19_141)
    oPatches.AddPatch("1.19.0142", AddressOf Patch_1_19_142)
    oPatches.AddPatch("1.19.0143", AddressOf Patch_1_19_143)
    oPatches.AddPatch("1.19.0144", AddressOf Patch_1_19_144)
    oPatches.AddPatch("1.19.0145", AddressOf Patch_1_19_145)
    oPatches.AddPatch("1.20.0148", AddressOf Patch_1_20_148)
    oPatches.AddPatch("1.20.0149", AddressOf Patch_1_20_149)
    oPatches.AddPatch("1.20.0150", AddressOf Patch_1_20_150)
    oPatches.AddPatch("1.20.0151", AddressOf Patch_1_20_151)
    oPatches.AddPatch("1.20.0152", AddressOf Patch_1_20_152)
    oPatches.AddPatch("1.20.0153", AddressOf Patch_1_20_153)
    oPatches.AddPatch("1.21.0159", AddressOf Patch_1_21_159)
    oPatches.AddPatch("1.21.0160", AddressOf Patch_1_21_160)
    oPatches.AddPatch("1.22.0168", AddressOf Patch_1_22_168)
    oPatches.AddPatch("1.22.0169", AddressOf Patch_1_22_169)
    oPatches.AddPatch("1.22.0170", AddressOf Patch_1_22_170)
    oPatches.AddPatch("1.22.0171", AddressOf Patch_1_22_171)
    oPatches.AddPatch("1.22.0172", AddressOf Patch_1_22_172)
    oPatches.AddPatch("1.22.0173", AddressOf Patch_1_22_173)
    oPatches.AddPatch("1.22.0174", AddressOf Patch_1_22_174)
    oPatches.AddPatch("1.22.0175", AddressOf Patch_1_22_175)
    oPatches.AddPatch("1.22.0176", AddressOf Patch_1_22_176)
    oPatches.AddPatch("1.22.0177", AddressOf Patch_1_22_177)
    oPatches.AddPatch("1.22.0178", AddressOf Patch_1_22_178)
    oPatches.AddPatch("1.22.0179", AddressOf Patch_1_22_179)
    oPatches.AddPatch("1.22.0180", AddressOf Patch_1_22_180)
    oPatches.AddPatch("1.22.0181", AddressOf Patch_1_22_181)
    oPatches.AddPatch("1.22.0182", AddressOf Patch_1_22_182)
    oPatches.AddPatch("1.22.0183", AddressOf Patch_1_22_183)
    oPatches.AddPatch("1.22.0184", AddressOf Patch_1_22_184)
    oPatches.AddPatch("1.22.0185", AddressOf Patch_1_22_185)
    oPatches.AddPatch("1.23.0186", AddressOf Patch_1_23_186)
    oPatches.AddPatch("1.23.0187", AddressOf Patch_1_23_187)
    oPatches.AddPatch("1.23.0188", AddressOf Patch_1_23_0188)
    oPatches.AddPatch("1.23.0189", AddressOf Patch_1_23_189)
    oPatches.AddPatch("1.23.0194", AddressOf Patch_1_23_0194)
    oPatches.AddPatch("1.23.0196", AddressOf Patch_1_23_0196)
    oPatches.AddPatch("1.24.0208", AddressOf Patch_1_24_0208)
    oPatches.AddPatch("1.24.0245", AddressOf Patch_1_24_02450)
    oPatches.AddPatch("1.24.0251", AddressOf Patch_1_24_0251)
    oPatches.AddPatch("1.25.0212", AddressOf Patch_1_25_0212)
    oPatches.AddPatch("1.25.0213", AddressOf Patch_1_25_0213)
    oPatches.AddPatch("1.25.0214", AddressOf Patch_1_25_0214)
    oPatches.AddPatch("1.25.0216", AddressOf Patch_1_25_0216)
    oPatches.AddPatch("1.25.0222", AddressOf Patch_1_25_0222)
    oPatches.AddPatch("1.25.0222_02", AddressOf Patch_1_25_0222_02)
    oPatches.AddPatch("1.25.0223", AddressOf Patch_1_25_0223)
    oPatches.AddPatch("1.25.0224", AddressOf Patch_1_25_0224)
    oPatches.AddPatch("1.25.0225", AddressOf Patch_1_25_0225)
    oPatches.AddPatch("1.25.0228", AddressOf Patch_1_25_0228)
    oPatches.AddPatch("1.25.0233", AddressOf Patch_1_25_0233)
    oPatches.AddPatch("1.25.0234", AddressOf Patch_1_25_0234)
    oPatches.AddPatch("1.25.0234_02", AddressOf Patch_1_25_0234_02)
    oPatches.AddPatch("1.25.0240", AddressOf Patch_1_25_0240)
    oPatches.AddPatch("1.25.0241", AddressOf Patch_1_25_0241)
    oPatches.AddPatch("1.25.0257", AddressOf Patch_1_25_0257)
    oPatches.AddPatch("1.25.0258", AddressOf Patch_1_25_0258)
    oPatches.AddPatch("1.25.0259", AddressOf Patch_1_25_0259)
    oPatches.AddPatch("1.25.0261", AddressOf Patch_1_25_0261)
    oPatches.AddPatch("1.25.0266", AddressOf Patch_1_25_0266)
    oPatches.AddPatch("1.25.0271", AddressOf Patch_1_25_0271)
    oPatches.AddPatch("1.25.0271_02", AddressOf Patch_1_25_0271_02)
    oPatches.AddPatch("1.25.0271_03", AddressOf Patch_1_25_0271_03)
    oPatches.AddPatch("1.25.0273", AddressOf Patch_1_25_0273)
    oPatches.AddPatch("1.25.0275", AddressOf Patch_1_25_0275)
    oPatches.AddPatch("1.25.0276", AddressOf Patch_1_25_0276)
    oPatches.AddPatch("1.26.0229", AddressOf Patch_1_26_0229)
    oPatches.AddPatch("1.26.0244", AddressOf Patch_1_26_0244)
    oPatches.AddPatch("1.26.0249", AddressOf Patch_1_26_0249)
    oPatches.AddPatch("1.26.0250", AddressOf Patch_1_26_0250)
    oPatches.AddPatch("1.26.0251", AddressOf Patch_1_26_0251)
    oPatches.AddPatch("1.26.0252", AddressOf Patch_1_26_0252)
    oPatches.AddPatch("1.26.0254", AddressOf Patch_1_26_0254)
    oPatches.AddPatch("1.26.0255", AddressOf Patch_1_26_0255)
    oPatches.AddPatch("1.26.0257", AddressOf Patch_1_26_0257)
    oPatches.AddPatch("1.26.0258", AddressOf Patch_1_26_0258)
    oPatches.AddPatch("1.26.0259", AddressOf Patch_1_26_0259)
    oPatches.AddPatch("1.26.0260", AddressOf Patch_1_26_0260)
    oPatches.AddPatch("1.26.0261", AddressOf Patch_1_26_0261)
    oPatches.AddPatch("1.26.0262", AddressOf Patch_1_26_0262)
    oPatches.AddPatch("1.26.0265", AddressOf Patch_1_26_0265)
    oPatches.AddPatch("1.26.0268", AddressOf Patch_1_26_0268)
    oPatches.AddPatch("1.26.0268_02", AddressOf Patch_1_26_0268_02)
    oPatches.AddPatch("1.26.0270", AddressOf Patch_1_26_0270)
    oPatches.AddPatch("1.26.0274", AddressOf Patch_1_26_0274)
    oPatches.AddPatch("1.26.0279", AddressOf Patch_1_26_0279)
    oPatches.AddPatch("1.26.0280", AddressOf Patch_1_26_0280)
    oPatches.AddPatch("1.26.0281", AddressOf Patch_1_26_0281, AddressOf DBPatch_1_26_0281_NeedsPatch)
    oPatches.AddPatch("1.26.0283", AddressOf Patch_1_26_0283)
    oPatches.AddPatch("1.26.0284", AddressOf Patch_1_26_0284)
    oPatches.AddPatch("1.26.0287", AddressOf Patch_1_26_0287)
    oPatches.AddPatch("1.26.0288", AddressOf Patch_1_26_0288)
    oPatches.AddPatch("1.26.0290", AddressOf Patch_1_26_0290_SMTP_SETTINGS)
    oPatches.AddPatch("1.26.0292", AddressOf Patch_1_26_0292)
    oPatches.AddPatch("1.26.0293", AddressOf Patch_1_26_0293)
    oPatches.AddPatch("1.26.0295", AddressOf Patch1_26_0295)
    oPatches.AddPatch("1.27.0273", AddressOf Patch_1_27_0273)
    oPatches.AddPatch("1.27.0278", AddressOf Patch_1_27_0278)
    oPatches.AddPatch("1.27.0280", AddressOf Patch_1_27_0280)
    oPatches.AddPatch("1.27.0285", AddressOf Patch_1_27_0285)
    oPatches.AddPatch("1.27.0290", AddressOf Patch_1_27_0290)
    oPatches.AddPatch("1.28.0297", AddressOf Patch_1_28_0297)
    oPatches.AddPatch("1.28.0311", AddressOf Patch_1_28_0311)
    oPatches.AddPatch("1.28.0313", AddressOf Patch_1_28_0313)
    oPatches.AddPatch("1.28.0314", AddressOf Patch_1_28_0314)
    oPatches.AddPatch("1.28.0315", AddressOf Patch_1_28_0315)
    oPatches.AddPatch("1.28.0316", AddressOf Patch_1_28_0316)
    oPatches.AddPatch("1.28.0317", AddressOf Patch_1_28_0317)
    oPatches.AddPatch("1.28.0326", AddressOf Patch_1_28_0326)
    oPatches.AddPatch("1.28.0329", AddressOf Patch_1_28_0329)
    ' Same pairing as at 1.01.0293. The second method runs only after the first returns normally.
    oPatches.AddPatch("1.29.0347", Sub()
                              Patch_1_29_0347()
                              Patch_1_29_0347_NewField_H1801()
                            End Sub)
    oPatches.AddPatch("1.29.0351", AddressOf Patch_1_29_0351)
    oPatches.AddPatch("1.29.0352", AddressOf Patch_1_29_0352)
    oPatches.AddPatch("1.29.0354", AddressOf Patch_1_29_0354)
    oPatches.AddPatch("1.29.0362", AddressOf Patch_1_29_0362)
    oPatches.AddPatch("1.29.0369", AddressOf Patch_1_29_0369)
    oPatches.AddPatch("1.29.0370", AddressOf Patch_1_29_0370)
    oPatches.AddPatch("1.29.0373", AddressOf Patch_1_29_0373)
    oPatches.AddPatch("1.29.0410", AddressOf Patch_1_29_0410)
    oPatches.AddPatch("1.29.0411", AddressOf Patch_1_29_0411)
    oPatches.AddPatch("1.29.0412", AddressOf Patch_1_29_0412)
    ' Same pairing again: the workflow method runs second, and the version is recorded only after
    ' both have finished.
    oPatches.AddPatch("1.29.0413", Sub()
                              Patch_1_29_0413()
                              Patch_1_29_0413_Workflow()
                            End Sub)
    oPatches.AddPatch("1.29.0414", AddressOf Patch_1_29_0414)
    oPatches.AddPatch("1.29.0419", AddressOf Patch_1_29_0419)
    oPatches.AddPatch("1.29.0420", AddressOf Patch_1_29_0420)
    oPatches.AddPatch("1.29.0421", AddressOf Patch_1_29_0421)
    oPatches.AddPatch("1.29.0422", AddressOf Patch_1_29_0422)
    oPatches.AddPatch("1.29.0423", AddressOf Patch_1_29_0423)
    oPatches.AddPatch("1.29.0425", AddressOf Patch_1_29_0425)
    oPatches.AddPatch("1.29.0426", AddressOf Patch_1_29_0426)
    oPatches.AddPatch("1.29.0427", AddressOf Patch_1_29_0427)
    oPatches.AddPatch("1.29.0429", AddressOf Patch_1_29_0429)
    oPatches.AddPatch("1.29.0431", AddressOf Patch_1_29_0431)
    oPatches.AddPatch("1.29.0432", AddressOf Patch_1_29_0432)
    oPatches.AddPatch("1.29.0438", AddressOf Patch_1_29_0438)
    oPatches.AddPatch("1.29.0440", AddressOf Patch_1_29_0440)
    oPatches.AddPatch("1.29.0443", AddressOf Patch_1_29_0443)
    oPatches.AddPatch("1.29.0444", AddressOf Patch_1_29_0444)
    oPatches.AddPatch("1.29.0445", AddressOf Patch_1_29_0445)
    oPatches.AddPatch("1.29.0446", AddressOf Patch_1_29_0446)
    oPatches.AddPatch("1.29.0447", AddressOf Patch_1_29_0447)
    oPatches.AddPatch("1.29.0450", AddressOf Patch_1_29_0450)
    oPatches.AddPatch("1.29.0452", AddressOf Patch_1_29_0452)
    oPatches.AddPatch("1.29.0454", AddressOf Patch_1_29_0454)
    oPatches.AddPatch("1.29.0456", AddressOf Patch_1_29_0456)
    oPatches.AddPatch("1.29.0460", AddressOf Patch_1_29_0460)
    oPatches.AddPatch("1.29.0463", AddressOf Patch_1_29_0463)
    oPatches.AddPatch("1.29.0465", AddressOf Patch_1_29_0465)
    oPatches.AddPatch("1.29.0466", AddressOf Patch_1_29_0466)
    oPatches.AddPatch("1.29.0469", AddressOf Patch_1_29_0469)
    oPatches.AddPatch("1.29.0470", AddressOf Patch_1_29_0470)
    oPatches.AddPatch("1.29.0472", AddressOf Patch_1_29_0472)
    oPatches.AddPatch("1.30.0375", AddressOf Patch_1_30_0375)
    oPatches.AddPatch("1.30.0488", AddressOf Patch_frontdeskapiversionsuser_1_30_488)
    oPatches.AddPatch("1.30.0498", AddressOf Patch_AddLookup_Legitimation_1_30_0498)
    oPatches.AddPatch("1.30.0553", AddressOf Patch_OptionalRename_1_30_0553)
    oPatches.AddPatch("1.30.0555", AddressOf Patch_FixTypo_1_30_0555)
    oPatches.AddPatch("1.30.0557", AddressOf Patch_XOnlineAPICustomReports_1_30_0557)
    oPatches.AddPatch("1.30.0558", AddressOf Patch_ServiceArgentinaOptions_1_30_0558)
    oPatches.AddPatch("1.30.0562", AddressOf Patch_StatusVorgang_1_30_0562)
    oPatches.AddPatch("1.30.0563", AddressOf Patch_GebProuft_Lookup_1_30_0563)
    oPatches.AddPatch("1.30.0565", AddressOf Patch_BlacklistCleaner_1_30_0565)
    oPatches.AddPatch("1.30.0586", AddressOf Patch_BankCredentialsLookupLists_1_30_0586)
    ' Despite their names, the PatchAnytime entries are filtered by version in RunPatches like
    ' every other entry. They run only while their version sorts above the stored DB version.
    oPatches.AddPatch("1.31.0537", AddressOf PatchAnytime_1_31_0537)
    oPatches.AddPatch("1.31.0538", AddressOf PatchAnytime_1_31_0538)
    oPatches.AddPatch("1.31.0577", AddressOf Patch_DMSTypLookupLists_1_31_0577)
    oPatches.AddPatch("1.31.0581", AddressOf Patch_DownloadBankReceiptsLookupLists_1_31_0581)
    oPatches.AddPatch("1.31.0583", AddressOf Patch_MeldungsEmpfaengerBaFin_1_31_0583)
    oPatches.AddPatch("1.31.0584", AddressOf Patch_Fonds_MD_FeederFundEinlagezahl_1_31_0584)
    oPatches.AddPatch("1.31.0587", AddressOf Patch_Immo_Status_1_31_0587)
    oPatches.AddPatch("1.31.0589", AddressOf Patch_Immo_LeaseratetypeCategory_1_31_0589)
    oPatches.AddPatch("1.31.0590", AddressOf Patch_InvvGroupLookups_1_31_0590)
    oPatches.AddPatch("1.31.0593", AddressOf Patch_AddLookupsListForCapExEvaluation_1_31_0593)
    oPatches.AddPatch("1.31.0595", AddressOf Patch_Immo_Equipment_1_31_0595)
    oPatches.AddPatch("1.31.0596", AddressOf Patch_Immo_StakeholderType_1_31_0596)
    oPatches.AddPatch("1.31.0605", AddressOf Patch_Immo_TenderStatus_1_31_0605)
    oPatches.AddPatch("1.31.0606", AddressOf Patch_Immo_TransactionStatus_1_31_0606)
    oPatches.AddPatch("1.32.0560", AddressOf Patch_1_32_0560)
    oPatches.AddPatch("1.32.0561", AddressOf Patch_1_32_0561)
    oPatches.AddPatch("1.32.0562", AddressOf Patch_1_32_0562)
    oPatches.AddPatch("1.32.0564", AddressOf Patch_1_32_0564)
    oPatches.AddPatch("1.32.0565", AddressOf Patch_1_32_0565)
    oPatches.AddPatch("1.32.0633", AddressOf PatchAnytime_1_32_0633)
    oPatches.AddPatch("1.33.0257", AddressOf Patch_1_33_0257)
    oPatches.AddPatch("1.35.0753", AddressOf PatchAnytime_1_35_0753)
    oPatches.AddPatch("1.36.0841", AddressOf PatchAnytime_1_36_0841)
    oPatches.AddPatch("1.36.0845", AddressOf PatchAnytime_1_36_0845)
    oPatches.AddPatch("1.36.0853", AddressOf PatchAnytime_1_36_0853)
    oPatches.AddPatch("1.36.0856", AddressOf PatchAnytime_1_36_0856)
    oPatches.AddPatch("1.36.0857", AddressOf PatchAnytime_1_36_0857)
    oPatches.AddPatch("1.36.0859", AddressOf PatchAnytime_1_36_0859)
    oPatches.AddPatch("1.36.0867", AddressOf PatchAnytime_1_36_0867)
    oPatches.AddPatch("1.36.0871", AddressOf PatchAnytime_1_36_0871)
    oPatches.AddPatch("1.36.0873", AddressOf PatchAnytime_1_36_0873)
    oPatches.AddPatch("1.36.0877", AddressOf PatchAnytime_1_36_0877)
    oPatches.AddPatch("1.36.0882", AddressOf PatchAnytime_1_36_0882)
    oPatches.AddPatch("1.36.0883", AddressOf PatchAnytime_1_36_0883)
    oPatches.AddPatch("1.36.0893", AddressOf PatchAnytime_1_36_0893)
    oPatches.AddPatch("1.36.0907", AddressOf PatchAnytime_1_36_0907)
    oPatches.AddPatch("1.36.0909", AddressOf PatchAnytime_1_36_0909)
    ' A new DB patch must be appended after this entry with a version that sorts above
    ' "1.36.0913". Otherwise RunPatches skips it on databases already at that version.
    oPatches.AddPatch("1.36.0913", AddressOf PatchAnytime_1_36_0913)

    Return oPatches
  End Function

  ''' <summary>
  ''' Because this method is Public and Shared, it takes the data engine as a parameter instead of
  ''' using the instance's. For each listed field ID present in the global field map, it selects
  ''' rows whose password column is non-empty and lacks a '$BCRYPT$' or '$MD5$' prefix. It then
  ''' writes EncryptPassword's result back one row at a time. Values that carry either prefix are
  ''' never selected, so a second run leaves rows already written by a first run untouched.
  ''' </summary>
  Public Shared Sub EncryptAllPasswords(oDataEngine As clDataEngine)
    ' verschlüsselt alle noch unverschlüsselten Kennwortfelder

    Dim lCount As Integer = 0
    ' The first two characters of each ID name the table in mdGlobals.TableMap. IDs missing from
    ' the global field map are skipped without error.
    Dim strPasswordFields() = {"10802", "50802", "98809", "45805"}

    For Each strPasswordField As String In strPasswordFields

      If mdGlobals.FieldMap.ContainsKey(strPasswordField) Then

        ' For example, "50802" yields table ID "50". The key, owner and changed fields, as well as
        ' the SQL table name, all come from that table map entry.
        Dim strTableID As String = strPasswordField.Substring(0, 2)
        Dim tableMapEntry As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(strTableID)
        Dim strPasswordSQL As String = tableMapEntry.FieldMap(strPasswordField).GetSQL

        ' COALESCE turns NULL into '', so NULL and empty passwords are both excluded. In LIKE, '$'
        ' is an ordinary character and '%' matches the rest, so any value that starts with one of
        ' those literal prefixes is skipped.
        Dim strQry As String = "Select " & tableMapEntry.KeyField.GetSQL & ", " & strPasswordSQL & " FROM " & tableMapEntry.SQLTableName & " WHERE COALESCE(" & strPasswordSQL & ",'')!='' AND " & strPasswordSQL & " NOT LIKE '$BCRYPT$%' AND " & strPasswordSQL & " NOT LIKE '$MD5$%'"
        Dim oData As DataTable = oDataEngine.ExecLayer.ExecuteDataTable(strQry, Nothing, Nothing, True, -1)

        ' With zero rows the loop body never runs, so the percentage below never divides by zero.
        Dim lCountInner As Integer = oData.Rows.Count
        Dim lCounterInner As Integer = 0
        For Each DR As DataRow In oData.Rows

          ' '/' is floating division in VB, so the ratio is not truncated before N0 rounds it; a
          ' counter value of 1 against 4 rows shows 25%. The number after the slash is how many
          ' fields have been finished so far.
          StartupProgress.SubMessage = $"({IncAfter(lCounterInner, 1) / lCountInner * 100:N0}%{"/" & lCount.ToString("N0")})"

          Dim strID As String = MakeText(DR(0))
          Dim strPWD As String = EncryptPassword(MakeText(DR(1)))
          ' The WHERE clause also requires the owner field to equal Settings.UID. Rows of other
          ' owners are therefore not rewritten and will be selected again on the next run. The
          ' changed flag is set to 1 together with the new value. Only the ID, owner and password
          ' go in as parameters; table and column names are joined in from the table map.
          oDataEngine.ExecLayer.ExecuteWithParametersNoTrace("UPDATE " & tableMapEntry.SQLTableName & " SET " & tableMapEntry.ChangedField.GetSQL & "=1, " & strPasswordSQL & "=@CryptedPWD" & " WHERE " & tableMapEntry.KeyField.GetSQL & "=@ID" & " AND " & tableMapEntry.OwnerField.GetSQL & "=@Owner",
            {SqlParam("@ID", strID), SqlParam("@Owner", Settings.UID), SqlParam("@CryptedPWD", strPWD)}, True, 0)
        Next

        ' Counts finished fields, not rows, and is used only in the progress text.
        lCount += 1
      End If

    Next

  End Sub


  ''' <summary>
  ''' Brings the stored patch versions into a state RunPatches can use, then runs the lists that
  ''' apply to the current Software value. strLastPatchVersion is passed through ByRef so that a
  ''' caller catching an exception can tell which patch was running.
  ''' </summary>
  Private Sub ExecuteOnceOnlyPatches(ByVal bIsNewDatabase As Boolean,
                                     ByRef strLastPatchVersion As String)

    ' A new database is treated as fully patched. Each stored version is set to the last entry of
    ' its list, so no entry compares greater and nothing runs.
    If bIsNewDatabase Then

      Settings.DBProps.PatchVersion.StringValue = GetPatchesXPro.LastOrDefault.Version
      Settings.DBProps.PatchVersionAIF.StringValue = GetPatchesAIF.LastOrDefault.Version
      Settings.DBProps.PatchVersionDB.StringValue = GetPatchesDB.LastOrDefault.Version
      Settings.DBProps.PatchVersionConfigManagement.StringValue = GetPatchesConfig.LastOrDefault.Version

    End If

    ' An existing database with no recorded version gets the same default, so it skips every patch
    ' in that list. The config management version is not defaulted here. If it is empty,
    ' RunConfigManagementPatches later applies every config patch, because any version sorts above
    ' an empty string.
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
    ' Maps two stored values back to "1.26.0288". As strings, "1.26.2087" sorts above "1.26.0290",
    ' so without this remap the 1.26 entries after 0288 in GetPatchesDB would be skipped. After
    ' the remap they run, starting at 1.26.0290.
    If Settings.DBProps.PatchVersionDB.StringValue.IsAnyOf("1.26.2087", "1.26.2088") Then Settings.DBProps.PatchVersionDB.StringValue = "1.26.0288"

    ' ############ Ab hier für jede neue Version anzupassen #################################################

    Select Case Software
      ' For each product handled here the XPro list runs before the AIF list, and the DB list runs
      ' after both.
      Case enSoftware.enIxbeRen
        RunPatches(GetPatchesXPro, Settings.DBProps.PatchVersion, strLastPatchVersion)
      Case enSoftware.enMimevelLive
        RunPatches(GetPatchesXPro, Settings.DBProps.PatchVersion, strLastPatchVersion)
        RunPatches(GetPatchesAIF, Settings.DBProps.PatchVersionAIF, strLastPatchVersion)

      Case enSoftware.enDalmeRia
        RunPatches(GetPatchesAIF, Settings.DBProps.PatchVersionAIF, strLastPatchVersion)

      ' Any other Software value returns here, which also skips the DB list below, so its DB
      ' version is never advanced by this method.
      Case Else
        Return

    End Select
    ' All three handled products share this list, and it always runs after their product-specific
    ' lists.
    RunPatches(GetPatchesDB, Settings.DBProps.PatchVersionDB, strLastPatchVersion)

  End Sub

  ''' <summary>
  ''' These steps run only for existing databases whose properties are loaded. For a new database
  ''' nothing runs, and PatchVersionPreFieldMapUpdate is left as it is.
  ''' </summary>
  Private Sub ExecuteOnceOnlyPatchesPreFieldMapUpdate(ByVal bIsNewDatabase As Boolean,
                                                       ByRef strLastPatchVersion As String)

    If Not bIsNewDatabase AndAlso Settings.DBProps IsNot Nothing Then
      RunPatches(GetPatchesPreFieldMapUpdate, Settings.DBProps.PatchVersionPreFieldMapUpdate, strLastPatchVersion)
    End If

  End Sub

  ''' <summary>
  ''' Two conditions must hold before anything runs: the license data carries a configuration API
  ''' URL, and the last config patch version sorts above the stored one. With bAskForUpdate False,
  ''' no dialog is shown. Otherwise the update proceeds unless ShowInfo returns 2000.
  ''' </summary>
  Friend Sub RunConfigManagementPatches(bAskForUpdate As Boolean)

    If GetLicenseData() IsNot Nothing AndAlso IsNotEmpty(GetLicenseData.ConfigurationApiUrl) Then
      ' This is a string comparison: "1.29.0009" > "1.28.0005" because '9' > '8' at the fourth
      ' character. Versions need the same zero-padded width, since "1.29.9" would sort above
      ' "1.29.0010".
      If GetPatchesConfig.LastOrDefault.Version > Settings.DBProps.PatchVersionConfigManagement.StringValue Then

        If Not bAskForUpdate OrElse ShowInfo(Nothing, _T("Update des Konfigurationsmanagements", Nothing), _T("Soll die Logik im Konfigurationsmanagement aktualisiert werden?", Nothing), _T("Die Aktualisierung kann später auch manuell über das Konfigurationsmanagement durchgeführt werden.", Nothing),
                            Nothing, {_T("Ja", Nothing), _T("Nein", Nothing)}, TaskDialog.TaskDialogIcon.Information, False, -1, -1) <> 2000 Then

          ' Stays empty if the failure comes from ImportGitHashes, in which case the error text
          ' names no patch.
          Dim strLastPatchVersion As String = ""
          Try
            ' Git hashes are imported through their own short-lived data engine and data block,
            ' both disposed before RunPatches starts, as the German note below requires.
            Using oDataEngine As clDataEngine = DataEngineFactory("ConfigManagementPatches")
              Using odbDataBlock As New clDataBlock(oDataEngine, New clCache, "ConfigManagementPatche")
                ImportGitHashes(odbDataBlock, StartupProgress, False)
              End Using
            End Using
            ' Muss erste Patch sein, da die die alten GIT_Hashes den Timestamp - Hash haben, welche die liecht anzupassen sind.

            RunPatches(GetPatchesConfig(), Settings.DBProps.PatchVersionConfigManagement, strLastPatchVersion)
          Catch ex As Exception
            ' The last SQL text is read through null-conditional operators. A missing DataEngine,
            ' ExecLayer or command leaves strSQL as Nothing, and the SQL part of the message is
            ' then left out.
            Dim strSQL As String = Nothing
            strSQL = DataEngine?.ExecLayer?.moCommand?.CommandText

            ' {0} receives the version that was running. {1} receives the SQL text framed by
            ' dashes, or an empty string.
            Dim strError As String = _TF("Fehler bei Datenbanküberprüfung" & vbCrLf & "(Patch (Konfigurationsmanagament-Patch) {0})({1})",
                                         strLastPatchVersion, If(IsNotEmpty(strSQL), vbCrLf & "Last SQL Statement:" & vbCrLf & "---" & vbCrLf & strSQL & vbCrLf & "---", ""))
            ' The error is recorded as a startup warning and also shown. The exception is not
            ' rethrown, so startup continues with the config version at the last patch that
            ' completed.
            StartUpInfo.AddStartUpWarning("DBPatches", strError)
            ShowError(ex, strError, False)
          End Try

        End If

      End If
    End If

  End Sub


  ''' <summary>
  ''' Each entry is compared against the version read once at the start, not against the value this
  ''' loop updates. As long as a list is in ascending order, every pending entry runs once. The
  ''' stored property is raised only after Apply returns, so an exception leaves it at the last
  ''' completed version and the failing patch runs again next time. strLastPatchVersion is set
  ''' before Apply, so an error handler can name the patch that failed.
  ''' </summary>
  Private Sub RunPatches(oPatches As clPatchList,
                         ByRef oDBProp As clDBProperties.clDBPropertyString,
                         ByRef strLastPatchVersion As String)

    Dim strCurrentDBVersion As String = oDBProp.StringValue

    For Each oPatch As clPatchList.clPatch In oPatches

      ' With a stored value of "1.29.0008", entry "1.29.0009" runs and "1.28.0005" is skipped.
      If oPatch.Version > strCurrentDBVersion Then
        strLastPatchVersion = oPatch.Version
        oPatch.Apply(ExecLayer)

        ' Never lowers the stored version: an entry that sorts below one already applied in this
        ' run leaves the property unchanged.
        If oPatch.Version > oDBProp.StringValue Then oDBProp.StringValue = oPatch.Version
      End If

    Next

  End Sub

End Class
