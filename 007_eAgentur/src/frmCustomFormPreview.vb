''' <summary>
''' Page "Vorschau": the selected custom form as the program shows it, built from the XML that the
''' data block holds (so unsaved edits of the other pages show), with descriptions and lists filled.
''' </summary>
Public Class frmCustomFormPreview
    Inherits frmDataPaneForm

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
        Initialized = True
    End Sub

    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        MyBase.Fill(nMode, oIdentifier)
        EnterPane()
    End Sub

    Public Overrides Sub EnterPane()
        If FillBase Is Nothing Then Return
        Dim strXml As String = DataBlock.GetRow(FillBase, False).FieldData("91001", Nothing).ValueString
        Dim oCustomForm As New ucCustomForm(DataBlock, FillBase.Key)
        oCustomForm.LoadXML(strXml, FillBase.Key)
        oCustomForm.Fill(clDataBlock.enFillMode.enFillDescAndLists)
        pnlPreview.Controls.Clear()
        pnlPreview.Controls.Add(oCustomForm)
    End Sub
End Class
