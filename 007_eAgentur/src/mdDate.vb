' Calendar helpers: ISO-style week numbers, fixed invariant-culture date strings for the database
' and file names, date shifting that tolerates bad input, month arithmetic, plausibility and age
' checks, and day counts for fund profit periods. WeekYear builds on FirstDateOfWeek, and
' ShiftDateByMonth and the 30/360 day count both build on MonthCount. The shifting functions turn
' unreadable input into Nothing or Date.MaxValue instead of throwing, which gives callers an open
' lower or upper bound.
Imports System.Globalization

Public Module mdDate

    ''' <summary>
    ''' Gibt das erste Datum in einer bestimmten Kalenderwoche zurück.
    ''' </summary>
    ''' <param name="nWeek">Die gewünschte Kalenderwoche.</param>
    ''' <param name="nYearOfWeek">Das gewünschte Jahr.</param>
    ''' <returns>Das berechnete Datum.</returns>
    Public Function FirstDateOfWeek(ByVal nWeek As Integer, ByVal nYearOfWeek As Integer) As Date

        ' January 4 always falls in week 1, so stepping back to that week's Monday gives the start
        ' of week 1. Sunday is mapped to 7 so that Monday counts as 1. If January 4 is a Thursday
        ' (4), the result is 3 days earlier, the Monday that is January 1.
        Dim d As Date = New Date(nYearOfWeek, 1, 4)
        Dim nDay = IIf(d.DayOfWeek = DayOfWeek.Sunday, 7, d.DayOfWeek)
        Return d.AddDays(1 - nDay).AddDays((nWeek - 1) * 7)

    End Function

    ''' <summary>
    ''' Returns the week number and writes the week's own year to nJahr, which can differ from
    ''' dDate.Year near the turn of the year.
    ''' </summary>
    Public Function WeekYear(ByVal dDate As Date, Optional ByRef nJahr As Integer = 0) As Integer
        nJahr = dDate.Year()

        Dim dDateFirstWeek As Date = FirstDateOfWeek(1, nJahr)
        Dim dDateFirstWeekNextYear As Date = FirstDateOfWeek(1, nJahr + 1)

        'Überprüft werden, ob das eingegebene Datum das aktuelle Jahr überotaum: Kalenderwoche des Folgejahres.
        If dDate >= dDateFirstWeekNextYear Then
            nJahr = nJahr + 1
            Return 1
        ElseIf dDate < dDateFirstWeek Then
            nJahr = nJahr - 1
            Return WeekYear(DateSerial(nJahr, 12, 31), nJahr)
        Else
            ' A date ten days after week 1's Monday gives 10 \ 7 + 1 = week 2.
            Return (DateDiff(DateInterval.Day, dDateFirstWeek, dDate) \ 7) + 1
        End If
    End Function

    Public Function FormatDBDateTimeSQL7(ByVal dDate As Date) As String
        Return Format(dDate, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Public Function FormatDBDateTime(ByVal dDate As Date) As String
        ' T is not a format specifier, so it is copied literally and yields ISO 8601 text.
        Return Format(dDate, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Public Function FormatDBDateTimeForSync(ByVal dDate As Date) As String
        Return Format(dDate, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Public Function FormatFileDateTime(ByVal dDate As Date) As String
        Return Format(dDate, "yyyyMMddTHHmmss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' When MakeDate yields the default date or throws, the input counts as no date: a zero or
    ''' backward shift then returns Nothing (Date.MinValue), and a forward shift returns
    ''' Date.MaxValue.
    ''' </summary>
    Public Function ShiftDate(ByVal dDate As Object, Optional ByVal lShiftDays As Integer = 0) As Date
        Try
            Dim dOut As Date = MakeDate(dDate, Nothing)
            If dOut = Nothing Then
                Return IIf(lShiftDays <= 0, Nothing, Date.MaxValue)
            End If

            Return dOut.AddDays(lShiftDays)
        Catch ex As Exception
            Return IIf(lShiftDays <= 0, Nothing, Date.MaxValue)
        End Try
    End Function

    Public Function ShiftDateToFirstOfMonth(ByVal dDate As Object) As Date
        Try
            Dim dOut As Date = MakeDate(dDate, Nothing)
            If dOut = Nothing Then
                Return Nothing
            End If

            Return New Date(dOut.Year, dOut.Month, 1)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ShiftDateToLastOfMonth(ByVal dDate As Object) As Date
        Try
            Dim dOut As Date = MakeDate(dDate, Nothing)
            If dOut = Nothing Then
                Return Date.MaxValue
            End If

            Return New Date(dOut.Year, dOut.Month, Date.DaysInMonth(dOut.Year, dOut.Month))
        Catch ex As Exception
            Return Date.MaxValue
        End Try
    End Function

    Public Function ShiftDateByMonth(ByVal dDate As Object, ByVal lShiftMonths As Integer) As Date
        Try
            Dim dOut As Date = MakeDate(dDate, Nothing)
            If dOut = Nothing Then
                Return IIf(lShiftMonths <= 0, Nothing, Date.MaxValue)
            End If

            ' A date on the last day of its month keeps that property: day 31 is requested and
            ' MonthCount2Date clamps it. So the last of February shifted by one month lands on
            ' March 31, and January 31 shifted by one month gives the end of February.
            Dim Last As Boolean = dOut.Day = DateTime.DaysInMonth(dOut.Year, dOut.Month)
            Return MonthCount2Date(MonthCount(dOut) + lShiftMonths, If(Last, 31, dOut.Day))
        Catch ex As Exception
            Return IIf(lShiftMonths <= 0, Nothing, Date.MaxValue)
        End Try
    End Function

    ''' <summary>
    ''' Counts months from year 0 with January as 0, so shifting by months becomes plain integer
    ''' addition.
    ''' </summary>
    Public Function MonthCount(ByVal dDate As Date) As Integer
        Return dDate.Year * 12 + dDate.Month - 1
    End Function

    ''' <summary>
    ''' Inverts MonthCount; a day beyond the target month's length is clamped and, because it is
    ''' ByRef, written back to any variable passed in.
    ''' </summary>
    Public Function MonthCount2Date(ByVal lMonthcount As Integer, Optional ByRef lday As Integer = 1) As Date
        Dim nYear As Integer = lMonthcount \ 12
        Dim nMonth As Integer = lMonthcount Mod 12 + 1
        If lday > Date.DaysInMonth(nYear, nMonth) Then
            lday = Date.DaysInMonth(nYear, nMonth)
        End If
        Return DateSerial(nYear, nMonth, lday)
    End Function

    Public Function IsValidDate(ByVal strValue As String) As Boolean
        ' CObj sends the value to the Object overload, which rejects the default date that
        ' MakeDate may return.
        Return IsValidDate(CObj(MakeDate(strValue, Nothing)))
    End Function

    Public Function IsValidDate(ByVal dDateValue As Object) As Boolean
        If dDateValue Is Nothing Then
            Return False
        Else
            Dim dDate As Date = CDate(dDateValue)
            If dDate = Nothing Then
                Return False
            Else
                ' Only the years 1900 through 2100 count as plausible.
                If Year(dDate) < 1900 OrElse Year(dDate) > 2100 Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
    End Function

    Public Function GetAge(ByVal dBirth As Date, Optional ByVal dReference As Date? = Nothing) As Integer
        If dReference Is Nothing OrElse dReference.Value = Nothing Then
            dReference = Date.Today
        End If

        Dim nAge As Integer = dReference.Value.Year() - dBirth.Year()

        Dim nCorrection As Integer
        ' One year is subtracted unless the birthday in the reference year has been reached;
        ' someone born on June 15 is, on June 14, one year younger than the year difference.
        If dReference.Value.Month >= dBirth.Month AndAlso (dReference.Value.Month <> dBirth.Month OrElse dReference.Value.Day >= dBirth.Day) Then
            nCorrection = 0
        Else
            nCorrection = 1
        End If

        Return nAge - nCorrection
    End Function

    Public Sub TestDateDiffForFondsCalc()
    End Sub

    Public Function DateDiffForFondsCalc(ByVal dDateBuchung As Date, ByVal dDatePeriodeStart As Date, ByVal dDatePeriodeEnde As Date, ByVal lMethod As mdFondsCalc.enGewinnCalcMode) As Integer
        Return DateDiffForFondsCalc(False, dDateBuchung, dDatePeriodeStart, dDatePeriodeEnde, lMethod)
    End Function

    Public Function DateDiffForFondsCalc(bBasePeriod As Boolean, ByVal dDateBuchung As Date, ByVal dDatePeriodeStart As Date, ByVal dDatePeriodeEnde As Date, ByVal lMethod As mdFondsCalc.enGewinnCalcMode) As Integer

        ' A booking after the period end contributes nothing.
        If dDateBuchung > dDatePeriodeEnde Then
            Return 0
        End If

        ' The Euro mode counts by 30/360 for the base period and by actual days otherwise.
        If lMethod = mdFondsCalc.enGewinnCalcMode.enDailyAct360_Euro Then
            If bBasePeriod Then
                lMethod = mdFondsCalc.enGewinnCalcMode.enDaily360
            Else
                lMethod = mdFondsCalc.enGewinnCalcMode.enDaily
            End If
        End If

        Select Case lMethod
            Case mdFondsCalc.enGewinnCalcMode.enDaily
                Dim dDate As Date = Max(dDateBuchung, dDatePeriodeStart)

                ' Counts actual days with both ends inclusive.
                Return (dDatePeriodeEnde - dDate).Days + 1

            Case mdFondsCalc.enGewinnCalcMode.enDaily360, mdFondsCalc.enGewinnCalcMode.enDaily360_2
                ' The _2 variant starts counting on the day after the booking.
                Dim dDate As Date = If(lMethod = mdFondsCalc.enGewinnCalcMode.enDaily360, dDateBuchung, dDateBuchung.AddDays(1))
                dDate = Max(dDatePeriodeStart, dDate)

                Dim nDays As Integer

                ' Under 30/360, each whole month step counts 30 days, a period ending on a month's
                ' last day counts that day as 30, and the start day is subtracted. From the 1st to
                ' the 31st of one month this gives 0 + 30 - 1 + 1 = 30, the same as up to
                ' February's last day.
                nDays = (MonthCount(dDatePeriodeEnde) - MonthCount(dDate)) * 30

                If dDatePeriodeEnde.Day = DateTime.DaysInMonth(dDatePeriodeEnde.Year, dDatePeriodeEnde.Month) Then
                    nDays += 30
                Else
                    nDays += dDatePeriodeEnde.Day
                End If

                nDays -= dDate.Day

                Return nDays + 1

            Case mdFondsCalc.enGewinnCalcMode.enMonthly
                Dim dDate As Date = Max(dDateBuchung, dDatePeriodeStart)

                ' Counts the calendar months touched, inclusive: mid-January through the end of
                ' March gives 3.
                Return MonthCount(dDatePeriodeEnde) - MonthCount(dDate) + 1

            Case mdFondsCalc.enGewinnCalcMode.enYearly
                Dim dDate As Date = Max(dDateBuchung, dDatePeriodeStart)

                ' Counts the calendar years touched, inclusive.
                Return Year(dDatePeriodeEnde) - Year(dDate) + 1

            Case mdFondsCalc.enGewinnCalcMode.enSaldoEnd
                Return 1

            Case mdFondsCalc.enGewinnCalcMode.enCode
                Return 1

            Case Else
                Return 0

        End Select
    End Function

End Module
