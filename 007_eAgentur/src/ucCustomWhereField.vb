' Adds a custom where condition; its select-panel hooks do nothing. Selecting it for the where
' panel raises AddCustomCondition with the location and then requests a where-panel refresh.
Imports System.Drawing

'Field to enter a custom where condition
Public Class ucCustomWhereField
    Inherits ucSqlFieldBase

    Public Event AddCustomCondition(atLocation As Point)
    Public Sub New(ByVal DragDropManager As DragAndDropManager)
        MyBase.New(DragDropManager)
        Me.BackColor = Color.FromArgb(171, 147, 83)
        FieldLable.ForeColor = System.Drawing.Color.White
        Init()
    End Sub
    Friend Overrides Sub SelectMeSelectPanel(atLocation As Point)
    End Sub
    Friend Overrides Sub DeselectMeSelectPanel()
    End Sub
    Friend Overrides Sub UpdateDisplayedName()
        FieldLable.Text = _T("Erweiterte Bedingung", Nothing)
    End Sub
    ''' <summary>
    ''' Handlers of AddCustomCondition run synchronously, so any condition they add already exists
    ''' when the where panel is refreshed.
    ''' </summary>
    Friend Overrides Sub SelectMeWherePanel(atLocation As Point)
        RaiseEvent AddCustomCondition(atLocation)
        RaiseUpdateWherePanel()
    End Sub
    Friend Overrides Sub DeselectMeWherePanel()
    End Sub
End Class
