Friend Interface IReportPrepareMassActionRun
    Inherits IReportMassActionRunBase

    ''' <summary> Bereitet den Massendurchlauf vor dem Start vor</summary>
    ''' <param name="oPrintJob">Druck-Infos</param>
    ''' <param name="lstRIds">Empfänger</param>
    ''' <param name="Progress">Progresscallback</param>
    Function PrepareMassActionRun(ByVal oPrintJob As clPrintJob, ByVal lstRIds As List(Of clRowIdentifier),
                                  Progress As clProgressCallback) As IReportPrepareMassActionRun

    ''' <summary>
    ''' Takes an IReportPrepareMassActionRun, the same type PrepareMassActionRun returns.
    ''' </summary>
    Sub InitSingleInstance(ByVal oMassResults As IReportPrepareMassActionRun)
End Interface
