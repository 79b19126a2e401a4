''' <summary>
''' Holds one record of table "6U" as typed properties, each tagged with a FieldID attribute. All
''' property values sit in private fields, and the three constructors simply forward an optional
''' clDataBlock and clRowData to clRowObjectsBase, so anything that fills or reads these properties
''' from a row is done by that base class.
''' </summary>
<TableID("6U")>
Public Class clTransferType
  Inherits clRowObjectsBase


  Private _Description As String
  Private _Name As String
  ''' <summary>
  ''' The three enum types are nested in clUebertragung, so the values allowed here are whatever
  ''' that class defines.
  ''' </summary>
  Private _AcquisitionType As clUebertragung.enAcquisitionType
  Private _TransferPayType As clUebertragung.enTransferPayType
  Private _Category As clUebertragung.enTransferCategory
  Private _Hidden As Boolean


  <FieldID("6U801")>
  Public Property Description As String
    Get
      ' The getters assign to the property name, which in VB sets the return value; none of the
      ' setters validate input.
      Description = Me._Description
    End Get
    Set(value As String)
      Me._Description = value
    End Set
  End Property
  <FieldID("6U800")>
  Public Property Name As String
    Get
      Name = Me._Name
    End Get
    Set(value As String)
      Me._Name = value
    End Set
  End Property
  <FieldID("6U802")>
  Public Property AcquisitionType As clUebertragung.enAcquisitionType
    Get
      AcquisitionType = Me._AcquisitionType
    End Get
    Set(value As clUebertragung.enAcquisitionType)
      Me._AcquisitionType = value
    End Set
  End Property
  <FieldID("6U803")>
  Public Property TransferPayType As clUebertragung.enTransferPayType
    Get
      TransferPayType = Me._TransferPayType
    End Get
    Set(value As clUebertragung.enTransferPayType)
      Me._TransferPayType = value
    End Set
  End Property
  <FieldID("6U806")>
  Public Property Category As clUebertragung.enTransferCategory
    Get
      Category = Me._Category
    End Get
    Set(value As clUebertragung.enTransferCategory)
      Me._Category = value
    End Set
  End Property
  <FieldID("6U807")>
  Public Property Hidden As Boolean
    Get
      Hidden = Me._Hidden
    End Get
    Set(value As Boolean)
      Me._Hidden = value
    End Set
  End Property

  ''' <summary>
  ''' With no data block, the fields keep their defaults: Nothing for strings, zero for enums, False
  ''' for Hidden.
  ''' </summary>
  Sub New()
    MyBase.New()
  End Sub

  Sub New(oDataBlock As clDataBlock)
    MyBase.New(oDataBlock)
  End Sub

  Sub New(oDataBlock As clDataBlock, oRow As clRowData)
    MyBase.New(oDataBlock, oRow)
  End Sub
End Class
