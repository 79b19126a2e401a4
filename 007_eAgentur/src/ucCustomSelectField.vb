''' <summary>
''' Three SQL-designer field tiles. The custom-select tile asks through a task dialog whether to add
''' a calculated field or a subquery, then raises the matching event with the drop location. The
''' all-fields collection tile raises selected or deselected events, and both of these tiles then
''' refresh the select panel. The virtual table field builds a selected-field object from its field
''' entry and table, keeps it in the list of selected fields, and raises field-selected or
''' field-deselected. All three leave the where-panel hooks empty.
''' </summary>
Public Class ucCustomSelectField
    Inherits ucSqlFieldBase

    Public Event AddCalculatedField(ByVal atLocation As Point)
    Public Event AddSubSelectField(ByVal atLocation As Point)

    Public Sub New(ByVal DragDropManager As DragAndDropManager)
        MyBase.New(DragDropManager)
        BackColor = Color.FromArgb(21, 87, 101)
        FieldLable.ForeColor = Color.White
        Init()
    End Sub

    Friend Overrides Sub SelectMeSelectPanel(ByVal atLocation As Point)
        ' A result of 1000 raises the calculated-field event and 2000 raises the subquery event;
        ' any other result raises neither.
        Select Case mdTools.ShowInfo(ParentForm, _T("Benutzerdefiniertes Select"),
                                    _T("Bitte wählen Sie die Art des benutzerdefinierten Selects."),
                                    _T("Bitte wählen Sie ein benutzerdefiniertes Select oder ein berechnetes Feld aus."),
                                    ,
                                    {_T("Berechnetes Feld"),
                                     _T("Unterabfrage"),
                                     _T("Abbrechen|-1")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information)
            Case 1000
                RaiseEvent AddCalculatedField(atLocation)
            Case 2000
                RaiseEvent AddSubSelectField(atLocation)
        End Select
        ' This runs whatever the dialog returned, so the select panel refreshes even when no field
        ' was added.
        RaiseUpdateSelectPanel()
    End Sub

    Friend Overrides Sub DeselectMeSelectPanel()
    End Sub

    Friend Overrides Sub UpdateDisplayedName()
        FieldLable.Text = _T("Erweitertes Feld")
    End Sub

    Friend Overrides Sub SelectMeWherePanel(ByVal atLocation As Point)
    End Sub

    Friend Overrides Sub DeselectMeWherePanel()
    End Sub
End Class


Public Class ucTableFieldCollection
    Inherits ucSqlFieldBase

    Private mbIsSelected As Boolean = False

    Friend Event FieldCollectionWasSelected()
    Friend Event FieldCollectionWasDeselected()

    Public Sub New(ByVal DragDropManager As DragAndDropManager)
        MyBase.New(DragDropManager)
        BackColor = Color.FromArgb(87, 101, 42)
        FieldLable.ForeColor = Color.White
        Init()
    End Sub


    Friend Overrides Sub SelectMeSelectPanel(ByVal atLocation As Point)
        mbIsSelected = True
        RaiseEvent FieldCollectionWasSelected()
        RaiseUpdateSelectPanel()
    End Sub

    Friend Overrides Sub DeselectMeSelectPanel()
        mbIsSelected = True
        RaiseEvent FieldCollectionWasDeselected()
        RaiseUpdateSelectPanel()
    End Sub

    Friend Overrides Sub UpdateDisplayedName()
        FieldLable.Text = _T("Alle Felder")
    End Sub

    Friend Overrides Sub SelectMeWherePanel(ByVal atLocation As Point)
    End Sub

    Friend Overrides Sub DeselectMeWherePanel()
    End Sub


End Class

Public Class ucVirtualTableField
    Inherits ucSqlFieldToSelectBase


    Public Sub New(ByVal DragDropManager As DragAndDropManager, ByVal DataBlock As clDataBlock, ByVal virtualField As mdFieldmap.FieldMap.Entry, ByVal table As clSqlDesignerSelectedTableBase)
        MyBase.New(DragDropManager, DataBlock, table, virtualField)
        Init()
    End Sub


    Friend Overrides Sub SelectMeSelectPanel(ByVal atLocation As Point)
        ' add me to the list of selected fields
        Dim oField As clSqlDesignerSelectedFieldBase = GetSelectedField()
        ' Each selection adds a fresh object from GetSelectedField, so selecting twice leaves two
        ' entries in the list.
        moListOfSelectedFields.Add(oField)

        UpdateSelectStatus()
        RaiseFieldWasSelected(oField, atLocation)
    End Sub

    Friend Overrides Sub DeselectMeSelectPanel()
        ' Listeners receive a copy of the list, so they still hold the removed fields after the
        ' list is cleared below.
        RaiseFieldWasDeselected(New List(Of clSqlDesignerSelectedFieldBase)(moListOfSelectedFields))
        UpdateSelectStatus()
        moListOfSelectedFields.Clear()
    End Sub

    Friend Overrides Sub UpdateDisplayedName()
        RaiseRequestDisplayedStatus(Me)
        ' mbShowSqlName picks the SQL name over the friendly name, and the group is appended
        ' directly with no separator.
        FieldLable.Text = If(mbShowSqlName, moField.RealFieldName, moField.FriendlyName) & moField.Group
    End Sub

    Friend Overrides Sub SelectMeWherePanel(ByVal atLocation As Point)
        'Not yet possible
    End Sub

    Friend Overrides Sub DeselectMeWherePanel()
        'Not yet possible
    End Sub

    Friend Overrides Function GetSelectedField() As clSqlDesignerSelectedFieldBase
        ' A new virtual-field object is built from this control's field entry and table on every
        ' call, so callers never share one.
        Return New clSqlDesignerSelectedVirtualField(moField, moTable)
    End Function

End Class
