''' <summary>
''' The additional functions (Zusatzfunktionen) of the main window's explorer configuration in one
''' list: "Ausführen" or a double click runs the chosen one for the selected record, as its menu
''' entry does.
''' </summary>
Public Class frmAdditionalFunctions

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        Initialized = True
        Text = _T("Zusatzfunktionen")
        Dim oMain = mdForm.GetRunningMainForm()
        If oMain?.DataExplorer?.Config IsNot Nothing Then
            For Each oMenu In oMain.DataExplorer.Config.Menus
                lstFunctions.Items.Add(New ListViewItem({_T(Coalesce(oMenu.Name, oMenu.Text)), _T(oMenu.Tooltip)}) With {.Tag = oMenu})
            Next
        End If
    End Sub

    Public Shared Function GetInstance(ByVal DataBlock As clDataBlock) As frmAdditionalFunctions
        Return CType(GetSingletonFormInstance(GetType(frmAdditionalFunctions), New Object() {DataBlock}, False), frmAdditionalFunctions)
    End Function

    Private Sub RunSelected() Handles btnRun.Click, lstFunctions.DoubleClick
        If lstFunctions.SelectedItems.Count = 0 Then Return
        frmDataExplorerForm.ExecuteDynamicMenuButtonClick(DataBlock, mdForm.GetRunningMainForm()?.DataExplorer?.ActiveTab?.SelectedItem, DirectCast(lstFunctions.SelectedItems(0).Tag, ucDataExplorer.MenuDefinition))
    End Sub

End Class
