''' <summary>
''' Auswahldialog wie frmComboBoxBox; der Knopf "Details" zeigt den gewählten Datensatz
''' schreibgeschützt in der benannten benutzerdefinierten Maske.
''' </summary>
Public Class frmComboBoxBoxWithDetail
    Inherits frmComboBoxBox

    Private ReadOnly mstrCustomFormName As String

    Public Sub New(oDataBlock As clDataBlock, strCustomFormName As String)
        MyBase.New(oDataBlock)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        mstrCustomFormName = strCustomFormName
    End Sub

    Private Sub btnDetail_Click(sender As Object, e As EventArgs) Handles btnDetail.Click
        If SelectedIdentifier Is Nothing Then Return
        Using oFrm As New frmCustomFormDialog(DataBlock, mstrCustomFormName, Text, bReadOnly:=True)
            oFrm.ShowAndFill(SelectedIdentifier, True, Nothing, Me)
        End Using
    End Sub

    Private Sub cboData_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboData.SelectedIndexChanged
        btnDetail.Enabled = SelectedIdentifier IsNot Nothing
    End Sub

End Class
