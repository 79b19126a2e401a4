' Shows one field of a table, shows its SQL name or friendly name followed by its group, and adds
' or removes that field in the select panel's selection, raising events so listeners can follow.
Option Explicit On
Option Infer Off
Public Class ucTableField
    Inherits ucSqlFieldToSelectBase

    Public Sub New(DragDropManager As DragAndDropManager, DataBlock As clDataBlock, field As FieldMap.Entry, table As clSqlDesignerSelectedTableBase)
        MyBase.New(DragDropManager, DataBlock, table, field)
        Init()
    End Sub

    Friend Overrides Sub DeselectMeSelectPanel()
        ' Handlers get a copy of the list, so the Clear on the next line does not empty what they
        ' received.
        RaiseFieldWasDeselected(New List(Of clSqlDesignerSelectedFieldBase)(moListOfSelectedFields))
        moListOfSelectedFields.Clear()
        UpdateSelectStatus()
        RaiseUpdateSelectPanel()
    End Sub

    Friend Overrides Sub SelectMeSelectPanel(atLocation As Point)
        ' Each selection builds a new selected-field object from this field and its table.
        Dim oSelField As clSqlDesignerSelectedFieldBase = Me.GetSelectedField()
        AddSelectedField(oSelField)
        UpdateSelectStatus()
        RaiseFieldWasSelected(oSelField, atLocation)
    End Sub

    Friend Overrides Sub UpdateDisplayedName()
        ' update the fieldname
        RaiseRequestDisplayedStatus(Me)
        ' The group is appended with no separator.
        FieldLable.Text = If(Me.mbShowSqlName, moField.RealFieldName, moField.FriendlyName) & moField.Group
    End Sub

    Friend Overrides Sub DeselectMeWherePanel()

    End Sub

    Friend Overrides Function GetSelectedField() As clSqlDesignerSelectedFieldBase
        Return New clSqlDesignerSelectedField(moField, moTable)
    End Function

End Class
