''' <summary>
''' Explorer page of an employee (agent) with his evaluations.
''' The page shows the custom form set "Mitarbeiter_Auswertungen" of the selected record (ucDataExplorer.GetPage).
''' </summary>
Public Class frmMitarbeiterAuswertungen
    Inherits frmCustomFormSet

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer, _T("Auswertungen"), "Mitarbeiter_Auswertungen")
    End Sub
End Class
