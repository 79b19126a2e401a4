' Represents one sync conflict between a local row and its server counterpart and resolves it,
' either automatically or from a merge result chosen elsewhere. AutoSolve picks a path from the
' conflict type and strategy flags. Deletion conflicts under force mode go to
' AutoSolveForceDelete. Concurrent edits first try AutoSolveClassic, and if that leaves
' differences they go on to log-table replay, forced overwrite or a script. Every solver changes
' the shared LocalData and ServerData rows in place before writing through clDataEngine. Shared
' helpers read the change log table into change sets, rebuild a record at a past time, and convert
' strategy flags to and from semicolon strings.
Imports System.Xml

Partial Public Class clMergeConflict
    Inherits clManagedClassWithIdentifier

    ''' <summary>
    ''' automerge changes sent from the client overwriting serverwins
    ''' </summary>
    Public Enum enWinner
        Client

        Server

    End Enum

    ''' <summary>
    ''' Winner of a MergeResult. AutoSolveForceDelete and SolveConflict test only for enServer, so
    ''' every other value, enMerge included, takes the local-wins branch.
    ''' </summary>
    Public Enum enConflictWinner
        enServer
        enLocal
        enMerge
    End Enum

    ''' <summary>
    ''' AutoSolve resolves only the two deletion types (in force mode) and enModifiedConcurrently.
    ''' Every other type returns False there, and in SolveConflict enMergeForDataAcquisition reaches
    ''' no branch at all.
    ''' </summary>
    Public Enum enConflictType
        ''' <summary>
        ''' on local device the data has been changed since the last sync.
        ''' ServerData contains the same dataset, but with changes on the Server
        ''' </summary>
        enModifiedConcurrently

        ''' <summary>
        ''' data has been deleted on the client device.
        ''' ServerData is still an existing dataset that was modified since the last sync on the server.
        ''' </summary>
        enDeletedLocally

        ''' <summary>
        ''' data has been deleted on the server.
        ''' this record was modified since last replication on the local device
        ''' </summary>
        enDeletedOnServer

        ''' <summary>
        ''' customforms can be replaced by newer versions. this conflict occurs if the user has selected different customforms on different devices
        ''' </summary>
        enMergeForDataAcquisition

        ''' <summary>
        ''' In SolveConflict the merge row for this type is written unchanged, tagged as a
        ''' change-request merge instead of a sync merge.
        ''' </summary>
        enMergeForChangeRequest
    End Enum

    ''' <summary>
    ''' Pairs the chosen side with the row to write. The deletion branches also take Owner and Key
    ''' from Row to address the table-94 statements.
    ''' </summary>
    Public Structure MergeResult
        Public Winner As clMergeConflict.enConflictWinner
        Public Row As clRowData

        Public Sub New(nWinner As enConflictWinner, oRow As clRowData)
            Winner = nWinner
            Row = oRow
        End Sub


    End Structure

    ''' <summary>
    ''' Adds the log action and timestamp to a change set. The constructor casts the raw integer
    ''' read from the log's action column.
    ''' </summary>
    Public Class clChangeSetEx
        Inherits clDbLogReader.clChangeSet
        Public ReadOnly action As clDataChangeEventMgr.enChangeEventMessageType
        Public ReadOnly time As DateTime

        Public Sub New(action As Integer, dtTime As DateTime)
            Me.action = CType(action, clDataChangeEventMgr.enChangeEventMessageType)
            Me.time = dtTime
        End Sub
    End Class

    ''' <summary>
    ''' Holds the raw XML of a MergeConflict log entry. Its action is fixed to MergeConflict, and
    ''' its time is the moment of construction rather than the logged creation time.
    ''' </summary>
    Public Class clChangeSetMergeConflict
        Inherits clChangeSetEx

        Public ReadOnly infoXml As String

        Public Sub New(infoXml As String)
            MyBase.New(CInt(clDataChangeEventMgr.enChangeEventMessageType.MergeConflict), Date.Now)
            Me.infoXml = infoXml
        End Sub
    End Class

    ''' <summary>
    ''' Both rows are changed in place by the solvers, so after AutoSolve they no longer hold the
    ''' values they had when the conflict was built.
    ''' </summary>
    Public ServerData As clRowData
    Public LocalData As clRowData
    ''' <summary>
    ''' Set only by AutoSolveForceDelete. It holds the surviving row, or Nothing when the record
    ''' ends up deleted or only the table-94 entries were updated.
    ''' </summary>
    Public ResultData As clRowData
    Public ConflictType As enConflictType

    ''' <summary>
    ''' Identifier is copied from the local row, so oLocalData must not be Nothing. ResultData stays
    ''' unset until a force-delete solve runs.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, oLocalData As clRowData, oServerData As clRowData, lConflictType As enConflictType)
        MyBase.New(DataBlock)
        ServerData = oServerData
        LocalData = oLocalData
        ConflictType = lConflictType
        Identifier = oLocalData.Identifier
    End Sub

    Public Function AutoSolve(strategy As clSyncSystem.enConflictSolvingStrategy) As Boolean
        ' Deletion conflicts are force-solved only when the mode bits equal enForce and the
        ' smart-merge bit is clear. Example: enForce or enPreferServerChanges on enDeletedOnServer
        ' goes to AutoSolveForceDelete with only enPreferServerChanges left. Any other mode lets
        ' deletions fall through to the final Return False.
        If (ConflictType = enConflictType.enDeletedOnServer OrElse ConflictType = enConflictType.enDeletedLocally) AndAlso
            (strategy And clSyncSystem.enConflictSolvingStrategy.ModeMask) = clSyncSystem.enConflictSolvingStrategy.enForce AndAlso
            (strategy And clSyncSystem.enConflictSolvingStrategy.enSmartMerge) <> clSyncSystem.enConflictSolvingStrategy.enSmartMerge Then
            ' Only the additional flags are passed on, so the solver sees the prefer-server and
            ' smart bits without the mode.
            Return AutoSolveForceDelete(strategy And clSyncSystem.enConflictSolvingStrategy.AdditionalFlagsMask)
        End If

        If ConflictType = enConflictType.enModifiedConcurrently Then
            ' The classic pass may already persist partial adjustments, even when it returns False
            ' and the mode-specific solver then runs on the adjusted rows.
            If AutoSolveClassic() Then
                Return True
            Else
                ' The conflict is logged before any mode is applied, so it is recorded even in
                ' classic mode, where it then stays unsolved.
                clSyncSystem.LogSingleMergeConflict(DataBlock, Me)
                Select Case strategy And clSyncSystem.enConflictSolvingStrategy.ModeMask
                    Case clSyncSystem.enConflictSolvingStrategy.enClassic
                        Return False

                    Case clSyncSystem.enConflictSolvingStrategy.enTroughLogTable
                        Return AutoSolveTroughLogTable(strategy And clSyncSystem.enConflictSolvingStrategy.AdditionalFlagsMask)

                    Case clSyncSystem.enConflictSolvingStrategy.enForce
                        Return AutoSolveForceOverwrite(strategy And clSyncSystem.enConflictSolvingStrategy.AdditionalFlagsMask)

                    Case clSyncSystem.enConflictSolvingStrategy.enScript
                        Return AutoSolveTroughScript(strategy And clSyncSystem.enConflictSolvingStrategy.AdditionalFlagsMask)
                End Select
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Im Client erstellte Daten werden im ServerData eingetragen
    ''' Im Server erstellte Werte im lokalen Record
    ''' </summary>
    ''' <returns></returns>
    Public Function AutoSolveClassic() As Boolean
        ' Set whenever any field was adjusted, which decides whether the local row is saved at the
        ' end.
        Dim RetVal As Boolean = False

        ' Local.Diff(Server) yields the differing fields carrying the server's values, as the
        ' later use of oField.ValueString as the server XML shows.
        Dim ServerDataDiff As clRowData = DiffWithServerValues()

        For Each oField As clRowData.clFieldData In ServerDataDiff.ToFieldDataArray
            Select Case oField.FieldID
                ' For these four field IDs the server value is always taken into the local row.
                Case "50802", "50803", "50606", "B0606"
                    LocalData.SetFieldData(oField)
                    RetVal = True

                Case "91001"
                    ' Field 91001 holds XML with a custom-form version. Both sides are beautified
                    ' and trimmed so that formatting alone does not count as a difference.
                    Dim localXml As String = BeautifyXML(LocalData.FieldData("91001", Nothing).ValueString).Trim
                    Dim serverXml As String = BeautifyXML(oField.ValueString).Trim

                    Dim localVersionString = GetCustomFormVersion(localXml)
                    Dim serverVersionString = GetCustomFormVersion(serverXml)

                    ' If neither document carries a version, no side is chosen and the field stays
                    ' different, which keeps the final Diff non-empty.
                    If localVersionString > 0 OrElse serverVersionString > 0 Then
                        Dim winner As enWinner
                        If serverVersionString = 0 Then
                            ' serverVersion = 0 means there is no version tag in the server document;
                            ' the server customform has changed the schema of the document
                            winner = If(StripCustomFormVersionTag(localXml) = serverXml, enWinner.Client, enWinner.Server)

                        ElseIf localVersionString = 0 Then
                            ' The local document has no version tag, so the server wins only when
                            ' its text with the version tag stripped equals the local text.
                            winner = If((StripCustomFormVersionTag(serverXml) = localXml) = True, enWinner.Server, enWinner.Client)
                        Else
                            ' Both sides are versioned, so the higher version wins and ties go to
                            ' the client. Example: local 3 against server 2 gives Client, and 2
                            ' against 2 also gives Client.
                            winner = If(localVersionString >= serverVersionString, enWinner.Client, enWinner.Server)
                        End If

                        If winner = enWinner.Client Then
                            ' The client form wins. The local row adopts the server replication
                            ' date, and the server row takes the form XML together with its three
                            ' companion fields, so the two rows agree on all four.
                            LocalData.ReplicationDate = ServerData.ReplicationDate

                            ServerData.SetFieldData(LocalData.FieldData("91001", Nothing))
                            ServerData.SetFieldData(LocalData.FieldData("91801", Nothing))
                            ServerData.SetFieldData(LocalData.FieldData("91907", Nothing))
                            ServerData.SetFieldData(LocalData.FieldData("91908", Nothing))
                        Else
                            ' The server wins, so only the form XML itself is copied into the
                            ' local row.
                            LocalData.SetFieldData(oField)
                        End If
                        RetVal = True
                    End If

            End Select

            ' This check runs for every differing field of table 21 apart from 21901, independent
            ' of the Select above.
            If oField.Field.TableID = "21" AndAlso oField.Field.FieldID <> "21901" Then
                ' When the local row has a 21901 value, the field is filled in only if both sides
                ' have a 21901 date and the two dates are equal. Otherwise the field is skipped.
                If LocalData.FieldData("21901", Nothing).Value IsNot Nothing Then
                    Dim dtChangeDateServer As Date? = ServerData.FieldData("21901", Nothing).ValueDateNullable
                    Dim dtChangeDateLocal As Date? = LocalData.FieldData("21901", Nothing).ValueDateNullable
                    If Not (dtChangeDateServer.HasValue AndAlso dtChangeDateLocal.HasValue AndAlso dtChangeDateServer.Value = dtChangeDateLocal.Value) Then Continue For
                End If
                Dim oServerValue As Object = ServerData.FieldData(oField.FieldID, Nothing).Value
                ' An empty server value (Nothing, or text that MakeText renders as "") is filled
                ' from the local row. Example: server "" and local "abc" gives server "abc", and
                ' that difference disappears.
                If oServerValue Is Nothing OrElse MakeText(oServerValue) = "" Then
                    ServerData.SetFieldData(LocalData.FieldData(oField.FieldID, Nothing))
                    RetVal = True
                End If
            End If

        Next

        If RetVal Then
            ' The server's replication-date field is copied only when it has a value. Only the
            ' local row is saved, and the changes made to ServerData live only in memory.
            If ServerData.FieldData(Identifier.Table.ReplicationDateField, Nothing).Value IsNot Nothing Then LocalData.SetFieldData(ServerData.FieldData(Identifier.Table.ReplicationDateField, Nothing))
            clDataEngine.UpdateData_Sync(DataBlock, LocalData, User.UserID & ";sync;automerge")
        End If

        ' The conflict counts as solved only if no field difference remains after the adjustments.
        Return DiffWithServerValues().Empty

    End Function

    ''' <summary>
    ''' Decides one field for smart merge. For booleans a True on either side wins, which is an OR;
    ''' when both are False the preferred side wins. For other types a non-empty text wins, the
    ''' preferred side is checked first, and when both are empty the preferred side wins.
    ''' </summary>
    Private Shared Function GetSmartMergeWinner(clientFieldData As clRowData.clFieldData, serverFieldData As clRowData.clFieldData, preferClient As Boolean) As enWinner
        If clientFieldData.Field.FieldType = enFieldType.enBool Then
            ' entweder client oder server. Smart-Merge bedeutet daher ODER
            If preferClient Then
                ' wenn client preferred wird wenn client oder server ja enthält eine 1
                If clientFieldData.ValueBoolean Then
                    Return enWinner.Client
                ElseIf serverFieldData.ValueBoolean Then
                    Return enWinner.Server
                Else
                    Return enWinner.Client
                End If
            Else
                If serverFieldData.ValueBoolean Then
                    Return enWinner.Server
                ElseIf clientFieldData.ValueBoolean Then
                    Return enWinner.Client
                Else
                    Return enWinner.Server
                End If
            End If
        End If

        ' Example with preferClient False, server "" and client "x": the server text is empty, so
        ' Client wins.
        If preferClient Then
            If Not String.IsNullOrEmpty(MakeText(clientFieldData.Value)) Then
                Return enWinner.Client
            ElseIf Not String.IsNullOrEmpty(MakeText(serverFieldData.Value)) Then
                Return enWinner.Server
            Else
                Return enWinner.Client
            End If
        Else
            If Not String.IsNullOrEmpty(MakeText(serverFieldData.Value)) Then
                Return enWinner.Server
            ElseIf Not String.IsNullOrEmpty(MakeText(clientFieldData.Value)) Then
                Return enWinner.Client
            Else
                Return enWinner.Server
            End If
        End If
    End Function

    ''' <summary>
    ''' Server wins is not clear. Server does not store the client values. So client wins means in the server values the client values are not L6, oder L4 entries
    ''' "server-wins" ignoriert ModifiedConcurrently- Conflict bleibt bestehen und werte werden verschmolzen
    ''' "client-wins" renamt den Log-Eintrag der verworfenen Datensätze und erstellt mit dem neuen Namen den newLogEntry
    ''' </summary>
    ''' <param name="strategyFlags"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AutoSolveForceOverwrite(strategyFlags As clSyncSystem.enConflictSolvingStrategy) As Boolean
        ' Client is preferred whenever the prefer-server bit is absent.
        Dim preferClient = ((strategyFlags And clSyncSystem.enConflictSolvingStrategy.enPreferServerChanges) = 0)
        Dim smartMerge = ((strategyFlags And clSyncSystem.enConflictSolvingStrategy.enSmartMerge) <> 0)

        Dim strategyString = ""

        ' Snapshot taken before any change, used as the old XML in the auto-resolve log entry.
        Dim logLoaderData As clRowData = LocalData.Clone

        ' Set before the writes so that the saved local row carries the server's replication date.
        LocalData.ReplicationDate = ServerData.ReplicationDate
        ' The diff is built once, before the loop. When the client is preferred it carries the
        ' local values; otherwise it carries the server values.
        For Each oField In If(preferClient, DiffWithLocalValues(), DiffWithServerValues()).ToFieldDataArray
            If oField.Field.Group = "5" Then
                'LOG_Merge_Exempt_fields
            Else
                ' Without smart merge the diff value is copied wholesale onto the losing side.
                If Not smartMerge Then
                    If preferClient Then
                        ServerData.SetFieldData(oField)
                        ' strategyString ends up reflecting the last processed field, and stays ""
                        ' when no field outside group 5 differs.
                        strategyString = ";clientwins"
                    Else
                        LocalData.SetFieldData(oField)
                        strategyString = ";serverwins"
                    End If
                Else
                    ' Smart merge reads the current value of that field from both rows, not the
                    ' diff value, and copies the winning side onto the other.
                    Select Case GetSmartMergeWinner(LocalData.FieldData(oField.Field, Nothing), ServerData.FieldData(oField.Field, Nothing), preferClient)
                        Case enWinner.Client
                            ServerData.SetFieldData(LocalData.FieldData(oField.Field, Nothing))
                            strategyString = ";smartmerge;clientwins"

                        Case enWinner.Server
                            LocalData.SetFieldData(ServerData.FieldData(oField.Field, Nothing))
                            strategyString = ";smartmerge;serverwins"

                    End Select

                End If
            End If
        Next

        ' Only LocalData is written. In the client-wins branches it already held the local values,
        ' so the write mainly stores the new replication date and any server values smart merge
        ' chose.
        clDataEngine.UpdateData_Sync(DataBlock, LocalData, User.UserID & ";sync;automerge(force);" & strategyString)
        LogAutoMergeSolved(logLoaderData.ToXML(False, False, False, False, False, False, Nothing, True, False), LocalData.ToXML(False, False, False, False, False, False, Nothing, True, False), "(force)" & strategyString)

        ' Returns True whatever the write outcome.
        Return True
    End Function

    Public Function AutoSolveForceDelete(strategyFlags As clSyncSystem.enConflictSolvingStrategy) As Boolean
        Dim mergeResult As clMergeConflict.MergeResult

        If ((strategyFlags And clSyncSystem.enConflictSolvingStrategy.enPreferServerChanges) = 0) Then
            ' The row is a diff between the two sides, not a full record. Its Owner and Key still
            ' address the table-94 statements below.
            mergeResult = New clMergeConflict.MergeResult(clMergeConflict.enConflictWinner.enLocal, Me.DiffWithLocalValues)
        Else
            mergeResult = New clMergeConflict.MergeResult(clMergeConflict.enConflictWinner.enServer, Me.DiffWithServerValues)
        End If

        If Me.ConflictType = clMergeConflict.enConflictType.enDeletedOnServer Then
            ' When the server's deletion wins, the row is first written without the changed flag
            ' and with the server replication date, then deleted locally.
            If mergeResult.Winner = clMergeConflict.enConflictWinner.enServer Then
                'und neue Werte mit ReplicationDate eintragen und Replicated - Flag löschen
                mergeResult.Row.Changed = False
                mergeResult.Row.ReplicationDate = ServerData.ReplicationDate
                clDataEngine.UpdateData_NoChangedFlag_Sync(Me.DataBlock, mergeResult.Row, User.UserID & ";sync;automerge(force);serverwins")

                'Serverwerte löschen
                clDataEngine.DeleteData_Sync(Me.DataBlock, mergeResult.Row, User.UserID & ";sync;automerge(force);serverwins")

                Me.ResultData = Nothing
            Else
                'der lokale Datensatz wird auf jeden Fall gewinnen
                'und neue Werte mit ReplicationDate eintragen und replicated - Flag setzen
                mergeResult.Row.Changed = True
                mergeResult.Row.ReplicationDate = ServerData.ReplicationDate
                clDataEngine.UpdateData_Sync(Me.DataBlock, mergeResult.Row, User.UserID & ";sync;automerge(force);clientwins")

                Me.ResultData = mergeResult.Row
            End If
            ' Returns True whatever the writes report.
            Return True

        ElseIf Me.ConflictType = clMergeConflict.enConflictType.enDeletedLocally Then
            'Selectives Reload verfahren
            Dim oStmt = New clSQLQuery(Me.DataBlock)

            ' The server's record wins over the local deletion. Entries in table 94 matching owner
            ' and key are deleted, and the full ServerData row is re-added without the changed
            ' flag.
            If mergeResult.Winner = clMergeConflict.enConflictWinner.enServer Then
                'und Werte wieder eintragen und die ReplicationDate aktualisieren
                oStmt.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE
                oStmt.AddTable("94", "")
                oStmt.AddSimpleWhereClause("94999", mergeResult.Row.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                oStmt.AddSimpleWhereClause("94002", mergeResult.Row.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                Dim oErr As clError = oStmt.Execute

                clDataEngine.AddNewData_NoChangedFlag_Sync(Me.DataBlock, Me.ServerData, User.UserID & ";sync;automerge(force);restoredeleted;serverwins")

                Me.ResultData = Me.ServerData
                ' The result reflects only the delete statement.
                Return oErr.IsOk
            Else
                'der lokale Datensatz gewinnt auf jeden Fall
                'und neue Werte mit ReplicationDate eintragen und "exists" auf TRUE setzen
                oStmt.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                oStmt.AddTable("94", "")
                oStmt.AddFieldAndValue("94901", Me.ServerData.ReplicationDate, clSQLQuery.enExpressionType.NormalField)
                oStmt.AddFieldAndValue("94900", True, clSQLQuery.enExpressionType.NormalField)
                oStmt.AddSimpleWhereClause("94999", mergeResult.Row.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                oStmt.AddSimpleWhereClause("94002", mergeResult.Row.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

                Me.ResultData = Nothing
                Return oStmt.Execute.IsOk
            End If
        End If

        ' Conflict types other than the two deletion types are not handled here.
        Return False
    End Function

    ''' <summary>
    ''' Replays the log backwards from the current local values to rebuild the state at the last
    ''' replication, then merges the changes made since then.
    ''' </summary>
    Public Function AutoSolveTroughLogTable(strategyFlags As clSyncSystem.enConflictSolvingStrategy) As Boolean
        Dim strategyString = ""

        ' alte log-Einträge ab replicationDate finden
        Dim changeSets As List(Of clChangeSetEx) = FindLogEntriesForConflictingRecord(Me.Identifier, Me.LocalData.ReplicationDate)

        'Field-Verären nachvollziehen -> Werte vergleichen
        Dim allFieldsMatchOldValues = True

        ' Snapshot used as the old XML of the auto-resolve log entry.
        Dim preLocalData = Me.LocalData.Clone

        ' Rolled back change by change. Change sets arrive newest first, so each old value takes
        ' the row one step further into the past.
        Dim temporaryLocalData = Me.LocalData.Clone
        For Each changeSet In changeSets
            For Each change In changeSet.Values
                ' Fields whose third character is '5' are skipped.
                If change.FieldID(2) = "5"c Then Continue For

                ' A field ID ending in "000" is a key change, which cannot be replayed. The GoTo
                ' skips the rest of this change set and goes on with the next one.
                If change.FieldID.EndsWith("000") Then
                    Dim errmsg = "Hinweis: Änderungen des RecordIdentifiers wird derzeit vom MergConflictLogResolver nicht unterstützt! changeSet.GetChangedRowIdentifier()=" & change.AlterWert & " -> " & change.NeuerWert
                    TraceWarn(errmsg)
                    strategyString &= errmsg & vbNewLine
                    allFieldsMatchOldValues = False
                    GoTo continueParentLoop
                End If

                ' The replay is valid only if the value reached so far equals the logged new
                ' value. Otherwise local changes are missing from the log.
                If temporaryLocalData.FieldData(change.FieldID, Nothing).ValueStringNullable <> change.NeuerWert Then
                    Dim errmsg = "Hinweis: Der lokale Wert entspricht nicht dem erwarteten Wert aus der Änderungsverfolgung."
                    allFieldsMatchOldValues = False
                    strategyString &= errmsg & vbNewLine
                    GoTo continueParentLoop
                End If

                temporaryLocalData.SetFieldData(change.FieldID, change.AlterWert, False)
            Next

continueParentLoop:
        Next

        ' Any mismatch or key change hands the conflict to AutoSolveForceOverwrite with the same
        ' flags.
        If Not allFieldsMatchOldValues Then
            ' Wenn laut log-Tabelle lokal Daten nicht übereinstimmen -> dann wird mit classic weitergemacht
            Return AutoSolveForceOverwrite(strategyFlags)
        End If

        If (strategyFlags And clSyncSystem.enConflictSolvingStrategy.enPreferServerChanges) > 0 Then
            ' Base.Diff(Server) gives the fields the server changed since the base, so local-only
            ' edits survive. Example: base A=1, B=1, local A=2 and server B=3 gives local A=2,
            ' B=3. Fields ending in "901" are kept out.
            For Each field In temporaryLocalData.Diff(Me.ServerData, False, False).ToFieldDataArray
                If field.FieldID.EndsWith("901") Then Continue For

                Me.LocalData.SetFieldData(field)
            Next
            'erzeuge neue ReplicationDate=serverRD und fasse die Logeinträge von da an aufeinander
            Me.LocalData.ReplicationDate = Me.ServerData.ReplicationDate

            clDataEngine.UpdateData_Sync(Me.DataBlock, Me.LocalData, User.UserID & ";sync;automerge(log-srvwin)")
            'falls Update aufgrund Identifier in DB (aktuell) nicht durchgeführt werden kann, versuchen die verbliebenen
            'änderungen auf dem Client ab neuer Replicationdate erneut zu mergen -> dies sorgt dann für neuen konflikt

            LogAutoMergeSolved(preLocalData.ToXML(False, False, False, False, False, False, Nothing, True, False), LocalData.ToXML(False, False, False, False, False, False, Nothing, True, False), "(log-srvwin)")

        Else
            ' Base.Diff(Local) gives the fields changed locally since the base, and these
            ' overwrite the server row. Example: base A=1, local A=2 and server A=5 gives a saved
            ' row with A=2.
            For Each oField In temporaryLocalData.Diff(Me.LocalData, False, False).ToFieldDataArray
                If oField.FieldID.EndsWith("901") Then Continue For

                Me.ServerData.SetFieldData(oField)
            Next
            'erzeuge neue ReplicationDate=serverRD und fasse die Logeinträge von da an aufeinander
            'Me.ServerData ReplicationDate bleibt wie sie ist!
            'falls Update aufgrund Identifier in DB (aktuell) nicht durchgeführt werden kann, versuchen die verbliebenen
            'änderungen auf dem Client ab neuer Replicationdate erneut zu mergen -> dies sorgt dann für neuen konflikt

            clDataEngine.UpdateData_Sync(Me.DataBlock, Me.ServerData, User.UserID & ";sync;automerge(log-cltwin)")

            LogAutoMergeSolved(preLocalData.ToXML(False, False, False, False, False, False, Nothing, True, False), Me.ServerData.ToXML(False, False, False, False, False, False, Nothing, True, False), "(log-cltwin)")
        End If

        ' Returns True once either branch has run, without checking the write.
        Return True
    End Function

    ''' <summary>
    ''' Das Script MergeConflict.AutoSolve (Modul Sync/MergeConflict) löst den Konflikt über SolveConflict
    ''' und gibt True zurück, wenn er gelöst ist.
    ''' </summary>
    Public Function AutoSolveTroughScript(strategyFlags As clSyncSystem.enConflictSolvingStrategy) As Boolean
        ' The script receives this instance and the flags, and its return value is converted with
        ' MakeBool.
        Dim oVBA As New clVBA(DataBlock, "clMergeConflict.AutoSolveTroughScript")
        Return MakeBool(oVBA.ExecuteScript("Sync/MergeConflict", "AutoSolve", Me, strategyFlags))
    End Function

    Private Function FindLogEntriesForConflictingRecord(moIdentifier As clRowIdentifier, lastReplicationDate As Date) As List(Of clChangeSetEx)
        'Alle vom Server gesendeten Daten beginnend mit dem nächsten log-Eintrag nach der lastServerReplicationDate durchgehen und neuwerte eintragen
        Dim changeTypes = clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.ChangeID
        ' Covers additions, updates, deletions and ID changes since the local replication date, up
        ' to 10000 entries.
        Return FindLogEntriesForConflictingRecord(Me.DataBlock, moIdentifier, lastReplicationDate, 10000, changeTypes)
    End Function

    ''' <summary>
    ''' Reads the log entries for one record into change sets, newest first, with field values as
    ''' old/new pairs.
    ''' </summary>
    Public Shared Function FindLogEntriesForConflictingRecord(DataBlock As clDataBlock, moIdentifier As clRowIdentifier, lastReplicationDate As Date?, limit As Integer, changeTypes As clDataChangeEventMgr.enChangeEventMessageType) As List(Of clChangeSetEx)
        ' A date with zero ticks is treated as no lower bound, so the whole history is read.
        If lastReplicationDate.HasValue AndAlso lastReplicationDate.Value.Ticks = 0 Then lastReplicationDate = Nothing
        Dim sSQL = "SELECT TOP " & limit & " LO_DataOld, LO_DataNew, LO_Action, LO_ID, LO_Created, LO_CreatedBy FROM Config_LO_Log"

        ' The owner filter is added only when the identifier has an owner, and the @Owner
        ' parameter is added under the same condition below.
        sSQL &= vbNewLine & " WHERE LO_TableID = @Tbl AND LO_UniqueID = @ID " & If(String.IsNullOrEmpty(moIdentifier.Owner), "", "AND LO_Owner = @Owner ")
        ' LO_Action is ANDed bitwise with the requested types, so an entry matches if it shares
        ' any bit with them.
        sSQL &= If(lastReplicationDate.HasValue, " AND LO_ReplicationDate >= @StartDate ", "") & " AND (LO_Action & " & CInt(changeTypes) & ") <> 0"

        Dim parameters As New List(Of Data.Common.DbParameter)

        parameters.Add(DBLayer.NewParameter("@Tbl", moIdentifier.Table.TableID))
        parameters.Add(DBLayer.NewParameter("@ID", moIdentifier.Key))

        If Not String.IsNullOrEmpty(moIdentifier.Owner) Then
            parameters.Add(DBLayer.NewParameter("@Owner", moIdentifier.Owner))
        End If

        If lastReplicationDate.HasValue Then
            parameters.Add(DBLayer.NewParameter("@StartDate", lastReplicationDate))
        End If

        ' Newest first, which the log-table replay and RestoreRecordAtTimepointFromLog depend on.
        sSQL &= " ORDER BY LO_ID DESC"
        Dim dRecord As DataRow
        Dim oResult As New List(Of clChangeSetEx)

        Dim cmd As Data.Common.DbCommand = Nothing
        DBLayer.GetSqlStringFromCommandAndParameters(sSQL, parameters.ToArray())
        Dim dt As DataTable = DataBlock.ExecLayer.ExecuteDataTable(sSQL, parameters, cmd, True, -1)
        For Each dRecord In dt.Rows
            Dim r As Object() = dRecord.ItemArray
            ' Column 2 is the action and column 4 the creation time, both read by position from
            ' the SELECT list.
            Dim changeSet As New clChangeSetEx(DirectCast(r(2), Integer), DirectCast(r(4), Date))

            ' A DBNull snapshot becomes Nothing, which marks the side as absent, as for an added
            ' or deleted record.
            Dim oldData As Dictionary(Of String, String) = ParseChangeLogXml(DirectCast(If(r(0) Is DBNull.Value, Nothing, r(0)), String))
            Dim newData As Dictionary(Of String, String) = ParseChangeLogXml(DirectCast(If(r(1) Is DBNull.Value, Nothing, r(1)), String))
            ' For updates whose old and new snapshots differ in field count, fields whose third
            ' character is '9' are removed from both, and then the counts must match.
            If oldData IsNot Nothing AndAlso newData IsNot Nothing AndAlso oldData.Count <> newData.Count AndAlso changeSet.action = clDataChangeEventMgr.enChangeEventMessageType.Update Then
                ' if a table is converted to userdef or vice versa and the sync user wits, the xml contains two
                ' different versions of the fields for the two tables, so they have to be removed here

                Dim oldKeys = newData.Keys
                ' die senkrechte Version des Feldes aus dem log entfernen, da beim Logging der Prozess nicht wissen kann,
                ' ob das Feld als gemeinsam benutzt oder als waagerecht benutzt markiert ist 
                ' (negativ benutzerdefiniert). Die alte (löschbare Version) des Feldes darf aber nur dann gemerged
                ' werden, wenn das Feld im Server positiv benuzerdefiniert ist
                For Each oldCustomFieldID In oldKeys.Where(Function(x) x(2) = "9").ToArray
                    ' ToArray takes a copy of the keys first, so removing from the dictionaries
                    ' during the loop is allowed.
                    newData.Remove(oldCustomFieldID)
                    oldData.Remove(oldCustomFieldID)
                Next

                If oldData.Count <> newData.Count Then Throw New mimevel.common.Exceptions.MimevelException("invalid change set: field count does not match between old and new")
            End If

            ' A MergeConflict entry is replaced by a change set holding the raw new XML. The
            ' fields are still added from the parsed snapshots below.
            If CInt(r(2)) = CInt(clDataChangeEventMgr.enChangeEventMessageType.MergeConflict) Then changeSet = New clChangeSetMergeConflict(DirectCast(If(r(1) Is DBNull.Value, Nothing, r(1)), String))

            ' The change set's row points at the log entry itself, keyed by LO_ID, with the ID,
            ' creation time and creator stored in its fields.
            changeSet.Row = New clRowData(New clRowIdentifier(dRecord(3).ToString, xtbl.LO.Table.DefaultOwner(), xtbl.LO.Table))
            changeSet.Row.SetFieldData("9C000", dRecord(3), False)
            changeSet.Row.SetFieldData("9C903", dRecord(4), False)
            changeSet.Row.SetFieldData("9C904", dRecord(5), False)
            changeSet.Row.Status = clRowData.enRowStatus.enReady

            ' Keys come from the old snapshot when there is one, otherwise from the new one, which
            ' is the case for added records.
            Dim fieldIds As Dictionary(Of String, String).KeyCollection = If(oldData IsNot Nothing, oldData.Keys, newData.Keys)
            For Each fieldID As String In fieldIds
                Dim alterWert As String = If(oldData IsNot Nothing, oldData(fieldID), Nothing)
                Dim neuerWert As String = If(newData IsNot Nothing, newData(fieldID), Nothing)

                Try
                    'Field-Veränderung loggen
                    If fieldID.EndsWith("902") Then
                        Continue For
                    Else
                        If DataBlock.FieldMap.ContainsKey(fieldID) = False Then
                            LogError("clMergeConflict.FindLogEntriesForConflictingRecord", "FieldID " & fieldID & " does not exist", Nothing)
                            Continue For
                        End If
                        Dim Field As FieldMap.Entry = DataBlock.FieldMap(fieldID)
                        If Field.FieldType = enFieldType.enBool Then
                            ' Missing boolean values become "False", except the old value of an
                            ' AddNew entry, which stays Nothing.
                            If alterWert = Nothing AndAlso changeSet.action <> clDataChangeEventMgr.enChangeEventMessageType.AddNew Then alterWert = "False"
                            If neuerWert = Nothing Then neuerWert = "False"
                        End If

                        Dim oldNew As New clDbLogReader.clOldNew(Field, alterWert, neuerWert)

                        changeSet.Add(Field, oldNew)
                    End If

                Catch ex As Exception
                    ' A failure on one field is logged and the loop continues with the next field.
                    LogException("FieldID " & fieldID & " not found", ex)
                End Try

            Next

            oResult.Add(changeSet)
        Next

        Return oResult
    End Function

    ''' <summary>
    ''' Ermittlung der Daten
    ''' </summary>
    ''' <param name="oDataBlock">datablock to read change set</param>
    ''' <param name="rid">Identifier des Zeitrisses</param>  
    ''' <param name="dtUntil">Zeitpunkt zu dem der Zugriff rückgängig gemacht werden soll</param>
    ''' <returns>rowdata mit Werten wie zum angefordertem Zeitpunkt vorhanden</returns>
    Public Shared Function RestoreRecordAtTimepointFromLog(oDataBlock As clDataBlock, rid As clRowIdentifier, dtUntil As Date) As clRowData
        ' Rebuilds a record from its full log history into a new row marked for adding.
        Dim actChangeSets As List(Of clChangeSetEx)
        'Alle neuWerte seit dtUntil bis jetzt zurücknehmen und den Datensatz neu eintragen

        actChangeSets = FindLogEntriesForConflictingRecord(oDataBlock, rid, Nothing, 10000, clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.ChangeID)
        'jetzt müsste es sortiert sein beginnend mit dem aktuellsten...
        'beginnend bei dem ältesten:
        'Alte Werte eintragen bis über gewünschten Zeitpunkt
        actChangeSets.Reverse()
        ' The row starts empty, so fields never touched by the processed entries stay unset.
        Dim data = New clRowData(rid)
        data.Status = clRowData.enRowStatus.enPreparedForAdding

        For Each actChangeSet In actChangeSets
            ' Im log überall die ursprünglichen Werte vorhanden
            ' Hier ist schluss
            If actChangeSet.time > dtUntil Then Exit For

            For Each change In actChangeSet.Values
                If change.FieldID(2) = "5"c Then Continue For
                ' Key changes cannot be applied to the rebuilt row, so they abort the restore with
                ' an exception.
                If change.FieldID.EndsWith("000") Then
                    Dim errmsg = "Hinweis: Änderungen des RecordIdentifiers wird derzeit vom MergConflictLogResolver nicht unterstützt! changeSet.GetChangedRowIdentifier()=" & change.AlterWert & " -> " & change.NeuerWert
                    TraceWarn(errmsg)
                    Throw New mimevel.common.Exceptions.MimevelException(errmsg)
                End If

                ' Each field ends with the old value of the latest processed entry that touched
                ' it. Example: A nothing→1 at t1, 1→2 at t2 and 2→3 at t3, with dtUntil between t2
                ' and t3, gives A=1.
                data.SetFieldData(change.FieldID, change.AlterWert, False)
            Next

        Next

        Return data
    End Function

    Private Shared Function ParseChangeLogXml(changeXml As String) As Dictionary(Of String, String)
        ' An empty or missing snapshot returns Nothing, which callers treat as an absent side.
        If String.IsNullOrEmpty(changeXml) Then Return Nothing

        Dim doc As New Xml.XmlDocument
        doc.LoadXml(changeXml)

        Dim result As New Dictionary(Of String, String)

        ' Fields are read from the children of the document's first top-level node.
        AddFieldsFromXmlNodeListToResult(doc.ChildNodes(0).ChildNodes, result)
        Return result
    End Function

    ''' <summary>
    ''' Only elements whose names start with an underscore count; the rest of the name is the field
    ''' ID and the inner text is the value. Dictionary.Add throws if a field name appears twice.
    ''' </summary>
    Public Shared Sub AddFieldsFromXmlNodeListToResult(nodes As XmlNodeList, result As Dictionary(Of String, String))
        For Each subnode As Xml.XmlNode In nodes
            If subnode.Name.StartsWith("_"c) Then
                Dim fieldID = subnode.Name.Substring(1)
                result.Add(fieldID, subnode.InnerText)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills changeSet with local values as old and server values as new, taken from a
    ''' merge-conflict log entry, and returns the inner XML of its info node.
    ''' </summary>
    Public Shared Function ParseChangeLogMergeConflictXml(DataBlock As clDataBlock, changeXml As String, changeSet As clChangeSetEx) As String
        If String.IsNullOrEmpty(changeXml) Then Return Nothing

        Dim info = "no information available"
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(changeXml)

        ' Children of the first top-level node are expected to be info, local_changes and
        ' server_changes. The two change nodes carry their fields one level deeper, under their
        ' first child.
        Dim mainNodes As XmlNodeList = doc.ChildNodes(0).ChildNodes

        Dim localChanges As New Dictionary(Of String, String)
        Dim serverChanges As New Dictionary(Of String, String)
        For Each node As Xml.XmlNode In mainNodes
            Select Case node.Name
                Case "info"
                    info = node.InnerXml
                Case "local_changes"
                    AddFieldsFromXmlNodeListToResult(node.ChildNodes(0).ChildNodes, localChanges)

                Case "server_changes"
                    AddFieldsFromXmlNodeListToResult(node.ChildNodes(0).ChildNodes, serverChanges)

            End Select
        Next

        ' Both dictionaries are always created, so the keys always come from the local changes.
        Dim allFieldIds As Dictionary(Of String, String).KeyCollection = If(localChanges IsNot Nothing, localChanges.Keys, serverChanges.Keys)
        For Each fieldID As String In allFieldIds
            Dim alterWert As String = If(localChanges IsNot Nothing, localChanges(fieldID), Nothing)
            Dim neuerWert As String = If(serverChanges IsNot Nothing, serverChanges(fieldID), Nothing)

            Try
                'Field-Veränderung loggen
                If fieldID(4) = "9"c Then Continue For
                ' A field missing from the FieldMap throws, and the catch turns that into a trace
                ' warning.
                Dim Field As FieldMap.Entry = DataBlock.FieldMap(fieldID)
                Dim oldNew As New clDbLogReader.clOldNew(Field, alterWert, neuerWert)
                changeSet.Add(Field, oldNew)

            Catch ex As Exception
                TraceWarn("Field " & fieldID & " not found")
            End Try
        Next

        Return info

    End Function

    Public Function DiffWithServerValues() As clRowData
        ' Returns the differing fields with the server's values. AutoSolveClassic,
        ' AutoSolveForceOverwrite and AutoSolveForceDelete depend on this direction.
        Return LocalData.Diff(ServerData, False, False)
    End Function

    Public Function DiffWithLocalValues() As clRowData
        ' Returns the differing fields with the local values, which are used when the client wins.
        Return ServerData.Diff(LocalData, False, False)
    End Function

    ''' <summary>
    ''' Applies a merge result chosen by a caller, such as the conflict script, without the
    ''' automatic replication-date handling of the force solvers.
    ''' </summary>
    Public Function SolveConflict(MergeResult As MergeResult) As Boolean
        Dim oStmt As clSQLQuery
        oStmt = New clSQLQuery(Me.DataBlock)

        If Me.ConflictType = clMergeConflict.enConflictType.enDeletedLocally Then
            ' Same table-94 handling as the force delete path, but in the local-wins case the
            ' replication date comes from the merge row instead of from ServerData.
            If MergeResult.Winner = clMergeConflict.enConflictWinner.enServer Then
                'und Werte wieder eintragen und die ReplicationDate aktualisieren
                oStmt.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE
                oStmt.AddTable("94", "")
                oStmt.AddSimpleWhereClause("94999", MergeResult.Row.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                oStmt.AddSimpleWhereClause("94002", MergeResult.Row.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                Dim oErr As clError = oStmt.Execute

                clDataEngine.AddNewData_NoChangedFlag_Sync(Me.DataBlock, Me.ServerData, User.UserID & ";sync;merge;")

                Return oErr.IsOk
            Else
                'der lokale Datensatz gewinnt auf jeden Fall
                oStmt.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                oStmt.AddTable("94", "")
                oStmt.AddFieldAndValue("94901", MergeResult.Row.ReplicationDate, clSQLQuery.enExpressionType.NormalField)
                oStmt.AddFieldAndValue("94900", True, clSQLQuery.enExpressionType.NormalField)
                oStmt.AddSimpleWhereClause("94999", MergeResult.Row.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                oStmt.AddSimpleWhereClause("94002", MergeResult.Row.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                Return oStmt.Execute.IsOk
            End If

        ElseIf Me.ConflictType = clMergeConflict.enConflictType.enDeletedOnServer Then
            ' The row is written with whatever replication date the caller put on it, then deleted
            ' when the server's deletion wins.
            If MergeResult.Winner = clMergeConflict.enConflictWinner.enServer Then
                'und neue Werte mit ReplicationDate eintragen und Replicated - Flag löschen
                MergeResult.Row.Changed = False
                clDataEngine.UpdateData_NoChangedFlag_Sync(Me.DataBlock, MergeResult.Row, User.UserID & ";sync;merge")

                'Serverwerte löschen
                clDataEngine.DeleteData_Sync(Me.DataBlock, MergeResult.Row, User.UserID & ";sync;merge")

            Else
                'der lokale Datensatz gewinnt auf jeden Fall
                'und neue Werte mit ReplicationDate eintragen und Replicated - Flag setzen
                MergeResult.Row.Changed = True
                clDataEngine.UpdateData_Sync(Me.DataBlock, MergeResult.Row, User.UserID & ";sync;merge")
            End If

        ElseIf Me.ConflictType = clMergeConflict.enConflictType.enModifiedConcurrently Then
            ' The merged row is written with the changed flag, so it goes back to the server on
            ' the next sync.
            clDataEngine.UpdateData_Sync(Me.DataBlock, MergeResult.Row, User.UserID & ";sync;merge")

        ElseIf Me.ConflictType = clMergeConflict.enConflictType.enMergeForChangeRequest Then
            'Daten gehören schon dem Server. Hier eingetragene Daten sind die korrekten aus Serversicht und können eingetragen werden.
            clDataEngine.UpdateData_Sync(DataBlock, MergeResult.Row, User.UserID & ";mergechangerequest")
        End If

        ' Returns True for every type except enDeletedLocally, whatever the writes report.
        Return True
    End Function

    Private Sub LogAutoMergeSolved(oldXml As String, newXml As String, automergeMode As String)
        ' Records the before/after XML as an auto-resolve event stamped with the current time,
        ' tagged with the user and the automerge mode.
        clDataChangeEvent_Logger.LogEvent(Me.DataBlock.ExecLayer, Me.Identifier, clDataChangeEventMgr.enChangeEventMessageType.MergeConflictAutoResolve, User.UserID & ";automerge" & automergeMode, oldXml, newXml, Now, Nothing)
    End Sub

    ''' <summary>
    ''' Builds the text form of a strategy. Only exact values of selectedMode are recognised, and
    ''' any other value stays "classic".
    ''' </summary>
    Friend Shared Function MakeMergeConflictStrategyString(selectedMode As clSyncSystem.enConflictSolvingStrategy, serverMode As clSyncSystem.enConflictSolvingStrategy) As String
        Dim str = "classic"

        Select Case selectedMode
            Case clSyncSystem.enConflictSolvingStrategy.enClassic : str = "classic"
            Case clSyncSystem.enConflictSolvingStrategy.enTroughLogTable : str = "log"
            Case clSyncSystem.enConflictSolvingStrategy.enForce : str = "force"
            Case clSyncSystem.enConflictSolvingStrategy.enClassic Or clSyncSystem.enConflictSolvingStrategy.enTroughLogTable Or clSyncSystem.enConflictSolvingStrategy.enSmartMerge : str = "force;smart"
            Case clSyncSystem.enConflictSolvingStrategy.enScript : str = "script"
        End Select

        ' The prefer suffix is read from serverMode, not from selectedMode, and is left out only
        ' when the selected mode is exactly enClassic.
        If selectedMode <> clSyncSystem.enConflictSolvingStrategy.enClassic Then

            ' Comparing with Nothing tests the enum bit for zero.
            If (serverMode And clSyncSystem.enConflictSolvingStrategy.enPreferServerChanges) = Nothing Then
                str &= ";preferclient"
            Else
                str &= ";preferserver"
            End If
        End If

        Return str
    End Function

    ''' <summary>
    ''' Tokens are separated by semicolons and matched without regard to case, and unknown tokens
    ''' are ignored. Flags build up from enDefaultSetting in token order, so
    ''' "preferserver;preferclient" ends with the prefer-server bit cleared.
    ''' </summary>
    Friend Shared Function ParseMergeConflictStrategy(strategyString As String) As clSyncSystem.enConflictSolvingStrategy
        If String.IsNullOrEmpty(strategyString) Then Return clSyncSystem.enConflictSolvingStrategy.enDefaultSetting

        Dim flags = clSyncSystem.enConflictSolvingStrategy.enDefaultSetting

        For Each str As String In strategyString.Split(";"c)
            Select Case LCase(str)
                Case "preferserver" : flags = flags Or clSyncSystem.enConflictSolvingStrategy.enPreferServerChanges
                Case "preferclient" : flags = flags And Not clSyncSystem.enConflictSolvingStrategy.enPreferServerChanges
                Case "smart" : flags = flags Or clSyncSystem.enConflictSolvingStrategy.enSmartMerge
                Case "classic" : flags = flags Or clSyncSystem.enConflictSolvingStrategy.enClassic
                Case "force" : flags = flags Or clSyncSystem.enConflictSolvingStrategy.enForce
                Case "log" : flags = flags Or clSyncSystem.enConflictSolvingStrategy.enTroughLogTable
            End Select
        Next

        ' If no mode bit was set, the whole result is replaced by enClassic, which also drops any
        ' flags gathered so far.
        If (flags And clSyncSystem.enConflictSolvingStrategy.ModeMask) = Nothing Then flags = clSyncSystem.enConflictSolvingStrategy.enClassic

        Return flags
    End Function


End Class
