''' <summary>
''' Explorer page of an employee (agent) with his place in the sales structure.
''' The page shows the custom form set "Mitarbeiter_Struktur" of the selected record (ucDataExplorer.GetPage).
''' </summary>
Public Class frmMitarbeiterStruktur
    Inherits frmCustomFormSet

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer, _T("Struktur"), "Mitarbeiter_Struktur")
    End Sub
End Class
