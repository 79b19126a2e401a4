''' <summary>
''' Plan simulation variant that never reports itself dirty and, after the base class recalculates
''' the given points, shows any collected errors in one dialog.
''' </summary>
Public Class clPlanSimCalc
    Inherits clPlanSim
    Public Sub New(
                  ByVal DataBlock As clDataBlock,
                  ByVal oProgress As clProgressCallback,
                  ByVal oPlan As clRowIdentifier,
                  ByVal nDataIntervall As clCalcTerms.enCalcTermTypes,
                  ByVal nViewintervall As clCalcTerms.enCalcTermTypes,
                  ByVal dFirstDate As Date,
                  ByVal nPeriods As Integer,
                  ByVal arrReasons As String())
        MyBase.New(DataBlock, oProgress, oPlan, nDataIntervall, nViewintervall, dFirstDate, nPeriods, arrReasons)
    End Sub

    ''' <summary>
    ''' Always returns False, so this variant never reports pending changes.
    ''' </summary>
    Public Overrides Function Dirty() As Boolean
        Return False
    End Function

    Public Sub Recalc(oProgress As clProgressCallback, oPoints As IEnumerable(Of clPlanPoint), oResult As clMassError(Of clPlanPoint))
        MyBase.Recalc(oProgress, oPoints, oResult)
        ' Errors are shown only after the whole base recalculation finishes; with none, no dialog
        ' appears.
        If oResult.HasErrors Then
            oResult.ShowDialog(GetRunningMainForm(), _T("Fehler beim neuberechnen des Plans", Nothing))
        End If
    End Sub

End Class
