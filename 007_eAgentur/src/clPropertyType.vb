' Row object for one property type that maps each field ID to a property. It offers queries for
' the type's properties and for looking a type up by target table, group and name. The
' constructors only pass data block and row information on to the base class.
Option Explicit On
Option Strict On

Imports System.Collections.Generic

<TableID("7N")>
Public Class clPropertyType
Inherits clCheckableNotifyRowObjectsBase

    <FieldID("7N800")> Public Property [Property]() As String
    <FieldID("7N801")> Public Property [DataType]() As mdFieldmap.enFieldType
    <FieldID("7N802")> Public Property [FreeEntry]() As Boolean
    <FieldID("7N803")> Public Property [Caption]() As String
    <FieldID("7N804")> Public Property [TargetTable] As String
    <FieldID("7N805")> Public Property [Group] As String
    <FieldID("7N806")> Public Property [Hidden] As Boolean


Public Sub New()
MyBase.New()
End Sub

Public Sub New(oDataBlock As clDataBlock)
MyBase.New(oDataBlock)
End Sub

    Public Sub New(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier)
        MyBase.New(oDataBlock, oIdentifier)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Function GetProperties() As List(Of clProperty)
        ' Selects every PJ field, inner-joins PC and limits the result to this object's row
        ' identifier. Each row is then wrapped as a clProperty that shares this data block.
        Dim oSQL As New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
        oSQL.Fields.AddRange(xtbl.PJ.Table.Fields)
        oSQL.From.AddTable(xtbl.PC.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Me.Identifier))

        Return oSQL.GetRows(Me.DataBlock).Select(Function(oRow) New clProperty(Me.DataBlock, oRow)).ToList()
    End Function


    Public Shared Function GetPropertyType(oDataBlock As clDataBlock, strTargetTable As String, strGroup As String, strPropertyName As String) As clPropertyType
        Dim oSQL As New clSQLQueryNew(xtbl.PC.Table, enSqlFlags.None)

        ' The three conditions use the field IDs of TargetTable, Group and Property, so a row
        ' matches only if all three values agree.
        oSQL.Where.AddSimplePart("7N804", strTargetTable)
        oSQL.Where.AddSimplePart("7N805", strGroup)
        oSQL.Where.AddSimplePart("7N800", strPropertyName)

        Dim oRow As clRowData = oSQL.GetFirstRowData(oDataBlock)

        ' Only the first matching row is used. With no match, the caller gets Nothing.
        If (oRow IsNot Nothing) Then
            Return New clPropertyType(oDataBlock, oRow)
        Else
            Return Nothing
        End If
End Function

End Class
