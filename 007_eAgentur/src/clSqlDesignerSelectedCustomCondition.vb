' Holds a condition that the user types as raw SQL, and round-trips it through an XML element
' whose "Sql" child holds the text. The base class adds its shared properties on both load and
' save. GetSql puts the text in brackets before the base properties are added, and
' IsValidCondition rejects text that is blank.
Imports System.Xml.Linq

''' <summary>
''' A condition that the user writes as SQL (ucCustomWhereField); it is saved as "CustomWhere".
''' </summary>
Public Class clSqlDesignerSelectedCustomCondition
    Inherits clSqlDesignerSelectedConditionBase

    Friend Const SAVE_CUSTOM_WHERE As String = "CustomWhere"
    Friend Const SAVE_SQL As String = "Sql"

    Private mstrSql As String = ""

    Public Sub New()
    End Sub

    Public Sub New(xmlCustomWhere As XElement)
        Me.LoadFromXml(xmlCustomWhere)
    End Sub

    Friend Function GetCustomSql() As String
        Return mstrSql
    End Function

    Friend Sub SetCustomSql(strSql As String)
        ' The input passes through MakeText in the same way as on load, so text set in code and
        ' text read from XML are stored in the same form.
        mstrSql = MakeText(strSql)
    End Sub

    Friend Overrides Sub LoadFromXml(xmlSelectedWhere As XElement)
        mstrSql = MakeText(xmlSelectedWhere.Element(SAVE_SQL)?.Value)
        Me.LoadBaseFromXml(xmlSelectedWhere)
    End Sub

    Friend Overrides Function GetSql() As String
        ' The brackets keep operators inside the user's text from binding to SQL that is combined
        ' around it. For example, "a=1 OR b=2" becomes "(a=1 OR b=2)".
        Return AddBasePropertiesToSql("(" & mstrSql & ")")
    End Function

    Friend Overrides Function GetAsXml() As XElement
        Return Me.AddBasePropertiesToXml(New XElement(SAVE_CUSTOM_WHERE, New XElement(SAVE_SQL, mstrSql)))
    End Function

    Friend Overrides Function CreateControl(mbShowSqlName As Boolean) As ISqlCondition
        Return New ucWhereStrip(Nothing, Me, mbShowSqlName)
    End Function

    Friend Overrides Function IsValidCondition() As Boolean
        ' Text made only of whitespace counts as no condition, so "   " is invalid even though it
        ' would still be saved.
        Return Not String.IsNullOrWhiteSpace(mstrSql)
    End Function
End Class
