''' <summary>
''' Woher ein Massendruck-Auftrag kommt (clPrintJobSource.SourceType); A2A-Vorlagen erhalten
''' daraus das aufrufende Modul.
''' </summary>
Public Enum enPrintJobSource As Integer
    IsReport = 0
    IsCampaign = 1
    IsProvision = 2
    IsWiedervorlage = 3
    FondsCalcPrintOut = 4
    Prov = IsProvision
    Wiedervorlage = IsWiedervorlage
End Enum
