Partial Public Class frmDataExplorerForm

    ''' <summary>
    ''' Opens the frame of the custom forms (form designer) on a data block of its own.
    ''' </summary>
    Public Sub StartCFDesigner()
        With frmFrameCustomForms.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuExtrasCustomizeFormDesigner)))
            .ShowWithPos()
        End With
    End Sub

End Class
