Imports System.Data.Common
Imports System.Text
Imports System.Threading
Imports eAgentur.Tools
Imports mimevel.common.Exceptions

Public Class clCounter
    Private moExecLayer As clExecLayer
    Private mSystemChar As Char
    Private marrHighVolumeTables As New Generic.Dictionary(Of String, Generic.Queue(Of String))

    Friend Const cstrAllowedChars = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_-.#\@" ' Auch # prüfen!
    Public Shared GetInstance As clCounter = Nothing

    Public Sub New(ByVal oExecLayer As clExecLayer, cSystemChar As Char)
        moExecLayer = oExecLayer
        moExecLayer.MarkHoly()
        mSystemChar = cSystemChar
    End Sub

    Public Shared Function GetCounterPattern(ByVal dataBlock As clDataBlock, ByVal strTableID As String, ByVal strOwner As String, ByVal enAPIType As mdFieldmap.enAPIType) As String
        Dim strPattern As String = ""
        If strTableID.Length > 2 Then strTableID = strTableID.Left(2)

        Dim strPatternName As String

        ' Fix: Hole aus der Tabelle und du bist fertig (drei Stellen)
        Select Case strTableID
            Case "10" : strPatternName = If(Settings.DBProps.ActAsXmltransferServer.Value, Settings.DBProps.WebCounterPatternT10.Name, Settings.DBProps.CounterPatternKunde.Name)
            Case "20" : strPatternName = If(Settings.DBProps.ActAsXmltransferServer.Value, Settings.DBProps.WebCounterPatternT20.Name, Settings.DBProps.CounterPatternVertrag.Name)
            Case "50" : strPatternName = If(Settings.DBProps.ActAsXmltransferServer.Value, Settings.DBProps.WebCounterPatternT50.Name, Settings.DBProps.CounterPatternMitarbeiter.Name)
            Case "7R" : strPatternName = Settings.DBProps.CounterPatternCase.Name
            Case Else : strPatternName = If(Settings.DBProps.ActAsXmltransferServer.Value, "Web", "") & "CounterPattern" & strTableID.ToUpper
        End Select

        If IsNotEmpty(strPatternName) Then
            ' ** Das "Produkt-Pattern" hat Vorrang vor einem "allgemeinen" Pattern
            If IsNotEmpty(strOwner) AndAlso TableMap(strTableID).OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                Dim fonds = GetFonds(dataBlock, strOwner)

                ' jetzt muss das passende Pattern zum apiType geliefert werden. Die apiTypes sind ja jetzt inkompatibel
                ' denn ein Web-Counter-Pattern existiert natürlich nicht für ein Produkt, das nicht im Web sichtbar ist.
                ' daher ist, wenn wir hier Web-API-Produkte abwickeln hier ausser in der Abwicklung von Backoffice das
                ' Web-Pattern relevant. Für die Backoffice API greift immer das lokale Pattern
                If enAPIType = mdFieldmap.enAPIType.enBackoffice Then
                    strPattern = If(Settings.DBProps.ActAsXmltransferServer.Value, Coalesce(fonds.WebCounterPattern, fonds.CounterPattern), fonds.CounterPattern)
                ElseIf enAPIType = mdFieldmap.enAPIType.enFrontdesk Then
                    strPattern = Coalesce(fonds.WebCounterPattern, fonds.CounterPattern)
                Else
                    Throw New ArgumentException("Undefined API Type")
                End If

                If String.IsNullOrEmpty(strPattern) Then
                    ' ** Fallback
                    strPattern = Settings.LoadDBSetting(strPatternName & "_" & strOwner, "", True, clSettings.enSettingType.enGlobalSetting)
                End If
            End If
            ' **

            ' wenn immer noch kein Pattern: Hole das Default-Pattern für die Tabelle
            If String.IsNullOrEmpty(strPattern) Then
                strPattern = Settings.LoadDBSetting(strPatternName, "", True, clSettings.enSettingType.enGlobalSetting)
            End If
        End If

        Return strPattern
    End Function

    Public Shared Function NextCounter(Datablock As clDataBlock, strPattern As String, strTableOrFieldID As String, strOwner As String, Optional ByVal bCommitNextCounterImmediate As Boolean = False) As String
        Dim strResult As String
        ' ** Wichtig:
        ' Die Zählerbausteine müssen genau den entsprechenden Bedeutungen von mod_toolsPrivate.ExtractStructure() entsprechen
        strResult = Replace(strPattern, "YYYY", Format(Now(), "YYYY", Nothing), StringComparison.InvariantCulture)
        strResult = Replace(strResult, "YY", Format(Now(), "YY", Nothing), StringComparison.InvariantCulture)
        strResult = Replace(strResult, "MM", Format(Now(), "MM", Nothing), StringComparison.InvariantCulture)
        strResult = Replace(strResult, "FFF", Left(MakeText(Datablock.GetFieldDataExt("23000")), 3), StringComparison.InvariantCulture)
        Return CounterValuePattern(Datablock.ExecLayer, strResult, strTableOrFieldID, User.LogonUserID, strOwner, bCommitNextCounterImmediate)
    End Function

    Overloads Function CounterValue(ByVal DataEngine As clDataEngine, ByVal strTableID As String) As String
        Dim strID As String

        ' 25.08.2012: Nur aus Cache holen, wenn man nicht die globale Zählwertvergabetabelle benötigt. Zur Ermittlung des Wertes wird
        ' diese globale Tabelle per SP benutzt, so dass es sinnlos wäre aus dem Cache zu holen.
        strID = GetCachedID(DataEngine.ExecLayer, strTableID, 0)
        If IsNotEmpty(strID) Then
            CounterValue = strID
        Else
            CounterValue = CounterValueInternal(DataEngine.ExecLayer, strTableID, 0)
        End If
    End Function

    Overloads Function CounterValue(ByVal DataBlock As clDataBlock, ByVal strTableID As String) As String
        ' 25.08.2012: Nur aus Cache holen, wenn man nicht die globale Zählwertvergabetabelle benötigt. Zur Ermittlung des Wertes wird
        ' diese globale Tabelle per SP benutzt, so dass es sinnlos wäre aus dem Cache zu holen.
        Dim strId = GetCachedID(DataBlock.ExecLayer, strTableID, 0)

        If IsNotEmpty(strId) Then
            CounterValue = strId
        Else
            ' Da Zählerwerte zwingend nacheinander erzeugt werden müssen und die Zählerwertvergabe nur ein Singleton ist
            ' ist eine Multithreading-Nutzung der Klasse clCounter nur an gewissen Stellen sinnvoll. Bei "Multithreads"
            ' hatten wir in der Vergangenheit zwangsläufig intern meist mit DB-Timeouts zu tun.
            ' Deshalb kann der Versuch einfach übersprungen werden, wenn bereits ein anderen Thread auf die Abarbeitung der
            ' Einträge in der Tabelle Config_CC_Counters wartet. Durch die fehlende Blockade beschleunigt sich die Ausführung
            ' (Z.B. die Dokumentenausgabe im Vorsorgevorschlag Produkte in 95%+ der Aufrufe).
            If DataBlock.CounterValueCacheFillCount <= 1 AndAlso Monitor.TryEnter(Me) Then
                ' Wir sind Single-Thread. Aber auch hier muss noch eine Blockade erfolgen, da der Zähler auch von anderer Seite aufgerufen werden kann (z.B. Croden)
                Try
                    SyncLock (marrHighVolumeTables)
                        CounterValue = CounterValueInternal(DataBlock.ExecLayer, strTableID, 0)
                    End SyncLock
                Finally
                    Monitor.Exit(Me)
                End Try
            Else
                SyncLock (marrHighVolumeTables)
                    CounterValue = FillCacheID(DataBlock.ExecLayer, strTableID,
                                               If(DataBlock.CounterValueCacheFillCount > 200, 2, 1)
                                               )
                End SyncLock
            End If
        End If
    End Function

    Overloads Function CounterValueBulk(ByVal DataBlock As clDataBlock, ByVal strTableID As String, ByVal nCount As Integer) As String()
        Dim arrResult(nCount - 1) As String
        Dim nIdx As Integer

        While nIdx < nCount
            arrResult(nIdx) = GetCachedID(DataBlock.ExecLayer, strTableID, nCount - nIdx) ' Kleiner Hack wegen FillCacheID(): CounterValueInternal() erzeugt einen neuen Zähler. Da dieser aus der DB geholt wird, ist er nicht in der Queue
            If String.IsNullOrEmpty(arrResult(nIdx)) AndAlso Monitor.TryEnter(Me) Then
                Try
                    SyncLock (marrHighVolumeTables)
                        arrResult(nIdx) = CounterValueInternal(DataBlock.ExecLayer, strTableID, 0)
                    End SyncLock
                Finally
                    Monitor.Exit(Me)
                End Try
            End If
            nIdx += 1
        End While

        Return arrResult
    End Function

    Friend Function SpecialCounterValue(ByVal strCounterName As String, ByVal oFindMaxFunc As Func(Of String)) As String
        clDataEngine.RequiresDatabaseChangeRight("96", "Zählerwerte (Tabelle 96) zu erzeugen")

        Dim strID As String
        Dim counter As Integer = 20

        While counter >= 0
            Try
                strID = ExecuteNextCounterValueSP(strCounterName, 0)

                If String.IsNullOrEmpty(strID) Then
                    ' Bisher noch kein Eintrag vorhanden - default Counter zuerst „aus Daten fischen“
                    strID = oFindMaxFunc.Invoke()

                    ' ** Check static value
                    If Not strID.StartsWith(mSystemChar) Then
                        strID = mSystemChar & strID.PadLeft(8, "0"c)
                    End If
                    If String.IsNullOrEmpty(strID) Then
                        strID = mSystemChar & "00000000" ' Default: Erster Zählerwert
                    End If
                    If strID.Length <> 9 Then Throw New MimevelException("SpecialCounterValue: Counter Value must be exactly 9 chars: " + strID)

                    ' Den akt. max. Wert gleich eintragen
                    Try
                        InsertNewCounter(strCounterName, strID, Nothing, Nothing)
                    Catch ex As Exception
                        ' Das kann durch eine Fremd-DB passieren (innerhalb der aktuellen Transaktion passiert das also nicht)
                        moExecLayer.ExecuteWithParametersNoTrace("UPDATE Config_CC_Counters SET CC_Value = @Value WHERE CC_Counter = @TableID AND CC_ReservedFor IS NULL",
                                                                 {mdGlobals.DBLayer.NewParameter("TableID", strCounterName),
                                                                  mdGlobals.DBLayer.NewParameter("Value", strID)},
                                                                 True, 0)
                    End Try

                    ' Bereits überall getestet, aber noch einmal testen: Wird ExecuteNextCounterValueSP immer weiter hochgedreht oder
                    ' gibt es Probleme?
                    Dim strIDFromSP As String = ExecuteNextCounterValueSP(strCounterName, 0)

                    If IsEmpty(strIDFromSP) Then
                        Throw New MimevelException("SpecialCounterValue does not work: ExecuteNextCounterValueSP returned empty string again!")
                    End If
                    If strID = strIDFromSP Then
                        Throw New MimevelException("SpecialCounterValue does not work: always returns identical value!")
                    End If
                End If

                Return strID
            Catch ex As Exception
                LogException("DB-Fehler in SpecialCounterValue. RetriesLeft=" & Str(counter), ex)
                If counter = 0 Then
                    ShowError(ex, _TF("Der nächste Zählerwert für den speziellen Counter {0} konnte nicht ermittelt werden", strCounterName), True)
                End If
                Thread.Sleep(200)

                If moExecLayer.Connection Is Nothing OrElse moExecLayer.Connection.State <> ConnectionState.Open Then
                    moExecLayer = clDataEngine.GetNewDataBlock("clCounter.CounterValueInternal").ExecLayer
                End If
            End Try
            counter -= 1
        End While

        SpecialCounterValue = ""
    End Function

    Private Function ExecuteNextCounterValueSP(ByVal strTableIDOrCounterName As String, ByVal nBigIncrement As Integer) As String
        Return mdGlobals.DBLayer.NextCounterVal(moExecLayer, {mdGlobals.DBLayer.NewParameter("TableID", strTableIDOrCounterName),
                                                              mdGlobals.DBLayer.NewParameter("SystemChar", mSystemChar),
                                                              mdGlobals.DBLayer.NewParameter("BigIncrement", nBigIncrement)})
    End Function

    Private Shared Function CounterValuePattern(ByVal ForeignExecLayer As clExecLayer, ByVal strPattern As String, ByVal strTableOrFieldID As String, ByVal strReservedFor As String, ByVal strOwner As String, Optional ByVal bCommitNextCounterImmediate As Boolean = False) As String
        If strPattern.EqualsCI("WebCounter") AndAlso strTableOrFieldID.Length = 2 AndAlso TableMap(strTableOrFieldID).OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
            TraceWarn("Achtung. Counter Pattern 'WebCounter' ohne Suffix für Tabelle " & strTableOrFieldID & " gefunden. Counter Pattern für Produkte müssen eindeutig sein, da sonst der gecachte Wert dem falschen Produkt zugeordnet werden könnte. Bitte auf WebCounter_" & strOwner & " ändern.")
        End If
        ' Falls noch kein Eintrag für bestimmten ReservedFor existiert, checken, ob wir nicht einen Eintrag adaptieren/wiederverwerten können
        Dim strID As String = GetInstance.QueryCounter(strTableOrFieldID, strPattern, strReservedFor)
        Dim bForgetAboutNoSpaces As Boolean
        ' 2017-06-11: Bei "Counter_geprüft" wollen wir keine Lücken in der Zahl haben. Details siehe STANDARD_ReallySafe(Byval cData as clData) as String in Statistik
        If String.IsNullOrEmpty(strID) AndAlso String.IsNullOrEmpty(GetInstance.QueryCounter(strTableOrFieldID, strPattern)) Then
            ' Es gibt überhaupt noch keinen passenden Eintrag für diesen Pattern. Darunter ist ein versteckter ID gespeichert, der (wenn ein solcher Eintrag existiert)
            ' die aktuellste ID ist. Der kann also (z.B. aus Migrationszwecken) wiederverwendet werden
            Dim strMaxId As String = GetMaxIDValueFromTable(ForeignExecLayer, strTableOrFieldID, Replace(strPattern, "#", "[0-9]", StringComparison.InvariantCulture))
            If IsNotEmpty(strMaxId) Then
                ' Insert Hidden Pattern
                GetInstance.InsertNewCounter(strTableOrFieldID, strMaxId, strPattern, Nothing)
            End If
        End If

        If bCommitNextCounterImmediate Then strReservedFor = ""
        bForgetAboutNoSpaces = False

        Do
            If IsNotEmpty(strID) AndAlso CheckIDUnique(ForeignExecLayer, strTableOrFieldID, strID) Then
                Return strID
            End If
            Dim strIDAlt As String = strID
            Dim counter = 20

            Do While counter >= 0
                Try
                    ' der nächsthöhere Wert ist entweder vom Web, vom Server oder ein fixer Übergabewert
                    If strPattern.StartsWithCI("webcounter") Then
                        strID = GetCounterValueFromMiddleware(strOwner, strTableOrFieldID)
                    Else
                        strID = GetInstance.QueryCounterValuePattern(strPattern, strTableOrFieldID, strReservedFor)
                    End If

                    If strID > strIDAlt AndAlso IsNotEmpty(strID) Then
                        If IsEmpty(strIDAlt) Then
                            ' create
                            GetInstance.InsertNewCounter(strTableOrFieldID, strID, strPattern, strReservedFor)
                        Else
                            GetInstance.UpdateCounters(strTableOrFieldID, strID, strPattern, strReservedFor)
                        End If
                        Exit Do
                    Else
                        bForgetAboutNoSpaces = True
                        Exit Do
                    End If
                Catch ex As Exception
                    LogException("DB-Fehler in CounterValuePattern. RetriesLeft=" & Str(counter), ex)
                    If counter = 0 Then
                        ShowError(ex, _TF("Der nächste Zählerwert für die Tabelle {0} konnte nicht ermittelt werden.", strTableOrFieldID), True)
                    End If
                    Thread.Sleep(200)
                End Try
                counter -= 1
            Loop
            If bForgetAboutNoSpaces Then Exit Do
        Loop

        If bForgetAboutNoSpaces Then
            Throw New MimevelException(_TF("Der nächste Zählerwert für die Tabelle {0} konnte nicht ermittelt werden. Im Format '{1}' ist kein freier Zählerwert mehr verfügbar.", strTableOrFieldID, strPattern))
        End If

        Return Nothing
    End Function

    Private Function CounterValueInternal(ByVal ForeignExecLayer As clExecLayer, ByVal strTableID As String, ByVal nBigIncrement As Integer) As String
        strTableID = strTableID.Left(2)

        Dim strID As String
        Dim counter As Integer = 20

        While counter >= 0
            Try
                strID = ExecuteNextCounterValueSP(strTableID, nBigIncrement)

                If String.IsNullOrEmpty(strID) Then
                    ' Bisher noch kein Eintrag vorhanden - default Counter zuerst „aus Daten fischen“
                    ' => Max. ID in Zieltabelle verwenden und das +1 erhöhen (ID als Hex rechnen)
                    strID = GetMaxIDValueFromTable(ForeignExecLayer, strTableID, mSystemChar & "%")
                    strID = HexInc(strID, 1 << (4 * nBigIncrement)) ' normalerweise einfach 1
                    InsertNewCounter(strTableID, strID, Nothing, Nothing)
                End If
                CounterValueInternal = strID
                Exit Function
            Catch ex As Exception
                LogException("DB-Fehler in CounterValue. RetriesLeft=" & Str(counter), ex)
                If counter = 0 Then
                    ShowError(ex, _TF("Der nächste Zählerwert für die Tabelle {0} konnte nicht ermittelt werden", strTableID), True)
                End If
                Thread.Sleep(200)

                If moExecLayer.Connection Is Nothing OrElse moExecLayer.Connection.State <> ConnectionState.Open Then
                    moExecLayer = clDataEngine.GetNewDataBlock("clCounter.CounterValueInternal").ExecLayer
                End If
            End Try
            counter -= 1
        End While

        CounterValueInternal = ""
    End Function

    Private Function GetCachedID(ByVal ForeignExecLayer As clExecLayer, ByVal strTableID As String, ByVal nNeededIDsHint As Integer) As String
        ' 22.03.2017
        ' Aus der Queue wird ein bereitgestellter Zählerwert geholt. Falls nicht vorhanden, wird die Queue per FillCacheID() aufgefüllt

        SyncLock (marrHighVolumeTables)
            If marrHighVolumeTables.ContainsKey(strTableID) Then
                Dim nqCachedIDs As Generic.Queue(Of String) = marrHighVolumeTables(strTableID)
                If nqCachedIDs.Count = 0 Then
                    ' Fill cache.
                    GetCachedID = FillCacheID(ForeignExecLayer, strTableID,
                                If(nNeededIDsHint > 4000, 3,
                                If(nNeededIDsHint > 200, 2, 1)
                                )
                                )
                Else
                    GetCachedID = nqCachedIDs.Dequeue()
                End If
            Else
                If nNeededIDsHint > 8 Then
                    GetCachedID = FillCacheID(ForeignExecLayer, strTableID,
                                If(nNeededIDsHint > 4000, 3,
                                   If(nNeededIDsHint > 200, 2, 1)
                                   )
                                )
                End If
            End If
        End SyncLock
    End Function

    Private Function FillCacheID(ByVal ForeignExecLayer As clExecLayer, ByVal strTableID As String, ByVal nBigIncrement As Integer) As String
        ' 22.03.2017
        ' Die Queue wird befüllt - es wird angenommen, dass wir zu diesem Zeitpunkt in einer LOCK (marrHighVolumeTables) arbeiten,
        ' wie das bei allen Aufrufen der Fall ist!

        If Not marrHighVolumeTables.ContainsKey(strTableID) Then marrHighVolumeTables.Add(strTableID, New Generic.Queue(Of String))
        Dim nqCachedIDs As Generic.Queue(Of String) = marrHighVolumeTables(strTableID)

        Dim strMinId As String = CounterValueInternal(ForeignExecLayer, strTableID, nBigIncrement)
        Dim nIncMask As Integer = (1 << (4 * nBigIncrement)) - 1
        Dim strMaxId As String = HexInc(strMinId, -nIncMask)

        For i As Integer = 1 To nIncMask
            nqCachedIDs.Enqueue(HexInc(strMaxId, i))
        Next

        Return strMaxId
    End Function

    Private Function QueryCounter(ByVal strTableID As String, ByVal strPattern As String, ByVal strReservedFor As String) As String
        Return MakeText(moExecLayer.ExecuteScalar(
                   "SELECT CC_Value FROM Config_CC_Counters " &
                   "WHERE CC_Counter = @TableID AND CC_Pattern = @Pattern AND CC_ReservedFor = @ReservedFor",
                   {mdGlobals.DBLayer.NewParameter("TableID", strTableID),
                    mdGlobals.DBLayer.NewParameter("Pattern", strPattern),
                    mdGlobals.DBLayer.NewParameter("ReservedFor", If(IsNotEmpty(strReservedFor), CObj(strReservedFor), DBNull.Value))},
                   -1, True
               ))
    End Function

    Private Function QueryCounter(ByVal strTableID As String, ByVal strPattern As String) As String
        Return MakeText(moExecLayer.ExecuteScalar(
                   "SELECT CC_Value FROM Config_CC_Counters " &
                   "WHERE CC_Counter = @TableID AND CC_pattern = @Pattern AND CC_ReservedFor IS NULL",
                   {mdGlobals.DBLayer.NewParameter("TableID", strTableID),
                    mdGlobals.DBLayer.NewParameter("Pattern", strPattern)},
                   -1, True
               ))
    End Function

    Private Function QueryCounterValuePattern(ByVal strPattern As String, ByVal strTableOrFieldID As String, ByVal strReservedFor As String) As String
        Return DBLayer.QueryCounterValuePattern(moExecLayer,
                   {DBLayer.NewParameter("TableID", strTableOrFieldID),
                    DBLayer.NewParameter("Pattern", strPattern),
                    DBLayer.NewParameter("ReservedFor", If(IsNotEmpty(strReservedFor), CObj(strReservedFor), DBNull.Value))}
        )
    End Function

    Private Sub UpdateCounters(ByVal strTableID As String, ByVal strValue As String, ByVal strPattern As String, ByVal strReservedFor As String)
        If String.IsNullOrWhiteSpace(strValue) Then Throw New MimevelException($"UpdateCounters called with empty strValue! strTableID={strTableID} strPattern={strPattern} strReservedFor={strReservedFor}")

        moExecLayer.ExecuteWithParametersNoTrace(
            "UPDATE Config_CC_Counters SET CC_Value = @Value " &
            "WHERE CC_Counter = @TableID AND CC_Pattern = @Pattern AND (CC_ReservedFor = @ReservedFor OR CC_ReservedFor IS NULL)",
            {mdGlobals.DBLayer.NewParameter("TableID", strTableID),
             mdGlobals.DBLayer.NewParameter("Value", strValue),
             mdGlobals.DBLayer.NewParameter("Pattern", strPattern),
             mdGlobals.DBLayer.NewParameter("ReservedFor", If(IsNotEmpty(strReservedFor), CObj(strReservedFor), DBNull.Value))},
            True, 0
            )
    End Sub

    Private Sub InsertNewCounter(ByVal strTableID As String, ByVal strValue As String, ByVal strPattern As String, ByVal strReservedFor As String)
        If String.IsNullOrWhiteSpace(strValue) Then Throw New MimevelException($"InsertNewCounter called with empty strValue! strTableID={strTableID} strPattern={strPattern} strReservedFor={strReservedFor}")
        Dim colParams As DbParameter() = {
            mdGlobals.DBLayer.NewParameter("TableID", strTableID),
            mdGlobals.DBLayer.NewParameter("Value", strValue),
            mdGlobals.DBLayer.NewParameter("Pattern", If(IsNotEmpty(strPattern), CObj(strPattern), DBNull.Value)),
            mdGlobals.DBLayer.NewParameter("ReservedFor", If(IsNotEmpty(strReservedFor), CObj(strReservedFor), DBNull.Value))
        }
        Dim strSelPart = "SELECT COUNT(*) FROM Config_CC_Counters " &
                         "WHERE CC_Counter = @TableID AND CC_Pattern = @Pattern " &
                         "AND CC_ReservedFor = @ReservedFor"

        strSelPart = If(IsEmpty(strReservedFor),
                     "SELECT COUNT(*) FROM Config_CC_Counters " &
                     "WHERE CC_Counter = @TableID AND CC_Pattern = @Pattern " &
                     "AND IsNull(CC_ReservedFor, '') = ''",
                     "SELECT COUNT(*) FROM Config_CC_Counters " &
                     "WHERE CC_Counter = @TableID AND CC_Pattern = @Pattern " &
                     "AND CC_ReservedFor = @ReservedFor"
                     )

        Dim nExisting = MakeInt(moExecLayer.ExecuteScalar(strSelPart, colParams, -1, True))
        If nExisting > 0 Then
            UpdateCounters(strTableID, strValue, strPattern, strReservedFor)
        Else
            ' ** INSERT cleanly with pattern
            Dim strSqlPart = "INSERT INTO Config_CC_Counters (CC_Counter, CC_Value, CC_Pattern, CC_ReservedFor, CC_Changed, CC_Owner) " &
                             "VALUES (@TableID, @Value, @Pattern,  @ReservedFor, 1, 'System')"

            moExecLayer.ExecuteWithParameters(strSqlPart, colParams, True, 0)

            ' ** Save in Table and update pattern-less if existing
            strSqlPart = "UPDATE Config_CC_Counters SET CC_Value = @Value " &
                         "WHERE CC_Counter = @TableID AND CC_Pattern = @Pattern AND CC_ReservedFor IS NULL"
            moExecLayer.ExecuteWithParametersNoTrace(strSqlPart,
                   {mdGlobals.DBLayer.NewParameter("TableID", strTableID),
                    mdGlobals.DBLayer.NewParameter("Value", strValue),
                    mdGlobals.DBLayer.NewParameter("Pattern", If(IsNotEmpty(strPattern), CObj(strPattern), DBNull.Value))},
                   True, 0
            )
        End If
    End Sub

    Private Function HexInc(ByVal strVal As String, ByVal nInc As Integer) As String
        HexInc = mSystemChar & Hex(If(IsNotEmpty(strVal), CLng(Val("&h" & strVal.Substring(1) & "&")), 0) + nInc).PadLeft(8, "0"c)
    End Function

    Private Shared Function GetMaxIDValueFromTable(ExecLayer As clExecLayer, ByVal strTableOrFieldID As String, ByVal strLike As String) As String
        ' aus strZiel den Feldnamen suchen (Eigenen Zielfeld-Durchgang)
        ' aus strZiel die Tabelle suchen (Eigenen Zieltabllen-Durchgang)

        Dim fieldMapEntry = If(strTableOrFieldID.Length > 2, FieldMap(strTableOrFieldID), TableMap(strTableOrFieldID).KeyField)
        Dim strSQL = $"SELECT MAX({fieldMapEntry.RealFieldName}) FROM {fieldMapEntry.Table.SQLTableName} WHERE " &
                clDataEngine.GetSQLPart(fieldMapEntry, strLike, False, enClause_Operator.Clause_Like)

        Return MakeText(ExecLayer.ExecuteScalar(strSQL))
    End Function

    Private Shared Function CheckIDUnique(ExecLayer As clExecLayer, ByVal strTableOrFieldID As String, ByVal strID As String) As Boolean
        ' Wichtig: Check welcher Zählerwert in den Zieltabellen verfügbar

        Dim fieldMapEntry = If(strTableOrFieldID.Length > 2, FieldMap(strTableOrFieldID), TableMap(strTableOrFieldID).KeyField)
        Dim strSQL = $"SELECT {fieldMapEntry.RealFieldName} FROM {fieldMapEntry.Table.SQLTableName} WHERE " &
                clDataEngine.GetSQLPart(fieldMapEntry, strID, False, enClause_Operator.Clause_Equals,)

        Return String.IsNullOrEmpty(MakeText(ExecLayer.ExecuteScalar(strSQL)))
    End Function

    Public Shared Function CalcNextNumber(ByVal strNumber As String, ByVal strPattern As String, Optional ByVal bDoNotIncrement As Boolean = False) As String
        Dim lngNumber As Long ' 22.5.2006: alt Integer
        Dim nCount As Integer = 0
        Dim strFixedLen As String
        Dim strChar As String
        Dim strReturn As String
        Dim nPos As Integer

        For nPos = 1 To Len(strPattern)
            strChar = Mid(strPattern, nPos, 1)
            If strChar = "#" Then
                nCount = nCount + 1
            ElseIf nPos <= Len(strNumber) Then
                Mid$(strNumber, nPos, 1) = "|"
            End If
        Next

        ' Bei Ticket#2012110710000095 wurde das Pattern "eA-###" verwendet, als die Nummer "eA-0098" vorgegeben war.
        ' Da ist beim Replace eine Zahl auf eine zweistellige reduziert worden. Fix: IF() davor einbauen die mitzählt
        strNumber = Replace(strNumber, "|", "", StringComparison.InvariantCulture)

        If bDoNotIncrement Then ' PO-2896, PO-2898
            lngNumber = MakeInt(strNumber)
        Else
            lngNumber = MakeInt(strNumber) + 1
        End If

        strFixedLen = clStrUtil.FixedLen(lngNumber, "0", nCount, clStrUtil.enAlignment.enAlignRight, True)

        strReturn = ""
        nCount = 0
        For nPos = 1 To Len(strPattern)
            strChar = Mid(strPattern, nPos, 1)
            If strChar = "#" Then
                nCount = nCount + 1
                strChar = Mid(strFixedLen, nCount, 1)
            End If
            strReturn = strReturn & strChar
        Next

        CalcNextNumber = strReturn
    End Function

    Public Sub DisposeDbConnection()
        If moExecLayer IsNot Nothing Then
            moExecLayer.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Erzeugt eine eindeutige Kurz-ID mit dem aktuellen Systemchar
    ''' </summary>
    ''' <param name="strTargetId">ID auf die dieser Kurzcode zeigen soll</param>
    ''' <param name="strTargetTable">Tabellen-ID der ID</param>
    ''' <param name="strTargetOwner">Owner-ID der ID</param>
    ''' <param name="strTargetAddonId">Zusatz-ID der ID (z.B. Schadensmeldungs-ID)</param>
    ''' <param name="strComment">Freies Bemerkungsfeld</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateUniqueShortCode(Optional ByVal strTargetId As String = Nothing, Optional ByVal strTargetTable As String = Nothing, Optional ByVal strTargetOwner As String = Nothing, Optional ByVal strTargetAddonId As String = Nothing, Optional ByVal strComment As String = Nothing) As String
        Static rnd As Random = New Random()

        SyncLock Me
            Dim ex As Exception = Nothing

            For counter As Integer = 20 To 0 Step -1
                Try
                    Dim lval As Long = rnd.[Next](Int32.MaxValue) \ 2 + rnd.[Next](Int32.MaxValue) \ 4 + 1500000
                    Dim code As New StringBuilder(8)
                    code.Append(Settings.DBProps.SystemChar.Value)

                    While lval > 0
                        Dim idx As Integer = CInt(lval Mod 35)
                        lval \= 35
                        code.Append("ABCDEFGHIJKLMNOPQRSTUVWXYZ123456789"(idx))
                    End While

                    If MakeBool(moExecLayer.ExecuteScalarThrowingErrors("IF NOT EXISTS (SELECT LK_ID FROM Agentur_LK_Links WHERE LK_ID=@ID) " &
                                                                     "BEGIN " &
                                                                     "INSERT INTO Agentur_LK_Links (LK_ID, LK_TargetId, LK_TargetTable, LK_TargetOwner, LK_TargetZusatzID, LK_Comment, LK_Changed, LK_Owner) " &
                                                                     "VALUES(@ID, @TargetId, @TargetTable, @TargetOwner, @TargetAddonId, @Comment, 1, @UID) SELECT 1 " &
                                                                     "END " &
                                                                     "ELSE SELECT 0",
                                                                     New DbParameter() {
                                                                     SqlParam("@ID", code.ToString()),
                                                                     SqlParam("@TargetId", strTargetId),
                                                                     SqlParam("@TargetTable", strTargetTable),
                                                                     SqlParam("@TargetOwner", strTargetOwner),
                                                                     SqlParam("@TargetAddonId", strTargetAddonId),
                                                                     SqlParam("@Comment", strComment),
                                                                     SqlParam("@UID", Settings.DBProps.UID.Value)},
                                                                     -1)) Then
                        Return code.ToString()

                    End If

                Catch exx As Exception
                    ex = exx

                    LogException("DB-Fehler in CounterValue. RetriesLeft=" & Str(counter), ex)

                    Thread.Sleep(200)

                    If moExecLayer.Connection Is Nothing OrElse moExecLayer.Connection.State <> ConnectionState.Open Then
                        moExecLayer = clDataEngine.GetNewDataBlock("clCounter.CounterValueInternal").ExecLayer
                    End If
                End Try
            Next

            ' Letzter Fehlgeschlagener Versuch
            ShowError(ex, _T("", Nothing), True)

            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Überprüft ob das Pattern erlaubte Zeichen verwendet.
    ''' </summary>
    ''' <param name="strContractPattern"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidateContractPattern(strContractPattern As String) As String
        Dim tmp As String = strContractPattern.Replace("#", "_")
        If tmp <> clStrUtil.StripSpaces(clStrUtil.StripChar(tmp, cstrAllowedChars & Settings.DBProps.AdditionalAllowedIDCharacters.Value, True)) Then
            Return _TF("Das Pattern {0} enthält nicht erlaubte Zeichen." & vbCrLf & "Erlaubte Zeichen: {1}", strContractPattern, cstrAllowedChars & Settings.DBProps.AdditionalAllowedIDCharacters.Value)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Überprüft ob der Key ausschließlich erlaubte Zeichen enthält
    ''' </summary>
    ''' <param name="strKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidateKey(strKey As String, strTableID As String) As Boolean
        If strTableID.IsAnyOf("46", "22", "26", "G1", "76", "7B", "74", "75", "98", "P5") Then Return True
        Return strKey = clStrUtil.StripChar(strKey, cstrAllowedChars & If(strTableID.Equals("2B"), "/", "") & Settings.DBProps.AdditionalAllowedIDCharacters.Value, False).Trim()
    End Function


End Class
