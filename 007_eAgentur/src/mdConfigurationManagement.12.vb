' Runs configuration consistency checks over a data block: each function queries for records whose
' references point to nothing and adds a clConfigError to the shared clConfigCheck for every hit.
' Each check starts with a result of True and sets it to False on the first recorded error, but
' keeps collecting, so one run reports all problems it finds. The progress callback may be
' Nothing; when it reports UserTerminated, the function returns the result gathered so far, so a
' cancelled run can return True even though some data was never checked. The script checks also
' show the code center window on the main thread and open each failing script in it.
Imports System.Xml.Serialization
Imports eAgentur.clDataEngine
Imports Newtonsoft.Json
Imports mimevel
Imports mimevel.interfaces

Partial Public Module mdConfigurationManagement

#Region "Constants"

#End Region

#Region "Functions to check Data"

    ''' <summary>
    ''' Runs three independent queries in sequence and returns False if any of them produced a row;
    ''' the errors from all three accumulate in oCheckData.
    ''' </summary>
    Private Function CheckReportGroups(oDataBlock As clDataBlock, oCheckData As clConfigCheck, oProgress As clProgressCallback) As Boolean
        Dim lreturn As Boolean = True

        ' Reports with missing report group
        Dim ci As New clSQLQueryNew(xtbl.RE.Table, enSqlFlags.None)
        ci.Fields.AddRange({"90000", "90697", "90999"})
        ' A left join keeps every report even when no row in xtbl.RG matches, so an empty "97000"
        ' in the joined result is what marks a group that could not be found.
        ci.From.AddTable(xtbl.RG.Table, JOIN_TYPE.LEFT_JOIN)
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("97000"))
        ' Reports with an empty group are left out, so only a group value that is set but
        ' unmatched counts as an error.
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.RE.Group))

        For Each myRowData As clRowData In ci.GetRowDataList(oDataBlock)
            ' Cancellation is checked per row here, before each error is recorded, so errors
            ' already added stay in oCheckData.
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn

            ' The error carries two identifiers: the report row itself and a row identifier built
            ' from the group value against xtbl.RG, so the dangling target can be referenced too.
            oCheckData.AddErrorDataRecord(
                    New clConfigError(enConfigError.MissingReportGroup, _TF("Die Berichtsgruppe {0} vom Bericht {1} existiert nicht ({2})", myRowData.FieldData(xtbl.RE.Group).ValueString, myRowData.Key, myRowData.WebFullID), myRowData.Identifier, New clRowIdentifier(myRowData.FieldData(xtbl.RE.Group).ValueString, xtbl.RG.Table))
            )
            lreturn = False
        Next

        ' Reports with missing report main group
        ci = New clSQLQueryNew(xtbl.RE.Table, enSqlFlags.None)
        ci.Fields.AddRange(xtbl.RG.Table.Fields)
        ' The inner join keeps only reports whose xtbl.RG row exists. The left join on xtbl.LL
        ' then lets a row with "97801" set but "73801" empty show up as unmatched.
        ci.From.AddTable(xtbl.RG.Table, JOIN_TYPE.INNER_JOIN)
        ci.From.AddTable(xtbl.LL.Table, JOIN_TYPE.LEFT_JOIN)
        ' The OR filter limits this block to reports whose category is empty or is the saved query
        ' designer type. The next block handles the other categories under a different error code
        ' and message.
        Dim w As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        w.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.RE.Category))
        w.AddSimplePart(xtbl.RE.Category, enReportType.enRT_SavedQueryDesigner)
        ci.Where.Parts.Add(w)
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("97801"))
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("73801"))
        For Each myRowData As clRowData In ci.GetRowDataList(oDataBlock)
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn

            ' The message and Key come from the joined row, so each reported row is the report
            ' joined with its group.
            oCheckData.AddErrorDataRecord(
                    New clConfigError(enConfigError.MissingMainQueryGroup, _TF("Die Hauptgruppe {0} existiert nicht für die Berichtsgruppe {1} in der Liste für ""AbfragenHauptgruppe""  ({2})", myRowData.FieldData("97801").ValueString, myRowData.Key, myRowData.WebFullID), myRowData.Identifier)
            )
            lreturn = False
        Next

        ' Reportgroups with missing report main group
        ci = New clSQLQueryNew(xtbl.RE.Table, enSqlFlags.None)
        ci.Fields.AddRange(xtbl.RG.Table.Fields)
        ci.From.AddTable(xtbl.RG.Table, JOIN_TYPE.INNER_JOIN)
        ci.From.AddTable(xtbl.LL.Table, JOIN_TYPE.LEFT_JOIN)
        ' The AND of two NOT parts keeps categories that are neither the saved query designer type
        ' nor static web customer content. This makes the block complement the previous one, apart
        ' from those two excluded types.
        w = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        w.AddSimplePart(xtbl.RE.Category, enReportType.enRT_SavedQueryDesigner, enClause_Operator.Modifier_NOT)
        w.AddSimplePart(xtbl.RE.Category, enReportType.enRT_StaticWebCustomerContent, enClause_Operator.Modifier_NOT)
        ci.Where.Parts.Add(w)
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("97801"))
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("73801"))
        For Each myRowData As clRowData In ci.GetRowDataList(oDataBlock)
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn

            oCheckData.AddErrorDataRecord(
                    New clConfigError(enConfigError.MissingMainReportGroup, _TF("Die Hauptgruppe {0} existiert nicht für die Berichtsgruppe {1} in der Liste für ""BerichtHauptgruppe""  ({2})", myRowData.FieldData("97801").ValueString, myRowData.Key, myRowData.WebFullID), myRowData.Identifier)
            )
            lreturn = False
        Next

        ' Reached only when no cancellation occurred; False here means at least one of the three
        ' queries returned a row.
        Return lreturn
    End Function

    Private Function CheckDotNetScripts(oDataBlock As clDataBlock, oCheckData As clConfigCheck, oProgress As clProgressCallback) As Boolean
        Dim lreturn As Boolean = True

        ' CheckCompleteCode returns the code items that fail. Cancellation is checked before the
        ' result is used, and a Nothing or empty list leaves the result True without touching the
        ' UI.
        Dim myScripts As List(Of clCodeItems.clCode) = mdScripting.CheckCompleteCode(oDataBlock, oProgress)
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
        If myScripts Is Nothing Then Return lreturn

        If myScripts.Count > 0 Then
            lreturn = False
            ' The window instance is fetched once and shown through InvokeInMainThread, because
            ' this check may run away from the UI thread and window calls must be marshalled
            ' there.
            Dim myCodeCenter As frmCodeCenter = frmCodeCenter.GetInstance
            InvokeInMainThread(Sub()
                                   myCodeCenter.Show()
                               End Sub, False)

            For Each myCode As clCodeItems.clCode In myScripts
                oCheckData.AddErrorDataRecord(
                    New clConfigError(enConfigError.NetScriptCompileError, _TF("Das .NET Script {0} compiliert nicht ({1})", myCode.ClassName, myCode.Identifier.WebFullID), myCode.Identifier)
                )
                ' A For Each control variable is a new variable on each iteration, so each queued
                ' lambda shows its own script rather than the last one in the list.
                InvokeInMainThread(Sub() myCodeCenter.ShowCode(myCode), False)
            Next
        End If

        Return lreturn
    End Function

    Private Function CheckJavaScripts(oDataBlock As clDataBlock, oCheckData As clConfigCheck, oProgress As clProgressCallback) As Boolean
        Dim lreturn As Boolean = True

        ' Without MwHasScriptCheckApi, no Java code is checked at all and the function returns
        ' True.
        If MwHasScriptCheckApi Then
            ' It follows the same flow as CheckDotNetScripts; only the source of the failing list
            ' and the error code differ.
            Dim myScripts As List(Of clCodeItems.clCode) = mdScripting.CheckCompleteJavaCodeOnMW(oDataBlock, oProgress)
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
            If myScripts Is Nothing Then Return lreturn

            If myScripts.Count > 0 Then
                lreturn = False
                Dim myCodeCenter As frmCodeCenter = frmCodeCenter.GetInstance
                InvokeInMainThread(Sub()
                                       myCodeCenter.Show()
                                   End Sub, False)
                For Each myCode As clCodeItems.clCode In myScripts
                    oCheckData.AddErrorDataRecord(
                        New clConfigError(enConfigError.JavaScriptCompileError, _TF("Das Java Script {0} compiliert nicht ({1})", myCode.ClassName, myCode.Identifier.WebFullID), myCode.Identifier)
                    )
                    InvokeInMainThread(Sub() myCodeCenter.ShowCode(myCode), False)
                Next
            End If
        End If

        Return lreturn
    End Function

    ''' <summary>
    ''' Runs seven checks in a fixed order. Unlike CheckReportGroups, cancellation is tested only
    ''' between blocks, so a block that has started always finishes its loop.
    ''' </summary>
    Private Function CheckProcesses(oDataBlock As clDataBlock, oCheckData As clConfigCheck, oProgress As clProgressCallback) As Boolean
        Dim lreturn As Boolean = True

        ' Prozessschritte ohne Prozess
        Dim ci As New clSQLQueryNew(xtbl.ZU.Table, enSqlFlags.None)
        ci.Fields.AddRange(xtbl.ZU.Table.Fields)
        ci.From.AddTable(xtbl.PZ.Table, JOIN_TYPE.LEFT_JOIN)
        ' The left join leaves "A0000" empty for xtbl.ZU rows whose xtbl.PZ row was not found;
        ' those rows are the ones reported.
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("A0000"))

        For Each myRow As clRowData In ci.GetRowDataList(oDataBlock)
            oCheckData.AddErrorDataRecord(
                New clConfigError(enConfigError.MissingProcessForState, _TF("Der Prozess {0} existiert für den Zustand {1}({2}) nicht ({3})", myRow.FieldData(xtbl.ZU.PZID).ValueString, myRow.FieldData(xtbl.ZU.Name).ValueString, myRow.Key, myRow.WebFullID), myRow.Identifier, New clRowIdentifier(myRow.FieldData(xtbl.ZU.PZID).ValueString, xtbl.PZ.Table))
            )
            lreturn = False
        Next

        'ProcessConnections with invalid state
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
        ci = New clSQLQueryNew(xtbl.PA.Table, enSqlFlags.None)
        ci.Fields.AddRange(xtbl.PA.Table.Fields)

        ' An explicit JoinMapEntry joins on xtbl.PA.ZUID rather than the default relation, so a
        ' source state with no matching xtbl.ZU row leaves "A1000" empty.
        ci.From.AddTable(xtbl.ZU.Table, JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("A2", "A1",
                                                                                      xtbl.PA.ZUID,
                                                                                      "A1000",
                                                                                      "A2999",
                                                                                      "A1999",
                                                                                      Nothing, True, False, True, False, False, False))

        ci.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("A1000"))
        For Each myRow As clRowData In ci.GetRowDataList(oDataBlock)
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingProcessSourceState,
                                                            _TF("Der Ausgangszustand {0} für den Prozessübergang {1}({2}) existiert nicht ({3})",
                                                                myRow.FieldData(xtbl.PA.ZUID).ValueString,
                                                                myRow.FieldData(xtbl.PA.Name).ValueString,
                                                                myRow.Key, myRow.WebFullID),
                                                            myRow.Identifier,
                                                            New clRowIdentifier(myRow.FieldData(xtbl.PA.ZUID).ValueString, xtbl.ZU.Table)))
            lreturn = False
        Next

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
        ci = New clSQLQueryNew(xtbl.PA.Table, enSqlFlags.None)
        ci.Fields.AddRange(xtbl.PA.Table.Fields)

        ' This is the same join as the previous block but on TargetZUID. The NotEmpty condition
        ' below skips transitions that have no target set, so only set but unmatched targets are
        ' reported.
        ci.From.AddTable(xtbl.ZU.Table, JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("A2", "A1",
                                                                                      xtbl.PA.TargetZUID,
                                                                                      "A1000",
                                                                                      "A2999",
                                                                                      "A1999",
                                                                                      Nothing, True, False, True, False, False, False))

        ci.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("A1000"))
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.PA.TargetZUID))
        For Each myRow As clRowData In ci.GetRowDataList(oDataBlock)
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingProcessTargetState,
                                                            _TF("Der Ausgangszustand {0} für den Prozessübergang {1}({2}) existiert nicht ({3})",
                                                                myRow.FieldData(xtbl.PA.TargetZUID).ValueString,
                                                                myRow.FieldData(xtbl.PA.Name).ValueString,
                                                                myRow.Key, myRow.WebFullID),
                                                            myRow.Identifier,
                                                            New clRowIdentifier(myRow.FieldData(xtbl.PA.TargetZUID).ValueString, xtbl.ZU.Table)))
            lreturn = False
        Next

        ' Zustände ohne Form
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
        ci = New clSQLQueryNew(xtbl.ZU.Table, enSqlFlags.None)
        ci.Fields.AddRange(xtbl.ZU.Table.Fields)
        ' Joins xtbl.CF on xtbl.ZU.SpecialForm = xtbl.CF.ID. The two conditions below keep only
        ' states that name a form with no matching row.
        ci.From.AddTable(xtbl.CF.Table, JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("A1", "91",
                                                                                      xtbl.ZU.SpecialForm,
                                                                                      xtbl.CF.ID,
                                                                                      "A1999",
                                                                                      "91999",
                                                                                      Nothing, True, False, True, False, False, False))
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.CF.ID))
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.ZU.SpecialForm))

        For Each myRow As clRowData In ci.GetRowDataList(oDataBlock)
            ' An unmatched form name is reported only if GetDefaultForm also returns empty, so
            ' names that this lookup resolves pass the check.
            Dim formDefault As String = mdCustomForm.GetDefaultForm(myRow.FieldData(xtbl.ZU.SpecialForm).ValueString)
            If IsEmpty(formDefault) Then
                oCheckData.AddErrorDataRecord(
                   New clConfigError(enConfigError.MissingFormForProcessState, _TF("Die Oberfläche {0} für den Zustand {1}({2}) existiert nicht ({3})", myRow.FieldData(xtbl.ZU.SpecialForm).ValueString, myRow.FieldData(xtbl.ZU.Name).ValueString, myRow.Key, myRow.WebFullID), myRow.Identifier, New clRowIdentifier(myRow.FieldData(xtbl.ZU.SpecialForm).ValueString, xtbl.CF.Table))
                )
                lreturn = False
            End If
        Next

        ' Prozessübergänge ohne Script
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
        ci = New clSQLQueryNew(xtbl.PA.Table, enSqlFlags.None)
        ' Only transitions of type "immediate" or "script" that have a parameter are examined; the
        ' parameter is interpreted in one of three ways below.
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.PA.Type, New String() {"immediate", "script"}))
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.PA.Parameter))

        For Each myRow As clRowData In ci.GetRowDataList(oDataBlock)
            Dim scriptLong As String = myRow.FieldData(xtbl.PA.Parameter).ValueString
            ' A parameter with a slash at index 2 is read as a two-character prefix, a slash and
            ' an ID. For example, "XY/123" gives ID "123" in the table that TableMap returns for
            ' "XY".
            If scriptLong.Length > 2 AndAlso scriptLong(2).Equals("/"c) Then
                Dim scriptID As clRowIdentifier = New clRowIdentifier(scriptLong.Substring(3), TableMap(scriptLong.Substring(0, 2)))
                ' An error is recorded when CheckUniqueID returns True for the built identifier.
                If oDataBlock.DataEngine.CheckUniqueID(scriptID) Then
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingScriptForProcessState,
                                                                   _TF("Das Script {0} für den Prozessübergang {1}({2}) existiert nicht ({3})",
                                                                       scriptLong,
                                                                       myRow.FieldData(xtbl.PA.Name).ValueString,
                                                                       myRow.Key, myRow.WebFullID), myRow.Identifier, scriptID))
                    lreturn = False
                End If
            ElseIf (scriptLong.Equals("ElribexUtils") Or scriptLong.Equals("OLCPUtils")) Then
                Continue For
            Else
                ' Any other parameter is treated as a name and checked with one count query per
                ' transition.
                Dim q As New clSQLQueryNew(xtbl.WS.Table, enSqlFlags.None)
                q.Fields.Add(New clSQLQueryNew.clGroupFunctionField("9H000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                ' In SQL Server LIKE syntax "[_]" is a literal underscore, so the pattern matches
                ' names ending in an underscore followed by the parameter. For example, "Calc"
                ' matches "Sales_Calc" but not "SalesCalc".
                q.Where.AddSimplePart(xtbl.WS.Name, "%[_]" & scriptLong, enClause_Operator.Clause_Like)
                ' A count of zero means no matching name was found, and the missing-web-script
                ' error is recorded.
                If (oDataBlock.DataEngine.GetIntFromQuery(q, False, Nothing) = 0) Then
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingWebScriptForProcessState,
                               _TF("Die Web-Script {0} für den Prozessübergang {1}({2}) existiert nicht ({3})",
                                   scriptLong,
                                   myRow.FieldData(xtbl.PA.Name).ValueString,
                                   myRow.Key, myRow.WebFullID), myRow.Identifier))
                    lreturn = False
                End If
            End If
        Next

        ' Prozessübergänge ohne richtigen Report
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
        ci = New clSQLQueryNew(xtbl.PA.Table, enSqlFlags.None)
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.PA.Type, New String() {"report"}))
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.PA.Parameter))

        ' Rows are loaded as clProcessAction so the parameter can be parsed into print parameters.
        ' One transition can yield several errors, one per missing report.
        For Each myRow As clProcessAction In ci.GetRows(Of clProcessAction)(oDataBlock, Function(db, rd) New clProcessAction(db, rd))
            For Each oPrintSource As clProcessAction.clPrintParameter In myRow.ParseActionParameterPrint(String.Empty, False, False)
                ' Here the missing case is CheckIDExists returning False, the opposite sense to
                ' the CheckUniqueID test used for scripts.
                If Not oDataBlock.DataEngine.CheckIDExists(oPrintSource.ReportID) Then
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingReportForProcessState,
                              _TF("Der Bericht {0} für den Prozessübergang {1}({2}) existiert nicht ({3})",
                                  oPrintSource.ReportID,
                                  myRow.Name,
                                  myRow.Key, myRow.Identifier.WebFullID), myRow.Identifier, oPrintSource.ReportID))
                    lreturn = False
                End If
            Next
        Next

        'Prozesse nicht vorhanden
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
        ci = New clSQLQueryNew(xtbl.PA.Table, enSqlFlags.None)
        ' Checks every transition that names a process to start.
        ci.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.PA.StartProcessID))

        For Each myRow As clRowData In ci.GetRowDataList(oDataBlock)
            ' The value is first tried as an ID in xtbl.PZ with its default owner and the "A0"
            ' prefix. If that fails, it is looked up by xtbl.PZ.Name, so the value may hold either
            ' an ID or a name.
            If Not oDataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(myRow.FieldData(xtbl.PA.StartProcessID).Value, xtbl.PZ.Table.DefaultOwner, "A0")) Then
                ' The error is recorded only when both the ID lookup and the name lookup come back
                ' empty.
                If IsEmpty(MakeText(oDataBlock.GetDomFirst("A0000", New String()() {New String() {xtbl.PZ.Name, myRow.FieldData(xtbl.PA.StartProcessID).ValueString}}))) Then
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingProcessForStartExternalProcess,
                              _TF("Der Prozess {0} zum Start über einen Prozessübergang {1}({2}) existiert nicht ({3})",
                                  myRow.FieldData(xtbl.PA.StartProcessID).ValueString,
                                  myRow.FieldData(xtbl.PA.Name).ValueString,
                                  myRow.Key, myRow.WebFullID), myRow.Identifier))
                    lreturn = False
                End If
            End If
        Next

        ' This cancellation check does not change the outcome, because both paths return the same
        ' lreturn.
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return lreturn
        Return lreturn
    End Function


#End Region

End Module
