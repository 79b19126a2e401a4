' Classifies a period name as month, quarter or year by the letter it contains, and turns signed
' offsets into names of periods shifted from it.
Imports eAgentur.mdTools

Public Class clPlanDate
    Public Name As String
    Public Type As String
    Public Term As clCalcTerms
    Public Sub New(datename As String)
        Term = New clCalcTerms(datename, 0)
        Name = datename
        ' Month is tested first, so a name containing both "M" and "Q" counts as a month.
        If datename.Contains("M") Then
            Type = "month"
        ElseIf datename.Contains("Q") Then
            Type = "quarter"
        Else
            Type = "year"
        End If
    End Sub
    Public Function ShiftDate(arg As String) As String
        If IsOneOf(arg(0), "+", "-") Then
            ' Any "M0" in the shifted name becomes "M", dropping that zero; unsigned arguments
            ' pass through unchanged.
            ShiftDate = Term.ShiftedTerm(MakeInt(arg)).Replace("M0", "M")
        Else
            ShiftDate = arg
        End If
    End Function

End Class
