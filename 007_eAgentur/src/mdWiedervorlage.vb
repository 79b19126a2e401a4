' Runs the periodic reminder and process-timeout check. CheckProcesses takes a session-wide lock
' and then runs up to three passes. The first pass applies active reminder rules. The second
' closes process steps whose timeout has expired. The optional third pass fires process steps that
' have an immediate action. The last two passes query open reminder rows joined to their process
' state and process, then lock each step on its own before running CheckAction on it. A shared
' progress callback splits its 2000 units evenly between the first two passes.
Imports eAgentur.cTools
Imports eAgentur.Core
Imports eAgentur.Agenda

Public Module mdWiedervorlage

    Private Const cstrCheckPendingProcesses As String = "PendingTimeouts"

    ''' <summary>
    ''' Entry point without a process filter, so every process is checked and immediate actions are
    ''' skipped.
    ''' </summary>
    Sub CheckProcesses(ByVal DataBlock As clDataBlock)
        CheckProcesses(DataBlock, Nothing)
    End Sub

    Friend Sub CheckProcesses(ByVal DataBlock As clDataBlock, Optional strProcessID As String = Nothing, Optional bPendingImmediates As Boolean = False, Optional bIncludeScriptConditions As Boolean = False)
        ' The lock is keyed by the current user UID and the constant action name, so a second
        ' concurrent run for the same user exits at once instead of processing the same rows
        ' twice.
        Dim oLock As clSessionInfo.clLockAction = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, Settings.DBProps.UID.Value, cstrCheckPendingProcesses)
        If Not oLock.LockAction(3) Then Exit Sub
        ' 2000 progress units in total: 1000 for the reminder-rule pass and 1000 for the timeout
        ' pass.
        Using oProgress As New clProgressCallback(2000, mdGlobals.GetMainForm)
            Try
                CheckNewReminders(DataBlock, oProgress.SubProgress(1000), strProcessID)
                CheckPendingTimeouts(DataBlock, oProgress.SubProgress(1000), strProcessID)
                ' The immediate pass gets no progress share and is only run when the caller asks
                ' for it.
                If bPendingImmediates Then CheckPendingImmediate(DataBlock, bIncludeScriptConditions, strProcessID)
            Catch ex As Exception
                LogException("mdWiedervorlage.CheckProcesses", ex)
            Finally
                ' Released in Finally so that an exception in any pass still frees the session
                ' lock for the next run.
                oLock.ReleaseAction()
            End Try
        End Using
    End Sub

    Private Sub CheckNewReminders(ByVal DataBlock As clDataBlock, ByVal oProgress As clProgressCallback, Optional strProcessID As String = Nothing)
        Dim filter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        filter.AddSimplePart(xtbl.WR.Disabled, False)
        filter.AddSimplePart(xtbl.WR.Disabled, False)
        ' Adds one negated LIKE part for each special-condition enum value, each built as the
        ' value name plus a comma. This keeps rules with those conditions out of this generic
        ' pass.
        For Each eExcluded As clWiederVorlageRegel.enSpecialConditions In System.Enum.GetValues(GetType(clWiederVorlageRegel.enSpecialConditions))
            filter.AddSimplePart(xtbl.WR.Condition, eExcluded.ToString() & ",", (enClause_Operator.Clause_Like Or enClause_Operator.Modifier_NOT))
        Next
        If IsNotEmpty(strProcessID) Then filter.AddSimplePart(xtbl.WR.ProcessID, strProcessID)
        Dim cRows = DataBlock.GetDataEngine.GetListNew(xtbl.WR.Table, filter).Rows
        ' Each row gets its own 1000-unit sub-progress, so three rules give a maximum of 3000.
        oProgress.ProgressMax = cRows.Count * 1000
        For Each oRow In cRows
            If oProgress.UserTerminated Then Exit Sub
            Dim oSub = oProgress.SubProgress(1000)
            Try
                Dim oWV = New clWiederVorlageRegel(DataBlock, oRow)
                ' A rule with no allowed system chars runs everywhere. Otherwise it only runs when
                ' the current database system char appears in that string.
                If String.IsNullOrEmpty(oWV.AllowedSystemChars) OrElse oWV.AllowedSystemChars.Contains(Settings.DBProps.SystemChar.Value) Then oWV.Execute(oSub)
            Catch ex As Exception
                ' A failing rule is logged with its ID and the loop continues with the next rule.
                LogException("mdWiedervorlage.CheckNewReminders oRow.Identifier " & oRow.Identifier.FullID, ex)
            Finally
                oSub.Done()
            End Try
        Next
        oProgress.Done()
    End Sub

    Private Sub CheckPendingTimeouts(ByVal DataBlock As clDataBlock, ByVal oProgress As clProgressCallback, Optional strProcessID As String = Nothing)
        Dim WvTable As mdFieldmap.TableMap.Entry = xtbl.WV.Table
        Dim DBParameters As Common.DbParameter() = Nothing
        ' Selects open reminders whose state has a numeric timeout action, for processes that run
        ' everywhere or on IxbeRen. A null processor counts as Everywhere. PA_Value is read as
        ' seconds, so a reminder created at 10:00 with value 3600 becomes due from 11:00.
        Dim PendingTimeoutsQuery = "SELECT WV_ID FROM crm_WV_Wiedervorlage INNER JOIN Agentur_PA_ProzessAktionen" &
                      " ON WV_ClosedDate IS NULL AND WV_ZUID = PA_ZUID " &
                      " AND PA_Type = 'timeout' AND IsNumeric(PA_Value)!=0 " & vbNewLine &
                      "INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = WV_ZUID AND ZU_Owner = WV_Owner" & vbNewLine &
                      "INNER JOIN Agentur_PZ_Prozesse ON PZ_ID = ZU_PZID AND PZ_Owner = ZU_Owner AND COALESCE(PZ_Processor," & clProcess.enProcessor.Everywhere & ") IN (" & clProcess.enProcessor.Everywhere & "," & clProcess.enProcessor.IxbeRen & ") " & vbNewLine &
                      "WHERE DateAdd(S, CONVERT(Integer, PA_Value), WV_Created) <= GetDate()"
        If IsNotEmpty(strProcessID) Then
            ' The optional process filter is passed as a parameter and appended after the existing
            ' WHERE clause.
            PendingTimeoutsQuery &= vbNewLine & "AND PZ_ID = @ProcessID"
            DBParameters = {DBLayer.NewParameter("ProcessID", strProcessID)}
        End If
        Dim WVTimeouts As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(PendingTimeoutsQuery, True, DBParameters)
        oProgress.ProgressMax = WVTimeouts.Rows.Count
        Try
            For Each RowWV As DataRow In WVTimeouts.Rows
                oProgress.IncrementQuick(1)
                ' Exit Try leaves the whole loop, and Finally still marks the progress done.
                If oProgress.UserTerminated Then Exit Try
                Dim strStepID As String = MakeText(RowWV.Item(0))
                Dim oWV As clProcessStep = clProcessState.GetStep(DataBlock, strStepID)
                ' The per-step lock uses the step ID under the table's default owner. If the lock
                ' cannot be taken, the step is skipped and left for a later run.
                Dim oLock As clSessionInfo.clLockAction = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, WvTable.DefaultOwner, strStepID)
                If oLock.LockAction(8) Then
                    Try
                        oWV.CheckAction(True)
                    Catch ex As Exception
                        LogException("mdWiedervorlage.CheckPendingTimeouts for strID=" & strStepID, ex)
                    Finally
                        oLock.ReleaseAction()
                    End Try
                End If
            Next
        Catch ex As Exception
        Finally
            oProgress.Done()
        End Try
    End Sub

    Private Sub CheckPendingImmediate(ByVal DataBlock As clDataBlock, ByVal bIncludeScriptConditions As Boolean, Optional strProcessID As String = Nothing)
        Dim DBParameters As Common.DbParameter() = Nothing
        Dim WvTable As mdFieldmap.TableMap.Entry = xtbl.WV.Table
        Dim PendingImmediateQuery = "SELECT WV_ID FROM crm_WV_Wiedervorlage INNER JOIN Agentur_PA_ProzessAktionen" &
                                    " ON WV_ClosedDate IS NULL AND WV_ZUID = PA_ZUID " &
                                    " AND PA_Type = 'immediate' " & vbNewLine &
                                    "INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = WV_ZUID AND ZU_Owner = WV_Owner" & vbNewLine &
                                    "INNER JOIN Agentur_PZ_Prozesse ON PZ_ID = ZU_PZID AND PZ_Owner = ZU_Owner AND COALESCE(PZ_Processor," & clProcess.enProcessor.Everywhere & ") IN (" & clProcess.enProcessor.Everywhere & "," & clProcess.enProcessor.IxbeRen & ") " & vbNewLine
        ' Without script conditions, only immediate actions with a null or empty parameter are
        ' selected. This query has no WHERE clause until this point.
        If Not bIncludeScriptConditions Then
            PendingImmediateQuery &= vbNewLine & "WHERE IsNull(PA_Parameter,'') = '' "
        End If
        If IsNotEmpty(strProcessID) Then
            PendingImmediateQuery &= vbNewLine & If(bIncludeScriptConditions, "WHERE", "AND") & " PZ_ID = @ProcessID"
            DBParameters = {DBLayer.NewParameter("ProcessID", strProcessID)}
        End If
        Dim WVImmediate As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(PendingImmediateQuery, True, DBParameters)
        Try
            For Each RowWV As DataRow In WVImmediate.Rows
                Dim strStepID As String = MakeText(RowWV.Item(0))
                Dim oWV As clProcessStep = clProcessState.GetStep(DataBlock, strStepID)
                Dim oLock As clSessionInfo.clLockAction = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, WvTable.DefaultOwner, strStepID)
                If oLock.LockAction(8) Then
                    Try
                        oWV.CheckAction(True)
                    Catch ex As Exception
                        ' A failing step is ignored so the remaining immediate steps still run.
                        SilentlyIgnoreException(ex)
                    Finally
                        oLock.ReleaseAction()
                    End Try
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

End Module
