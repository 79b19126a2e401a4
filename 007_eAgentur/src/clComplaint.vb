Imports System.Data.Common

''' <summary>
''' If you need a Category to group related cases you cannot use the clEvents class, because it generates the related Event when
''' there is no EventID given, so you would get a new empty Event for every single case.
''' </summary>
''' <remarks></remarks>
<TableID("7T")>
Public Class clComplaint : Inherits clRowObjectsBase

  Public Sub New()
  End Sub

  Public Sub New(ByVal oDataBlock As clDataBlock)
    MyBase.New(oDataBlock)
  End Sub

  ''' <summary>
  ''' Wraps an existing row by passing it to clRowObjectsBase.
  ''' </summary>
  Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
    MyBase.New(oDataBlock, oRow)
  End Sub

  <FieldID("7T67K")> Public Property EventID As String
  <FieldID("7T800")> Public Property Subject As String
  <FieldID("7T801")> Public Property RequestTo As String
  <FieldID("7T802")> Public Property ComplaintTarget As String
  <FieldID("7T803")> Public Property Rank As String
  ''' <summary>
  ''' Integer? lets Status hold no value, which is distinct from 0.
  ''' </summary>
  <FieldID("7T804")> Public Property Status As Integer?
  <FieldID("7T805")> Public Property TargetID As String
  <FieldID("7T806")> Public Property TargetTable As String

End Class
