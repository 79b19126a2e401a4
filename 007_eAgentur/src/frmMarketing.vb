''' <summary>
''' Explorer page with the marketing data of the selected record.
''' The page shows the custom form set "Marketing" of the selected record (ucDataExplorer.GetPage).
''' </summary>
Public Class frmMarketing
    Inherits frmCustomFormSet

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer, _T("Marketing"), "Marketing")
    End Sub
End Class
