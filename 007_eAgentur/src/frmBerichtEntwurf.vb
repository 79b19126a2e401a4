''' <summary>
''' Explorer page of a report with its design settings.
''' The page shows the custom form set "Bericht_Entwurf" of the selected record (ucDataExplorer.GetPage).
''' </summary>
Public Class frmBerichtEntwurf
    Inherits frmCustomFormSet

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer, _T("Entwurf"), "Bericht_Entwurf")
    End Sub
End Class
