''' <summary>
''' Row object bound to table 6V, exposing six fields through FieldID attributes. Its constructors
''' pass the data block and an optional loaded row on to clRowObjectsBase.
''' </summary>
<TableID(“6V”)> Public Class clTransferToBeneficiaryRule
    Inherits clRowObjectsBase

    Public Sub New()

    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub


    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    <FieldID(“6V66U”)> Public Property TransferType As String
    <FieldID(“6V6B9”)> Public Property AddressType As Integer?
    <FieldID(“6V800”)> Public Property ShareType As String
    <FieldID(“6V803”)> Public Property Level As String
    <FieldID(“6V804”)> Public Property PropertyType As String
    <FieldID(“6V805”)> Public Property DMSType As String
End Class
