''' <summary>
''' Page "Designer": the layout of the selected custom form on the visual designer surface
''' (clCustomFormDesigner) with its property grid; leaving the page takes the designed layout.
''' </summary>
Public Class frmCustomFormDesigner
    Inherits frmCustomFormXmlEditor

    Private moCF As ucCustomForm
    Private mbModified As Boolean

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
    End Sub

    Protected Overrides Sub ShowForm(oForm As clCustomForm)
        ctrDesigner.DesignMode = False
        moCF = New ucCustomForm(DataBlock, MakeText(oForm.RowIdentifier?.Key))
        Dim oSerializer As New clCustomFormSerializer(moCF, True)
        oSerializer.XML = GetEditorText(oForm)
        pnlSurface.Controls.Clear()
        pnlSurface.Controls.Add(moCF)
        StartDesign()
    End Sub

    Private Sub StartDesign()
        ctrDesigner.DesignedControl = moCF
        ctrDesigner.DesignMode = True
        mbModified = False
    End Sub

    Protected Overrides Function IsModified() As Boolean
        Return mbModified
    End Function

    Protected Overrides Sub TakeForm(oForm As clCustomForm)
        ' Leaving design mode copies the designed controls back into the form.
        ctrDesigner.DesignMode = False
        SetEditorText(oForm, New clCustomFormSerializer(moCF, True).XML)
        StartDesign()
    End Sub

    Private Sub ctrDesigner_EA_Changed(Sender As Object, e As clRowData.clFieldData) Handles ctrDesigner.EA_Changed
        mbModified = True
        RaiseChanged(Sender, e)
    End Sub
End Class
