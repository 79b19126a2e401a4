''' <summary>
''' Gemeinsame Basis der Berichte mit eigenem Massendurchlauf (IReportPrepareMassActionRun,
''' IReportMassActionResultContainer); die Ergebnisse eines Laufs werden je Berichtsindex unter
''' diesem Typ gesammelt.
''' </summary>
Friend Interface IReportMassActionRunBase
End Interface
