''' <summary>
''' A selected calculated field or sub-select in the select panel; its settings button edits the
''' expression (OnButtonSettingsClicked of the derived control).
''' </summary>
Public Class ucSelectedExtendedField
    Inherits ucSqlSelectedField

    Protected moSelectedExtendedField As aSqlDesignerSelectedExtendedField

    Public Sub New(field As aSqlDesignerSelectedExtendedField)
        MyBase.New(field, False)
        moSelectedExtendedField = field
        btnSettings.Visible = True
    End Sub
End Class
