''' <summary>
''' Persons, addresses and contracts (A17), workflow and resubmissions (A18) and planning (A19),
''' through the classes that the program's pages, dialogs and menu commands call.
''' </summary>
Public Class PersonsWorkflowPlanningTests
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    Private Function NewBlock() As clDataBlock
        ' Each call gives a new data block from the same engine. Checks read through a block other
        ' than the one that wrote the rows.
        Return moDataBlock.GetDataEngine.GetNewDataBlock("PersonsWorkflowPlanningTests")
    End Function

    ''' <summary>
    ''' Six hex digits of a new GUID, fixed once per test run and appended to names and keys, so
    ''' repeated runs against the same database don't find each other's rows.
    ''' </summary>
    Private Shared ReadOnly moSuffix As String = Guid.NewGuid.ToString("N").Substring(0, 6)

    ' A person row as the person wizard of AddNewPerson gets it (clAddress.GetNewAddressRow).
    Private Function NewPerson(oBlock As clDataBlock, strFirst As String, strLast As String, strStreet As String, strZip As String, strCity As String) As clRowData
        ' Starts from the person address row the wizard uses, then fills five text fields and one
        ' date field and saves it. The street goes into B0807.
        Dim oAD = clAddress.GetNewAddressRow(oBlock, clAddress.enAddressArt.enPerson)
        oAD.SetFieldData("B0804", strFirst)
        oAD.SetFieldData("B0805", strLast)
        oAD.SetFieldData("B0807", strStreet)
        oAD.SetFieldData("B0809", strZip)
        oAD.SetFieldData("B0810", strCity)
        oAD.SetFieldData("B0833", #3/4/1970#)
        oAD.Save(oBlock)
        Return oAD
    End Function

    Private Function NewCustomer(oBlock As clDataBlock, oPerson As clRowData) As clRowData
        ' The customer's key comes from the table's auto counter; field 106B0 links it to the
        ' person's key.
        Dim oKU = oBlock.GetNewRowWithAutocounter(xtbl.KU.Table)
        oKU.SetFieldData("106B0", oPerson.Key)
        oKU.Save(oBlock)
        Return oKU
    End Function

    <Fact>
    Public Sub PersonWithAddressAndContractIsCreatedAndFoundAgain()
        Dim oBlock = NewBlock()
        Dim strLast = "Musterfrau" & moSuffix
        Dim oPerson = NewPerson(oBlock, "Erika", strLast, "Hauptstraße 5", "10115", "Berlin")
        Dim oCustomer = NewCustomer(oBlock, oPerson)

        ' A contract for the customer, as AddNewContract prepares it under the customer.
        Dim riContract As New clRowIdentifier("V-" & moSuffix, "Fonds" & moSuffix, xtbl.VT.Table)
        ' Prepared under the customer's identifier; the assertions below expect the contract's
        ' KundenNr to come from that parent link.
        Dim oContractRow = oBlock.GetDataEngine.PrepareAddnew(oBlock, riContract, oCustomer.Identifier)
        oContractRow.SetFieldData("20003", riContract.Owner)
        oContractRow.SetFieldData(xtbl.VT.VersSumme, 25000D)
        oContractRow.Save(oBlock)

        ' The search dialog's query finds the person by name and town.
        Dim oFind = clFindRecord.CreateFindRecordObject(oBlock, {"B0000", "B0890"}, xtbl.AD.Table, strLast & " Berlin", {"B0805", "B0810"}, 100)
        Dim liFound = oFind.Find()
        Assert.Contains(liFound, Function(ri) ri.Key = oPerson.Key)

        Dim oFound As New clAddress(NewBlock(), oPerson.Key)
        Assert.Equal("Hauptstraße 5", oFound.Strasse)
        Assert.Equal("10115", oFound.PLZ)
        ' The label the address handler writes on saving (address pattern AD_Anschrift).
        Assert.Contains("10115 Berlin", oFound.Adressfeld)
        Dim oContract As New clContract(NewBlock(), riContract)
        Assert.Equal(oCustomer.Key, oContract.KundenNr)
        ' Follows the links back: contract to customer number, customer to address, which must be
        ' the person created above.
        Assert.Equal(oPerson.Key, New clCustomer(NewBlock(), oContract.KundenNr).Address.Key)
    End Sub
    <Fact>
    Public Sub TwoDuplicatePersonsAreFoundAndMerged()
        Dim oBlock = NewBlock()
        Dim strLast = "Dublette" & moSuffix
        Dim oA = NewPerson(oBlock, "Hans", strLast, "Ringstraße 1", "80331", "München")
        Dim oB = NewPerson(oBlock, "Hans", strLast, "Ringstr. 1", "80331", "München")
        Dim oCustomer = NewCustomer(oBlock, oA)

        ' frmDuplikate.Requery: persons grouped by the configured fields.
        Dim dt = oBlock.GetDataEngine.GetDataTableFromQuery(clFindRecord.GetDuplicatesQuery(oBlock, {"B0", "B0804", "B0805", "B0809"}, xtbl.AD.Table, {oA.Key, oB.Key}), True, Nothing, -1)
        Assert.Equal(1, dt.Rows.Count)
        ' The expected order is ordinal: the lower of the two keys is in ID and the higher one in
        ' Duplikate.
        Dim arrKeys = {oA.Key, oB.Key}.OrderBy(Function(k) k, StringComparer.Ordinal).ToArray
        Assert.Equal(arrKeys(0), MakeText(dt.Rows(0)("ID")))
        Assert.Equal(arrKeys(1), MakeText(dt.Rows(0)("Duplikate")))

        ' frmDuplikate's save: the person A is resolved into B, and what pointed at A points at B.
        Dim rdOld = oBlock.QueryRow(oA.Identifier, False)
        ' The old row is read fresh from the block before being merged into B.
        Dim oResult = clDataEngine.EliminateRecordEx(oBlock, rdOld, oB.Identifier)
        Assert.Equal(clDataEngine.enDataChangeResult.enDataChangeOK, oResult.ChangeResult)
        Dim oCheck = NewBlock()
        ' Read through a new block: A's row must no longer be ready, and the customer that pointed
        ' at A now holds B's key in 106B0.
        Assert.NotEqual(clRowData.enRowStatus.enReady, oCheck.QueryRow(oA.Identifier, False).Status)
        Assert.Equal(oB.Key, oCheck.QueryRow(oCustomer.Identifier, False).FieldData("106B0").ValueString)
    End Sub

    ' A process: start step, two working steps and an end step. The start passes on at once to the
    ' first step; "weiter" leads from the first to the second step, "fertig" from the second to the end.
    Private Function NewProcess(oBlock As clDataBlock, Optional nMaxActive As Integer = 0, Optional strStartAttribute As String = Nothing) As Dictionary(Of String, String)
        ' The returned dictionary maps "process", each step name and each action name to the saved
        ' row's key. Tests use it to start the process and to name actions.
        Dim oIDs As New Dictionary(Of String, String)
        Dim oPZ = clRowData.GetRowForAddNew(oBlock, xtbl.PZ.Table)
        oPZ.SetFieldData("A0800", "Testprozess " & Guid.NewGuid.ToString("N").Substring(0, 8))
        ' Set only when a limit is asked for; the default of 0 leaves the field unset.
        If nMaxActive > 0 Then oPZ.SetFieldData("A0803", nMaxActive)
        clDataEngine.AddNewData(oBlock, oPZ, Nothing, Nothing)
        oIDs("process") = oPZ.Key
        For Each strStep In {"start", "step1", "step2", "end"}
            Dim oZU = clRowData.GetRowForAddNew(oBlock, xtbl.ZU.Table)
            oZU.SetFieldData("A16A0", oPZ.Key)
            oZU.SetFieldData("A1801", strStep)
            ' Only the "start" step is flagged in A1800 and only the "end" step in A1807. The
            ' flags are stored as Booleans from the comparisons.
            oZU.SetFieldData("A1800", strStep = "start")
            oZU.SetFieldData("A1807", strStep = "end")
            oZU.SetFieldData("A1804", 1)
            oZU.Save(oBlock)
            oIDs(strStep) = oZU.Key
        Next
        ' Each array is name, kind, source step, target step; source and target are turned into
        ' step keys through oIDs, so the steps must be saved first.
        For Each arrAction In {({"go", "immediate", "start", "step1"}), ({"weiter", "button", "step1", "step2"}), ({"fertig", "button", "step2", "end"})}
            Dim oPA = clRowData.GetRowForAddNew(oBlock, xtbl.PA.Table)
            oPA.SetFieldData("A2814", arrAction(0))
            oPA.SetFieldData("A2800", arrAction(1))
            oPA.SetFieldData("A26A1", oIDs(arrAction(2)))
            oPA.SetFieldData("A2802", oIDs(arrAction(3)))
            oPA.SetFieldData("A2803", "keep")
            ' Only the immediate "go" action gets the start attribute, so a gated process cannot
            ' leave its start step without it.
            If arrAction(0) = "go" AndAlso strStartAttribute IsNot Nothing Then oPA.SetFieldData("A2806", strStartAttribute)
            oPA.Save(oBlock)
            oIDs(arrAction(0)) = oPA.Key
        Next
        Return oIDs
    End Function

    ' frmWiedervorlageCallCenterUI.WorkSteps: the user's action on the current step.
    Private Shared Function WorkStep(oStep As clProcessStep, strActionID As String) As clProcessTransition
        ' Order matters: the transition is set up from the action, its conditions are checked
        ' against the step's state, then it is executed and finalized. The finalized transition
        ' carries NextStep.
        Dim oTransition = oStep.InitTransition(strActionID)
        Assert.True(oTransition.Action.CheckExternalConditions(oStep.State))
        oTransition.ExecuteAction()
        Return oTransition.FinalizeTransition()
    End Function

    Private Shared Function ListedKeys(oBlock As clDataBlock, nFilter As clWiedervorlageList.enWVFilter, riTarget As clRowIdentifier) As List(Of String)
        ' Lists the resubmission keys (WV_ID) that the given filter flags show for the target;
        ' flags can be combined with Or.
        Dim dt = oBlock.GetDataEngine.GetDataTableFromQuery(clWiedervorlageList.GetQuery(oBlock, nFilter, True, riTarget), True, Nothing, -1)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) MakeText(r("WV_ID"))).ToList
    End Function

    <Fact>
    Public Sub ResubmissionIsCreatedFallsDueAndIsDone()
        Dim oBlock = NewBlock()
        Dim oIDs = NewProcess(oBlock)
        Dim oPerson = NewPerson(oBlock, "Wieder", "Vorlage" & moSuffix, "Weg 2", "50667", "Köln")

        ' A process started on the person (clProcess.StartProcess, as CreateNewProcess does without its dialog).
        Dim oProcess = clProcess.StartProcess(oBlock, oIDs("process"), oPerson.Identifier)
        Assert.Equal(oIDs("step1"), oProcess.CurrentStep.ID)
        ' The state of the current step serves as the resubmission; its key is what the list
        ' returns.
        Dim strWV = oProcess.CurrentStep.State.Key
        Assert.Contains(strWV, ListedKeys(NewBlock(), clWiedervorlageList.enWVFilter.enShowDue, oPerson.Identifier))

        ' Put off by a month it is no longer due, but still open.
        Dim oState As New clProcessState(NewBlock(), strWV)
        ' One month ahead: no longer in the due list, but still in the open list.
        oState.AlarmDate = Today.AddMonths(1)
        oState.Save()
        Assert.DoesNotContain(strWV, ListedKeys(NewBlock(), clWiedervorlageList.enWVFilter.enShowDue, oPerson.Identifier))
        Assert.Contains(strWV, ListedKeys(NewBlock(), clWiedervorlageList.enWVFilter.enShowOpen, oPerson.Identifier))

        ' Done: the state is closed by the action that finished it.
        Dim oStep = New clProcess(NewBlock(), strWV).CurrentStep
        ' The step is reloaded through a new process object by the state key before working it.
        ' "weiter" closes step1's state and records itself as the closing action.
        WorkStep(oStep, oIDs("weiter"))
        Dim oDone As New clProcessState(NewBlock(), strWV)
        Assert.True(oDone.Closed)
        Assert.Equal(oIDs("weiter"), oDone.ClosedAction)
        Assert.DoesNotContain(strWV, ListedKeys(NewBlock(), clWiedervorlageList.enWVFilter.enShowOpen, oPerson.Identifier))
    End Sub

    <Fact>
    Public Sub ResubmissionOfAnotherUserIsListedOnlyForEveryone()
        Dim oBlock = NewBlock()
        Dim oIDs = NewProcess(oBlock)
        Dim oPerson = NewPerson(oBlock, "Andere", "Person" & moSuffix, "Markt 9", "99084", "Erfurt")
        Dim strWV = clProcess.StartProcess(oBlock, oIDs("process"), oPerson.Identifier).CurrentStep.State.Key
        Dim oState As New clProcessState(NewBlock(), strWV)
        ' Assigned to another recipient, the entry drops out of the default due list. It shows
        ' again once enShowForEveryUser is combined with enShowDue.
        oState.Recipient = "jemand.anderes"
        oState.Save()
        Assert.DoesNotContain(strWV, ListedKeys(NewBlock(), clWiedervorlageList.enWVFilter.enShowDue, oPerson.Identifier))
        Assert.Contains(strWV, ListedKeys(NewBlock(), clWiedervorlageList.enWVFilter.enShowDue Or clWiedervorlageList.enWVFilter.enShowForEveryUser, oPerson.Identifier))
    End Sub

    <Fact>
    Public Sub CaseMovesThroughTwoProcessSteps()
        Dim oBlock = NewBlock()
        Dim oIDs = NewProcess(oBlock)
        Dim oPerson = NewPerson(oBlock, "Fall", "Akte" & moSuffix, "Platz 3", "20095", "Hamburg")
        Dim oProcess = clProcess.StartProcess(oBlock, oIDs("process"), oPerson.Identifier)

        ' "weiter" leads from step1 to step2; the second step is then worked from a process
        ' reloaded by its state key.
        Dim oSecond = WorkStep(oProcess.CurrentStep, oIDs("weiter")).NextStep
        Assert.Equal(oIDs("step2"), oSecond.ID)
        Dim oEnd = WorkStep(New clProcess(NewBlock(), oSecond.State.Key).CurrentStep, oIDs("fertig"))
        Assert.True(oEnd.NextStep.IsTerminate)

        ' The case's states, one per step, all of the same sequence: start, step 1 and step 2 closed.
        Dim oQuery As New clSQLQueryNew(xtbl.WV.Table)
        ' oProcess still holds step1's state, whose sequence ID is shared by all states of this
        ' run; the query collects them by field 78810.
        oQuery.Where.AddSimplePart("78810", oProcess.CurrentStep.State.SequenceID)
        Dim liStates = oQuery.GetRowDataList(NewBlock()).ConvertAll(Function(r) New clProcessState(oBlock, r))
        Assert.True(liStates.Single(Function(s) s.StepID = oIDs("step1")).Closed)
        Assert.True(liStates.Single(Function(s) s.StepID = oIDs("step2")).Closed)
        Assert.Equal(oIDs("fertig"), liStates.Single(Function(s) s.StepID = oIDs("step2")).ClosedAction)
    End Sub

    <Fact>
    Public Sub PlanValueIsEnteredAndSummed()
        Dim oBlock = NewBlock()
        Dim oPlan = clRowData.GetRowForAddNew(oBlock, xtbl.PL.Table)
        oPlan.SetFieldData("P0800", "Plan " & moSuffix)
        oPlan.Save(oBlock)
        Dim oParts As New List(Of clRowData)
        ' Three plan items. "Summe" comes first with the "[subsum]" formula, and the other two
        ' point to it through P16P1. With oParts.Count as the running index, P1802 gets 4000,
        ' 4001, 4002 and P1810 gets "0", "1", "2".
        For Each strName In {"Summe", "Miete", "Zinsen"}
            Dim oPart = clRowData.GetRowForAddNew(oBlock, xtbl.PP.Table)
            oPart.SetFieldData("P1800", strName)
            oPart.SetFieldData("P1802", 4000 + oParts.Count)
            oPart.SetFieldData("P1808", "EUR")
            oPart.SetFieldData("P1810", oParts.Count.ToString)
            If strName = "Summe" Then oPart.SetFieldData("P1803", "[subsum]") Else oPart.SetFieldData("P16P1", oParts(0).Key)
            oPart.Save(oBlock)
            oParts.Add(oPart)
            ' A structure row links each item to the plan; without it the item would not be part
            ' of this plan.
            Dim oStructure = clRowData.GetRowForAddNew(oBlock, xtbl.PN.Table)
            oStructure.SetFieldData("P26P0", oPlan.Key)
            oStructure.SetFieldData("P26P1", oPart.Key)
            oStructure.Save(oBlock)
        Next

        ' frmPlanEingabe.LoadCalculator: monthly data, one yearly view column.
        Dim dFirst = New Date(Today.Year, 1, 1)
        ' Monthly data shown in one yearly column starting on the first of January of this year,
        ' so cell (0, 0) is the year and points (0, 0) to (0, 11) are its months.
        Dim oSim As New clPlanSim(oBlock, Nothing, oPlan.Identifier, clCalcTerms.enCalcTermTypes.enMonthly, clCalcTerms.enCalcTermTypes.enYearly, dFirst, 1, "Plan")
        ' A value typed into a year cell goes to its months, without a distribution all to the last (DataGrid_CellValueChanged, RecalcCells).
        Dim oRent = oSim.FindPart(oParts(1).Key).GetCell(0, 0)
        oRent.Value = 1200D
        oSim.FindPart(oParts(2).Key).GetCell(0, 0).Value = 300D
        Dim oErrors As New clMassError(Of clPlanPoint)
        ' Only points depending on the two changed cells are recalculated. Errors are collected in
        ' oErrors, not thrown.
        oSim.Recalc(Nothing, {oRent, oSim.FindPart(oParts(2).Key).GetCell(0, 0)}.SelectMany(Function(c) c.GetDependentPoints()).ToList, oErrors)
        Assert.False(oErrors.HasErrors)
        ' Without a distribution the year's 1200 goes entirely to the last month, point 11. The
        ' sum item's year cell is 1200 + 300 = 1500.
        Assert.Equal(New Decimal?(1200D), oSim.FindPart(oParts(1).Key).GetPoint(0, 11).Value)
        Assert.Equal(New Decimal?(1500D), oSim.FindPart(oParts(0).Key).GetCell(0, 0).Value)

        ' frmPlanEingabe.Save, then the plan read anew.
        Dim oBulk As New clRowObjectsBulk
        ' Only items that report CanSave are written, all in one bulk save.
        For Each oPart In oSim.Parts.Where(Function(p) p.CanSave)
            oPart.SaveBulk(oBulk)
        Next
        oBulk.Save(oBlock)
        ' Built anew on a fresh block with the same parameters, so the values checked come from
        ' the saved data.
        Dim oReloaded As New clPlanSim(NewBlock(), Nothing, oPlan.Identifier, clCalcTerms.enCalcTermTypes.enMonthly, clCalcTerms.enCalcTermTypes.enYearly, dFirst, 1, "Plan")
        Assert.Equal(New Decimal?(1200D), oReloaded.FindPart(oParts(1).Key).GetCell(0, 0).Value)
        Assert.Equal(New Decimal?(1500D), oReloaded.FindPart(oParts(0).Key).GetCell(0, 0).Value)
    End Sub
    <Fact>
    Public Sub LinkAddressTakesThePersonsDataButNotAMainPersonType()
        Dim oBlock = NewBlock()
        Dim oPerson = NewPerson(oBlock, "Lina", "Link" & moSuffix, "Allee 7", "01067", "Dresden")
        ' A link address may not use the person type itself; this must throw clLocalizedException.
        Assert.Throws(Of clLocalizedException)(Sub() clAddress.GetNewLinkAddressRow(oBlock, clAddress.enAddressType.enPerson, oPerson))

        Dim oLink = clAddress.GetNewLinkAddressRow(oBlock, clAddress.enAddressType.enDispatchAddress, oPerson)
        ' The link gets its own key, holds the person's key in B0895 and the chosen type as an
        ' integer in B0891, and copies the person's street.
        Assert.Equal(oPerson.Key, oLink.FieldData("B0895").ValueString)
        Assert.NotEqual(oPerson.Key, oLink.Key)
        Assert.Equal("Allee 7", oLink.FieldData("B0807").ValueString)
        Assert.Equal(CInt(clAddress.enAddressType.enDispatchAddress), oLink.FieldData("B0891").ValueInteger)
    End Sub

    <Fact>
    Public Sub PersonMarkedNotADuplicateIsLeftOutOfTheSearch()
        Dim oBlock = NewBlock()
        Dim strLast = "Einzeln" & moSuffix
        Dim oA = NewPerson(oBlock, "Otto", strLast, "Gasse 4", "04109", "Leipzig")
        Dim oB = NewPerson(oBlock, "Otto", strLast, "Gasse 4", "04109", "Leipzig")
        ' frmDuplikate.btnIgnoreDupe_Click
        Dim rd = oBlock.QueryRow(oB.Identifier, False)
        ' Once B0899 is set on one of the pair, the same duplicate query as above returns no rows,
        ' although the two persons are identical.
        rd.SetFieldData("B0899", True, False)
        rd.Save(oBlock)
        Dim dt = oBlock.GetDataEngine.GetDataTableFromQuery(clFindRecord.GetDuplicatesQuery(oBlock, {"B0", "B0804", "B0805", "B0809"}, xtbl.AD.Table, {oA.Key, oB.Key}), True, Nothing, -1)
        Assert.Equal(0, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub ProcessRulesAttributesLimitAndForeignActions()
        Dim oBlock = NewBlock()
        Dim oPerson = NewPerson(oBlock, "Regel", "Werk" & moSuffix, "Hof 1", "30159", "Hannover")

        ' The start action needs the attribute "vip": without it the process stays at its start.
        Dim oGated = NewProcess(oBlock, strStartAttribute:="vip")
        ' Without "vip" the start action's attribute condition fails and the process stays at its
        ' start step; passing "vip" lets it reach step1.
        Assert.Equal(oGated("start"), clProcess.StartProcess(oBlock, oGated("process"), oPerson.Identifier).CurrentStep.ID)
        Assert.Equal(oGated("step1"), clProcess.StartProcess(oBlock, oGated("process"), oPerson.Identifier, "vip").CurrentStep.ID)

        ' One running process per target: a second start returns the open one.
        Dim oLimited = NewProcess(oBlock, nMaxActive:=1)
        ' With A0803 set to 1, a second start on the same person returns the open state rather
        ' than a new one, so both calls yield the same key.
        Dim strFirst = clProcess.StartProcess(oBlock, oLimited("process"), oPerson.Identifier).CurrentStep.State.Key
        Assert.Equal(strFirst, clProcess.StartProcess(oBlock, oLimited("process"), oPerson.Identifier).CurrentStep.State.Key)

        ' An action of another step can't be taken from this one.
        Dim oStep = New clProcess(NewBlock(), strFirst).CurrentStep
        ' "fertig" leaves from step2, so initialising it from step1 must throw.
        Assert.ThrowsAny(Of Exception)(Sub() oStep.InitTransition(oLimited("fertig")))
    End Sub

    <Fact>
    Public Sub PlanFormulaWithAnUnknownItemReportsItsError()
        Dim oBlock = NewBlock()
        Dim oPlan = clRowData.GetRowForAddNew(oBlock, xtbl.PL.Table)
        oPlan.SetFieldData("P0800", "Fehlerplan " & moSuffix)
        oPlan.Save(oBlock)
        Dim oPart = clRowData.GetRowForAddNew(oBlock, xtbl.PP.Table)
        oPart.SetFieldData("P1800", "Verweis")
        ' The formula refers to an item that is not in this plan.
        oPart.SetFieldData("P1803", "[A99999999] * 2")
        oPart.Save(oBlock)
        Dim oStructure = clRowData.GetRowForAddNew(oBlock, xtbl.PN.Table)
        oStructure.SetFieldData("P26P0", oPlan.Key)
        oStructure.SetFieldData("P26P1", oPart.Key)
        oStructure.Save(oBlock)

        ' frmPlanEingabe.Recalc: the error is reported at its point, the run goes on.
        Dim oSim As New clPlanSim(oBlock, Nothing, oPlan.Identifier, clCalcTerms.enCalcTermTypes.enMonthly, clCalcTerms.enCalcTermTypes.enYearly, New Date(Today.Year, 1, 1), 1, "Plan")
        Dim oErrors As New clMassError(Of clPlanPoint)
        ' Recalc is run with Nothing for the points; the unknown reference must be reported in
        ' oErrors rather than thrown.
        oSim.Recalc(Nothing, Nothing, oErrors)
        Assert.True(oErrors.HasErrors)
    End Sub
End Class
