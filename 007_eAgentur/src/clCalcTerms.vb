' Models a billing period ("Abrechnungszeitraum") as a term string plus its first and last date,
' and converts between the two. SetByTerm_WithError parses a term such as "2024M03" or "2024KW05"
' into dates. ReFormatTerm builds the term string back from a date, using the current period type.
' Shifting, the constructors and SetByDate all work by building a term string, feeding it through
' SetByTerm and re-deriving the dates. The shared helpers order the period types from fine to
' coarse and split a period into its finer sub-periods. Option Compare Text makes the Like prefix
' tests case-insensitive.
Option Compare Text

Imports System.ComponentModel

Public Class clCalcTerms

    ''' <summary>
    ''' Numeric values are compared in GetDomFilter and stepped by ±1 in
    ''' GreaterTermType/LesserTermType, so 0–7 run fine to coarse. enHalfMonthly (8) and
    ''' enThreeQuarterly (9) sit outside that run and need special cases; the Description texts are
    ''' the German display labels.
    ''' </summary>
    Enum enCalcTermTypes
        <Description("Täglich")> enDaily = 0
        <Description("Wöchentlich")> enWeekly = 1
        <Description("2-Wöchentlich")> enTwoWeekly = 2
        <Description("4-Wöchentlich")> enFourWeekly = 3
        <Description("Halbmonatlich")> enHalfMonthly = 8
        <Description("Monatlich")> enMonthly = 4
        <Description("Vierteljährlich")> enQuarterly = 5
        <Description("Halbjährlich")> enHalfYearly = 6
        <Description("Dreivierteljährlich (1-3|2-4)")> enThreeQuarterly = 9
        <Description("Jährlich")> enYearly = 7
        <Description("Einzelstorno")> CalcTermSingleStorno = 10
    End Enum

    Enum enMonths
        <Description("Januar")> enJanuary = 1
        <Description("Februar")> enFebruary = 2
        <Description("März")> enMarch = 3
        <Description("April")> enApril = 4
        <Description("Mai")> enMay = 5
        <Description("Juni")> enJune = 6
        <Description("Juli")> enJuly = 7
        <Description("August")> enAugust = 8
        <Description("September")> enSeptember = 9
        <Description("Oktober")> enOctober = 10
        <Description("November")> enNovember = 11
        <Description("Dezember")> enDecember = 12
    End Enum

    ''' <summary>
    ''' Returns one date per month, counted back from LastDate by whole months, in ascending order
    ''' with LastDate last. The count is the difference of the mdDate.MonthCount values of LastDate
    ''' and FirstDate, plus one.
    ''' </summary>
    Friend Function GetMonthlyDates() As Date()
        Dim oDates As New List(Of Date)

        For nMonth As Integer = mdDate.MonthCount(LastDate) - mdDate.MonthCount(FirstDate) To 0 Step -1
            oDates.Add(mdDate.ShiftDateByMonth(LastDate, -nMonth))
        Next

        GetMonthlyDates = oDates.ToArray
    End Function

    ''' <summary>
    ''' Collects the end date of each consecutive nIntervall-sized period, starting with the period
    ''' that contains FirstDate. It stops at the first end past this term's LastDate, so the result
    ''' is empty if that first period already ends later.
    ''' </summary>
    Friend Function GetIntervallDates(ByVal nIntervall As enCalcTermTypes) As Date()
        Dim oDates As New List(Of Date)
        Dim oCalcTerm As New clCalcTerms(nIntervall, FirstDate)

        While oCalcTerm.LastDate <= LastDate
            oDates.Add(oCalcTerm.LastDate)
            oCalcTerm.ShiftTerm(1)
        End While

        Return oDates.ToArray
    End Function

    ''' <summary>
    ''' Period type that ReFormatTerm uses to build the term string, so it must be set before any
    ''' SetByDate call.
    ''' </summary>
    Private mvarTermType As enCalcTermTypes
    Private mDate As Date
    Private mvarTerm As String
    ''' <summary>
    ''' Builds one row per enum member in the order Enum.GetValues returns them (ascending numeric
    ''' value, so half-monthly comes after yearly). Column 1 holds the value and column 2 the
    ''' description; column 0 is left empty.
    ''' </summary>
    Public Shared Function GetTerms() As Object(,)
        Dim oVals = [Enum].GetValues(GetType(enCalcTermTypes)).Cast(Of enCalcTermTypes)().ToArray
        Dim oData(oVals.GetUpperBound(0), 2) As Object
        Dim n As Integer = 0
        For Each oVal As enCalcTermTypes In oVals
            oData(n, 1) = oVal
            oData(n, 2) = mdTools.GetDescription(oVal)
            Inc(n)
        Next
        Return oData
    End Function

    ''' <summary>
    ''' Formats vDate as a term of the current type and parses it back, so both dates snap to the
    ''' period containing vDate. For example, monthly with 15 Mar 2024 gives "2024M03", spanning 1
    ''' to 31 Mar.
    ''' </summary>
    Public Sub SetByDate(ByVal vDate As Date)
        Me.SetByTerm(Me.ReFormatTerm(vDate, vDate), False)
    End Sub

    ''' <summary>
    ''' Remembers the current term and, if parsing reports an error text, re-applies that old term
    ''' without a message. The dates therefore return to the previous period, and the error text is
    ''' returned to the caller.
    ''' </summary>
    Public Function SetByTerm(ByVal vTerm As String, ByVal bShowError As Boolean) As String
        Dim strExTerm As String = Me.Term
        Dim strErrorText = SetByTerm_WithError(vTerm)

        If mdTools.IsNotEmpty(strErrorText) Then
            SetByTerm(strExTerm, False)
            If bShowError Then
                ShowInfo(_TF("Der neue Abrechnungszeitraum konnte nicht gesetzt werden!" & vbNewLine & "Grund: {0}", strErrorText), Nothing)
            End If
        End If
        Return strErrorText
    End Function

    ''' <summary>
    ''' The first four characters are the year and the rest (vDef) selects the format. The branch
    ''' order matters: "HM*" must be tested before "H*", which would also match "HM05". On a range
    ''' error the error text is set, but dates are still computed and Term is still rewritten;
    ''' SetByTerm is what restores the old state.
    ''' </summary>
    Private Function SetByTerm_WithError(ByVal vterm As String) As String
        SetByTerm_WithError = ""
        Dim vYear = mdToolsPrivate.Left(vterm, 4)
        Dim vDef = mdToolsPrivate.Mid(vterm, 5, Integer.MaxValue)
        Dim nYear As Integer = mdTypes.MakeInt(vYear)

        ' A bare year such as "2024" is a yearly term from 1 Jan to 31 Dec.
        If Len(vDef) = 0 Then
            mvarTermType = enCalcTermTypes.enYearly
            mvarFirstDate = DateSerial(nYear, 1, 1)
            mvarLastDate = DateSerial(nYear, 12, 31)
        ElseIf vDef Like "/*" Then
            mvarTermType = enCalcTermTypes.enDaily
            ' Daily terms are parsed from the whole string, for example "2024/03/15", with the
            ' invariant culture.
            If Not Date.TryParseExact(vterm, "yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, mvarFirstDate) Then
                SetByTerm_WithError = _T("", Nothing)
            End If
            mvarLastDate = mvarFirstDate
        ElseIf vDef Like "KW*" Then
            mvarTermType = enCalcTermTypes.enWeekly
            Dim nWeek As Integer = mdTypes.MakeInt(mdToolsPrivate.Mid(vDef, 3, Integer.MaxValue))
            If Not mdTools.Between(nWeek, 1, 53) Then
                SetByTerm_WithError = _T("", Nothing)
            End If
            mvarFirstDate = mdDate.FirstDateOfWeek(nWeek, nYear)
            mvarLastDate = Date.FromOADate(mvarFirstDate.ToOADate + 6)
        ElseIf vDef Like "DW*" Then
            mvarTermType = enCalcTermTypes.enTwoWeekly
            ' The two-week number is mapped to its first calendar week: "DW03" gives (3-1)*2+1 =
            ' week 5, and the period runs 13 days past that week's first date.
            Dim nWeek As Integer = (mdTypes.MakeInt(mdToolsPrivate.Mid(vDef, 3, Integer.MaxValue)) - 1) * 2 + 1
            If Not mdTools.Between(nWeek, 1, 53) Then
                SetByTerm_WithError = _T("", Nothing)
            End If
            mvarFirstDate = mdDate.FirstDateOfWeek(nWeek, nYear)
            mvarLastDate = Date.FromOADate(mvarFirstDate.ToOADate + 6 + 7)
        ElseIf vDef Like "VW*" Then
            mvarTermType = enCalcTermTypes.enFourWeekly
            ' "VW02" gives (2-1)*4+1 = week 5, and the period spans 28 days, ending 27 days after
            ' the first date.
            Dim nWeek As Integer = (mdTypes.MakeInt(mdToolsPrivate.Mid(vDef, 3, Integer.MaxValue)) - 1) * 4 + 1
            If Not mdTools.Between(nWeek, 1, 53) Then
                SetByTerm_WithError = _T("", Nothing)
            End If
            mvarFirstDate = mdDate.FirstDateOfWeek(nWeek, nYear)
            mvarLastDate = Date.FromOADate(mvarFirstDate.ToOADate + 6 + 7 + 14)
        ElseIf vDef Like "HM*" Then
            mvarTermType = enCalcTermTypes.enHalfMonthly
            Dim nHM As Integer = mdTypes.MakeInt(mdToolsPrivate.Mid(vDef, 3, Integer.MaxValue))
            If Not mdTools.Between(nHM, 1, 24) Then
                SetByTerm_WithError = _T("", Nothing)
            End If

            ' Each month has two halves. "HM05" gives month (5+1)\2 = 3; it is odd, so 1 to 15
            ' Mar. "HM24" gives month 12, even, so 16 Dec until the day before 1 Jan of the next
            ' year.
            Dim nMonth = (nHM + 1) \ 2
            If (nHM And 1) = 1 Then
                mvarFirstDate = DateSerial(nYear, nMonth, 1)
                mvarLastDate = DateSerial(nYear, nMonth, 15)
            Else
                mvarFirstDate = DateSerial(nYear, nMonth, 16)
                nMonth += 1
                If nMonth <= 12 Then
                    mvarLastDate = Date.FromOADate(DateSerial(nYear, nMonth, 1).ToOADate - 1)
                Else
                    nMonth -= 12
                    mvarLastDate = Date.FromOADate(DateSerial(nYear + 1, nMonth, 1).ToOADate - 1)
                End If
            End If
        ElseIf vDef Like "M*" Then
            mvarTermType = enCalcTermTypes.enMonthly
            Dim nMonth As Integer = mdTypes.MakeInt(mdToolsPrivate.Mid(vDef, 2, Integer.MaxValue))
            If Not mdTools.Between(nMonth, 1, 12) Then
                SetByTerm_WithError = _T("", Nothing)
            End If
            mvarFirstDate = DateSerial(nYear, nMonth, 1)
            nMonth += 1
            ' The end is the day before the next month's first day; for December, month 13 is
            ' wrapped to January of the next year.
            If nMonth <= 12 Then
                mvarLastDate = Date.FromOADate(DateSerial(nYear, nMonth, 1).ToOADate - 1)
            Else
                nMonth -= 12
                mvarLastDate = Date.FromOADate(DateSerial(nYear + 1, nMonth, 1).ToOADate - 1)
            End If
        ElseIf vDef Like "Q*" Then
            mvarTermType = enCalcTermTypes.enQuarterly
            ' The quarter number becomes its first month: "Q3" gives (3-1)*3+1 = 7, so the period
            ' runs 1 Jul to 30 Sep. Any month other than 1, 4, 7 or 10 is rejected.
            Dim nMonth As Integer = (mdTypes.MakeInt(mdToolsPrivate.Mid(vDef, 2, Integer.MaxValue)) - 1) * 3 + 1
            If Not mdTools.IsOneOf(nMonth, 1, 4, 7, 10) Then
                SetByTerm_WithError = _T("", Nothing)
            End If
            mvarFirstDate = DateSerial(nYear, nMonth, 1)
            nMonth += 3
            If nMonth <= 12 Then
                mvarLastDate = Date.FromOADate(DateSerial(nYear, nMonth, 1).ToOADate - 1)
            Else
                nMonth -= 12
                mvarLastDate = Date.FromOADate(DateSerial(nYear + 1, nMonth, 1).ToOADate - 1)
            End If
        ElseIf vDef Like "H*" Then
            mvarTermType = enCalcTermTypes.enHalfYearly
            ' "H2" gives (2-1)*6+1 = 7, so the period runs from 1 Jul until the day before 1 Jan
            ' of the next year.
            Dim nMonth As Integer = (mdTypes.MakeInt(mdToolsPrivate.Mid(vDef, 2, Integer.MaxValue)) - 1) * 6 + 1
            If Not mdTools.IsOneOf(nMonth, 1, 7) Then
                SetByTerm_WithError = _T("", Nothing)
            End If
            mvarFirstDate = DateSerial(nYear, nMonth, 1)
            nMonth += 6
            If nMonth <= 12 Then
                mvarLastDate = Date.FromOADate(DateSerial(nYear, nMonth, 1).ToOADate - 1)
            Else
                nMonth -= 12
                mvarLastDate = Date.FromOADate(DateSerial(nYear + 1, nMonth, 1).ToOADate - 1)
            End If
        ElseIf vDef Like "X*" Then
            mvarTermType = enCalcTermTypes.enThreeQuarterly

            ' Three-quarter periods cover quarters 1–3 ("X1", from 1 Jan) or quarters 2–4 ("X2",
            ' from 1 Apr). The end is nine months after the start, moved back by one step through
            ' mdDate.ShiftDate.
            Dim nH As Integer = mdTypes.MakeInt(mdToolsPrivate.Mid(vDef, 2, Integer.MaxValue))
            If Not mdTools.IsOneOf(nH, 1, 2) Then
                SetByTerm_WithError = _T("", Nothing)
            End If

            If nH = 1 Then
                mvarFirstDate = New Date(nYear, 1, 1)
            Else
                mvarFirstDate = New Date(nYear, 4, 1)
            End If
            mvarLastDate = mdDate.ShiftDate(mdDate.ShiftDateByMonth(mvarFirstDate, 9), -1)

        Else
            ' With no known prefix, a string holding at least two dots (first and last dot index
            ' differ) is read by mdTypes.MakeDate as a single day. The four-character year taken
            ' above plays no part here.
            If vterm.LastIndexOf("."c) <> vterm.IndexOf("."c) Then
                mvarTermType = enCalcTermTypes.enDaily
                mvarFirstDate = mdTypes.MakeDate(vterm, Nothing)
                If mvarFirstDate = Nothing Then
                    SetByTerm_WithError = _T("", Nothing)
                End If
                mvarLastDate = mvarFirstDate
            Else
                SetByTerm_WithError = _T("", Nothing)
            End If
        End If

        ' Term is always rebuilt from the computed dates, so it is stored in normalised form, and
        ' any AttachedIntent text is updated.
        Term = ReFormatTerm(mvarFirstDate, mvarLastDate)
    End Function

    Public Sub New()
        ' The type is set before SetByDate because ReFormatTerm reads it; the result is the
        ' current calendar week.
        mvarTermType = enCalcTermTypes.enWeekly
        SetByDate(DateAndTime.Now)
    End Sub

    ''' <summary>
    ''' Copies another term by its (optionally shifted) term string; the type comes from parsing
    ''' that string.
    ''' </summary>
    Public Sub New(ByVal oTerm As clCalcTerms, Optional ByVal nShift As Integer = 0)
        SetByTerm(oTerm.ShiftedTerm(nShift), False)
    End Sub

    Public Sub New(ByVal strTerm As String, Optional ByVal nShift As Integer = 0)
        SetByTerm(strTerm, False)

        If nShift <> 0 Then
            ShiftTerm(nShift)
        End If
    End Sub

    ''' <summary>
    ''' The type is assigned first so that SetByDate formats d as a period of that type before any
    ''' shift is applied.
    ''' </summary>
    Public Sub New(ByVal type As enCalcTermTypes, ByVal d As Date, Optional ByVal nShift As Integer = 0)
        mvarTermType = type
        SetByDate(d)

        If nShift <> 0 Then
            ShiftTerm(nShift)
        End If
    End Sub

    Private mvarLastDate As Date
    Private mvarFirstDate As Date
    ''' <summary>
    ''' When set, every assignment to Term is mirrored into its Text.
    ''' </summary>
    Public AttachedIntent As clAction

    Public ReadOnly Property LastDate() As Date
        Get
            Return mvarLastDate
        End Get
    End Property
    Public ReadOnly Property FirstDate() As Date
        Get
            Return mvarFirstDate
        End Get
    End Property

    Public Property TermType() As enCalcTermTypes
        Get
            Return mvarTermType
        End Get
        Set(ByVal value As enCalcTermTypes)
            mvarTermType = value
        End Set
    End Property

    Public Sub ShiftTerm(Optional ByVal nShift As Integer = 0)
        Me.SetByTerm(Me.ShiftedTerm(nShift), False)
    End Sub

    ''' <summary>
    ''' Moves FirstDate by nShift periods of the current type and formats the result with that same
    ''' type, so the type never changes. A shift of 0 returns Term unchanged.
    ''' </summary>
    Public Function ShiftedTerm(Optional ByVal nShift As Integer = 0) As String
        Dim dDate As Date = FirstDate
        Dim dLastDate As Date?

        If nShift = 0 Then
            ShiftedTerm = Term
        Else
            Select Case TermType
                Case enCalcTermTypes.enDaily
                    dDate = mdDate.ShiftDate(dDate, nShift)
                Case enCalcTermTypes.enWeekly
                    dDate = mdDate.ShiftDate(dDate, nShift * 7)
                Case enCalcTermTypes.enTwoWeekly
                    dDate = mdDate.ShiftDate(dDate, nShift * 14)
                Case enCalcTermTypes.enFourWeekly
                    dDate = mdDate.ShiftDate(dDate, nShift * 28)
                Case enCalcTermTypes.enHalfMonthly
                    dDate = mdDate.ShiftDateByMonth(dDate, nShift \ 2)
                    ' After whole months (nShift\2), an odd remainder flips to the other half of
                    ' the month. The month also moves when going forward from a second half or
                    ' backward from a first half. From 1 Mar, +1 gives 16 Mar ("HM06"), while -1
                    ' gives 16 Mar shifted back a month, 16 Feb ("HM04").
                    If (nShift Mod 2) Then dDate = mdDate.ShiftDateByMonth(New Date(dDate.Year, dDate.Month, mdToolsPrivate.IIf(dDate.Day <= 15, 16, 1)), mdToolsPrivate.IIf((nShift > 0 AndAlso dDate.Day > 15) OrElse (nShift < 0 AndAlso Not dDate.Day > 15), nShift Mod 2, 0))
                Case enCalcTermTypes.enMonthly
                    dDate = mdDate.ShiftDateByMonth(dDate, nShift)
                Case enCalcTermTypes.enQuarterly
                    dDate = mdDate.ShiftDateByMonth(dDate, nShift * 3)
                Case enCalcTermTypes.enHalfYearly
                    dDate = mdDate.ShiftDateByMonth(dDate, nShift * 6)
                Case enCalcTermTypes.enThreeQuarterly
                    ' An odd step alternates X1→X2 in the same year (+3 months) or X2→X1 in the
                    ' next year (+9 months); each remaining pair of steps adds a year. X1 2024
                    ' shifted by 3 becomes +15 months, X2 2025. The shifted last date is passed
                    ' along so ReFormatTerm can tell X1 from X2.
                    If nShift > 0 Then
                        Dim nMonthOffset = 0
                        If nShift Mod 2 = 1 Then
                            If mdTools.Between(dDate.Month, 1, 3) Then
                                nMonthOffset = 3
                            Else
                                nMonthOffset = 9
                            End If
                            nShift -= 1
                        End If
                        Dim nYearOffset As Integer = CInt(nShift / 2)
                        dDate = mdDate.ShiftDateByMonth(dDate, nYearOffset * 12 + nMonthOffset)
                        dLastDate = mdDate.ShiftDateByMonth(LastDate, nYearOffset * 12 + nMonthOffset)
                    End If
                Case enCalcTermTypes.enYearly
                    dDate = mdDate.ShiftDateByMonth(dDate, nShift * 12)
            End Select
            ShiftedTerm = ReFormatTerm(dDate, dLastDate)
        End If
    End Function

    ''' <summary>
    ''' Builds the term string for vDate from mvarTermType, not from the date's own form; its output
    ''' is the input format parsed by SetByTerm_WithError. vLastDate is read only by the
    ''' three-quarter case.
    ''' </summary>
    Private Function ReFormatTerm(ByVal vDate As Date, ByVal vLastDate As Date?) As String
        Dim nYear As String = mdToolsPrivate.Format(vDate.Year, "0000", Nothing)
        Dim nMonth As String = mdToolsPrivate.Format(vDate.Month, "00", Nothing)
        Dim nDay As String = mdToolsPrivate.Format(vDate.Day, "00", Nothing)
        ReFormatTerm = ""

        Select Case mvarTermType
            Case enCalcTermTypes.enDaily
                ReFormatTerm = nYear & "/" & nMonth & "/" & nDay
            Case enCalcTermTypes.enWeekly
                Dim nWeek As Integer
                ' The week and week-year both come from mdDate.WeekYear.
                Dim nWeekYear As Integer = mdDate.WeekYear(vDate, nWeek)
                ReFormatTerm = mdToolsPrivate.Format(nWeek, 0, Nothing) & "KW" & mdToolsPrivate.Format(nWeekYear, "00", Nothing)
            Case enCalcTermTypes.enTwoWeekly
                Dim nWeekYear As Integer
                Dim nWeek As Integer = mdDate.WeekYear(vDate, nWeekYear)
                nWeek = (nWeek + 1) \ 2
                ReFormatTerm = mdToolsPrivate.Format(nWeekYear, 0, Nothing) & "DW" & mdToolsPrivate.Format(nWeek, "00", Nothing)
            Case enCalcTermTypes.enFourWeekly
                Dim nWeekYear As Integer
                Dim nWeek As Integer = mdDate.WeekYear(vDate, nWeekYear)
                nWeek = (nWeek + 3) \ 4
                ReFormatTerm = mdToolsPrivate.Format(nWeekYear, 0, Nothing) & "VW" & mdToolsPrivate.Format(nWeek, "00", Nothing)
            Case enCalcTermTypes.enHalfMonthly
                ' A date in the first half (day 15 or earlier) gets the odd number: 10 Mar gives
                ' 5, 16 Mar gives 6.
                Dim nHM As Integer = Month(vDate) * 2
                If vDate.Day <= 15 Then nHM -= 1
                ReFormatTerm = nYear & "HM" & mdToolsPrivate.Format(nHM, "00", Nothing)
            Case enCalcTermTypes.enMonthly
                ReFormatTerm = nYear & "M" & nMonth
            Case enCalcTermTypes.enQuarterly
                Dim nQuarter As Integer = (Month(vDate) - 1) \ 3 + 1
                ReFormatTerm = nYear & "Q" & mdToolsPrivate.Format(nQuarter, "0", Nothing)
            Case enCalcTermTypes.enHalfYearly
                Dim nHalf As Integer = (Month(vDate) - 1) \ 6 + 1
                ReFormatTerm = nYear & "H" & mdToolsPrivate.Format(nHalf, "0", Nothing)
            Case enCalcTermTypes.enThreeQuarterly
                Dim vH As Integer = Month(vDate)

                ReFormatTerm = nYear & "X"

                ' The term is X1 when the first month is in Jan–Sep and the last month, if given,
                ' is too; otherwise it is X2. So Jan–Sep gives X1 and Apr–Dec gives X2 because its
                ' last month is 12.
                If mdTools.Between(vH, 1, 9) Then
                    If Not vLastDate.HasValue OrElse mdTools.Between(vLastDate.Value.Month, 1, 9) Then
                        ReFormatTerm &= "1"
                        Exit Select
                    End If
                End If

                ReFormatTerm &= "2"
            Case enCalcTermTypes.enYearly
                ReFormatTerm = nYear
        End Select
    End Function

    Public Property Term() As String
        Get
            Term = mvarTerm
        End Get
        Set(ByVal value As String)
            mvarTerm = value
            If AttachedIntent IsNot Nothing Then
                AttachedIntent.Text = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Collects mdTools.GetCategory of every type whose numeric value lies in [oMinTerm, oMaxTerm],
    ''' joined by commas. Half-monthly is numbered 8 but sits between two-weekly and monthly, so it
    ''' is added only if the range starts below monthly and reaches monthly. With the default
    ''' maximum, three-quarterly (9) and single storno (10) are excluded.
    ''' </summary>
    Public Shared Function GetDomFilter(ByVal oMinTerm As enCalcTermTypes, Optional ByVal oMaxTerm As enCalcTermTypes = enCalcTermTypes.enYearly) As String
        Dim oList As New List(Of String)
        For Each oTerm As enCalcTermTypes In [Enum].GetValues(GetType(enCalcTermTypes)).Cast(Of enCalcTermTypes)()
            If oTerm = enCalcTermTypes.enHalfMonthly Then
                If oMinTerm < enCalcTermTypes.enMonthly AndAlso oMaxTerm >= enCalcTermTypes.enMonthly Then
                    oList.Add(mdTools.GetCategory(oTerm))
                End If
            Else
                If oTerm >= oMinTerm AndAlso oTerm <= oMaxTerm Then
                    oList.Add(mdTools.GetCategory(oTerm))
                End If
            End If
        Next

        Return String.Join(",", oList)
    End Function

    ''' <summary>
    ''' Next coarser type in the order daily, weekly, two-weekly, half-monthly, four-weekly,
    ''' monthly, quarterly, half-yearly, yearly. Three-quarterly maps to yearly, and yearly stays
    ''' yearly.
    ''' </summary>
    Public Shared Function GreaterTermType(ByVal oTermType As enCalcTermTypes) As enCalcTermTypes
        If oTermType = enCalcTermTypes.enTwoWeekly Then
            Return enCalcTermTypes.enHalfMonthly
        ElseIf oTermType = enCalcTermTypes.enHalfMonthly Then
            Return enCalcTermTypes.enFourWeekly
        ElseIf oTermType = enCalcTermTypes.enThreeQuarterly Then
            Return enCalcTermTypes.enYearly
        ElseIf oTermType = enCalcTermTypes.enYearly Then
            Return oTermType
        Else
            Return CType(oTermType + 1, enCalcTermTypes)
        End If
    End Function

    Public Shared Function GreaterTerm(ByVal oTerm As clCalcTerms) As clCalcTerms
        Return New clCalcTerms(GreaterTermType(oTerm.TermType), oTerm.FirstDate)
    End Function

    ''' <summary>
    ''' Inverse of GreaterTermType, except that three-quarterly steps down to quarterly; daily stays
    ''' daily.
    ''' </summary>
    Public Shared Function LesserTermType(ByVal oTermType As enCalcTermTypes) As enCalcTermTypes
        If oTermType = enCalcTermTypes.enFourWeekly Then
            Return enCalcTermTypes.enHalfMonthly
        ElseIf oTermType = enCalcTermTypes.enHalfMonthly Then
            Return enCalcTermTypes.enTwoWeekly
        ElseIf oTermType = enCalcTermTypes.enThreeQuarterly Then
            Return enCalcTermTypes.enQuarterly
        ElseIf oTermType = enCalcTermTypes.enDaily Then
            Return oTermType
        Else
            Return CType(oTermType - 1, enCalcTermTypes)
        End If
    End Function

    ''' <summary>
    ''' The finer period that contains the first day of oTerm.
    ''' </summary>
    Public Shared Function LesserTermFirstDate(ByVal oTerm As clCalcTerms) As clCalcTerms
        Return New clCalcTerms(LesserTermType(oTerm.TermType), oTerm.FirstDate)
    End Function

    Public Shared Function LesserTermLastDate(ByVal oTerm As clCalcTerms) As clCalcTerms
        Return New clCalcTerms(LesserTermType(oTerm.TermType), oTerm.LastDate)
    End Function

    ''' <summary>
    ''' Walks forward through the finer periods, starting with the one containing oTerm's first day.
    ''' A period is kept while its first or last date lies in oTerm's range, so finer periods that
    ''' only partly overlap are included. For example, 2024Q1 yields the months M01 to M03.
    ''' </summary>
    Public Shared Function LesserTerms(ByVal oTerm As clCalcTerms, Optional ByVal nYearBound As Integer = Integer.MinValue) As List(Of clCalcTerms)
        Dim oTerms As New List(Of clCalcTerms)
        Dim oLesserTerm = LesserTermFirstDate(oTerm)
        Do While mdTools.Between(oLesserTerm.FirstDate, oTerm.FirstDate, oTerm.LastDate) OrElse mdTools.Between(oLesserTerm.LastDate, oTerm.FirstDate, oTerm.LastDate)
            ' When nYearBound is given, a finer period is skipped (but the walk continues) unless
            ' its first or last date falls in that year.
            If Not nYearBound = Integer.MinValue Then
                If oLesserTerm.FirstDate.Year <> nYearBound Then
                    If oLesserTerm.LastDate.Year <> nYearBound Then
                        oLesserTerm = New clCalcTerms(oLesserTerm, 1)
                        Continue Do
                    End If
                End If
            End If

            oTerms.Add(oLesserTerm)
            oLesserTerm = New clCalcTerms(oLesserTerm, 1)
        Loop
        Return oTerms
    End Function

End Class
