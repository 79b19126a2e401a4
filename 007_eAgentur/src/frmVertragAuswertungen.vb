''' <summary>
''' Explorer page of a contract with its evaluations.
''' The page shows the custom form set "Vertrag_Auswertungen" of the selected record (ucDataExplorer.GetPage).
''' </summary>
Public Class frmVertragAuswertungen
    Inherits frmCustomFormSet

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer, _T("Auswertungen"), "Vertrag_Auswertungen")
    End Sub
End Class
