' Lets the user correct a contract's payment plan in one of two ways, chosen in a first dialog: an
' extra charge ("+") that is saved as a new plan value and offset against later rates, or a pause
' ("-") that zeroes the rates inside a date range and moves their amounts later. The constructor
' binds the task to one contract row; WorkAsync then runs the dialogs, checks the input, changes
' plan values through bulk saves and finally calls UpdateForecast and/or ReOrderPaymentPlanValues.
' Every cancel, empty input or failed check ends the task with False before the step that would
' have used that input.
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Accepts only row identifiers of table "20", the same ID as the TableID attribute, so the task
''' cannot be opened on another kind of record.
''' </summary>
<TableID("20")> Public Class clPaymentPlanCorrectionInteraction
  Inherits clInteractionTask

  ''' <summary>
  ''' Contract built once in the constructor; its Key, Owner and Identifier restrict every query and
  ''' update below to this contract.
  ''' </summary>
  Private moContract As clContract

  Public Sub New(oProgress As clProgressCallback, ByVal ri As clRowIdentifier)
    ' MyBase.New must be the first statement, so the base class receives ri before it is checked
    ' for Nothing or a wrong table.
    MyBase.New(oProgress, ri)

    If ri Is Nothing OrElse ri.TableID <> "20" Then Throw New ArgumentException("wrong datarecord")

    ' Built only after the check passes, so moContract is never created for a foreign or missing
    ' row.
    moContract = New clContract(DataBlock, ri)
  End Sub

  ''' <summary>
  ''' Fixed progress maximum reported to the base task.
  ''' </summary>
  Protected Overrides Function ProgressMax() As Integer
    Return 5
  End Function

  ''' <summary>
  ''' Returns True only when the "+" or "-" branch runs to the end, despite the name of lbError;
  ''' every abort, including cancel, returns False, and so does a contract without a payment plan.
  ''' </summary>
  Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
    ' Never changed below, so it only carries the result of a completed branch.
    Dim lbError As Boolean = True

    Dim oPaymentPlan As List(Of clPaymentPlanItem) = moContract.GetPaymentPlan
    ' A missing or empty payment plan skips both corrections and only shows the information
    ' message at the end.
    If Not oPaymentPlan Is Nothing AndAlso oPaymentPlan.Count > 0 Then

      ' The keys "+" and "-" come back in typePart.Result and pick the branch below; any other
      ' result ends the task with False.
      Dim otypes As New List(Of KeyValuePair(Of String, String))({New KeyValuePair(Of String, String)("+", _T("Nachberechnung")), New KeyValuePair(Of String, String)("-", _T("Ratenpause"))})
      Dim typePart As New clUserInteraction.clPart("type")
      typePart.Title = _T("Was möchtest Du als Änderung am Ratenniveau mit einer Sonderzahlung?")
      typePart.Message = _T("Gib an, ob Du eine Ratenpause einlegen willst, oder eine Nachberechnung in einen neuen Betrag umlegen willst.")
      typePart.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
      typePart.Options = otypes

      Dim typeResult As DialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {typePart}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
      ' Cancel stops before any data is read or written.
      If typeResult = DialogResult.Cancel Then Return False

      If typePart.Result = "+" Then
        Dim DatePaymentDate As Date?
        Dim DPP_Templatetype As New clUserInteraction.clPart("valuelegertemplate")
        DPP_Templatetype.Title = _T("Für welche Abrede soll die Einnahme hinterlegt werden?")
        DPP_Templatetype.Message = _T("Wähle die Abrede aus der Liste und notiere den nachberechneten Betrag.")
        DPP_Templatetype.PartType = clUserInteraction.clPart.enInteractionPartType.ListOption
        ' The list is restricted to plan items whose 6Q620 and 6Q999 match this contract's key and
        ' owner, so only this contract's items can be picked.
        DPP_Templatetype.List = "list,6Q000,6Q846,6Q500,6Q501|listfilter,6Q620," & moContract.Key & "+6Q999," & moContract.Owner

        Dim DPP_PaymentDatePart As New clUserInteraction.clPart("datebegin")
        DPP_PaymentDatePart.Title = _TF("Sonderzahlungsdatum")
        DPP_PaymentDatePart.Message = _TF("Datum der Sonderzahlung")
        DPP_PaymentDatePart.PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield
        DPP_PaymentDatePart.FieldType = mdFieldmap.enFieldType.enDate

        Dim DPP_Amount As New clUserInteraction.clPart("amount")
        DPP_Amount.Title = _TF("Betrag der Sonderzahlung")
        DPP_Amount.Message = _TF("Betrag der Sonderzahlung")
        DPP_Amount.PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield
        DPP_Amount.FieldType = mdFieldmap.enFieldType.enFloat

        Dim DPP_Template As New clUserInteraction.clPart("paymentplancorrectionmethod")
        DPP_Template.Title = _T("Wie soll der Betrag der Sonderzahlung auf den nachfolgenden Raten verteilt werden?")
        DPP_Template.Message = _T("Verfahren zur Regulierung des nachberechneten Betrags einstellen.")
        DPP_Template.PartType = clUserInteraction.clPart.enInteractionPartType.ListOption
        DPP_Template.List = "enum,mdPaymentplanForecast.enPaymentPlanSpecialPaymentCorrectionMethods"

        ' All four inputs are asked in one dialog; each is checked on its own afterwards and
        ' aborts without a message when missing or invalid.
        Dim DPP_Result As DialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {DPP_Template, DPP_Templatetype, DPP_PaymentDatePart, DPP_Amount}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
        If DPP_Result = DialogResult.Cancel Then Return False

        Dim scorrectionValueID As String = DPP_Templatetype.Result
        If IsEmpty(scorrectionValueID) Then Return False

        DatePaymentDate = MakedateNullable(DPP_PaymentDatePart.Result)
        If DatePaymentDate Is Nothing Then Return False


        ' Zero and negative amounts are rejected, so the rate loop below always has a positive
        ' amount to spread.
        Dim dAmount As Double = MakeDouble(DPP_Amount.Result)
        If dAmount <= 0 Then Return False


        ' Sums field 6R800 of the selected item's values for this contract that have no 6R660. If
        ' that sum is below the entered amount, a warning is shown and nothing is saved, e.g. a
        ' sum of 300 against an amount of 500 aborts, while an amount of 200 goes on.
        Dim oaddSQL As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
        oaddSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6R800", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, ""))
        oaddSQL.Where.AddSimplePart("6R620", moContract.Key)
        oaddSQL.Where.AddSimplePart("6R999", moContract.Owner)
        oaddSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("6R660"))
        oaddSQL.Where.AddSimplePart("6R66Q", scorrectionValueID)

        If DataBlock.GetDataEngine.GetDblFromQuery(oaddSQL) < dAmount Then
          Dim part As New clUserInteraction.clPart("correctionsumtobig")
          part.Title = _T("Die Nachberechnung steht keiner ausstehenden Rate gegenüber.")
          part.Message = _T("Es ist keine Erstellung einer Sonderzahlung möglich.")
          part.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
          Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "warn"}})
          Return False
        End If

        ' The selected method is read as an integer and decides below whether, and in which order,
        ' later rates are reduced.
        Dim nSpecialPaymentMethod As mdPaymentPlanForecast.enPaymentPlanSpecialPaymentCorrectionMethods = MakeInt(DPP_Template.Result)
        Dim baseCorrectionValuePaymentPlan As New clPaymentPlanItem(DataBlock, DataBlock.QueryRow(New clRowIdentifier(scorrectionValueID, moContract.Owner, "6Q")))

        ' The new value is derived from the selected plan item and dated on the payment date. Its
        ' flags are rebuilt from zero, so only the Correction and AutoUpdateLocked bits are set.
        Dim nonPaymentPlanValue As clPaymentPlanValue = baseCorrectionValuePaymentPlan.GetNewPaymentPlanForeCastItem
        nonPaymentPlanValue.Valuta = DatePaymentDate
        nonPaymentPlanValue.Amount = dAmount
        nonPaymentPlanValue.Flags = SetBit(0, MakeInt(enPaymentPlanOverviewFlags.Correction))
        nonPaymentPlanValue.Flags = SetBit(nonPaymentPlanValue.Flags.Value, MakeInt(enPaymentPlanOverviewFlags.AutoUpdateLocked))
        ' Saved right away and on its own, so the extra charge is stored even when the method is
        ' nix and no rate is reduced.
        nonPaymentPlanValue.Save(DataBlock)

        Dim oallRatesAfterSpecialPayment As List(Of clPaymentPlanValue)

        ' Only rates with an amount, a date strictly after the payment date and
        ' IsProgramModifiable set can absorb the charge; a rate on the payment date itself is left
        ' alone.
        If nSpecialPaymentMethod <> mdPaymentPlanForecast.enPaymentPlanSpecialPaymentCorrectionMethods.nix Then
          oallRatesAfterSpecialPayment = (From oContractPaymentPlanValue As clPaymentPlanValue In baseCorrectionValuePaymentPlan.GetPaymentPlanItems
                                          Where oContractPaymentPlanValue.Amount IsNot Nothing AndAlso oContractPaymentPlanValue.IsProgramModifiable AndAlso
                                               oContractPaymentPlanValue.Valuta IsNot Nothing AndAlso oContractPaymentPlanValue.Valuta.Value > DatePaymentDate.Value).ToList

          ' Sorting by date descending makes the latest rates absorb the charge first; the other
          ' methods keep the order returned by GetPaymentPlanItems.
          If nSpecialPaymentMethod = enPaymentPlanSpecialPaymentCorrectionMethods.ReduceLastRates Then
            oallRatesAfterSpecialPayment = (From oContractPaymentPlanValue As clPaymentPlanValue In oallRatesAfterSpecialPayment
                                            Order By oContractPaymentPlanValue.Valuta Descending).ToList
          End If

          ' Running total of what the rates processed so far have absorbed; the loop stops once it
          ' reaches dAmount.
          Dim currentSumSpecialPayment As Double = 0.0
          Dim oRowbulk As New clRowObjectsBulk

          ' Example with dAmount 250 and three rates of 100: the first two fit (running total 100,
          ' then 200) and are set to 0 and marked Discarded; the third would overshoot (200 + 100
          ' > 250), so it is cut by 50 to 50, the total reaches 250 and the loop ends.
          For Each PaymentForecast As clPaymentPlanValue In oallRatesAfterSpecialPayment
            Dim nFlags As Integer = MakeInt(PaymentForecast.Flags)
            ' Equality goes to the Else branch: a rate that exactly fills the rest is zeroed and
            ' discarded rather than kept at zero.
            If currentSumSpecialPayment + PaymentForecast.Amount.Value > dAmount Then
              PaymentForecast.Amount -= (dAmount - currentSumSpecialPayment)
              currentSumSpecialPayment += dAmount - currentSumSpecialPayment
            Else
              currentSumSpecialPayment += PaymentForecast.Amount.Value
              PaymentForecast.Amount = 0.0
              nFlags = SetBit(nFlags, enPaymentPlanOverviewFlags.Discarded)
            End If
            ' Every rate touched, cut or zeroed, gets AccelerationLocked.
            nFlags = SetBit(nFlags, enPaymentPlanOverviewFlags.AccelerationLocked)
            PaymentForecast.Flags = nFlags

            ' Changes are only collected here; they are written together by oRowbulk.Save after
            ' the loop.
            PaymentForecast.SaveBulk(oRowbulk)


            If currentSumSpecialPayment >= dAmount Then Exit For
          Next
          oRowbulk.Save(DataBlock, Nothing, Nothing)
        End If
        ' The forecast is updated first and the plan values are reordered afterwards, including
        ' the new correction value saved above.
        UpdateForecast(DataBlock, moContract.Identifier)
        ReOrderPaymentPlanValues(DataBlock, moContract)
      ElseIf typePart.Result = "-" Then
        Dim DPP_PaymentDatePart As New clUserInteraction.clPart("datebegin")
        DPP_PaymentDatePart.Title = _TF("Beginn der Ratenpause")
        DPP_PaymentDatePart.Message = _TF("Beginn der Ratenpause")
        DPP_PaymentDatePart.PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield
        DPP_PaymentDatePart.FieldType = mdFieldmap.enFieldType.enDate

        Dim DPP_PaymentEndDatePart As New clUserInteraction.clPart("dateend")
        DPP_PaymentEndDatePart.Title = _TF("Ende der Ratenpause")
        DPP_PaymentEndDatePart.Message = _TF("Enddatum der Ratenpause")
        DPP_PaymentEndDatePart.PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield
        DPP_PaymentEndDatePart.FieldType = mdFieldmap.enFieldType.enDate

        Dim DPP_Template As New clUserInteraction.clPart("paymentplancorrectionmethod")
        DPP_Template.Title = _T("Wie soll die Ratenpause gehandhabt werden?")
        DPP_Template.Message = _T("Finden sich noch weitere Zahlungen im Zahlungsplan nach der Ratenpause wird dieser automatisch angepasst.")
        DPP_Template.PartType = clUserInteraction.clPart.enInteractionPartType.ListOption
        DPP_Template.List = "enum,mdPaymentplanForecast.enPaymentPlanSuspendedPaymentCorrectionMethods"

        Dim DPP_Result As DialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {DPP_PaymentDatePart, DPP_PaymentEndDatePart, DPP_Template}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
        If DPP_Result = DialogResult.Cancel Then Return False

        ' Both dates are required; a start after the end shows a warning, while equal dates are
        ' accepted as a one-day pause.
        If IsEmpty(DPP_PaymentDatePart.Result) Then Return False
        Dim DatePaymentDate As Date = MakeDate(DPP_PaymentDatePart.Result)

        If IsEmpty(DPP_PaymentEndDatePart.Result) Then Return False
        Dim DatePaymentEndDate As Date = MakeDate(DPP_PaymentEndDatePart.Result)

        If DatePaymentDate > DatePaymentEndDate Then
          Dim part As New clUserInteraction.clPart("wrong date range")
          part.Title = _T("Es wurden inkompatible Daten für Beginn und Ende der Pause angegeben.")
          part.Message = _T("Ratenpause kann nicht gesetzt werden.")
          part.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
          Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "warn"}})
          Return False
        End If

        Dim nSuspendedPaymentMethod As mdPaymentPlanForecast.enPaymentPlanSuspendedPaymentCorrectionMethods = MakeInt(DPP_Template.Result)

        ' Reads distinct ZI rows joined with ZT for this contract whose 6R801 lies in the pause
        ' range, so each plan item with at least one value in the pause is handled once in the
        ' loop below.
        Dim ocommand As New clSQLQueryNew(xtbl.ZI.Table, enSqlFlags.None)
        ocommand.Fields.AddRange(xtbl.ZI.Table.Fields)
        ocommand.From.AddTable(xtbl.ZT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

        ocommand.Where.AddSimplePart("6Q620", moContract.Key)
        ocommand.Where.AddSimplePart("6Q999", moContract.Owner)
        ocommand.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("6R801", DatePaymentDate, DatePaymentEndDate))
        ocommand.Distinct = True

        ' Each plan item gets its own bulk and base-date cache and is saved at the end of its own
        ' iteration, so items handled before a later abort stay saved.
        For Each dr As clRowData In ocommand.GetRowDataList(DataBlock)
          Dim oPlanitem As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
          oPlanitem.Where.AddSimplePart("6R620", moContract.Key)
          oPlanitem.Where.AddSimplePart("6R999", moContract.Owner)

          ' Selects this item's values in the pause range with a set 6R801 and no 6R660; these are
          ' the rates that get zeroed.
          oPlanitem.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("6R801", DatePaymentDate, DatePaymentEndDate))
          oPlanitem.Where.AddSimplePart("6R801", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
          oPlanitem.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("6R660"))
          oPlanitem.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(dr.Identifier, "6R66Q", "6R999"))

          Dim oRowBulk As New clRowObjectsBulk

          Dim dchangedValueBaseDate As New Dictionary(Of String, Date)

          Dim oForcasts As List(Of clPaymentPlanValue) = oPlanitem.GetRows(Of clPaymentPlanValue)(DataBlock, Function(db As clDataBlock, rd As clRowData) New clPaymentPlanValue(db, rd))
          Dim oNoneChangeablePaymentPlanValues As New List(Of clPaymentPlanValue)

          ' DoubleRates needs, for every zeroed rate, one later rate of the same item to take its
          ' amount. MaxRecords caps the query at the number of paused values.
          If nSuspendedPaymentMethod = enPaymentPlanSuspendedPaymentCorrectionMethods.DoubleRates Then
            Dim oPaymentAfterSuspension As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)

            oPaymentAfterSuspension.MaxRecords = oForcasts.Count

            oPaymentAfterSuspension.Where.AddSimplePart("6R620", moContract.Key)
            oPaymentAfterSuspension.Where.AddSimplePart("6R999", moContract.Owner)
            oPaymentAfterSuspension.Where.AddSimplePart("6R801", DatePaymentEndDate, mdPublicEnums.enClause_Operator.Clause_GreaterThan)
            oPaymentAfterSuspension.Where.AddSimplePart("6R801", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
            oPaymentAfterSuspension.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("6R660"))
            oPaymentAfterSuspension.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(dr.Identifier, "6R66Q", "6R999"))

            ' Later rates qualify only when their flags are empty, 0 or exactly the Correction
            ' bit, which keeps rates carrying other flags out of the doubling.
            Dim ofilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
            ofilter.AddSimplePart("6R803", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)
            ofilter.AddSimplePart("6R803", 0)
            ofilter.AddSimplePart("6R803", SetBit(0, MakeInt(enPaymentPlanOverviewFlags.Correction)))
            oPaymentAfterSuspension.Where.Parts.Add(ofilter)

            oNoneChangeablePaymentPlanValues = oPaymentAfterSuspension.GetRows(Of clPaymentPlanValue)(DataBlock, Function(db As clDataBlock, rd As clRowData) New clPaymentPlanValue(db, rd))
            Dim nPaymentAfterSuspensionCount As Integer = oNoneChangeablePaymentPlanValues.Count
            ' Example: three paused rates that are modifiable and not yet transferred, but only
            ' two qualifying later rates, means a warning and abort before this item's bulk is
            ' saved.
            If nPaymentAfterSuspensionCount < (From oItem As clPaymentPlanValue In oForcasts Where Not oItem.AlreadyTransferred AndAlso oItem.IsProgramModifiable).Count Then
              Dim part As New clUserInteraction.clPart("missing rest rates")
              part.Title = _T("Die Anzahl der automatisch anpassbaren Raten ist kleiner als die Anzahl der zu veränderten Raten.")
              part.Message = _T("Dadurch ist eine korrekte Verschiebung der Raten nicht mehr möglich.")
              part.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly

              Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "warn"}})
              Return False
            End If

          End If

          ' x pairs the n-th modifiable paused rate with the n-th later rate in
          ' oNoneChangeablePaymentPlanValues; it grows only for modified rates, matching the count
          ' checked above.
          Dim x As Integer = 0
          For Each PaymentForecast As clPaymentPlanValue In oForcasts

            ' Transferred or non-modifiable rates are skipped entirely and keep their amount and
            ' flags.
            If Not PaymentForecast.AlreadyTransferred AndAlso PaymentForecast.IsProgramModifiable Then
              Dim nFlags As Integer = 0
              If PaymentForecast.Flags IsNot Nothing Then nFlags = PaymentForecast.Flags.Value

              If nSuspendedPaymentMethod = enPaymentPlanSuspendedPaymentCorrectionMethods.AddAfterLastRate Then
                ' AddAfterLastRate copies the paused rate into a new row with a fresh counter
                ' value, so its amount is moved to a new date instead of being lost.
                Dim oNewRowData As clRowData = PaymentForecast.Row.CloneForAddNew(xtbl.ZT.Table.GetCounterValue(DataBlock))
                Dim opaymentPlanItem As New clPaymentPlanItem(DataBlock, New clRowIdentifier(PaymentForecast.PaymentPlanItemID, PaymentForecast.Owner, xtbl.ZI.Table))
                ' The item's latest 6R801 is queried only once per item and cached; each later
                ' clone continues from the date given to the previous one.
                If Not dchangedValueBaseDate.ContainsKey(PaymentForecast.PaymentPlanItemID) Then

                  Dim oitemValueQuery As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
                  oitemValueQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6R801", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax, ""))
                  oitemValueQuery.Where.AddSimplePart("6R620", moContract.Key)
                  oitemValueQuery.Where.AddSimplePart("6R999", moContract.Owner)
                  oitemValueQuery.Where.AddSimplePart("6R66Q", PaymentForecast.PaymentPlanItemID)
                  Dim dBaseDate As Date = DataBlock.GetDataEngine.GetDateFromQuery(oitemValueQuery)
                  dchangedValueBaseDate.Add(PaymentForecast.PaymentPlanItemID, dBaseDate)
                End If
                ' Each clone moves the cached date one step on, e.g. from last date D the first
                ' clone gets CalcNextRateDay(D) and the second CalcNextRateDay of that, so moved
                ' rates do not share a date.
                dchangedValueBaseDate(PaymentForecast.PaymentPlanItemID) = opaymentPlanItem.CalcNextRateDay(dchangedValueBaseDate(PaymentForecast.PaymentPlanItemID)).Value
                oNewRowData.SetFieldData("6R801", dchangedValueBaseDate(PaymentForecast.PaymentPlanItemID), False)
                ' The clone keeps the original rate's flags and adds Correction.
                oNewRowData.SetFieldData("6R803", SetBit(nFlags, MakeInt(enPaymentPlanOverviewFlags.Correction)), False)
                oNewRowData.SaveBulk(oRowBulk)
              ElseIf nSuspendedPaymentMethod = enPaymentPlanSuspendedPaymentCorrectionMethods.DoubleRates Then
                ' DoubleRates adds the paused amount to the paired later rate and locks that rate
                ' against automatic updates.
                Dim opaymentPlanValueRate = oNoneChangeablePaymentPlanValues(x)
                opaymentPlanValueRate.Amount += PaymentForecast.Amount
                If opaymentPlanValueRate.Flags Is Nothing Then opaymentPlanValueRate.Flags = 0
                opaymentPlanValueRate.Flags = SetBit(opaymentPlanValueRate.Flags.Value, MakeInt(enPaymentPlanOverviewFlags.AutoUpdateLocked))
                opaymentPlanValueRate.SaveBulk(oRowBulk)
              End If

              ' Under every method, nix included, the paused rate is zeroed and marked
              ' AccelerationLocked, AutoUpdateLocked and Discarded; nix simply moves no amount
              ' elsewhere.
              PaymentForecast.Amount = 0.0

              PaymentForecast.Flags = SetBit(nFlags, MakeInt(enPaymentPlanOverviewFlags.AccelerationLocked))
              PaymentForecast.Flags = SetBit(PaymentForecast.Flags.Value, MakeInt(enPaymentPlanOverviewFlags.AutoUpdateLocked))
              PaymentForecast.Flags = SetBit(PaymentForecast.Flags.Value, MakeInt(enPaymentPlanOverviewFlags.Discarded))
              PaymentForecast.SaveBulk(oRowBulk)
              x += 1
            End If
          Next

          ' One save per plan item writes the zeroed rates together with their clones or doubled
          ' partner rates.
          oRowBulk.Save(DataBlock, Nothing, Nothing)
        Next

        ' After nix only the forecast is updated; after the other methods the plan values are only
        ' reordered.
        If nSuspendedPaymentMethod = enPaymentPlanSuspendedPaymentCorrectionMethods.nix Then
          UpdateForecast(DataBlock, moContract.Identifier)
        Else
          ReOrderPaymentPlanValues(DataBlock, moContract)
        End If
      Else
        Return False
      End If
    Else
      ' Shown when the contract has no payment plan entries; the message names the contract's key
      ' and owner.
      Dim ProgressPart As New clUserInteraction.clPart("nopaymentplan")
      ProgressPart.Title = _T("Es steht kein Zahlungsplan zur Verfügung.")
      ProgressPart.Message = _TF("Für den Vertrag {0} vom Produkt {1} ist kein Zahlungsplan hinterlegt.", moContract.Key, moContract.Owner)
      ProgressPart.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly

      Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {ProgressPart}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
      Return False
    End If

    Return lbError
  End Function
End Class
