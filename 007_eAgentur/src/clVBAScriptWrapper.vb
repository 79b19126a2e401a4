Imports System.Net.Mail
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports eAgentur.Tools

''' <summary>
''' Wrapper für VBAScript mit strict default option
''' </summary>
Public Class clVBAScriptWrapper
    Inherits clVBA

    ''' <summary>
    ''' Adds one rule on top of the base: a result of Nothing (0001-01-01) is never passed on.
    ''' </summary>
    Sub New(oVBA As clVBA)
        MyBase.New(oVBA)
    End Sub

    ''' <summary>
    ''' Wandelt einen geg. Wert in ein Datum
    ''' </summary>
    ''' <param name="dDate">Wert (Zahl aus DateDiff o.ä.)</param>
    ''' <returns>Datum</returns>
    ''' <remarks></remarks>
    Overrides Function ShiftDate(dDate As Object, Optional dShift As Integer = Nothing) As Date
        Dim dRet As Date
        dRet = MyBase.ShiftDate(dDate, dShift)
        If dRet = Nothing Then
            Dim dDefault As Date = Nothing
            ' 0001-01-01 plus 1899 years is 1900-01-01. Minus two days gives 1899-12-30, day zero
            ' of OLE Automation dates.
            dDefault = dDefault.AddYears(1899)
            dRet = dDefault.AddDays(-2)
        End If
        Return dRet
    End Function

End Class
