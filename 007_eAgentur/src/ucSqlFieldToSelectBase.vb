' Serves as the base for entries in the field list that can be chosen for the select or where
' panel. Each entry tracks in moListOfSelectedFields the designer fields currently built from it.
' UpdateSelectStatus uses that list to set the colour and visibility. Subclasses supply
' GetSelectedField and report changes through the protected Raise helpers. Choosing the entry for
' the where panel builds a condition from the stored data block, field and table.
Imports System.Drawing

'Base class for all fields that are shown in the list to select
Public MustInherit Class ucSqlFieldToSelectBase
    Inherits ucSqlFieldBase

    Friend Event FieldWasSelected(ByVal Field As clSqlDesignerSelectedFieldBase, atLocation As Point)
    Friend Event FieldWasDeselected(ByVal fields As List(Of clSqlDesignerSelectedFieldBase))
    Friend Event ConditionWasSelected(ByVal Condition As clSqlDesignerSelectedConditionBase, atLocation As Point)
    Friend Event RequestDisplayedStatus(sender As ucSqlFieldToSelectBase)
    Friend Event RequestHiddenStatus(sender As ucSqlFieldToSelectBase)
    Protected moTable As clSqlDesignerSelectedTableBase
    Friend moField As mdFieldmap.FieldMap.Entry
    Dim moDataBlock As clDataBlock
    Friend mbShowSqlName As Boolean
    Friend mbHideIfSelected As Boolean
    ''' <summary>
    ''' An empty list means the entry counts as not selected. List.Add does not reject duplicates,
    ''' and Remove drops only the first match. So a field added twice still leaves one reference
    ''' after a single removal.
    ''' </summary>
    Friend moListOfSelectedFields As New List(Of clSqlDesignerSelectedFieldBase)
    Friend MustOverride Function GetSelectedField() As clSqlDesignerSelectedFieldBase
    Public Sub New(ByVal DragDropManager As DragAndDropManager, ByVal DataBlock As clDataBlock, ByVal table As clSqlDesignerSelectedTableBase, ByVal field As mdFieldmap.FieldMap.Entry)
        MyBase.New(DragDropManager)
        moTable = table
        moField = field
        moDataBlock = DataBlock
    End Sub
    ''' <summary>
    ''' AddSelectedField and RemoveSelectedField do not repaint. Call this after changing the list
    ''' so the colour and visibility follow.
    ''' </summary>
    Friend Sub UpdateSelectStatus()
        If moListOfSelectedFields.Count = 0 Then
            Me.BackColor = Color.White
        Else
            Me.BackColor = Color.LightBlue
        End If
        HideIfSelected()
    End Sub

    Protected Sub RaiseFieldWasSelected(ByVal field As clSqlDesignerSelectedFieldBase, ByVal atLocation As Point)
        RaiseEvent FieldWasSelected(field, atLocation)
    End Sub
    Protected Sub RaiseFieldWasDeselected(ByVal fields As List(Of clSqlDesignerSelectedFieldBase))
        RaiseEvent FieldWasDeselected(fields)
    End Sub
    Protected Sub RaiseRequestDisplayedStatus(ByVal sender As ucSqlFieldToSelectBase)
        RaiseEvent RequestDisplayedStatus(sender)
    End Sub
    Protected Sub RaiseRequestHiddenStatus(ByVal sender As ucSqlFieldToSelectBase)
        RaiseEvent RequestHiddenStatus(sender)
    End Sub
    Friend Sub RemoveSelectedField(ByVal sender As clSqlDesignerSelectedFieldBase)
        moListOfSelectedFields.Remove(sender)
    End Sub
    Friend Sub AddSelectedField(ByVal sender As clSqlDesignerSelectedFieldBase)
        moListOfSelectedFields.Add(sender)
    End Sub
    Friend Overrides Sub SelectMeWherePanel(atLocation As Point)
        ' A new condition object is built on every selection, so repeated selections give separate
        ' conditions.
        Dim Condition As New clSqlDesignerSelectedCondition(moDataBlock, moField, moTable)
        RaiseEvent ConditionWasSelected(Condition, atLocation)
        RaiseUpdateWherePanel()
    End Sub
    ''' <summary>
    ''' RequestHiddenStatus is raised first. Its handlers run synchronously, so they can set
    ''' mbHideIfSelected before it is read below. For example, with one selected field and
    ''' mbHideIfSelected True, the entry becomes invisible.
    ''' </summary>
    Friend Sub HideIfSelected()
        RaiseRequestHiddenStatus(Me)
        If mbHideIfSelected Then
            Me.Visible = Not IsSelected
        Else
            Me.Visible = True
        End If
    End Sub
    Protected ReadOnly Property IsSelected As Boolean
        Get
            Return moListOfSelectedFields.Count <> 0
        End Get
    End Property
End Class
