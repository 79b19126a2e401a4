Imports System.Xml.Linq

''' <summary>
''' Base of the selected fields that are no column of a table (calculated field, sub-select): they
''' select an expression (GetSubSQL) under a generated name.
''' </summary>
Public MustInherit Class aSqlDesignerSelectedExtendedField
    Inherits clSqlDesignerSelectedFieldBase

    Protected strGeneratedSqlName As String

    Protected Sub New(generatedSqlName As String)
        strGeneratedSqlName = generatedSqlName
    End Sub

    ''' <summary>The expression without alias, as GROUP BY and ORDER BY use it.</summary>
    Friend MustOverride Function GetSubSQL() As String

    Friend Overrides Function GetSqlName(withTableAlias As Boolean) As String
        Return """" & GetColumnName() & """"
    End Function

    Friend Overrides Function GetColumnConfiguration(Optional force As Boolean = False) As XElement
        Return Me.AddBaseColumnConfiguration(New XElement("column"))
    End Function

    Friend Overrides Sub ApplyColumnConfiguration(ColumnConfiguration As XElement)
        Me.ApplyBaseColumnConfiguration(ColumnConfiguration)
    End Sub
End Class
