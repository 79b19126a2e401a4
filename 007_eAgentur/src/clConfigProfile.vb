' Maps one record of table 9K onto typed properties through FieldID attributes. The constructors
' create an empty object, bind it to a data block, or fill it from a row that is either passed in
' or looked up by identifier.
Imports System.ComponentModel

<TableID("9K")> _
Public Class clConfigProfile
    Inherits clRowObjectsBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        ' The row is fetched with QueryRow before FillObject copies its field values into the
        ' properties.
        Me.FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock)
        Me.FillObject(oRow)
    End Sub

    <FieldID("9K802")> Public Property Definition As String
    <FieldID("9K801")> Public Property Name As String
    <FieldID("9K698")> Public Property User As String
    <FieldID("9K800")> Public Property Type As enProfileType

    Public Enum enProfileType
        <Description("Signatur-Konfiguration")>
        SignatureConfiguration = 1
    End Enum

End Class
