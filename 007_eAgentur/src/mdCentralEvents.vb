''' <summary>
''' Three change-event message handlers derived from clDataChangeEventMgr.clMessage, each with a Run
''' that receives the changing row's new, old and diff data. The first refills the lookup list on
''' non-synchronizing changes and may also refresh the MimevelLiveClient cache. The second reacts
''' when field 20610 changes from one non-empty value to another: it queries dependent rows and
''' touches each one, in VD/EV when UseCentralEvents is off and in ER when it is on. The third
''' builds clProcessStartEvent actions from WR rule rows and PZ attribute lists. ReloadActions
''' registers it once per (TableID, Message) group, and its Run starts or modifies processes for
''' matching rows.
''' </summary>
Public Class clDataChangeEvent_LookupRegenerate
  Inherits clDataChangeEventMgr.clMessage

  Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

    ' lType is a bit set, so any change that carries the Synchronizing flag returns before the
    ' lookup refill.
    If (lType And clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) <> 0 Then Return Nothing

    If LookupList IsNot Nothing Then
      LookupList.Fill(DataBlock)
    End If

    ' The cache refresh runs only when the reported live version is greater than the fixed version
    ' here.
    If eAgentur.GetMimevelLiveVersion > New Version("5.31.0323") Then MimevelLiveClient.RefreshCache(0)

    Return Nothing
  End Function

End Class

Public Class clDataChangeEvent_GenesisWorld
  Inherits clDataChangeEventMgr.clMessage

  Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
    ' Both the diff row and the old row must contain the mapped field; a change only counts if old
    ' and new are both non-empty and differ.
    If oDiffRow.Fields.Contains(FieldMap("20610")) AndAlso oRowOld.Fields.Contains(FieldMap("20610")) Then
      Dim strOld As String = oRowOld.FieldData(FieldMap("20610"), Nothing).ValueString
      Dim strNew As String = oRowNew.FieldData("20610", Nothing).ValueString

      If IsNotEmpty(strOld) AndAlso
           IsNotEmpty(strNew) AndAlso
           strOld <> strNew Then
        'URL wurde geändert, Seiten aktualisieren
        If Settings.DBProps.UseCentralEvents.Value = False Then
          Dim strGWPageID As String
          ' Only tables whose ContainsModifiedColumns is true are queried. The Select picks the
          ' column that holds the referencing page key, 28620 for table 28 and 70620 for table 70;
          ' any other TableID triggers the assert and is skipped.
          For Each oTable As mdFieldmap.TableMap.Entry In {xtbl.VD.Table, xtbl.EV.Table}
            If oTable.ContainsModifiedColumns Then
              Select Case oTable.TableID
                Case "28"
                  strGWPageID = xtbl.VD.Table.FieldMap("28620").RealFieldName
                Case "70"
                  strGWPageID = xtbl.EV.Table.FieldMap("70620").RealFieldName
                Case Else
                  Diagnostics.Trace.Assert(False, "Nicht unterstützte Tabelle: " & oTable.FriendlyName)
                  Continue For
              End Select

              ' Single quotes in the key and owner are doubled so they fit inside the SQL string
              ' literals. Column 0 of the result is the key and column 1 the owner, which is the
              ' order the loop below reads them in.
              Dim dt As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery($"select {oTable.KeyField.RealFieldName}, {oTable.OwnerField.RealFieldName} FROM {oTable.SQLTableName} WHERE {strGWPageID}='{Replace(oRowNew.Identifier.Key, "'", "''")}' AND {oTable.OwnerField.RealFieldName}='{Replace(oRowNew.Identifier.Owner, "'", "''")}'", True, Nothing, -1)
              For Each row As DataRow In dt.Rows
                Dim strKey As String = row(0)
                Dim strOwner As String = row(1)
                clDataEngine.Touch(DataBlock, New clRowIdentifier(strKey, strOwner, oTable), Nothing)
              Next
            End If
          Next
        Else
          ' With central events on, only ER rows are touched: those whose 7L801/7L802 equal the
          ' changed row's key and owner and whose 7L800 is '20'.
          If xtbl.ER.Table.ContainsModifiedColumns Then
            Dim dt As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery($"SELECT {xtbl.ER.Table.KeyField.RealFieldName}, {xtbl.ER.Table.OwnerField.RealFieldName}
FROM {xtbl.ER.Table.SQLTableName}
WHERE {FieldMap("7L801").GetSQL}='{Replace(oRowNew.Identifier.Key, "'", "''")}' AND {FieldMap("7L802").GetSQL}='{Replace(oRowNew.Identifier.Owner, "'", "''")}' AND {FieldMap("7L800").GetSQL}='20'", True, Nothing, -1)
            For Each row As DataRow In dt.Rows
              Dim strKey As String = row(0)
              Dim strOwner As String = row(1)

              clDataEngine.Touch(DataBlock, New clRowIdentifier(strKey, strOwner, xtbl.ER.Table), Nothing)
            Next
          End If
        End If
      End If
    End If
    Return Nothing
  End Function
End Class

Public Class clDataChangeEvent_StartProcess
  Inherits clDataChangeEventMgr.clMessage

  ''' <summary>
  ''' enStartProcess actions come from WR rules, and enAddAttribute actions come from PZ attribute
  ''' lists.
  ''' </summary>
  Public Enum enTask
    enStartProcess
    enAddAttribute
  End Enum

  ''' <summary>
  ''' Rule actions fill Condition and RuleID. Attribute actions fill Attribute and TargetTableID
  ''' instead, and their ProcessID is the PZ row key.
  ''' </summary>
  Public Class clProcessStartEvent
    Public Task As enTask
    Public ProcessID As String
    Public Attribute As String
    Public Message As clDataChangeEventMgr.enChangeEventMessageType
    Public TableID As String
    Public TargetTableID As String
    Public Condition As String

    Public RuleID As String

  End Class


  ''' <summary>
  ''' Actions are loaded as soon as the object is constructed.
  ''' </summary>
  Public Sub New(DataBlock As clDataBlock)
    MyBase.New()

    InitActions(DataBlock)
  End Sub

  Private Sub InitActions(DataBlock As clDataBlock)
    'Gemäß WR anlegen
    Dim rds As List(Of clRowData)
    ' WR rows qualify when 77806 is true, 77805 is false, 77802 is not empty and A0808 is not 2.
    ' Each enSpecialConditions name adds a filter, so a condition in 77800 that starts with
    ' "<FlagName>," is excluded.
    Dim q As New clSQLQueryNew(enSqlFlags.None)
    q.From.Table = xtbl.WR.Table
    q.Fields.AddRange({"77803", "77802", "77800", "776A0", "A0000"})
    q.Where.AddSimplePart(FieldMap("77806"), True)
    q.Where.AddSimplePart(FieldMap("77805"), False)
    q.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(FieldMap("77802")))
    q.Where.AddSimplePart(FieldMap("A0808"), 2, enClause_Operator.Modifier_NOT)
    For Each Flag As clWiederVorlageRegel.enSpecialConditions In [Enum].GetValues(GetType(clWiederVorlageRegel.enSpecialConditions))
      q.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("IsNull(" & FieldMap("77800").GetSQL() & ",'') NOT LIKE '" & Flag.ToString() & ",%'"))
    Next


    rds = q.GetRowDataList(DataBlock)
    For Each rd As clRowData In rds
      ' A rule with a non-empty 77803 is kept only when 77803 equals the first character of
      ' SystemChar.
      If Not String.IsNullOrEmpty(rd.FieldData(FieldMap("77803"), Nothing).ValueString) AndAlso rd.FieldData(FieldMap("77803"), Nothing).ValueString <> Settings.DBProps.SystemChar.StringValue.Chars(0) Then Continue For

      ' TableID comes from 77802 and is what Run compares against the changed row. Message is the
      ' fixed value 10 cast to the enum.
      Dim action As New clProcessStartEvent With {.Task = enTask.enStartProcess, .Message = CType(10, clDataChangeEventMgr.enChangeEventMessageType), .TableID = rd.FieldData(FieldMap("77802"), Nothing).ValueString,
        .Condition = rd.FieldData(FieldMap("77800"), Nothing).ValueString,
        .ProcessID = rd.FieldData(FieldMap("776A0"), Nothing).ValueString,
        .RuleID = rd.Key}
      AddAction(action)

    Next

    q = New clSQLQueryNew(enSqlFlags.None)
    q.From.Table = xtbl.PZ.Table
    q.Fields.AddRange({"A0000", "A0999", "A0804", "A0807"})

    ' A0804 and A0807 are comma lists, and each attribute is paired with each A0807 entry that
    ' TableMap knows.
    For Each rd As clRowData In q.GetRowDataList(DataBlock)
      If IsNotEmpty(rd.FieldData(FieldMap("A0804"), Nothing).ValueString) Then
        For Each strAttr In MakeText(rd.FieldData(FieldMap("A0804"), Nothing).ValueString).Split(","c, StringSplitOptions.RemoveEmptyEntries)
          For Each strTargetTable In MakeText(rd.FieldData(FieldMap("A0807"), Nothing).ValueString).Split(","c, StringSplitOptions.RemoveEmptyEntries)
            If mdGlobals.TableMap.ContainsKey(strTargetTable) Then
              ' A prefix such as "S:" is kept only when S is the first SystemChar character, and
              ' it is stripped. For example, with SystemChar "S", "S:update28" becomes "update28",
              ' while "T:update28" is traced and skipped.
              If strAttr.Length > 2 AndAlso strAttr(1) = ":" Then
                If strAttr(0) <> Settings.DBProps.SystemChar.StringValue(0) Then
                  TraceInfo($"Ignoriere Autostart Bedingung in PZ_PossibleAttributes {strAttr}")
                  Continue For
                Else
                  strAttr = strAttr.Substring(2)
                End If
              End If
              For Each encm As clDataChangeEventMgr.enChangeEventMessageType In {clDataChangeEventMgr.enChangeEventMessageType.AddNew, clDataChangeEventMgr.enChangeEventMessageType.Update, clDataChangeEventMgr.enChangeEventMessageType.Delete}
                Dim strEventName As String = encm.ToString.ToLower
                ' The attribute must be the lower-case event name plus exactly two characters, and
                ' those two characters become TableID. For example, "Update28" matches Update (6 +
                ' 2 = 8 characters) and gives TableID "28"; "update285" matches nothing.
                If strAttr.ToLower().StartsWithAnyOf(strEventName) AndAlso strAttr.Length = strEventName.Length + 2 Then
                  Dim action As New clProcessStartEvent() With {.TableID = strAttr.Substring(strEventName.Length, 2)}
                  ' The whole A0807 list is stored, not the single entry, and Run splits it again.
                  action.TargetTableID = rd.FieldData(FieldMap("A0807"), Nothing).ValueString
                  action.Task = enTask.enAddAttribute
                  action.ProcessID = rd.Key
                  action.Attribute = strAttr

                  ' The message combines After with the matched event, so these actions fire on
                  ' the After phase of add, update or delete.
                  action.Message = clDataChangeEventMgr.enChangeEventMessageType.After Or encm
                  AddAction(action)
                End If
              Next
            End If
          Next
        Next
      End If
    Next
  End Sub


  ''' <summary>
  ''' The registered instance is reused if there is one; otherwise a new instance is created, which
  ''' becomes active only through the registration loop below.
  ''' </summary>
  Shared Sub ReloadActions(oDataBlock As clDataBlock)
    Dim oev As clDataChangeEvent_StartProcess = DataChangeEventMgr.GetDataChangeEvent(Of clDataChangeEvent_StartProcess)()
    If oev Is Nothing Then
      oev = New clDataChangeEvent_StartProcess(oDataBlock)
    End If
    If oev IsNot Nothing Then
      oev.Actions.Clear()
      oev.InitActions(oDataBlock)
      ' The handler is registered at priority 99 once per distinct (TableID, Message) pair, and
      ' pairs that are already registered are skipped.
      For Each grp In From p In oev.Actions Group By p.TableID, p.Message Into g = Group
        If Not DataChangeEventMgr.IsEventRegistered(Of clDataChangeEvent_StartProcess)(grp.TableID, grp.Message) Then
          DataChangeEventMgr.RegisterMessage2(grp.TableID, grp.Message, oev, 99)
        End If
      Next
    End If
  End Sub

  Public Actions As New List(Of clProcessStartEvent)
  Friend Sub AddAction(oEvent As clProcessStartEvent)
    ' A rule action is dropped if an action with the same RuleID already exists, so reloading
    ' cannot add the same rule twice.
    If IsNotEmpty(oEvent.RuleID) AndAlso IsEmpty(oEvent.Attribute) AndAlso Actions.Where(Function(oAction) oAction.RuleID = oEvent.RuleID).Any Then Return
    If IsNotEmpty(oEvent.Attribute) AndAlso IsEmpty(oEvent.ProcessID) AndAlso IsEmpty(oEvent.RuleID) AndAlso Actions.Where(Function(oAction) oAction.Attribute = oEvent.Attribute AndAlso oAction.ProcessID = oEvent.ProcessID).Any Then Return

    Actions.Add(oEvent)
  End Sub
  Friend Sub RemoveRuleAction(strRuleID As String)
    ' An empty ID removes nothing.
    If IsNotEmpty(strRuleID) Then Actions.RemoveAll(Function(oAction) oAction.RuleID = strRuleID)
  End Sub
  ''' <summary>
  ''' The two removals are independent: the first drops the process's actions for a table ID, and
  ''' the second drops them for one attribute.
  ''' </summary>
  Friend Sub RemoveProcesAttributeAction(strPZID As String, strTargetTable As String, strAttribute As String)
    If IsNotEmpty(strPZID) AndAlso IsNotEmpty(strTargetTable) Then
      Actions.RemoveAll(Function(oAction) oAction.ProcessID = strPZID AndAlso oAction.TableID = strTargetTable)
    End If
    If IsNotEmpty(strPZID) AndAlso IsNotEmpty(strAttribute) Then
      Actions.RemoveAll(Function(oAction) oAction.ProcessID = strPZID AndAlso oAction.Attribute = strAttribute)
    End If
  End Sub

  Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
    ' On delete there is no new row, so the old row supplies the table and identifier.
    Dim oRowData As clRowData = Coalesce(oRowNew, oRowOld)

    For Each rd As clProcessStartEvent In Actions
      ' An action runs only for rows of its own TableID whose event type matches its Message
      ' according to IsFlagSet.
      If rd.TableID = oRowData.TableID AndAlso IsFlagSet(lType, rd.Message) Then
        Select Case rd.Task
          Case enTask.enStartProcess
            ' An empty condition starts the process unconditionally; otherwise
            ' EvaluateDomCondition must return True.
            If Not String.IsNullOrEmpty(rd.Condition) Then
              If EvaluateDomCondition(DataBlock, oRowData, rd.TableID, rd.Condition) Then
                clProcess.StartProcess(DataBlock, rd.ProcessID, oRowData.Identifier, Nothing, Nothing, Nothing, Nothing, Nothing, "")
              End If
            Else
              clProcess.StartProcess(DataBlock, rd.ProcessID, oRowData.Identifier, Nothing, Nothing, Nothing, Nothing, Nothing, "")
            End If

          Case enTask.enAddAttribute
            Dim oIdent As clRowIdentifier = oRowData.Identifier
            ' If the changed row's table is not in the target list (a substring check), the
            ' identifier is redirected to the first target table that has a join from this table,
            ' provided the row holds the join's field and owner. Otherwise the changed row itself
            ' is used.
            If IsNotEmpty(rd.TargetTableID) AndAlso Not rd.TargetTableID.Contains(oRowData.TableID) Then
              For Each strTable As String In MakeText(rd.TargetTableID).Split(","c, StringSplitOptions.RemoveEmptyEntries)
                Dim oTarget As mdFieldmap.TableMap.Entry = Nothing
                If mdGlobals.TableMap.TryGetValue(strTable, oTarget) Then
                  Dim oJoin As JoinMapEntry = oRowData.Table.GetRelevantJoin(oTarget)
                  If oJoin IsNot Nothing AndAlso oRowData.ContainsField(oJoin.Field1) AndAlso oRowData.ContainsField(oJoin.Owner1) Then
                    oIdent = New clRowIdentifier(oRowData.FieldData(oJoin.Field1, Nothing).ValueString, oRowData.FieldData(oJoin.Owner1, Nothing).ValueString, oTarget)
                    Exit For
                  End If
                End If
              Next
            End If
            ' The key combines process, identifier and attribute. The Static list is shared by
            ' every call of this Run, so a nested call with the same key returns at once, without
            ' running any of the remaining actions.
            Dim strKey As String = rd.ProcessID & "_" & oIdent.ToString() & "_" & rd.Attribute
            Static s_tx As New List(Of String)
            SyncLock s_tx
              If s_tx.Contains(strKey) Then
                Return Nothing
              Else
                s_tx.Add(strKey)
              End If
            End SyncLock
            clProcess.ModifyProcess(DataBlock, rd.ProcessID, oIdent, rd.Attribute, Nothing, Nothing, Nothing)
            SyncLock s_tx
              s_tx.Remove(strKey)
            End SyncLock
        End Select
      End If

    Next
    Return Nothing
  End Function


  ''' <summary>
  ''' Conditions that are empty or shorter than 4 characters count as met.
  ''' </summary>
  Public Shared Function EvaluateDomCondition(DataBlock As clDataBlock, rd As clRowData, strTableId As String, strCondition As String) As Boolean
    If IsEmpty(strCondition) Then Return True
    If strCondition.Length < 4 Then Return True

    ' The short form is "FIELDID,value" with a 5-character field ID and none of the operator
    ' characters. Because those separators are excluded, the splits below yield a single part. For
    ' example, "28010,abc" compares field 28010 as a string with "abc".
    If strCondition.Length > 6 AndAlso strCondition(5) = "," AndAlso strCondition.IndexOfAny({"?"c, "|"c, "&"c, "+"c, "<"c, ">"c, "!"c, "~"c}) <= -1 Then
      Dim blnResult As Boolean = False
      For Each strOrPart As String In strCondition.Split("|"c, "?"c)
        Dim arrAndParts As String() = strCondition.Split("&"c, "+"c)
        For i As Integer = 0 To arrAndParts.Length - 1
          If i = 0 Then
            blnResult = True
          End If
          Dim strAndPart As String = arrAndParts(i)
          ' Only the text between the first and second comma is used as the value.
          Dim strFieldID As String = strAndPart.Split(",")(0)
          Dim strValue As String = strAndPart.Split(",")(1)
          If Not FieldMap.ContainsKey(strFieldID) Then
            blnResult = False
            Exit For
          End If
          ' An unknown field ID or an unsupported field type makes the condition False.
          Select Case FieldMap(strFieldID).FieldType
            Case enFieldType.enString, enFieldType.enAutoCounterXP, enFieldType.enMemo
              blnResult = blnResult AndAlso rd.FieldData(strFieldID, Nothing).ValueString = strValue
            Case enFieldType.enInt, enFieldType.enAutoCounterInt
              blnResult = blnResult AndAlso rd.FieldData(strFieldID, Nothing).ValueInteger = MakeInt(strValue)
            Case enFieldType.enBool
              blnResult = blnResult AndAlso rd.FieldData(strFieldID, Nothing).ValueBoolean = MakeBool(strValue)
            Case enFieldType.enDate
              blnResult = blnResult AndAlso rd.FieldData(strFieldID, Nothing).ValueDate = MakeDate(strValue, Nothing)
            Case enFieldType.enFloat
              blnResult = blnResult AndAlso rd.FieldData(strFieldID, Nothing).ValueDecimal = MakeDecimal(strValue, Nothing)
            Case Else
              blnResult = False
              Exit For
          End Select
        Next
        If blnResult Then Exit For
      Next
      Return blnResult
    End If

    Dim strSelect As String
    ' A third character of "_" or a leading "(" sends the condition through ParseUserParameters;
    ' otherwise it is parsed as a where clause.
    If strCondition(2) = "_" OrElse strCondition.StartsWith("("c) Then
      strSelect = ParseUserParameters(DataBlock, New clVBA(DataBlock, NameOf(clDataChangeEvent_StartProcess)), strCondition, True, Nothing)
    Else
      strSelect = clDataEngine.ParseWhereClause(DataBlock, strCondition, Nothing, Nothing)
      strCondition = strSelect
    End If
    ' The parsed clause is checked in SQL by counting rows whose key equals @id. @id is the
    ' DataBlock's own strTableId & "000" field, not a value from rd, and the count is converted
    ' with MakeBool.
    Return MakeBool(DataBlock.ExecLayer.ExecuteScalar("select count(1) from " & mdGlobals.TableMap(strTableId).SQLTableName & " WHERE " & FieldMap(strTableId & "000").RealFieldName & " = @id AND (" & strSelect & ")", {SqlParam("@id", DataBlock(strTableId & "000").ValueStringNullable)}, -1, True))
  End Function

End Class
