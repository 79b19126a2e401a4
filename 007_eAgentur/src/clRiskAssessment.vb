' Wraps one risk-assessment row as typed properties, lazily loads the related risk, base-risk and
' mandator rows, and derives ratings, approval and copies from them. The properties are bound to
' row fields by FieldID attributes, and every method that changes one calls FillRowFromProperties
' afterwards to push the values back into the row. ValidFrom and ValidUntil resolve the term
' interval once and cache it in Term, which GetNextEvaluationDate relies on. Impact levels come
' from a boundary table chosen by the mandator's type, while probability levels and the risk class
' come from SQL lookups filtered by Owner. Approve checks its preconditions and then journals open
' actions in the validity window; CopyRiskAssessments clones assessment rows in bulk.
Imports System.ComponentModel
Imports eAgentur.clSQLQueryNew

Public Class clRiskAssessment
    Inherits clRowObjectsBase

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "R8"
        End Get
    End Property

    Public Sub New()
    End Sub
    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub
    Public Sub New(DataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
    End Sub


#Region "Properties"

    ''' <summary>
    ''' Each property maps to the row field named in its FieldID attribute; changing a property
    ''' alone does not change the row until FillRowFromProperties runs.
    ''' </summary>
    <FieldID("R86R7")>
    Public Property RiskID As String
    <FieldID("R8808")>
    Public Property ProbabilityFactor As Integer?
    <FieldID("R8804")>
    Public Property Impact As Integer?
    <FieldID("R8815")>
    Public Property RiskClass As Integer?
    <FieldID("R8807")>
    Public Property ImpactFactor As Integer?
    <FieldID("R8910")>
    Public Property Approved As Date?
    <FieldID("R8911")>
    Public Property ApprovedBy As String
    <FieldID("R8811")>
    Public Property GrossRiskValue As Decimal?
    <FieldID("R8803")>
    Public Property Completed As Date?
    <FieldID("R8800")>
    Public Property Comment As String
    <FieldID("R8812")>
    Public Property EvaluationType As Integer?
    <FieldID("R8813")>
    Public Property RatingValue As String
    <FieldID("R8814")>
    Public Property RatingSource As String
    <FieldID("R8698")>
    Public Property Username As String
    <FieldID("R8805")>
    Public Property NextEvaluation As Date?
    <FieldID("R8907")>
    Public Property Modified As Date?
    <FieldID("R8908")>
    Public Property ModifiedBy As String

    ''' <summary>
    ''' Cached related risk row; it is loaded on first access from RiskID and never reset, so
    ''' changing RiskID later still returns the row loaded first.
    ''' </summary>
    Private rdRisk As clRowData = Nothing
    Public ReadOnly Property Risk As clRowData
        Get
            If rdRisk IsNot Nothing Then Return rdRisk
            rdRisk = DataBlock.QueryRow(New clRowIdentifier(RiskID, xtbl.RI.Table))
            Return rdRisk
        End Get
    End Property

    ''' <summary>
    ''' Built from the risk row's base-risk field plus Risk.Owner, so reading BaseRisk also loads
    ''' Risk; it is cached the same way.
    ''' </summary>
    Private rdBaseRisk As clRowData
    Public ReadOnly Property BaseRisk As clRowData
        Get
            If rdBaseRisk IsNot Nothing Then Return rdBaseRisk
            rdBaseRisk = DataBlock.QueryRow(New clRowIdentifier(Risk.FieldData(xtbl.RI.BasisRisikoID).ValueString, Risk.Owner, xtbl.RB.Table))
            Return rdBaseRisk
        End Get
    End Property

    ''' <summary>
    ''' Read through Risk's mandator field; GetImpactLevel and RecalculateWertGewichtet take the
    ''' mandator type from this row to choose boundaries.
    ''' </summary>
    Private rdMO As clRowData
    Public ReadOnly Property Mandator As clRowData
        Get
            If rdMO IsNot Nothing Then Return rdMO
            rdMO = DataBlock.QueryRow(New clRowIdentifier(Risk.FieldData(xtbl.RI.MandatorID).ValueString, xtbl.MO.Table))
            Return rdMO
        End Get
    End Property

    ''' <summary>
    ''' Nothing until a completion date exists. Otherwise the interval comes from the risk, then
    ''' from the base risk, then falls back to 0, and is stored in Term so later calls skip the
    ''' lookups; the period with offset 0 from Completed gives its first date.
    ''' </summary>
    Public ReadOnly Property ValidFrom As Date?
        Get
            If Completed Is Nothing Then Return Nothing
            If Term Is Nothing Then
                Dim nTermType? As Integer = Risk.FieldData(xtbl.RI.Intervall).ValueIntegerNullable
                If nTermType Is Nothing Then nTermType = BaseRisk.FieldData(xtbl.RB.Intervall).ValueIntegerNullable
                If nTermType Is Nothing Then nTermType = 0
                Term = nTermType
            End If
            Dim result As New clCalcTerms(Term, Completed, 0)
            Return result.FirstDate
        End Get
    End Property

    ''' <summary>
    ''' Same interval resolution and cache as ValidFrom, but returns the last date of the period
    ''' with offset 0 from Completed.
    ''' </summary>
    Public ReadOnly Property ValidUntil As Date?
        Get
            If Completed Is Nothing Then Return Nothing
            If Term Is Nothing Then
                Dim nTermType? As Integer = Risk.FieldData(xtbl.RI.Intervall).ValueIntegerNullable
                If nTermType Is Nothing Then nTermType = BaseRisk.FieldData(xtbl.RB.Intervall).ValueIntegerNullable
                If nTermType Is Nothing Then nTermType = 0
                Term = nTermType
            End If
            Dim result As New clCalcTerms(Term, Completed, 0)
            Return result.LastDate
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until ValidFrom or ValidUntil first runs with a completion date; it is shared
    ''' by both of them and by GetNextEvaluationDate.
    ''' </summary>
    Private Term As clCalcTerms.enCalcTermTypes?


#End Region


#Region "Methods (Public)"


    ''' <summary>
    ''' Needs both levels; if either is Nothing, RiskClass keeps its old value and the row is not
    ''' rewritten.
    ''' </summary>
    Public Sub RecalculateClass()
        Dim nImpactLevel As Integer? = GetImpactLevel()
        Dim nProbabilityLevel As Integer? = GetProbabilityLevel()
        If Not nImpactLevel Is Nothing And Not nProbabilityLevel Is Nothing Then
            RiskClass = GetRiskClass(nProbabilityLevel, nImpactLevel)
            FillRowFromProperties()
        End If
    End Sub

    ''' <summary>
    ''' Computes the gross risk value according to how the mandator's boundaries are defined. It
    ''' returns without touching the row when no boundaries are found, and it still writes the row
    ''' when the needed inputs are missing, leaving GrossRiskValue unchanged.
    ''' </summary>
    Public Sub RecalculateWertGewichtet()

        Dim vb As New clVBA(DataBlock, "clRiskAssessment:RecalculateWertGewichtet")

        ' get the boundaries
        Dim BoundaryData As clRiskAssingmentImpactBoundary = GetBoundaries(DataBlock, vb, Mandator.FieldData(xtbl.MO.Type).ValueString)
        If BoundaryData Is Nothing Then Return

        If BoundaryData.FactorBased AndAlso ProbabilityFactor IsNot Nothing AndAlso ImpactFactor IsNot Nothing AndAlso Impact IsNot Nothing Then

            ' Factor-based example: Impact 200, ImpactFactor 50 and ProbabilityFactor 30 give
            ' dImpact = 200*50/100 = 100, then a gross value of 100*30/100 = 30.
            Dim dImpact As Decimal = MakeDecimal(Impact.Value * ImpactFactor.Value / 100)
            GrossRiskValue = MakeDecimal(dImpact * ProbabilityFactor.Value / 100)

        ElseIf Not BoundaryData.FactorBased AndAlso Impact IsNot Nothing AndAlso ProbabilityFactor IsNot Nothing Then

            ' Value-based example: Impact 200 and ProbabilityFactor 30 give 200*30/100 = 60;
            ' ImpactFactor is ignored here.
            GrossRiskValue = MakeDecimal(Impact.Value * ProbabilityFactor.Value / 100)

        End If

        FillRowFromProperties()

    End Sub

    ''' <summary>
    ''' approve the risk assessment
    ''' </summary>
    Public Function Approve(dApprovedBy As Date, strApprovedBy As String, Optional bShowErrors As Boolean = True) As Boolean
        ' The checks run in a fixed order (completion date, four-eyes rule, already approved,
        ' comment present), and the first one that fails ends the call. bShowErrors only chooses
        ' between a trace entry and a visible hint; both paths return False.
        If Completed Is Nothing Then
            If Not bShowErrors Then
                mdTracer.Trace(_TF("Für die Bewertung {0} muss ein Abgeschlossen-Datum gesetzt werden.", Key))
                Return False
            Else
                mdTools.ShowHint(_TF("Für die Bewertung {0} muss ein Abgeschlossen-Datum gesetzt werden.", Key))
                Return False
            End If
        End If

        ' second set of eyes
        If Settings.DBProps.SecondSetOfEyesRiskManagement.Value AndAlso User.UserID = ModifiedBy Then
            If Not bShowErrors Then
                mdTracer.Trace(_TF("Das Vier-Augen-Prinzip ist aktiv. Ein anderer Nutzer muss die Bewertung {0} freigeben.", Key))
                Return False
            Else
                mdTools.ShowHint(_TF("Das Vier-Augen-Prinzip ist aktiv. Ein anderer Nutzer muss die Bewertung {0} freigeben.", Key))
                Return False
            End If
        End If

        If Approved IsNot Nothing Then
            If Not bShowErrors Then
                mdTracer.Trace(_TF("Die Bewertung {0} wurde bereits am {1} von {2} freigegeben.", Key, Approved, ApprovedBy))
                Return False
            Else
                mdTools.ShowHint(_TF("Die Bewertung {0} wurde bereits am {1} von {2} freigegeben.", Key, Approved, ApprovedBy))
                Return False
            End If
        End If

        If IsEmpty(Comment) Then
            If Not bShowErrors Then
                mdTracer.Trace(_TF("Für die Bewertung {0} muss eine Bemerkung hinterlegt werden.", Key))
                Return False
            Else
                mdTools.ShowHint(_TF("Für die Bewertung {0} muss eine Bemerkung hinterlegt werden.", Key))
                Return False
            End If
        End If

        ' The approval is written to the row before any actions are journaled, so a failure in the
        ' action loop leaves the assessment already approved.
        Approved = dApprovedBy
        ApprovedBy = strApprovedBy
        FillRowFromProperties()

        ' update actions
        Dim cvb As New clSQLQueryNew.clConditionBetween("I3802", ValidFrom, ValidUntil)
        Dim TIQuery As New clSQLQueryNew(xtbl.TI.Table)
        TIQuery.From.AddTable(xtbl.TD.Table, JOIN_TYPE.INNER_JOIN)
        TIQuery.Fields.AddRange(xtbl.TD.Table.NormalFields)
        TIQuery.Where.AddSimplePart("I26R7", RiskID)
        TIQuery.Where.Parts.Add(cvb)
        ' Only rows whose I3808 field is empty or null are selected, together with the linked
        ' detail fields from the inner join.
        TIQuery.Where.AddSimplePart("I3808", "", enClause_Operator.Clause_EqualOrNull)
        For Each action In TIQuery.GetRowDataList(DataBlock)
            Dim FTPOpen As New clFondsTransactionPlan(DataBlock, action)
            ' Actions that already have a journal date are skipped, so a repeated pass does not
            ' journal them twice. The method returns True even when no action matches.
            If FTPOpen.JournalDate Is Nothing Then
                ' aktion durchführen
                FTPOpen.JournalTransaction(DataBlock)
            End If
        Next

        Return True

    End Function


    ''' <summary>
    ''' Uses ImpactFactor when the boundaries are factor-based and Impact otherwise, then returns
    ''' the level of the first entry whose range contains that value. Both bounds are inclusive and
    ''' a Nothing bound is open. With entries 0–10 → 1 and 11–20 → 2, the value 15 fails the first
    ''' entry (15 &gt; 10) and returns 2. Overlapping ranges resolve to the earlier entry; no match
    ''' gives Nothing.
    ''' </summary>
    Public Function GetImpactLevel() As Integer?

        Dim nValue? As Integer

        Dim vb As New clVBA(DataBlock, "clRiskAssessment:GetImpactLevel")

        ' get the boundaries
        Dim BoundaryData As clRiskAssingmentImpactBoundary = GetBoundaries(DataBlock, vb, Mandator.FieldData(xtbl.MO.Type).ValueString)

        If BoundaryData Is Nothing Then Return Nothing

        If BoundaryData.FactorBased AndAlso ImpactFactor IsNot Nothing Then
            nValue = ImpactFactor
        ElseIf Not BoundaryData.FactorBased AndAlso Impact IsNot Nothing Then
            nValue = Impact
        End If

        If nValue Is Nothing Then
            Return Nothing
        Else
            ' get the assigned results
            For Each entry In BoundaryData.Entries
                If entry.ValueFrom IsNot Nothing AndAlso nValue < entry.ValueFrom Then Continue For
                If entry.ValueUntil IsNot Nothing AndAlso nValue > entry.ValueUntil Then Continue For
                Return entry.ImpactLevel
            Next
        End If

        Return Nothing

    End Function

    Public Function GetProbabilityLevel() As Integer?
        ' The factor is matched inclusively against the probability table's from/until columns for
        ' this Owner, and the matching RW_ID is returned through MakeIntNullable.
        If ProbabilityFactor Is Nothing OrElse ProbabilityFactor Is Nothing Then Return Nothing
        Return MakeIntNullable(DataBlock.GetDataEngine.GetValueFromQuery("SELECT RW_ID FROM AIFM_RW_RisikoWahrscheinlichkeiten WHERE @Factor BETWEEN RW_FaktorAb AND RW_FaktorBis AND RW_Owner = @Owner", False,
                                                                                {DBLayer.NewParameter("Factor", ProbabilityFactor.Value), DBLayer.NewParameter("Owner", Owner)}))

    End Function


    ''' <summary>
    ''' Looks up the class at the intersection of the impact level and the probability level in the
    ''' owner's risk-class table; RecalculateClass feeds it the two computed levels.
    ''' </summary>
    Public Function GetRiskClass(nProbability As Integer, nImpact As Integer) As Integer?
        Return MakeIntNullable(DataBlock.GetDataEngine.GetValueFromQuery($"SELECT RC_Class FROM AIFM_RC_RiskClass WHERE RC_Impact = @Impact AND RC_Probability = @Probability AND RC_Owner = @Owner", False,
                                                                    {DBLayer.NewParameter("Impact", nImpact), DBLayer.NewParameter("Probability", nProbability), DBLayer.NewParameter("Owner", Owner)}))
    End Function


    ''' <summary>
    ''' Whether the boundaries are factor-based is decided by the first returned row alone: true
    ''' when both its ValueFrom and ValueTo are empty. Every row then takes its range from the
    ''' factor columns or the value columns to match, its Name field as the integer impact level,
    ''' and a RiskImpact lookup as display text.
    ''' </summary>
    Private Function GetBoundaries(DataBlock As clDataBlock, vb As clVBA, strMandatorType As String, Optional enOperator As enClause_Operator = enClause_Operator.Clause_Equals) As clRiskAssingmentImpactBoundary


        Dim query As New clSQLQueryNew(xtbl.RN.Table)
        query.Where.AddSimplePart(xtbl.RN.MandatorType, strMandatorType, enOperator)
        Dim boundaries = query.GetRowDataList(DataBlock)

        If boundaries.Count > 0 Then
            Dim result As New clRiskAssingmentImpactBoundary
            result.FactorBased = IsEmpty(boundaries(0).FieldData(xtbl.RN.ValueFrom).ValueString) AndAlso IsEmpty(boundaries(0).FieldData(xtbl.RN.ValueTo).ValueString)
            For Each boundary In boundaries
                If result.FactorBased Then
                    result.Entries.Add(New clRiskAssingmentImpactBoundary.clRiskAssignmentImpactBoundaryEntry(boundary.FieldData(xtbl.RN.FaktorAb).ValueIntegerNullable,
                                                                                                              boundary.FieldData(xtbl.RN.FaktorBis).ValueIntegerNullable,
                                                                                                              boundary.FieldData(xtbl.RN.Name).ValueInteger,
                                                                                                              vb.Lookup("RiskImpact", boundary.FieldData(xtbl.RN.Name).ValueString, "73802")))
                Else
                    result.Entries.Add(New clRiskAssingmentImpactBoundary.clRiskAssignmentImpactBoundaryEntry(boundary.FieldData(xtbl.RN.ValueFrom).ValueIntegerNullable,
                                                                                                                 boundary.FieldData(xtbl.RN.ValueTo).ValueIntegerNullable,
                                                                                                                 boundary.FieldData(xtbl.RN.Name).ValueInteger,
                                                                                                                 vb.Lookup("RiskImpact", boundary.FieldData(xtbl.RN.Name).ValueString, "73802")))
                End If
            Next
            Return result
        ElseIf strMandatorType.Equals(String.Empty) Then
            mdTools.ShowError([_T](""))
            Return Nothing
        Else
            Return GetBoundaries(DataBlock, vb, String.Empty, enClause_Operator.Clause_EqualOrNull)
        End If

    End Function


    ''' <summary>
    ''' ValidUntil must be read first because it fills Term. The next date is the last date of the
    ''' period with offset 1, counted from the end of the current validity. Nothing is returned
    ''' without a completion date.
    ''' </summary>
    Public Function GetNextEvaluationDate() As Date?
        Dim cData As Date? = ValidUntil
        If cData Is Nothing OrElse Term Is Nothing Then Return Nothing
        Dim ct As New clCalcTerms(Term, cData, 1)
        Return ct.LastDate
    End Function

    ''' <summary>
    ''' In mandator mode, only the first source risk is used. Its first assessment row (sorted by
    ''' end date, then ID) is cloned once per target, with the risk key replaced by the target's
    ''' key. The method returns False early when there are no risks or the source has no assessment.
    ''' </summary>
    Public Shared Function CopyRiskAssessments(oDataBlock As clDataBlock, bCopytoMandator As Boolean, lstRisks As List(Of clRowData), lstTargets As List(Of clRowData), Optional dEnd As Date? = Nothing) As Boolean

        Dim Bulks As New clRowObjectsBulk

        ' copy to mandator
        If bCopytoMandator Then

            ' first, get base source rowdata from first risk
            If lstRisks.Count = 0 Then Return False

            ' base rowdata
            Dim rdBase As clRowData = lstRisks(0)

            ' query the first available risk
            Dim qRU As New clSQLQueryNew(xtbl.RU.Table)
            qRU.Where.AddSimplePart(xtbl.RU.RisikoID, rdBase.Key)
            qRU.Sort.Add(xtbl.RU.Ende)
            qRU.Sort.Add(xtbl.RU.ID)
            Dim rdFirst As clRowData = qRU.GetFirstRowData(oDataBlock)
            If rdFirst Is Nothing Then
                ShowInfo([_T]("Kein Risiko vorhanden"), [_T]("Zu der gewählten Risiko-Karte, die Sie kopieren wollen, exitiert keine Bewertung"))
                Return False
            End If

            ' now, copy risk key info for all targets
            For Each rd In lstTargets

                ' get new rowdata by cloning the risk
                Dim rdNew As clRowData = rdFirst.CloneRowForAddNew(oDataBlock)
                rdNew.SetFieldData(xtbl.RU.RisikoID, rd.Key)

                ' save by bulk
                rdNew.SaveBulk(Bulks)

            Next

        Else
            ' copy between risks
            For Each rdRisk As clRowData In lstRisks

                ' copy it to every target risk
                For Each rdTarget As clRowData In lstTargets

                    ' get the most recent risk assignment
                    Dim qRU As New clSQLQueryNew(xtbl.RU.Table)
                    qRU.Fields.AddRange(xtbl.RU.Table.NormalFields)
                    qRU.From.AddTable(xtbl.RI.Table, JOIN_TYPE.INNER_JOIN)
                    qRU.Where.AddSimplePart(xtbl.RI.MandatorID, rdTarget.Key)
                    qRU.Where.AddSimplePart(xtbl.RI.BasisRisikoID, rdRisk.Key)
                    qRU.Where.AddSimplePart(xtbl.RI.BewOffenID, "", enClause_Operator.Clause_EqualOrNull)

                    qRU.Where.AddSimplePart(xtbl.RI.Inaktiv, False)
                    qRU.Where.AddSimplePart(xtbl.RU.Completed, False)
                    qRU.Sort.Add(xtbl.RU.RisikoID)
                    qRU.Sort.Add(xtbl.RU.Ende)
                    qRU.Sort.Add(xtbl.RU.ID)

                    ' get only one value for each product
                    Dim lstProducts As New List(Of String)
                    ' Rows arrive sorted by risk, end date and ID, so only the first row per risk
                    ' is considered. That risk is marked as seen before the date check, so a
                    ' skipped first row also excludes that risk's later rows.
                    For Each rdRU As clRowData In qRU.GetRowDataList(oDataBlock)
                        If Not lstProducts.Contains(rdRU.FieldData(xtbl.RU.RisikoID).ValueString) Then
                            lstProducts.Add(rdRU.FieldData(xtbl.RU.RisikoID).ValueString)

                            ' dont copy products, which completion date is above destination date
                            If Not dEnd Is Nothing AndAlso rdRU.FieldData(xtbl.RU.Ende).ValueDateNullable.Value > dEnd.Value.Date Then Continue For

                            ' clone the rowdata
                            Dim rdClone As clRowData = rdRU.CloneRowForAddNew(oDataBlock)

                            ' set date if set
                            If Not dEnd Is Nothing Then rdClone.SetFieldData(xtbl.RU.Ende, dEnd)

                            ' calculate the next evaluation date
                            Dim RA As New clRiskAssessment(oDataBlock, rdClone)
                            rdClone.SetFieldData(xtbl.RU.NaechsterTermin, RA.GetNextEvaluationDate())

                            ' save it with bulk for speed up
                            rdClone.SaveBulk(Bulks)

                        End If
                    Next
                Next

            Next
        End If

        ' save rows
        Dim dupeCount As Boolean = Bulks.DeDupe.Count > 0
        Bulks.Save(oDataBlock)
        Return dupeCount

    End Function

    ''' <summary>
    ''' returns a query to read risk assignment evaluation boundaries
    ''' </summary>
    ''' <param name="strMandatorType"></param>
    ''' <param name="enOperator"></param>
    ''' <returns></returns>
    Public Shared Function QueryRiskBase(strMandatorType As String, enOperator As enClause_Operator) As clSQLQueryNew
        ' Builds the same boundary-table filter that GetBoundaries builds inline; each call
        ' returns a fresh query.
        Dim result As New clSQLQueryNew(xtbl.RN.Table)
        result.Where.AddSimplePart(xtbl.RN.MandatorType, strMandatorType, enOperator)
        Return result
    End Function

    ''' <summary>
    ''' sets up a boundary dictionary
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="strMandatorType">mandator type to get risk rowdata</param>
    ''' <param name="enOperator">usually a comparing operator</param>
    ''' <param name="vb">any clVBA instance</param>
    ''' <returns></returns>
    Public Shared Function SetBoundaryDictionary(oDataBlock As clDataBlock, strMandatorType As String, enOperator As enClause_Operator, vb As clVBA, ByRef bFactorBased As Boolean) As Dictionary(Of KeyValuePair(Of Integer?, Integer?), KeyValuePair(Of Integer, String))

        ' Keys are (from, until) ranges and values are (impact level, lookup text). Dictionary.Add
        ' throws if two rows produce the same range, and unlike GetBoundaries there is no fallback
        ' to the empty mandator type.
        Dim dictRisklevels As New Dictionary(Of KeyValuePair(Of Integer?, Integer?), KeyValuePair(Of Integer, String))

        ' The factor-based flag comes from the first row, as in GetBoundaries, and is returned
        ' through the ByRef parameter; the query is built and run separately for each of the two
        ' field reads.
        bFactorBased = IsEmpty(QueryRiskBase(strMandatorType, enOperator).GetFirstRowData(oDataBlock).FieldData(xtbl.RN.ValueFrom).ValueString) AndAlso IsEmpty(QueryRiskBase(strMandatorType, enOperator).GetFirstRowData(oDataBlock).FieldData(xtbl.RN.ValueTo).ValueString)

        For Each r In QueryRiskBase(strMandatorType, enOperator).GetRowDataList(oDataBlock)
            If bFactorBased Then
                dictRisklevels.Add(New KeyValuePair(Of Integer?, Integer?)(r.FieldData(xtbl.RN.FaktorAb).ValueIntegerNullable, r.FieldData(xtbl.RN.FaktorBis).ValueIntegerNullable), New KeyValuePair(Of Integer, String)(r.FieldData(xtbl.RN.Name).ValueInteger, vb.Lookup("RiskImpact", r.FieldData(xtbl.RN.Name).ValueString, "73802")))
            Else
                dictRisklevels.Add(New KeyValuePair(Of Integer?, Integer?)(r.FieldData(xtbl.RN.ValueFrom).ValueIntegerNullable, r.FieldData(xtbl.RN.ValueTo).ValueIntegerNullable), New KeyValuePair(Of Integer, String)(r.FieldData(xtbl.RN.Name).ValueInteger, vb.Lookup("RiskImpact", r.FieldData(xtbl.RN.Name).ValueString, "73802")))
            End If
        Next

        Return dictRisklevels

    End Function
#End Region


#Region "Helper Classes"

    ''' <summary>
    ''' Holds the boundary set used by GetImpactLevel; Entries keep query order, which decides which
    ''' range wins when ranges overlap.
    ''' </summary>
    Friend Class clRiskAssingmentImpactBoundary

        Public Property FactorBased As Boolean

        Public Property Entries As New List(Of clRiskAssignmentImpactBoundaryEntry)

        ''' <summary>
        ''' A Nothing ValueFrom or ValueUntil means that side of the range is unbounded in
        ''' GetImpactLevel.
        ''' </summary>
        Friend Class clRiskAssignmentImpactBoundaryEntry

            Public Property ValueFrom As Integer?
            Public Property ValueUntil As Integer?
            Public Property ImpactLevel As Integer
            Public Property Name As String

            Public Sub New(nValueFrom? As Integer, nValueUntil? As Integer, nImpactLevel As Integer, strName As String)
                Me.ValueFrom = nValueFrom
                Me.ValueUntil = nValueUntil
                Me.ImpactLevel = nImpactLevel
                Me.Name = strName
            End Sub

        End Class

    End Class

#End Region

End Class
