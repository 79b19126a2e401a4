''' <summary>
''' Page "Vorschau" of the web forms: the form's page in ucWebform, from the text that the data
''' block holds.
''' </summary>
Public Class frmCustomFormXFormPreview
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
        ' The browser is made on first use, so that building the frame's pages needs none.
        If ctrWebForm Is Nothing Then
            ctrWebForm = New ucWebform(DataBlock) With {.Dock = DockStyle.Fill, .Name = "ctrWebForm"}
            pnlPreview.Controls.Add(ctrWebForm)
        End If
        ctrWebForm.LoadXML(DataBlock.GetRow(FillBase, False).FieldData("91001", Nothing).ValueString, FillBase.Key)
    End Sub
    Private ctrWebForm As ucWebform
End Class
