' Works through pending interface jobs from the spooler table. GetOpenCalls selects rows that are
' due, belong to a registered API client type and are not yet done. For each row whose identifier
' points to table C7, WorkOpenAPICalls builds an interface relation, looks up the client type and
' web settings, and creates the client by reflection. It then invokes the first attributed client
' method whose Caller matches the row and whose MaxTrials is still above the row's trial count.
' The response status and details are written back to the row through a bulk save.
Imports mimevel
Imports mimevel.apiclient
Imports mimevel.common
Imports mimevel.common.mdTypes

Public Class clInterfaceSpooler
  ''' <summary>
  ''' Status values starting with this prefix mark a job as finished, and GetOpenCalls excludes them
  ''' from further processing.
  ''' </summary>
  Public Const cstr_JobDonePrefix = "901 "


  Public Shared Sub WorkOpenAPICalls(oDataBlock As clDataBlock, Optional arrFilterAPIs As String() = Nothing)
    For Each oRowData In GetOpenCalls(oDataBlock, arrFilterAPIs)
      Dim strInterface = oRowData.FieldData("C5800").ValueString
      Dim oRI = clRowIdentifier.DeSerializeWithUnderscores(oRowData.FieldData("C5803").ValueString)

      ' Only rows whose identifier refers to table C7 are processed; every other table ID falls
      ' through the Select without any action.
      Select Case oRI.TableID
        Case "C7"
          Dim orelsource As clRowIdentifier = Nothing
          Try
            ' If C5805 cannot be parsed, the exception is swallowed and orelsource stays Nothing,
            ' so the Coalesce below falls back to the relation's Target.
            orelsource = clRowIdentifier.DeSerializeWithUnderscores(oRowData.FieldData("C5805").ValueString)
          Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
          End Try
          Dim strCaller = oRowData.FieldData("C5816").ValueString

          Dim oInterfaceRelation As New clInterfaceRelation(oDataBlock, oDataBlock.QueryRow(oRI))

          Dim strInterfacePartner = oInterfaceRelation.InterfacePartner
          Dim strInterface2 = oInterfaceRelation.Interface

          ' The interface name comes from the relation record, not from C5800, and it must be a
          ' key of mdGlobals.APIClients so the client type can be resolved.
          If Not mdGlobals.APIClients.ContainsKey(strInterface2) Then
            mdLogger.LogError("WorkOpenAPICalls", mdGlobals._TF("Interface {0} is not defined", strInterface2))
            Continue For

          End If

          Dim oSettings = clSettings.clWebSettings.GetWebSetting(strInterface2, strInterfacePartner)

          If oSettings Is Nothing Then
            mdLogger.LogError("WorkOpenAPICalls", mdGlobals._TF("For Interface {0} with Partner {1} are no Settings defined", strInterface2, strInterfacePartner))
            Continue For

          End If

          ' The client type must expose a public instance constructor taking exactly (clDataBlock,
          ' clWebSetting); that constructor receives the block and the partner-specific settings.
          Dim oinstance As Object = mdGlobals.APIClients(strInterface2).GetConstructor(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance, Nothing, {GetType(clDataBlock), GetType(clSettings.clWebSetting)}, Nothing).Invoke({oDataBlock, oSettings})
          Dim oAPIClient As mimevel.apiclient.APIClient = oinstance
          Dim oRowBulk As New clRowObjectsBulk

          For Each pinfo In oAPIClient.GetType().GetMethods()
            Dim bBreak As Boolean = False
            For Each attrib In pinfo.GetCustomAttributes(True)
              If TypeOf attrib Is APISpoolerMethod Then
                Dim oApiSpooler = CType(attrib, APISpoolerMethod)
                ' The trial check means a method with MaxTrials 3 runs while C5817 is 0, 1 or 2,
                ' and a row with C5817 at 3 is no longer attempted.
                If oApiSpooler.Caller.Equals(strCaller) AndAlso oApiSpooler.MaxTrials > oRowData.FieldData("C5817").ValueInteger Then
                  Try
                    Dim oResponse As clInterfaceSpoolerResponse = pinfo.Invoke(oAPIClient, {Coalesce(orelsource, oInterfaceRelation.Target), oInterfaceRelation, oRowData.Identifier})
                    ' The row is updated only when the invoke returns; if it throws, the trial
                    ' counter, timestamp and status stay unchanged, so the same row is picked up
                    ' again on the next run.
                    oRowData.SetFieldData("C5817", oRowData.FieldData("C5817").ValueInteger + 1)
                    oRowData.SetFieldData("C5801", DateTime.Now)

                    oRowData.SetFieldData("C5804", oResponse.Status)
                    oRowData.SetFieldData("C5809", oResponse.Details)
                    oRowData.SaveBulk(oRowBulk)
                  Catch ex As Exception
                    mdLogger.LogException("InterfaceSpooler:WorkOpenJobs", ex)
                    If DebugMode() Then ShowError(ex, ex.Message)
                  End Try
                  ' Only one matching method runs per row; bBreak carries the exit out of the
                  ' outer method loop as well.
                  bBreak = True
                  Exit For
                End If
              End If
            Next
            If bBreak Then Exit For
          Next
          ' The bulk is saved once per spooler row, after the method search for that row has
          ' finished.
          oRowBulk.Save(oDataBlock)

      End Select
    Next
  End Sub


  Private Shared Function GetOpenCalls(oDataBlock As clDataBlock, Optional arrFilterAPIs As String() = Nothing) As List(Of clRowData)
    Dim lstCalls As New List(Of clRowData)
    Dim oSQLQuery = New clSQLQueryNew(xtbl.SP.Table)
    ' A null due date or one earlier than now makes a row eligible, so undated jobs run
    ' immediately.
    Dim oF1 = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
    oF1.AddSimplePart(xtbl.SP.DueDate, Nothing)
    oF1.AddSimplePart(xtbl.SP.DueDate, DateTime.Now, enClause_Operator.Clause_LessThan)
    oSQLQuery.Where.Parts.Add(oF1)

    ' Rows whose provider type has no registered API client are never loaded.
    oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.SP.Providertyp, APIClients.Keys.ToArray))
    Dim oF2 = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
    ' The status may be null or any value that does not start with the done prefix.
    oF2.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clCondition(New clRowData.clFieldData(xtbl.SP.JobStatus, cstr_JobDonePrefix), enClause_Operator.Clause_StartsWith).GetSQL()))
    oF2.AddSimplePart(xtbl.SP.JobStatus, Nothing)
    oSQLQuery.Where.Parts.Add(oF2)
    If arrFilterAPIs IsNot Nothing AndAlso arrFilterAPIs.Length > 0 Then
      ' The optional filter is added as a further IN condition, so it narrows the registered
      ' client types and does not replace them.
      oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.SP.Providertyp, arrFilterAPIs))
    End If
    lstCalls.AddRange(oSQLQuery.GetRowDataList(oDataBlock))
    Return lstCalls
  End Function


  ''' <summary>
  ''' Carries a client method's result back to WorkOpenAPICalls, which stores Status in C5804 and
  ''' Details in C5809.
  ''' </summary>
  Public Class clInterfaceSpoolerResponse
    Public Property Status As String
    Public Property Success As Boolean
    Public Property Details As String
  End Class

End Class
