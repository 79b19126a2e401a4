' Represents a selected column whose value comes from a nested designer query. The nested designer
' document is kept as an XDocument. It is saved inside a SubSelect element, under the designer
' key, next to the generated name, and it is reloaded from the first child of that key. To produce
' SQL, a new clSqlDesigner is built over the same data block and loaded with the stored document.
' Its SQL is then put in brackets, wrapped by the selected aggregation function and aliased with
' the column name.
Imports System.Xml.Linq

''' <summary>
''' A column that is a query of its own: the designer document of the sub-query (frmSQLDesignerSubSelect)
''' is kept and its SQL is selected in brackets.
''' </summary>
Public Class clSqlDesignerSelectedSubSelectField
    Inherits aSqlDesignerSelectedExtendedField

    Friend Const SAVE_SUB_SELECT As String = "SubSelect"
    Friend Const SAVE_SELECT_NAME As String = "SelectName"

    Private ReadOnly moDataBlock As clDataBlock
    Private mxDesigner As XDocument = New XDocument()

    Public Sub New(DataBlock As clDataBlock, generatedSqlName As String)
        MyBase.New(generatedSqlName)
        moDataBlock = DataBlock
    End Sub

    Public Sub New(DataBlock As clDataBlock, xmlSelectedSubSelect As XElement)
        MyBase.New(xmlSelectedSubSelect.Element(SAVE_SELECT_NAME)?.Value)
        moDataBlock = DataBlock
        Me.LoadFromXml(xmlSelectedSubSelect)
    End Sub

    Friend Function GetXmlDesigner() As XDocument
        ' Returns a deep copy, so a caller that edits the result does not change the stored
        ' document.
        Return New XDocument(mxDesigner)
    End Function

    Friend Sub LoadDesigner(xDesigner As XDocument)
        ' Nothing becomes an empty document, so later checks of Root see Nothing instead of
        ' failing.
        mxDesigner = If(xDesigner, New XDocument())
    End Sub

    Friend Overrides Sub LoadFromXml(xmlSelectedField As XElement)
        Dim xRoot As XElement = xmlSelectedField.Element(clSqlDesigner.SAVEKEY_DESIGNER)?.Elements().FirstOrDefault()
        ' Only the first child element under the designer key is used. A missing key or an empty
        ' key gives an empty document, and for that document GetSubSQL returns "".
        mxDesigner = If(xRoot Is Nothing, New XDocument(), New XDocument(xRoot))
        Me.LoadBaseFromXml(xmlSelectedField)
    End Sub

    Friend Overrides Function GetAsXml() As XElement
        Dim xmlResult As New XElement(SAVE_SUB_SELECT,
                                      New XElement(SAVE_SELECT_NAME, strGeneratedSqlName),
                                      New XElement(clSqlDesigner.SAVEKEY_DESIGNER, mxDesigner.Root))
        Return Me.AddBasePropertiesToXml(xmlResult)
    End Function

    Friend Overrides Function GetSubSQL() As String
        ' With no root there is no nested query. The empty string then also makes GetSql return ""
        ' instead of an alias over nothing.
        If mxDesigner.Root Is Nothing Then Return ""
        Dim oDesigner As New clSqlDesigner(moDataBlock)
        oDesigner.LoadFromXml(mxDesigner)
        Dim strSql As String = oDesigner.GetAsSql()
        If String.IsNullOrEmpty(strSql) Then Return ""
        Return WrapSelectedAggregationFunction("(" & strSql & ")")
    End Function

    Friend Overrides Function GetSql() As String
        Dim strSql As String = GetSubSQL()
        If String.IsNullOrEmpty(strSql) Then Return ""
        ' Example: the nested SQL "SELECT x FROM t", wrapped as "(SELECT x FROM t)", with the
        ' column name Sub1, gives (SELECT x FROM t) AS "Sub1".
        Return strSql & " AS """ & GetColumnName() & """"
    End Function

    Friend Overrides Function GetColumnName() As String
        ' A column name that the user has set takes precedence over the generated name.
        If Not String.IsNullOrEmpty(strCustomizedColumnName) Then Return strCustomizedColumnName
        Return strGeneratedSqlName
    End Function

    Friend Overrides Function CreateControl(mbShowSqlName As Boolean) As ISqlSelectedField
        Dim Ctrl As New ucSelectedSubSelect(moDataBlock, Me)
        ' The new control follows later renames through this event. The handler is not removed
        ' here.
        AddHandler Me.CustomizedColumnNameChanged, AddressOf Ctrl.UpdateColumnName
        Return Ctrl
    End Function
End Class
