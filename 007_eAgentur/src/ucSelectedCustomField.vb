''' <summary>
''' User control for a custom SQL select field. Its settings button opens a formula editor preloaded
''' with the field's query, and the take-over button stores the edited query back on the field, with
''' a warning first if the text contains a comma. Requests from the editor for the selected tables
''' are re-raised as RequestAllSelectedFields.
''' </summary>
Public Class ucSelectedCustomField
    Inherits ucSelectedExtendedField

    Public Sub New(field As clSqlDesignerSelectedCustomField)
        MyBase.New(field)
    End Sub

    Public Event RequestAllSelectedFields(sender As ucCalculateSelectEditor)

    Protected Overrides Sub OnButtonSettingsClicked()
        Dim oCustomField As clSqlDesignerSelectedCustomField = CType(moSelectedExtendedField, clSqlDesignerSelectedCustomField)
        Dim frmCalculateEditor As frmCalculateSelectEditor = New frmCalculateSelectEditor(oCustomField.GetCustomSqlQuery())

        AddHandler frmCalculateEditor.btnTakeOver.Click,
            Sub()
                Dim strQuery = frmCalculateEditor.GetFormel()
                If MakeText(strQuery).Contains(","c) Then
                    Dim response = ShowInfo(frmCalculateEditor, _T("Warnung:", Nothing), _T("Es wurde ein Komma in der SQL-Select-Anweisung gefunden. Dies kann ein Hinweis darauf sein, dass mehrere Spalten abgefragt werden. Aus diesem Grund ist mit Fehlern zu rechnen. Ziehen Sie für komplexe Abfragesituationen die Abfrage als Sub-Abfrage als Spalte in Betracht.", Nothing), Nothing, Nothing, New String() {_Option("Ja", 1000), _Option("Formel übernehmen", 2000)}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                    ' Option 1000 returns with the editor still open and the field unchanged; any
                    ' other result, including 2000, falls through and saves the query.
                    If response = 1000 Then Return
                End If

                oCustomField.SetCustomSqlQuery(strQuery)

                Me.UpdateDisplayedName()
                frmCalculateEditor.Close()
            End Sub

        AddHandler frmCalculateEditor.RequestAllSelectedTables, AddressOf SubmitRequestForAllSelectedFields

        frmCalculateEditor.UpdateFields()
        frmCalculateEditor.ShowDialog()

        ' Runs once the modal dialog closes, whether or not a query was taken over.
        Me.OnChanged()

    End Sub

    Private Sub SubmitRequestForAllSelectedFields(sender As ucCalculateSelectEditor)
        RaiseEvent RequestAllSelectedFields(sender)
    End Sub
End Class
