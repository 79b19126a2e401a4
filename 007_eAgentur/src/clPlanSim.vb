''' <summary>
''' Rechenmodell eines Plans (P0, Posten P1 über die Struktur P2) oder einer Zeitreihe (I0, Posten
''' I2 über die Struktur I1): lädt die Posten mit ihren Werten (Planbuchungen 60 bzw. I3) je Anlass
''' und Periode und berechnet die Posten mit Formel neu.
''' </summary>
Public Class clPlanSim

    Public ReadOnly DataBlock As clDataBlock
    Public ReadOnly Intervalls As clPlanIntervalls
    Public ReadOnly Parts As New List(Of clPlanPartUI)
    Public ReadOnly Key As String
    Public ReadOnly Owner As String
    ''' <summary>Spalte der zusammengefassten Ansicht; Nothing, wenn keine angezeigt wird.</summary>
    Public Property CombinedViewViewIndex As Integer?

    Private ReadOnly moScripts As New Dictionary(Of String, mdScriptEngine.clMultiSingleLineScript)

    Public Sub New(ByVal DataBlock As clDataBlock,
                   ByVal oProgress As clProgressCallback,
                   ByVal oPlan As clRowIdentifier,
                   ByVal nDataIntervall As clCalcTerms.enCalcTermTypes,
                   ByVal nViewintervall As clCalcTerms.enCalcTermTypes,
                   ByVal dFirstDate As Date,
                   ByVal nPeriods As Integer,
                   ByVal ParamArray arrReasons As String())
        Me.DataBlock = DataBlock
        Key = oPlan.Key
        Owner = oPlan.Owner
        Intervalls = New clPlanIntervalls(Nothing, Nothing, dFirstDate, nPeriods, nDataIntervall, nViewintervall, arrReasons)

        For Each oRow In GetPartRows(oPlan)
            Parts.Add(New clPlanPartUI(DataBlock, oRow, Me))
        Next
        If oProgress IsNot Nothing Then oProgress.ProgressMax = Parts.Count
        For Each oPart In Parts
            oPart.LoadTransactions()
            oProgress?.Increment(1)
        Next
        PrepareFormulas()
    End Sub

    ''' <summary>Die Posten des Plans (P0 → P2 → P1) oder der Zeitreihe (I0 → I1 → I2), in der Sortierung der Struktur.</summary>
    Private Function GetPartRows(oPlan As clRowIdentifier) As List(Of clRowData)
        Dim oQuery As clSQLQueryNew
        Dim oStructure As clSQLQueryNew
        If oPlan.TableID = xtbl.PL.TableID Then
            oStructure = New clSQLQueryNew(xtbl.PN.Table)
            oStructure.Fields.Add("P26P1")
            oStructure.Where.AddSimplePart("P26P0", oPlan.Key)
            oQuery = New clSQLQueryNew(xtbl.PP.Table)
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap("P1000").GetSQL & " IN (" & oStructure.GetSQL & ")"))
            oQuery.Sort.Add("P1810", Nothing)
        Else
            oStructure = New clSQLQueryNew(xtbl.TU.Table)
            oStructure.Fields.Add("I16I2")
            oStructure.Where.AddSimplePart("I16I0", oPlan.Key)
            oStructure.Where.AddSimplePart("I17I0", oPlan.Owner)
            oQuery = New clSQLQueryNew(xtbl.TI.Table)
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap("I2000").GetSQL & " IN (" & oStructure.GetSQL & ")"))
        End If
        Return oQuery.GetRowDataList(DataBlock)
    End Function

    Public Function FindPart(strKey As String) As clPlanPartUI
        Return Parts.Find(Function(p) p.Key = strKey)
    End Function

    ''' <summary>True, solange ein Wert geändert und noch nicht gespeichert ist.</summary>
    Public Overridable Function Dirty() As Boolean
        Return Parts.Any(Function(p) p.Dirty)
    End Function

    ''' <summary>
    ''' Übersetzt je Anlass die Formeln aller Posten in ein Skript, legt die Abhängigkeiten
    ''' (welcher Posten rechnet mit welchem, mit welchem Periodenversatz) und die Rechenreihenfolge fest.
    ''' </summary>
    Private Sub PrepareFormulas()
        For Each strReason In Intervalls.Reasons
            Dim oScript As New mdScriptEngine.clMultiSingleLineScript With {.OptionStrict = False}
            Dim bAny As Boolean = False
            For Each oPart In Parts.Where(Function(p) p.HasFormula(strReason))
                oPart.PrepareFormula(oScript, strReason)
                For Each strField In oPart.ScriptFields
                    ' "subsum" uses the sub-items in the same period.
                    If strField.ToLower.IsAnyOf("subsum", "subsumme") Then Parts.Where(Function(p) p.ParentPartID = oPart.Key).ToList.ForEach(Sub(p) p.AddDependentPart(oPart, 0)) : Continue For
                    Dim nOffset As Integer = 0
                    Dim oSource = ResolveField(oPart, strField, nOffset, Nothing)
                    If oSource IsNot Nothing Then oSource.AddDependentPart(oPart, -nOffset)
                Next
                bAny = True
            Next
            If bAny Then
                oScript.Compile(DataBlock)
                moScripts(strReason) = oScript
            End If
        Next
        ' A part is calculated after every part its formula uses.
        Dim bChanged As Boolean = True
        Dim nRound As Integer = 0
        Do While bChanged AndAlso nRound <= Parts.Count
            bChanged = False
            For Each oPart In Parts
                For Each oDependent In oPart.DependentParts
                    If oDependent.Item1.CalcRank <= oPart.CalcRank Then oDependent.Item1.CalcRank = oPart.CalcRank + 1 : bChanged = True
                Next
            Next
            nRound += 1
        Loop
    End Sub

    ''' <summary>
    ''' Der Posten, auf den ein Formelfeld verweist ("A12345678", mit ",Reason:X" für einen anderen
    ''' Anlass und ",-1" für die Vorperiode); "subsum" sind die Unterposten. Nothing für Zahlen.
    ''' </summary>
    Friend Function ResolveField(oPart As clPlanPartUI, ByVal strField As String, ByRef nOffset As Integer, ByRef strReason As String) As clPlanPartUI
        nOffset = 0
        If strField.EndsWith(",-1") Then
            nOffset = -1
            strField = strField.Substring(0, strField.Length - 3)
        End If
        If strField.Contains(",Reason:") Then
            strReason = strField.Substring(strField.IndexOf(",Reason:") + 8)
            strField = strField.Substring(0, strField.IndexOf(",Reason:"))
        End If
        Return FindPart(strField)
    End Function

    ''' <summary>
    ''' Rechnet die Posten mit Formel neu: alle, oder nur die Formelpunkte unter oPoints und die Punkte, die von oPoints abhängen. Ein
    ''' Fehler wird bei seinem Punkt in oResult gemeldet, die übrigen Punkte rechnen weiter.
    ''' </summary>
    Public Sub Recalc(oProgress As clProgressCallback, oPoints As IEnumerable(Of clPlanPoint), oResult As clMassError(Of clPlanPoint))
        Dim colPoints As List(Of clPlanPoint)
        If oPoints Is Nothing Then
            colPoints = New List(Of clPlanPoint)
            For Each oPart In Parts.OrderBy(Function(p) p.CalcRank)
                For nReason = 0 To Intervalls.Reasons.Count - 1
                    If Not oPart.HasFormula(Intervalls.Reasons(nReason)) Then Continue For
                    For nIndex = 0 To oPart.GetMaxDateIndex
                        colPoints.Add(oPart.GetPoint(nReason, nIndex))
                    Next
                Next
            Next
        Else
            colPoints = oPoints.Where(Function(p) p.PlanPart.HasFormula(p.Reason)).Concat(oPoints.SelectMany(Function(p) p.GetDependentPoints())).Distinct().OrderBy(Function(p) p.PlanPart.CalcRank).ToList
        End If
        If oProgress IsNot Nothing Then oProgress.ProgressMax = colPoints.Count
        For Each oPoint In colPoints
            Try
                oPoint.SetValue(Calculate(oPoint), True, oResult)
            Catch ex As Exception
                oResult.Invalid(oPoint, _TF("Fehler in der Formel des Postens {0} ({1}, {2}): {3}", oPoint.PlanPart.Key, oPoint.Reason, oPoint.PlanPart.GetDateName(oPoint.DataIndex), ex.Message))
            End Try
            oProgress?.Increment(1)
        Next
    End Sub

    ''' <summary>Wert eines Formelpunkts: das Skript seines Postens mit den Werten der Posten, auf die es verweist.</summary>
    Private Function Calculate(oPoint As clPlanPoint) As Decimal?
        Dim strReason = oPoint.Reason
        If Not moScripts.ContainsKey(strReason) Then Return oPoint.Value
        Dim oResult = moScripts(strReason).Execute(DataBlock, oPoint.PlanPart.ScriptName(strReason),
                                                   Function(strField As String) oPoint.PlanPart.FetchData(strField, oPoint),
                                                   oPoint.PlanPart, oPoint)
        If oResult Is Nothing OrElse TypeOf oResult Is DBNull Then Return Nothing
        Return MakeDecimal(oResult, Nothing)
    End Function

End Class
