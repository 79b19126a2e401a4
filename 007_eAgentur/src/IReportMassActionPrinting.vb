''' <summary>
''' Adds to mass-run preparation one call that creates all results for a printer and its recipients.
''' </summary>
Friend Interface IReportMassActionPrinting
    Inherits IReportPrepareMassActionRun

    Function CreateAllResults(ByVal oPrintJob As clPrintJob, ByVal Printer As String, ByVal lstRIds As List(Of clRowIdentifier), Progress As clProgressCallback) As clMassActionResultsList
End Interface
