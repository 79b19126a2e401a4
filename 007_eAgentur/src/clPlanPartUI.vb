''' <summary>
''' Ein Posten im Rechenmodell clPlanSim: hält je Anlass und Datenperiode einen Punkt (clPlanPoint)
''' mit seinen Planbuchungen, und je Anlass und Ansichtsspalte eine Zelle (clPlanCell), die die Punkte
''' ihrer Spalte zusammenfasst.
''' </summary>
Public Class clPlanPartUI
    Inherits clPlanPart

    Private mPoints(,) As clPlanPoint
    Private mCells(,) As clPlanCell
    ''' <summary>Posten, deren Formel diesen Posten verwendet, mit dem Periodenversatz des abhängigen Punkts.</summary>
    Public ReadOnly DependentParts As New List(Of Tuple(Of clPlanPartUI, Integer))

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData, oCalculator As clPlanSim)
        MyBase.New(DataBlock, oRow)
        Calculator = oCalculator
        ReDim mPoints(Intervalls.Reasons.Count - 1, Intervalls.Dates.Count - 1)
        For nReason = 0 To Intervalls.Reasons.Count - 1
            For nIndex = 0 To Intervalls.Dates.Count - 1
                mPoints(nReason, nIndex) = New clPlanPoint(Me, nReason, nIndex, Intervalls.Dates(nIndex))
            Next
        Next
        InitSort()
    End Sub

    Public ReadOnly Property Intervalls As clPlanIntervalls
        Get
            Return Calculator.Intervalls
        End Get
    End Property

    ''' <summary>Gewichte, mit denen ein Zellwert auf die Daten der Zelle verteilt wird.</summary>
    Default Public ReadOnly Property Item(dDates As Date()) As Decimal()
        Get
            Return DistributionValues(dDates)
        End Get
    End Property

    Public ReadOnly Property Cells As clPlanCell(,)
        Get
            Return mCells
        End Get
    End Property

    Public ReadOnly Property Dirty As Boolean
        Get
            Return mPoints.Cast(Of clPlanPoint).Any(Function(p) p.Dirty)
        End Get
    End Property

    ''' <summary>Gespeichert wird ein interner Posten mit geänderten Werten.</summary>
    Public ReadOnly Property CanSave As Boolean
        Get
            Return Not External AndAlso Dirty
        End Get
    End Property

    Public Function GetPoint(nReason As Integer, nDataIndex As Integer) As clPlanPoint
        Return mPoints(nReason, nDataIndex)
    End Function

    Public Function GetCell(nReason As Integer, nViewIndex As Integer) As clPlanCell
        Return mCells(nReason, nViewIndex)
    End Function

    Public Function GetMaxDateIndex() As Integer
        Return Intervalls.Dates.Count - 1
    End Function

    Public Function GetDate(nDataIndex As Integer) As Date
        Return Intervalls.Dates(nDataIndex)
    End Function

    Public Function GetDateName(nDataIndex As Integer) As String
        Return Intervalls.DateDescriptions(nDataIndex)
    End Function

    Public Function GetReason(nReason As Integer) As String
        Return Intervalls.Reasons(nReason)
    End Function

    ''' <summary>Wert eines Punkts; Nothing außerhalb der geladenen Perioden.</summary>
    Public Function PSollIstValue(nReason As Integer, nDataIndex As Integer) As Decimal?
        If nDataIndex < 0 OrElse nDataIndex > GetMaxDateIndex() OrElse nReason < 0 OrElse nReason >= Intervalls.Reasons.Count Then Return Nothing
        Return mPoints(nReason, nDataIndex).Value
    End Function

    Friend Sub AddDependentPart(oPart As clPlanPartUI, nOffset As Integer)
        Dim oEntry = Tuple.Create(oPart, nOffset)
        If Not DependentParts.Contains(oEntry) Then DependentParts.Add(oEntry)
    End Sub

    ''' <summary>Liest die Planbuchungen des Postens im Datenzeitraum in seine Punkte und bildet die Zellen.</summary>
    Friend Sub LoadTransactions()
        Dim bItem As Boolean = TableID = xtbl.PP.TableID
        Dim oQuery As New clSQLQueryNew(If(bItem, xtbl.BD.Table, xtbl.TD.Table))
        oQuery.Where.AddSimplePart(If(bItem, "60661", "I3805"), CurrAcct)
        oQuery.Where.AddSimplePart(If(bItem, "60999", "I3999"), Owner)
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(If(bItem, "60800", "I3802"), Intervalls.DataStart, Intervalls.DataEnd))
        For Each oRow In oQuery.GetRowDataList(DataBlock)
            Dim oTrans As New clFondsTransactionPlan(DataBlock, oRow)
            Dim nReason = Intervalls.Reasons.IndexOf(oTrans.Reason)
            Dim nIndex = Intervalls.GetDataIndex(oTrans.DocumentDate.Value)
            If nReason < 0 OrElse nIndex < 0 OrElse nIndex > GetMaxDateIndex() Then Continue For
            mPoints(nReason, nIndex).AddTrans(oTrans)
            mPoints(nReason, nIndex).Dirty = False
        Next
        BuildCells()
    End Sub

    Private Sub BuildCells()
        ReDim mCells(Intervalls.Reasons.Count - 1, Intervalls.ViewColumns.Count - 1)
        For nReason = 0 To Intervalls.Reasons.Count - 1
            For nView = 0 To Intervalls.ViewColumns.Count - 1
                mCells(nReason, nView) = New clPlanCell(Me, nReason, nView, Intervalls.SaveDates(nView))
            Next
            For Each oEntry In Intervalls.DateToViewColumns
                mCells(nReason, oEntry.Value).AddPoint(mPoints(nReason, oEntry.Key))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Liest die Werte der Anlässe mit Datenquelle neu aus der Buchhaltung (GetOrigTransactions) für
    ''' die Perioden von dStart (sonst heute) bis dEnd (sonst Datenende).
    ''' </summary>
    Public Sub ImportFromSource(dStart As Date?, dEnd As Date?, oErrors As clMassError(Of clPlanPoint))
        For nReason = 0 To Intervalls.Reasons.Count - 1
            Dim strReason = Intervalls.Reasons(nReason)
            If Not HasSource(strReason) Then Continue For
            For nIndex = 0 To GetMaxDateIndex()
                Dim oPoint = mPoints(nReason, nIndex)
                If oPoint.EndDate < If(dStart, Today) OrElse oPoint.StartDate > If(dEnd, Intervalls.DataEnd) Then Continue For
                Try
                    oPoint.ClearTransactions()
                    For Each oTrans In oPoint.GetOrigTransactions(DataBlock, strReason)
                        oPoint.AddTrans(oTrans, True)
                    Next
                Catch ex As Exception
                    If oErrors Is Nothing Then Throw
                    oErrors.Invalid(oPoint, ex.Message)
                End Try
            Next
        Next
    End Sub

    ''' <summary>Speichert die Planbuchungen aller Punkte.</summary>
    Public Overrides Sub SaveBulk(oBulkSaver As clRowObjectsBulk)
        For Each oPoint As clPlanPoint In mPoints
            oPoint.SaveBulk(oBulkSaver)
            oPoint.Dirty = False
        Next
    End Sub

    ''' <summary>
    ''' Die Buchhaltungskonten der Datenquelle eines Anlasses, eine Zeile je Bereich:
    ''' Konto von, bis, Gegenkonto von, bis, (frei), Owner, Anlass, Datenbankpräfix, Bedingung;
    ''' durch Komma getrennt, Zeilen durch Zeilenumbruch. Leeres "bis" ist gleich "von", leerer Owner
    ''' der des Postens.
    ''' </summary>
    Public Function GetArrayAccounts(strReason As String) As List(Of String())
        Dim liResult As New List(Of String())
        For Each strLine In MakeText(SourceCode(strReason)).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim arrParts = strLine.Split({","c}, 9)
            Dim arrEntry(8) As String
            For i = 0 To 8
                arrEntry(i) = If(i <= arrParts.GetUpperBound(0), arrParts(i).Trim, "")
            Next
            If IsEmpty(arrEntry(0)) Then Continue For
            If IsEmpty(arrEntry(1)) Then arrEntry(1) = arrEntry(0)
            If IsEmpty(arrEntry(3)) Then arrEntry(3) = arrEntry(2)
            If IsEmpty(arrEntry(5)) Then arrEntry(5) = Owner
            liResult.Add(arrEntry)
        Next
        Return liResult
    End Function

    ''' <summary>Kurs von der Währung des Postens in strTargetCurrency am Tag dDate; 1 bei gleicher Währung.</summary>
    Public Function GetExchangeRate(strTargetCurrency As String, dDate As Date) As Decimal?
        If IsEmpty(strTargetCurrency) OrElse IsEmpty(Currency) OrElse Currency = strTargetCurrency Then Return 1D
        Dim oRate = New clExchangeRateManager(DataBlock, Nothing).GetRate(dDate, Nothing, Currency, strTargetCurrency)
        Return If(oRate Is Nothing, CType(Nothing, Decimal?), oRate.Rate)
    End Function

    ''' <summary>Vergleichswert einer Zelle: die Summe (bei Beständen der letzte Wert) der Punkte ein Jahr davor.</summary>
    Public Function GetComparisonValue(oCell As clPlanCell) As Decimal?
        Dim nResult As Decimal? = Nothing
        For Each dDate In oCell.DistributionDates
            Dim nIndex = Intervalls.GetDataIndex(dDate.AddYears(-1))
            Dim nValue = PSollIstValue(oCell.Anlass, nIndex)
            If Not nValue.HasValue Then Continue For
            nResult = If(Inventory, nValue, nResult.GetValueOrDefault + nValue.Value)
        Next
        Return nResult
    End Function

    ''' <summary>
    ''' Wert eines Formelfelds für oPoint: eine Zahl, "subsum" (Summe der Unterposten) oder ein anderer
    ''' Posten in derselben Periode (",-1" Vorperiode, ",Reason:X" anderer Anlass).
    ''' </summary>
    Public Function FetchData(strField As String, oPoint As clPlanPoint) As Object
        Dim nNumber As Decimal
        If Decimal.TryParse(strField, Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, nNumber) Then Return nNumber
        If strField.ToLower.IsAnyOf("subsum", "subsumme") Then
            Return Calculator.Parts.Where(Function(p) p.ParentPartID = Key).Sum(Function(p) p.PSollIstValue(oPoint.ReasonIndex, oPoint.DataIndex).GetValueOrDefault)
        End If
        Dim nOffset As Integer
        Dim strReason As String = Nothing
        Dim oSource = Calculator.ResolveField(Me, strField, nOffset, strReason)
        If oSource Is Nothing Then Throw New mimevel.common.Exceptions.MimevelException(_TF("Der Posten {0} ist im Plan nicht vorhanden.", strField))
        Dim nReason = If(strReason Is Nothing, oPoint.ReasonIndex, Intervalls.Reasons.IndexOf(strReason))
        Return oSource.PSollIstValue(nReason, oPoint.DataIndex + nOffset).GetValueOrDefault
    End Function

End Class
