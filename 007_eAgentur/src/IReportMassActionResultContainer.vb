''' <summary>
''' Unlike IReportMassActionPrinting, results are fetched one recipient at a time through
''' GetSingleResult.
''' </summary>
Friend Interface IReportMassActionResultContainer
    Inherits IReportMassActionRunBase

    ''' <summary> Liefert das Ergebnis für einen einzelnen Empfänger</summary>
    ''' <param name="ridRecipinet">Der Empfänger-RID</param>
    ''' <returns>Fertig angesteuertes Objekt </returns>
    Function GetSingleResult(ByVal ridRecipinet As clRowIdentifier, ByVal oPrintJob As clPrintJob, Progress As clProgressCallback) As IReport
End Interface
