Imports System.Xml.Linq

''' <summary>
''' A field of a virtual table (a view of clSqlDesignerSelectedVirtualTable); it is selected like a
''' table's field and saved as "VirtualSelect".
''' </summary>
Public Class clSqlDesignerSelectedVirtualField
    Inherits clSqlDesignerSelectedField

    Friend Const SAVE_VIRTUAL_SELECT As String = "VirtualSelect"

    Public Sub New(field As mdFieldmap.FieldMap.Entry, table As clSqlDesignerSelectedTableBase)
        MyBase.New(field, table)
    End Sub

    Public Sub New(xmlSelectedField As XElement)
        MyBase.New(xmlSelectedField)
    End Sub

    Friend Overrides Function GetAsXml() As XElement
        Dim xmlResult As XElement = MyBase.GetAsXml()
        xmlResult.Name = SAVE_VIRTUAL_SELECT
        Return xmlResult
    End Function
End Class
