''' <summary>
''' Builds the data periods covering a view window plus an optional wider data range, and maps each
''' data period inside the window to a view column. Dates and DateDescriptions share one index,
''' DateToViewColumns maps that index to a ViewColumns index, and SaveDates is appended in step with
''' ViewColumns. GetDataIndex searches Dates.
''' </summary>
Public Class clPlanIntervalls
    Public DataStart As Date
    Public DataEnd As Date
    Public DataIntervall As clCalcTerms.enCalcTermTypes
    Public ViewStart As Date
    Public ViewEnd As Date
    Public ViewIntervall As clCalcTerms.enCalcTermTypes
    Public Dates As New List(Of Date)
    Public DateDescriptions As New List(Of String)
    Public ViewColumns As New List(Of String)
    Public DateToViewColumns As New Dictionary(Of Integer, Integer)
    Public Reasons As New List(Of String)
    Public SaveDates As New List(Of Date())
    Public Sub New(ByVal dDataStart As Date?, dDataEnd As Date?, ByVal dViewStart As Date, ByVal nPeriods As Integer, _
                   ByVal nDataIntervall As clCalcTerms.enCalcTermTypes, ByVal nViewIntervall As clCalcTerms.enCalcTermTypes, _
                   ByVal arrReasons As String())
        Reasons.AddRange(arrReasons)
        DataIntervall = nDataIntervall
        ViewIntervall = nViewIntervall
        ViewStart = dViewStart
        ViewEnd = New clCalcTerms(New clCalcTerms(nViewIntervall, dViewStart).ShiftedTerm(nPeriods - 1)).LastDate
        DataStart = ViewStart
        ' The data range is only ever widened: optional bounds count only when they lie outside
        ' the view window.
        If dDataStart IsNot Nothing AndAlso dDataStart < DataStart Then DataStart = dDataStart
        DataEnd = ViewEnd
        If dDataEnd IsNot Nothing AndAlso dDataEnd > DataEnd Then DataEnd = dDataEnd
        Dim dt As New clCalcTerms(nDataIntervall, DataStart)
        ' The loop ends once a period starts after DataEnd, so the last period may end beyond it.
        While dt.FirstDate <= DataEnd
            Dates.Add(dt.LastDate)
            DateDescriptions.Add(dt.Term)
            If Between(dt.LastDate, ViewStart, ViewEnd) Then
                Dim vwdt As New clCalcTerms(nViewIntervall, dt.LastDate)
                ' A view column is created the first time one of its data periods appears.
                If Not ViewColumns.Contains(vwdt.Term) Then ViewColumns.Add(vwdt.Term) : SaveDates.Add(vwdt.GetIntervallDates(nDataIntervall))
                DateToViewColumns(DateDescriptions.Count - 1) = ViewColumns.IndexOf(vwdt.Term)
            End If
            dt.ShiftTerm(1)
        End While
        ' The loop leaves dt one period past the last one added; stepping back makes DataEnd equal
        ' the last entry in Dates.
        dt.ShiftTerm(-1)
        DataEnd = dt.LastDate
    End Sub
    ''' <summary>
    ''' Returns -1 before DataStart, the first period whose last date is on or after value, or
    ''' Integer.MaxValue past every period.
    ''' </summary>
    Friend Function GetDataIndex(value As Date) As Integer
        If value < DataStart Then Return -1
        For i = 0 To Dates.Count - 1
            If value <= Dates(i) Then Return i
        Next
        Return Integer.MaxValue
    End Function
    Friend Sub SetViewIntervall(dViewStart As Date, nPeriods As Integer)
        ViewStart = dViewStart
        ViewEnd = New clCalcTerms(New clCalcTerms(ViewIntervall, dViewStart).ShiftedTerm(nPeriods - 1)).LastDate
        Dim dt As New clCalcTerms(DataIntervall, DataStart)
        ViewColumns.Clear()
        SaveDates.Clear()
        DateToViewColumns.Clear()
        Dates.Clear()
        DateDescriptions.Clear()
        ' This loop keeps only periods ending by DataEnd, so a new window reaching past DataEnd
        ' gets no columns there.
        While dt.LastDate <= DataEnd
            Dates.Add(dt.LastDate)
            DateDescriptions.Add(dt.Term)
            If Between(dt.LastDate, ViewStart, ViewEnd) Then
                Dim vwdt As New clCalcTerms(ViewIntervall, dt.LastDate)
                If Not ViewColumns.Contains(vwdt.Term) Then ViewColumns.Add(vwdt.Term) : SaveDates.Add(vwdt.GetIntervallDates(DataIntervall))
                DateToViewColumns(DateDescriptions.Count - 1) = ViewColumns.IndexOf(vwdt.Term)
            End If
            dt.ShiftTerm(1)
        End While
    End Sub
End Class
