''' <summary>
''' Typed row object for table "52", built like the career history class: FieldID attributes bind
''' properties to fields, and all four constructors only forward to clRowObjectsBase.
''' </summary>
Public Class clCarerTransactionType

	Inherits clRowObjectsBase

	Public Overrides ReadOnly Property TableID As String
		Get
			Return "52"
		End Get
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
		MyBase.New(oDataBlock, oRI)
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	Public Sub New(oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	<FieldID("52800")> Public Property [Description] As String
	<FieldID("52801")> Public Property VAT As Decimal
	<FieldID("52802")> Public Property VATIncl As Boolean
	<FieldID("52803")> Public Property PayOutType As Boolean
	''' <summary>
	''' Field IDs are strings, so one ending in a letter, such as 5265A, still carries the "52"
	''' prefix.
	''' </summary>
	<FieldID("5265A")> Public Property [Group] As String

End Class
