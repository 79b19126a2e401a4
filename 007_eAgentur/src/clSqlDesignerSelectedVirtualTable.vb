''' <summary>
''' Represents a virtual table in the SQL designer as a database view built from a configured query.
''' The constructor accepts either a ready config element (one with an "sql" child) or a saved
''' selection, which is resolved to its config by name. It then builds a table-map entry whose
''' fields come from running that query, and creates or alters the view to match. GetSql returns the
''' view with its alias, or a subselect when calculated fields are in use, while GetAsXml and
''' LoadFromXml store and restore the selection by the virtual table name.
''' </summary>
Public Class clSqlDesignerSelectedVirtualTable
    Inherits clSqlDesignerSelectedTableBase
    Friend Const SAVE_VIRTUAL_TABLE As String = "VirtualTable"
    Friend Const SAVE_VIRTUAL_TABLENAME As String = "Name"

    Private moTableXml As XElement

    Public Sub New(DataBlock As clDataBlock, tableXml As XElement)
        MyBase.New(DataBlock, Nothing)
        ' at first call, the root table xml comes from the basetableSelector
        ' this is not prepared to save -> if there is no element sql, load from saved xml
        If tableXml.Element("sql") IsNot Nothing Then
            moTableXml = tableXml
        Else
            LoadFromXml(tableXml)
        End If
        ' The key is "v" plus the root table ID, so rootTableID "ABC" gives "vABC".
        moTable = New mdFieldmap.TableMap.Entry("v" & moTableXml.Attribute("rootTableID").Value, moTableXml.Attribute("name").Value, Nothing, mdFieldmap.enOwnerType.enUnknown)
        moTable.FriendlyName = "virtual-" & moTableXml.Attribute("name").Value
        FillFields()
        ' Joins are taken from the root table's map, so the virtual table joins the same way its
        ' root table does.
        moTable.JoinMap = mdGlobals.TableMap(moTableXml.Attribute("rootTableID").Value).JoinMap

        ' Choosing ALTER for an existing view keeps a second construction from failing on CREATE.
        If ViewAlreadyExists Then
            ExecuteSqlView(ViewOperation.ALTER)
        Else
            ExecuteSqlView(ViewOperation.CREATE)
        End If

    End Sub

    Private Function GetName() As String
        Return moTableXml.Attribute("name").Value
    End Function

    Friend Function GetRootTableID() As String
        Return moTableXml.Attribute("rootTableID").Value
    End Function

    Private ReadOnly Property ViewAlreadyExists As Boolean
        Get
            Dim sql As String
            ' OBJECT_ID yields NULL when no object has this name, so the query returns '0' or '1'.
            ' Single quotes are doubled to keep the literal intact.
            sql = "SELECT CASE WHEN OBJECT_ID('" & moTableXml.Attribute("name").Value.Replace("'", "''") & "') IS NULL THEN '0' ELSE '1' END"
            If moDataBlock.ExecLayer.ExecuteDataTable(sql, Nothing, Nothing, True, -1).Rows(0)(0).ToString = "1" Then Return True
            Return False
        End Get
    End Property

    Public Enum ViewOperation
        [ALTER] = 0
        UPDATE = 1
        CREATE = 2
    End Enum


    Private Sub ExecuteSqlView(viewOperation As ViewOperation)
        ' Calculated fields are aliased with RealFieldName so the view column gets a usable name.
        Dim lstFields As List(Of String) = (From field As mdFieldmap.FieldMap.Entry In moTable.Fields
                                            Select field.GetSQL() & If(field.IsCalculatedField, " AS " & field.RealFieldName, "")).ToList
        Dim sql As String
        ' The enum member name becomes the SQL verb, for example "CREATE VIEW name AS", then
        ' "SELECT a, b", then "FROM root".
        sql = [Enum].GetName(viewOperation.GetType, viewOperation)
        sql &= " VIEW " & moTableXml.Attribute("name").Value & " AS" & vbCrLf
        sql &= "SELECT " & String.Join(", ", lstFields) & vbCrLf
        sql &= "FROM " & mdGlobals.TableMap(moTableXml.Attribute("rootTableID").Value).SQLTableName
        moDataBlock.ExecLayer.ExecuteDataTable(sql, Nothing, Nothing, True, -1)
    End Sub


    Friend Overrides Function GetSql() As String

        RaiseUpdateSelectedCalculatedFieldList()
        Dim sql As String
        If HasCalculatedFieldsInSelectOrWhere() Then
            sql = GetSubselectqueryForCalculatedFields()
        Else
            sql = moTable.SQLTableName & " """ & GetAlias() & """"
        End If
        Return sql

    End Function


    Private Sub FillFields()
        ' Fields load only once. The first column of each row is kept only if it is exactly five
        ' digits, commas or uppercase letters: "AB12C" passes, "ab12c" does not.
        If moTable.Fields.Count = 0 Then
            For Each row As Data.DataRow In moDataBlock.ExecLayer.ExecuteDataTable(moTableXml.Element("sql").Value, Nothing, Nothing, True, -1).Rows
                If Not row(0) Is Nothing Then
                    Dim fieldId As String = row(0).ToString
                    If fieldId.Match("^[0-9,A-Z]{5}$").Success Then
                        moTable.Fields.Add(mdGlobals.FieldMap(fieldId))
                    End If
                End If
            Next
        End If

    End Sub

    Friend Overrides Sub LoadFromXml(xmlSelectedTable As XElement)
        LoadBaseFromXml(xmlSelectedTable)
        Dim strVirtualTableName As String = xmlSelectedTable.Element(SAVE_VIRTUAL_TABLENAME).Value
        ' Find returns Nothing when no config has this name, leaving moTableXml unset.
        moTableXml = New clFormConfig(moDataBlock, "Config_VirtualTables").GetConfig("VirtualTables").Elements.ToList.Find(Function(config) config.Attribute("name").Value = strVirtualTableName)
    End Sub

    Friend Overrides Function GetAsXml() As XElement
        Dim selectedTableXml As XElement = New XElement(SAVE_VIRTUAL_TABLE)
        Dim nameXml As XElement = New XElement(SAVE_VIRTUAL_TABLENAME)
        nameXml.Add(GetName())
        nameXml.Add("")
        selectedTableXml.Add(nameXml)
        Return AddBasePropertiesToXml(New XElement(selectedTableXml))
    End Function

    Friend Overrides Function GetTableShortForm() As String
        ' Substring throws for names shorter than two characters.
        Return GetName.Substring(0, 2)
    End Function

    Friend Overrides Function GetVirtualFieldMapEntries() As List(Of mdFieldmap.FieldMap.Entry)
        ' A virtual table contributes no virtual field entries of its own.
        Return New List(Of mdFieldmap.FieldMap.Entry)
    End Function

End Class
