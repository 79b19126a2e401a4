Imports System.ComponentModel

''' <summary>
''' Tabelle Q1 (Meldungsaufbau, Felder in xtbl.MA): die Meldungstypen des Felds Q16Q2 (MA.Typ);
''' gespeichert wird die Description.
''' </summary>
Public Class Q1
    Public Enum enReportCaseSpecification
        <Description("InvV_10390")> InvV_10390
        <Description("InvV_10391")> InvV_10391
    End Enum
End Class
