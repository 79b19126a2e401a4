' Base type for a table chosen in the SQL designer. It keeps the table's TableMap entry, the data
' block, an optional parent table, an optional custom alias, and a list of field entries
' registered through AddSelectedCalculatedFieldsToList. Aliases come from the custom alias or from
' the parent chain plus the table's short form. When calculated fields are registered, derived
' types can select from a sub-select that computes them. After an XML load only the parent's alias
' text is known; it is held until ParentTable is assigned, and that assignment discards it.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Text

Public MustInherit Class clSqlDesignerSelectedTableBase

    Public Const SAVE_PARENT_ALIAS = "ParentAlias"
    Public Const SAVE_CUSTOM_ALIAS = "CustomAlias"

    Protected moParentTable As clSqlDesignerSelectedTableBase = Nothing
    Protected mstrCustomAlias As String = Nothing
    Protected mstrParentAliasForAfterLoad As String = Nothing

    ''' <summary>
    ''' Grows only through AddSelectedCalculatedFieldsToList; nothing in this class removes entries.
    ''' </summary>
    Protected moListOfAllMySelectedFields As New List(Of FieldMap.Entry)

    Public Event UpdateSelectedCalculatedFieldList()

    Public moTable As TableMap.Entry = Nothing
    Protected moDataBlock As clDataBlock = Nothing

    Public Sub New(DataBlock As clDataBlock, oTable As TableMap.Entry)
        moTable = oTable
        moDataBlock = DataBlock
    End Sub

    Protected Sub RaiseUpdateSelectedCalculatedFieldList()
        RaiseEvent UpdateSelectedCalculatedFieldList()
    End Sub

    Friend MustOverride Sub LoadFromXml(xmlSelectedTable As System.Xml.Linq.XElement)

    Friend MustOverride Function GetSql() As String

    Friend MustOverride Function GetAsXml() As XElement

    Friend MustOverride Function GetTableShortForm() As String

    Friend MustOverride Function GetVirtualFieldMapEntries() As List(Of FieldMap.Entry)

    Friend Function GetAlias() As String
        ' A custom alias replaces the whole chain. Otherwise, parent short form "A" and own short
        ' form "B" give "AB", while a parent with custom alias "X" gives "XB". The Me check avoids
        ' recursing when the table is its own parent.
        If IsNotEmpty(mstrCustomAlias) Then
            Return mstrCustomAlias
        Else
            Dim alias_str As String = ""

            If moParentTable IsNot Nothing AndAlso moParentTable IsNot Me Then
                alias_str &= moParentTable.GetAlias()
            End If

            alias_str &= GetTableShortForm()

            Return alias_str
        End If
    End Function

    Friend Function GetGeneratedTableAlias() As String

        If moParentTable IsNot Nothing Then
            ' The order is reversed and custom aliases are ignored here: own "B" with parent "A"
            ' gives "BA".
            Return GetTableShortForm() & moParentTable.GetGeneratedTableAlias()

        Else
            Return GetTableShortForm()

        End If
    End Function

    Friend Sub SetCustomAlias(strCustomAlias As String)
        mstrCustomAlias = strCustomAlias
    End Sub

    Friend Function GetCustomAlias() As String
        Return mstrCustomAlias
    End Function

    Friend Function HasParentTable() As Boolean
        Return moParentTable IsNot Nothing
    End Function

    Friend Property ParentTable As clSqlDesignerSelectedTableBase
        Get
            Return moParentTable
        End Get
        Set(value As clSqlDesignerSelectedTableBase)
            moParentTable = value
            ' Clears the loaded alias text so that GetParentAliasForAfterLoad then reports the
            ' live parent's alias.
            mstrParentAliasForAfterLoad = Nothing
        End Set
    End Property

    Friend Function GetParentAliasForAfterLoad() As String
        ' Returns the alias read from XML while it is still pending, otherwise the current
        ' parent's alias, or Nothing when neither exists.
        If IsEmpty(mstrParentAliasForAfterLoad) AndAlso ParentTable IsNot Nothing Then
            Return ParentTable.GetAlias()
        Else
            Return mstrParentAliasForAfterLoad
        End If
    End Function

    Friend Sub AddSelectedCalculatedFieldsToList(oTable As FieldMap.Entry)
        moListOfAllMySelectedFields.Add(oTable)
    End Sub

    Protected Function HasCalculatedFieldsInSelectOrWhere() As Boolean
        Return moListOfAllMySelectedFields.Find(Function(f As FieldMap.Entry) f.IsCalculatedField) IsNot Nothing
    End Function

    Protected Function GetSubselectqueryForCalculatedFields() As String
        Dim mstrSubSelect As New StringBuilder("(SELECT ")

        For Each oField As FieldMap.Entry In moListOfAllMySelectedFields

            If oField.IsCalculatedField Then
                ' Example: a calculated entry with SQL "x+1" and RealFieldName "Total" on table
                ' "Orders" with alias "O" gives "(SELECT x+1 AS Total, * FROM Orders) AS O". The
                ' trailing ", " is always followed by "*".
                mstrSubSelect.Append(oField.GetSQL() & " AS " & oField.RealFieldName & ", ")
            End If

        Next

        mstrSubSelect.Append("* FROM " & Me.moTable.SQLTableName & ") AS " & Me.GetAlias)

        Return mstrSubSelect.ToString()
    End Function

    Protected Function AddBasePropertiesToXml(xElement As XElement) As XElement
        If Not String.IsNullOrEmpty(mstrCustomAlias) Then
            ' The extra "" content adds nothing to the element's text.
            xElement.Add(New XElement(SAVE_CUSTOM_ALIAS, mstrCustomAlias, ""))
        End If

        If moParentTable IsNot Nothing Then
            xElement.Add(New XElement(SAVE_PARENT_ALIAS, moParentTable.GetAlias, ""))
        End If

        Return xElement
    End Function

    Protected Sub LoadBaseFromXml(baseXml As XElement)
        ' The null-conditional operator yields Nothing for a missing element, so both aliases are
        ' optional in the XML.
        Dim base_ParentAlias = baseXml.Element(SAVE_PARENT_ALIAS)?.Value
        Dim base_CustomAlias = baseXml.Element(SAVE_CUSTOM_ALIAS)?.Value

        mstrParentAliasForAfterLoad = base_ParentAlias

        SetCustomAlias(base_CustomAlias)
    End Sub

End Class
