' Initialises the data engine by loading the field map from Config_FL_Fieldmap into the global
' FieldMap and TableMap, optionally repairing the database, then validating counters and finishing
' setup. Init may call itself again with stronger or weaker check flags, and each call rebuilds
' both maps from scratch. When checks run, SQL columns are reconciled per table and patches, SQL
' functions, rights, indexes and address fields are applied. Option Compare Text makes the =, <>
' and > string operators below case-insensitive text comparisons, including the counter check and
' the FieldID matches.
Option Compare Text

Imports System.Collections.Generic
Imports System.Xml
Imports mimevel.common.csharp

Partial Public Class clDataEngine
    Implements IDisposable

    ''' <summary>
    ''' Initialisiert die clDataEngine und überprüft und repariert ggf. die Datenbank und Feldliste.
    ''' </summary>
    ''' <param name="bCheckDB">Falls true, wird eine Überprüfung der Datenbankintegrität vorgenommen. Die verschiedenen FieldMap und DBMetaData Tabellen werden verglichen und ggf. repariert. Außerdem werden die DBPatches ausgeführt.</param>
    ''' <param name="bForceCheckFieldMap">Erzwingt eine Überprüfung der Fieldmap. (Überprüft ob alle SQL Spalten vorhanden sind)</param>
    ''' <param name="oProgress">Füllt einen clProgressCallback mit Fortschrittsdaten. (Wird üblicherweise im Launcher angezeigt)</param>
    ''' <returns>Erfolg der Datenbankprüfung und Fieldmap.</returns>
    Public Function Init(bCheckDB As Boolean, bForceCheckFieldMap As Boolean, Optional oProgress As clProgressCallback = Nothing) As Boolean

        ' On a local customer dev database a check request first needs confirmation, unless the
        ' ForceFieldmapUpdate switch is used; the prompt names whichever switch applies, testdb
        ' winning over checkfieldmap.
        If (DBInfo.IsLocalCustomerDevDB AndAlso (bCheckDB OrElse bForceCheckFieldMap)) And Not CommandLine.SwitchUsed("ForceFieldmapUpdate") Then
            Dim nShowInfoReturn As Integer = mdTools.ShowInfo(Nothing, _T("testdb oder checkfieldmap"), _TF("Start der lokalen DEV Datenbank mit Switch ""{0}"". Soll der Switch mit allen Auswirkungen (Fieldmap Update, Ausführung von Patches, etc.) durchgeführt werden ?", If(bCheckDB, "testdb", "checkfieldmap")), , , New String() {_T("Ja"), _T("Ohne Switch"), _T("Nein")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, 2000)
            ' A result of 3000 exits the application and 2000 re-runs Init without any checks; any
            ' other result keeps the requested checks.
            If nShowInfoReturn = 3000 Then
                ExitApplication()
            End If
            If nShowInfoReturn = 2000 Then
                ' Passing False for both flags means the dev-database condition above cannot be
                ' met again, so the prompt is not repeated.
                Return Init(False, False, oProgress)
            End If
            ' Clearing the flag keeps later recursive calls from prompting and is also what
            ' UpdateFieldMap receives further down.
            DBInfo.IsLocalCustomerDevDB = False
        End If

        Dim xFieldmap As XmlDocument = mdFieldmap.GetFMEntries()

        Dim bInitOK As Boolean = True
        Dim oEntry As mdFieldmap.TableMap.Entry = mdFieldmap.FieldmapTable()

        ' lInitFM is True when the field map table's key column is missing, i.e. a database
        ' without a field map yet; it is handed to the patch routines and to the pre-field-map
        ' version update.
        Dim lInitFM As Boolean = Not CheckFieldExist(oEntry.SQLTableName, oEntry.KeyField.RealFieldName)
        ' The size warning only runs for the listed SQL Server types whose edition id is one of
        ' the two values given.
        If Me.DBInfo.DBType.IsAnyOf(enDBType.SQL_SQLSERVER, enDBType.SQL_MimevelLiveRemoteDb) AndAlso mdTypes.MakeLong(Me.ExecLayer.ExecuteScalar("SELECT SERVERPROPERTY('editionid')")).IsAnyOf(-1592396055L, 4161255391L) Then
            Dim nSize As Long = mdTypes.MakeLong(Me.ExecLayer.ExecuteScalar("SELECT (SIZE*8) / 1024 FROM sys.master_files WHERE DB_NAME(database_id) = DB_NAME() And type_desc != 'LOG'"))
            ' The limit works out to 10000 * 96 / 100 = 9600 MB; with nSize = 9700 the message
            ' shows 9700 / 100 = 97.00%.
            If nSize > (10000 * 96 / 100) Then ' use 96 percent of possible 10GB as limit
                mdTools.ShowInfo(_TF("Die Datenbank hat aktuell {0:0.00}% der maximalen Größe erreicht, da eine SQL-Server Express Lizenz verwendet wird. Es wird empfohlen auf eine andere Lizenz zu wechseln. Die aktuelle Verwendung der Software ist nicht eingeschränkt.", nSize / 100), _T("Bei Fragen melden Sie sich bitte beim mimevel-Support."))
            End If
        End If

        Try
            ' Restored to 0 in the Finally block, so every exit path, including recursive calls,
            ' resets it.
            Me.ExecLayer.CommandTimeout = 200
            ' Both maps are replaced and seeded with the field map table's own entry, so that
            ' table is known before any rows are read.
            mdGlobals.FieldMap = New mdFieldmap.FieldMap
            mdGlobals.TableMap = New mdFieldmap.TableMap
            FieldMap.AddEntries(oEntry.FieldMap.Values)
            TableMap.Add(oEntry.TableID, oEntry)

            If mdTools.IsDebugFlagTrue("SKIP_CHECKDB") = False Then
                ' A failing pre-field-map patch stops Init with False before any field is loaded.
                If Not clDBPatches.CheckDBPreFieldMapUpdate(Me, lInitFM) Then Return False
                If bCheckDB Then
                    Try
                        CheckBasicSystem(xFieldmap, bForceCheckFieldMap, oProgress)

                    Catch ex As Exception
                        ShowError(ex, _T("Fehler beim initialisieren der Datenbank (CheckBasicSystem)"))
                        Return False
                    End Try
                End If
            End If

            Dim oReader As System.Data.Common.DbDataReader

            ' With SequentialAccess the columns must be read strictly left to right, which is why
            ' n only ever moves forward and the reads below follow the SELECT order.
            oReader = ExecLayer.ExecuteDataReader("SELECT FL_TableName, FL_TableID, FL_FieldID, FL_FieldType, FL_Format, FL_FriendlyName, FL_FieldName, FL_Parameters, FL_Group, FL_ModifiedBy, FL_ReplicationDate, FL_Deprecated FROM Config_FL_Fieldmap ORDER BY FL_FieldID", Nothing, Nothing, False, True, -1, CommandBehavior.SequentialAccess)
            ' A reader of Nothing is taken as a missing or outdated field list; on confirmation
            ' the collation is repaired and Init is run again with checking on.
            If oReader Is Nothing Then
                If mdTools.ShowInfo(Nothing, _T("Datenbank"), _TF("Die gewählte Datenbank ({0}) enthält keine oder eine veraltete Feldliste. Möchten Sie diese aktualisieren?", DBInfo.Database), , , {_T("aktualisieren"), _T("nicht aktualisieren")}) = 1000 Then
                    Me.ExecLayer.GetDBFunctions.CheckAndTryFixDataBaseCollation(DBInfo.Database)
                    Return Init(True, oProgress)
                Else
                    Return False
                End If
            End If

            If oProgress IsNot Nothing Then oProgress.SetProgress(25, _T("Prüfe Feldliste"))

            Dim sInitErrors = ""
            While oReader.Read
                Dim oFEntry As New mdFieldmap.FieldMap.Entry

                Dim n As Integer
                n = 0
                Dim sTableID = MakeText(oReader(n)) : n += 1
                Dim sQueryName = MakeText(oReader(n)) : n += 1
                Dim oTEntry As mdFieldmap.TableMap.Entry
                ' Table entries are created on the first field that names them and registered
                ' under that name, with an unknown owner type.
                If TableMap.ContainsKey(sQueryName) Then
                    oTEntry = TableMap.Item(sQueryName)
                Else
                    oTEntry = New mdFieldmap.TableMap.Entry(sQueryName, sTableID, FieldMap, mdFieldmap.enOwnerType.enUnknown)
                    TableMap.AddEntry(oTEntry)
                End If
                oFEntry.FieldID = MakeText(oReader(n)) : n += 1
                oFEntry.Owner = mdFieldmap.FieldmapTable().DefaultOwner()
                oFEntry.FieldType = MakeInt(oReader(n)) : n += 1
                oFEntry.FieldFormat = MakeText(oReader(n)) : n += 1
                oFEntry.FriendlyName = MakeText(oReader(n)) : n += 1
                oFEntry.Table = oTEntry

                oFEntry.RealFieldName = MakeText(oReader(n)) : n += 1
                oFEntry.Parameters = mdDeEncode.Decode(MakeText(oReader(n))) : n += 1
                oFEntry.Group = MakeText(oReader(n)) : n += 1
                oFEntry.ModifiedBy = MakeText(oReader(n)) : n += 1
                oFEntry.ReplicationDate = MakeDate(oReader(n)) : n += 1
                oFEntry.Deprecated = MakeBool(oReader(n)) : n += 1

                Try

                    ' On the web Postgres layer, fields whose ID ends in 905 or whose column name
                    ' ends in _Deleted are skipped entirely, so they reach neither FieldMap nor
                    ' the table's field list.
                    If DBLayer.WebPostgres AndAlso (oFEntry.FieldID.EndsWith("905") OrElse oFEntry.RealFieldName.EndsWith("_Deleted")) Then
                        ' timestamp löschen testweise
                        ' DBMetaData Timestamps dürfen nicht gesynct werden, da sie Datenfeld abhändinge Zeitstempel enthalten. (Zumindes bei DB aus Produktion kopiert)
                        Continue While
                    Else
                        ' The same duplicate check guards both adds, so a field already present in
                        ' the table's list is not added a second time.
                        If DBLayer.WebPostgres AndAlso oFEntry.TableID.StartsWith("0"c) AndAlso oTEntry.Fields.Find(Function(p) p.FieldID = oFEntry.FieldID) IsNot Nothing Then
                            Continue While ' workaround bei Fehler FromJsonStateToRecord: cannot add duplicate id
                        End If
                        ' A duplicate or otherwise rejected entry throws ArgumentException; the
                        ' error is collected and the row still goes on to the table-list add
                        ' below.
                        FieldMap.AddEntry(oFEntry)
                    End If
                Catch ex As ArgumentException
                    ' Collected errors are shown once after the loop as a single warning, so
                    ' loading continues past bad rows.
                    Dim sErr = oFEntry.FieldID & ":" & ex.Message & " at FieldMap.AddEntry(oFEntry) " & vbCrLf
                    LogException(sErr, ex)
                    sInitErrors &= sErr
                End Try
                Try


                    If DBLayer.WebPostgres AndAlso oFEntry.TableID.StartsWith("0"c) AndAlso oTEntry.Fields.Find(Function(p) p.FieldID = oFEntry.FieldID) IsNot Nothing Then
                        Continue While ' workaround bei Fehler FromJsonStateToRecord: cannot add duplicate id

                    End If

                    ' Runs even if FieldMap.AddEntry failed, because the two Try blocks are
                    ' independent.
                    oTEntry.Fields.Add(oFEntry)
                Catch ex As ArgumentException
                    Dim sErr = oFEntry.FieldID & ":" & ex.Message & " at oTEntry.Fields.Add " & vbCrLf
                    LogException(sErr, ex)
                    sInitErrors &= sErr
                End Try

            End While
            If String.IsNullOrEmpty(sInitErrors) = False Then
                ' This is only a warning; Init carries on with whatever entries were loaded.
                ShowError(New ArgumentException(sInitErrors), _T("Warnung: Ein oder mehrere Fehler beim aktualisieren der Fieldmap"))
            End If

            oReader.Close()
            oReader = Nothing

            If oProgress IsNot Nothing Then oProgress.SetProgress(30, _T("Vervollständige Feldliste"))

            Dim sMSG As String = String.Empty
            Dim sError As String = String.Empty

            Try
                ' A non-empty result means UpdateFieldMap reported something; if it throws, the
                ' error is recorded and sMSG stays empty, so startup continues as if nothing were
                ' reported.
                sMSG = mdFieldmap.UpdateFieldMap(TableMap, xFieldmap, DBInfo.IsLocalCustomerDevDB)
            Catch ex As Exception
                LogException("UpdateFieldMap", ex)

                StartUpInfo.AddStartUpError("UpdateFieldMap", ex.Message)
            End Try

            If mdTools.IsNotEmpty(sMSG) Then
                mdLogger.LogWarning("clDataEngine.Init", "UpdateFieldmapResult=" & sMSG)
            End If

            If mdTools.IsNotEmpty(sMSG) Then
                ' On the web Postgres layer a non-empty result ends Init with False instead of
                ' repairing.
                If DBLayer.WebPostgres Then
                    ShowError(_TF("Es müssen noch Felder im Web angelegt/gesynct werden: {0}", sMSG))

                    Return False
                End If
                If mdTools.IsNotEmpty(sMSG) Then
                    TraceInfo("Force CheckDB weil UpdateFieldmap folgendes lieferte: " & sMSG)
                End If
                If mdTools.IsDebugFlagTrue("SKIP_CHECKDB") = False Then
                    ' Otherwise Init restarts with the full check and a forced field map check,
                    ' which rebuilds the maps from the database.
                    Return Init(True, True, oProgress)
                Else
                    ' With SKIP_CHECKDB set, the table and column reconciliation below is
                    ' suppressed as well.
                    bCheckDB = False
                End If
            End If

            If bCheckDB AndAlso Not DBLayer.WebPostgres Then
                TraceInfo("CheckDB checking sql tables and column types")
                StartupProgress.NotifyStatus("CheckDB checking sql tables and column types")
                Dim nFields = FieldMap.Count
                Dim nField = 0
                'begin Alter Tables Transaction (Alle Änderungen an Tabellen in mehreren FieldMap Einträgen zusammen ausführen, um Fieldmap Update zu minimieren)
                Using oAlterEnsemble = BeginAlterTables()
                    For Each oTEntry In TableMap.Values
                        'begin SQL-Tabelle transaction - Um die richtige Sortierung der Spalten beim anlegen der SQL Tabelle zu gewährleisten, werden die Spalten einzeln hinzugefügt. Dabei wird die Sortierung nach der FieldID berücksichtigt. (Damit auch neue Spalten an der richtigen stelle eingefügt werden)
                        Using oAlterTable = oAlterEnsemble.BeginAlterTable(oTEntry.SQLTableName)
                            StartupProgress.NotifyStatus($"Checking table {oTEntry.SQLTableName}")
                            TraceInfo($"Checking table {oTEntry.SQLTableName}")

                            ' Feld 0902 ist eine virtuelle Spalte, auf die Like '%'... zugegriffen wird
                            If FieldMap.ContainsKey(oTEntry.TableID & "902") Then
                                ' The 902 field is a virtual column, so its entry is removed
                                ' before the real columns are checked.
                                oAlterTable.DeleteFieldMapField(oTEntry.TableID & "902")
                            End If

                            ' A fresh existence cache is created for each table and passed to
                            ' every AddOrChangeField call of that table.
                            Dim oFldTCF As New clDataEngine.clCheckFieldExistsCache

                            'Prüft ob alle Fieldmap Felder vorhanden sind
                            Dim addFieldErrors As New List(Of Pair(Of mdFieldmap.FieldMap.Entry, Pair(Of Exception, String)))
                            For Each oFEntry As mdFieldmap.FieldMap.Entry In oTEntry.Fields
                                ' Progress advances every nFields \ 15 fields: with 300 fields
                                ' that is every 20th field, and at field 60 the text shows CInt(60
                                ' / 300 * 100) = 20%.
                                If Inc(nField) Mod (nFields \ 15) = 0 Then
                                    If oProgress IsNot Nothing Then
                                        oProgress.Increment(1, _TF("Vervollständige Feldliste ({0}%)", CInt(nField / nFields * 100)))
                                    End If
                                End If
                                ' A failing column does not stop the loop; it is collected and
                                ' bInitOK becomes False.
                                Try
                                    oAlterTable.AddOrChangeField(oFEntry, True, xFieldmap, oFldTCF)
                                Catch ex As Exception
                                    bInitOK = False
                                    Dim msg = _TF("Feld {0}.{1}, konnte nicht erstellt werden!", oFEntry.Table.SQLTableName, oFEntry.RealFieldName)
                                    addFieldErrors.Add(New Pair(Of mdFieldmap.FieldMap.Entry, Pair(Of Exception, String))(oFEntry, New Pair(Of Exception, String)(ex, msg)))
                                End Try
                            Next
                            Try
                                If addFieldErrors.Count() > 0 Then
                                    Dim fieldErrors As String = ""
                                    Dim info As String = _T("Betroffene Felder: ") & Environment.NewLine
                                    For Each oFieldErrorEntry In addFieldErrors
                                        info = info & _TF("Feld: {0} ({1}) (Tabelle: {2})" & Environment.NewLine, oFieldErrorEntry.Key.RealFieldName, oFieldErrorEntry.Key.FieldID, oFieldErrorEntry.Key.Table.SQLTableName)
                                        fieldErrors = fieldErrors & oFieldErrorEntry.Value.Value & Environment.NewLine & oFieldErrorEntry.Value.Key.Message & Environment.NewLine & oFieldErrorEntry.Value.Key.StackTrace & Environment.NewLine
                                    Next
                                    ' One dialog per table lists the affected fields; details
                                    ' carry each message and stack trace.
                                    Dim userTsk = ShowInfo(Nothing, _T("Fehler beim erstellen/hinzufügen von Feldern."), _T("Beim hinzufügen/ändern von neuen Feldern ist ein Fehler aufgetreten. Sollen die Einträge der neuen Felder aus der FieldMap gelöscht werden, damit die Software trotzdem startet ? (Diese Abfrage kommt bei jedem Softwarestart, deshalb sollte das Problem umgehend behoben werden)"), info, fieldErrors, {_T("Feldeinträge löschen"), _T("Nicht löschen")})
                                    ' Choosing the first button removes each failed field from its
                                    ' table list, from FieldMap and from Config_FL_FieldMap, with
                                    ' single quotes in the ID doubled for the SQL literal.
                                    If userTsk = 1000 Then
                                        For Each oFieldErrorEntry In addFieldErrors
                                            oFieldErrorEntry.Key.Table.Fields.Remove(oFieldErrorEntry.Key)
                                            Me.FieldMap.Remove(oFieldErrorEntry.Key.FieldID)
                                            Me.ExecLayer.Execute("DELETE FROM Config_FL_FieldMap WHERE FL_FieldID = '" & oFieldErrorEntry.Key.FieldID.Replace("'", "''") & "'")
                                        Next
                                        ' After deletion the failures no longer block startup, so
                                        ' the result is set back to True.
                                        bInitOK = True
                                    End If
                                End If
                            Catch exShowInfo As Exception
                                ' Any error while asking or deleting leaves the result False.
                                bInitOK = False
                            End Try
                        End Using
                    Next
                End Using
            End If

            ' An empty field map ends the application rather than returning.
            If FieldMap.Count = 0 Then
                ShowInfo(_T("Fieldmap ist nicht vorhanden oder leer!"))
                ExitApplication()
            End If

            If oProgress IsNot Nothing Then oProgress.SetProgress(45, _T("Prüfe Datenbankintegrität"))
            ' DBProps is loaded only once; the code below reads SystemChar, UseCentralEvents and
            ' NoDataCaching from it.
            If Settings.DBProps Is Nothing Then
                Settings.InitDB(Me)
                If lInitFM Then clDBPatches.UpdatePreFieldMapUpdatesVersion(Me, lInitFM)
            End If

            'Begin ShowCounters
            Dim dtCounters As System.Data.DataTable = ExecLayer.ExecuteDataTable("SELECT CC_ID, CC_Pattern, CC_Counter, CC_VALUE FROM Config_CC_Counters  WITH (NOLOCK) WHERE CC_ReservedFor IS NULL AND (CC_WEB IS NULL OR CC_Web=0)")
            For Each drCounter As System.Data.DataRow In dtCounters.Rows
                'Prüft ob der Countertable wert noch aktuell ist.
                'Wenn dies nicht der Fall ist kann es zu primär key verletzungen kommen

                Try
                    Dim nCounterID As String = MakeText(drCounter("CC_ID"))
                    Dim sCounterPattern As String = MakeText(drCounter("CC_Pattern"))
                    Dim sTableID As String = MakeText(drCounter("CC_Counter"))
                    Dim sCounterValue As String = MakeText(drCounter("CC_Value"))
                    ' Only a two-character CC_Counter value is treated as a table ID; others are
                    ' traced and skipped.
                    If sTableID.Length <> 2 Then
                        mdTracer.Trace("clDataEngine.Init - CheckCounterTable", $"skipping counter {sTableID} because it is not a table ID", "")
                    Else
                        Dim oTblMapEntry = TableMap.TryGet(sTableID)
                        If oTblMapEntry Is Nothing Then
                            TraceWarn($"Counter Entry { nCounterID } Table { sTableID } not found")
                        Else
                            ' An empty pattern becomes the system character followed by eight
                            ' single-character LIKE wildcards; otherwise each # becomes _, so
                            ' "A##" turns into "A__".
                            If mdTools.IsEmpty(sCounterPattern) Then sCounterPattern = $"{Settings.DBProps.SystemChar.Value}________" Else If mdTools.IsNotEmpty(sCounterPattern) Then sCounterPattern = sCounterPattern.Replace("#", "_")
                            Dim sValue As String = mdTypes.MakeText(Me.ExecLayer.ExecuteScalar($"SELECT MAX({oTblMapEntry.KeyField.RealFieldName}) FROM {oTblMapEntry.SQLTableName}  WITH (NOLOCK) WHERE {oTblMapEntry.KeyField.RealFieldName} LIKE '{sCounterPattern.Replace("'", "''")}'"))
                            ' This is a text comparison, not numeric; a key above the counter
                            ' value is only logged and the counter is left unchanged.
                            If sValue > sCounterValue Then
                                ' schwerwiegender fehler.
                                Dim sErr = $"Error in Counter Table of Table {sTableID} (CC_ID={nCounterID}). The current maximum value of table {oTblMapEntry.SQLTableName} = {sValue} is larger than the current counter table value {sCounterValue}. Please contact the Contoso AG support."
                                LogError("clDataEngine.Init - CheckCounterTable", sErr)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    LogException("clDataEngine.Init - CheckCounterTable", ex)
                    ' Any exception in the counter check ends Init with False.
                    Return False
                End Try
            Next

            'End ShowCounters

            If FieldMap.ContainsKey("7D505") Then
                Dim sOldParams As String = FieldMap("7D505").Parameters
                ' The parameters are only rewritten when they still hold one of the listed known
                ' values, so customised parameters are kept.
                If sOldParams.IsAnyOf(mdFieldmap.CorrectVEMaxScanDateParameters) Then
                    If Settings.DBProps.UseCentralEvents.Value Then
                        FieldMap("7D505").Parameters = "SELECT MAX(FI_ScanDate) FROM crm_FI_Files INNER JOIN crm_EE_Events ON EE_ID = FI_EventID AND EE_Owner = FI_Owner WHERE EE_SourceTable = '7D' AND EE_SourceID = VE_ID AND EE_SourceOwner = VE_Owner"
                    Else
                        FieldMap("7D505").Parameters = "SELECT Max(EV_ScanDatum) FROM crm_EV_EreignisseVertrag WHERE EV_SourceTable = '7D' AND IsNull(EV_Datei, '') != '' AND EV_SourceID = VE_ID AND EV_SourceOwner = VE_Owner"
                    End If

                    ' The change is persisted through an alter ensemble only when the new text
                    ' differs from the old.
                    If sOldParams <> FieldMap("7D505").Parameters Then
                        Using oAlterEnsemble = BeginAlterTables()
                            oAlterEnsemble.ChangeFieldmapField(FieldMap("7D505").FieldID, "", "", "", "", -1, "", "", FieldMap("7D505").Parameters, Nothing, True, Nothing, Nothing)
                        End Using
                    End If
                End If
            End If
            If FieldMap.ContainsKey("7K500") AndAlso DBLayer.SQLServer() Then
                ' Only the major part of the product version is used, e.g. "15.0.2000.5" gives 15.
                Dim oSQLVersion As New Version(GetStrFromQuery("SELECT SERVERPROPERTY('productversion')", False))
                Dim sOldParams As String = FieldMap("7K500").Parameters
                If sOldParams.IsAnyOf(mdFieldmap.CorrectEEDMSTypeParameters) Then
                    ' Above 13 the built-in STRING_AGG is used; otherwise non-Azure servers use
                    ' dbo.StringAgg and Azure gets a single value via TOP 1.
                    If oSQLVersion.Major > 13 Then
                        FieldMap("7K500").Parameters = "(SELECT STRING_AGG(tmp.FI_DMSType, ', ') FROM (SELECT DISTINCT files.FI_DMSType FROM crm_FI_Files files WHERE files.FI_EventID = crm_EE_Events.EE_ID AND files.FI_Owner = crm_EE_Events.EE_Owner AND files.FI_Obsolete = 0 AND IsNull(FI_DMSType, '') != '') tmp)"
                    ElseIf Me.ExecLayer.IsAzureSqlServer = False Then
                        FieldMap("7K500").Parameters = "(SELECT dbo.StringAgg(tmp.FI_DMSType, ', ') FROM (SELECT DISTINCT files.FI_DMSType FROM crm_FI_Files files WHERE files.FI_EventID = crm_EE_Events.EE_ID AND files.FI_Owner = crm_EE_Events.EE_Owner AND files.FI_Obsolete = 0 AND IsNull(FI_DMSType, '') != '') tmp)"
                    Else
                        FieldMap("7K500").Parameters = "(SELECT TOP 1 files.FI_DMSType FROM crm_FI_Files files WHERE files.FI_EventID = crm_EE_Events.EE_ID AND files.FI_Owner = crm_EE_Events.EE_Owner AND files.FI_Obsolete = 0 AND IsNull(FI_DMSType, '') != '')"
                    End If
                    If sOldParams <> FieldMap("7K500").Parameters Then
                        Using oAlterEnsemble = BeginAlterTables()
                            oAlterEnsemble.ChangeFieldmapField(FieldMap("7K500").FieldID, "", "", "", "", -1, "", "", FieldMap("7K500").Parameters, Nothing, True, Nothing, Nothing)
                        End Using
                    End If

                End If
            End If

            FieldMap.DeprecatedFields = FillDeprecatedList()

            ' Asc takes the first character of the system character setting, matching the first
            ' character passed to clCounter below.
            DBInfo.SystemChar = CByte(Asc(Settings.DBProps.SystemChar.Value))

            ' The counter singleton gets the ExecLayer of a separate engine from DataEngineFactory
            ' rather than this engine's own.
            clCounter.GetInstance = New clCounter(DataEngineFactory("clCounter primary connection").ExecLayer, Settings.DBProps.SystemChar.Value(0))


            ' The full check runs in this order: patches, defaults, the a2a update, SQL functions,
            ' rights, indexes, address fields, modules, views, missing addresses and the case
            ' process check.
            If bCheckDB Then

                TraceInfo("CheckDB ExecutePatches")
                ' A failed patch run returns False here, before defaults, functions, rights or
                ' indexes are touched.
                If Not clDBPatches.CheckDB(Me, "", lInitFM) Then Return False

                CheckDefaults()
                TraceInfo("CheckDB calling a2alink..mimevel_update if it exists")
                Me.ExecLayer.Execute(String.Format(DBLayer.SQL_UPDATE_A2A, Me.ExecLayer.Connection.Database))

                TraceInfo("CheckDB Create SQL StoredProcedures and Functions")

                DBLayer.StoreSQLFunctions(Me)
                TraceInfo("CheckDB SQL SetRights")
                DBLayer.SetSQLRights(Me)
                TraceInfo("CheckDB Adding default Indizes")
                DBLayer.CreateDefaultIndizes(Me)
                TraceInfo("CheckDB Creating Missing Indizes")
                DBLayer.CreateMisssingIndizes(Me)


                FillMissingAddressField(oProgress, _T("Adress-Anschriftsfelder"), "B0813", "AD_Anschrift", "AD_AbwAdressfeld = " & DBLayer.SQLFalseValue)
                FillMissingAddressField(oProgress, _T("Adress-Anredefelder"), "B0812", "AD_Briefanrede")


                DBLayer.RefreshModules(Me)
                DBLayer.RefreshViews(Me)

                If DBLayer.SQLServer AndAlso mdTools.IsDebugFlagTrue("SKIP_PATCH_MISSING_ADDRESSES") = False Then
                    Dim nMissingAddresses = mdTypes.MakeInt(Me.ExecLayer.ExecuteScalar("SELECT count(*) FROM Agentur_AD_Adressen WHERE ISNULL(AD_Adressfeld, '') = '' AND AD_AbwAdressfeld = 0 AND dbo.GetAdressePR('AD_Anschrift', AD_ID, -1, -1, NULL, NULL) IS NOT NULL"))
                    TraceInfo("CheckDB nMissingAddresses=" & CStr(nMissingAddresses))

                    If nMissingAddresses > 0 Then
                        If oProgress IsNot Nothing Then oProgress.SetProgress(60, _T("Ergänze fehlende Anschriftsfelder"))
                        Dim nCount As Integer = 0
                        Dim nAddressesSaved As Integer = 0
                        Do
                            Try
                                Dim nRows As Integer = 0
                                ' Rows are filled in batches of 100 and nRows reports how many
                                ' were changed; the loop ends when a batch changes nothing, on the
                                ' first error, or once the batch counter reaches 5000.
                                Me.ExecLayer.Execute("UPDATE TOP (100) Agentur_AD_Adressen SET AD_Changed = 1, AD_Adressfeld = dbo.GetAdressePR('AD_Anschrift', AD_ID, -1, -1, NULL, NULL) WHERE ISNULL(AD_Adressfeld, '') = '' AND AD_AbwAdressfeld = 0 AND dbo.GetAdressePR('AD_Anschrift', AD_ID, -1, -1, NULL, NULL) IS NOT NULL", True, -1, True, nRows)
                                If nRows = 0 Then Exit Do
                                StartupProgress.SubMessage = $"({Inc(nAddressesSaved, nRows):N0}/{nMissingAddresses:N0})"
                            Catch ex As Exception
                                ShowError(ex, _T("Fehler beim aktualisieren der Adress-Anschriftsfelder"))
                                Exit Do
                            End Try
                        Loop While Inc(nCount, 1) < 5000
                    End If
                End If
                If Not clCase.CheckCaseManagementProcess(Me) Then ShowInfo(_T("WICHTIGER Hinweis: Vorgangsprozess veraltet."), _T("Bitte melden Sie sich beim mimevel Support, da ihr Vorgangsbearbeitungsprozess veraltet ist."))

            End If

            ' The cache is emptied only after all changes above so no stale data survives.
            EmptyCache()

            CacheDisabled = Settings.DBProps.NoDataCaching.Value

            ' The dummy table is added last and only once, so its fields are never written into
            ' the database by the checks above.
            If TableMap.ContainsKey(DummyTable.TableID) = False Then
                TableMap.Add(DummyTable.TableID, mdFieldmap.DummyTable)
                FieldMap.AddEntries(mdFieldmap.DummyTable.Fields)
            End If

            ' Only unresolved column errors make the result False here; other failures return
            ' earlier.
            Return bInitOK

        Catch ex As Exception
            ' The error is recorded for the startup report and rethrown to the caller.
            StartUpInfo.AddStartUpError("InitDataEngine", ex.Message)

            Throw
        Finally
            Me.ExecLayer.CommandTimeout = 0
        End Try
    End Function

End Class
