''' <summary>
''' Explorer page with the general data of a contract: the custom form set "Vertrag_Allgemein".
''' ListFields and SortFields, set by the page descriptor, go to the lists of that form.
''' </summary>
Public Class frmVertragAllgemein
    Inherits frmCustomFormSet

    Public ListFields As String
    Public SortFields As String

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer, _T("Allgemein"), "Vertrag_Allgemein")
    End Sub

    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        ApplyListSettings(Controls)
        MyBase.Fill(nMode, oIdentifier)
    End Sub

    Private Sub ApplyListSettings(ByVal colControls As Control.ControlCollection)
        For Each oControl As Control In colControls
            If TypeOf oControl Is ucMasterDetail Then
                With DirectCast(oControl, ucMasterDetail)
                    If mdTools.IsNotEmpty(ListFields) Then .ListFields = ListFields
                    If mdTools.IsNotEmpty(SortFields) Then .SortFields = SortFields
                End With
            End If
            ApplyListSettings(oControl.Controls)
        Next
    End Sub
End Class
