''' <summary>
''' Typed row object for table "38": each property is bound to one field through its FieldID
''' attribute, and every constructor hands its arguments straight to clRowObjectsBase.
''' </summary>
Public Class clCareerHistory

	Inherits clRowObjectsBase

	Public Overrides ReadOnly Property TableID As String
		Get
			Return "38"
		End Get
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock)
	End Sub

	Public Sub New(DataBlock As clDataBlock, oRI As clRowIdentifier)
		MyBase.New(DataBlock, oRI)
	End Sub

	Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(DataBlock, oRow)
	End Sub

	''' <summary>
	''' Field IDs start with this class's TableID, for example 38650 under "38".
	''' </summary>
	<FieldID("38650")> Public Property BetreuerNr As String
	<FieldID("38635")> Public Property Karrierestufe As Integer
	<FieldID("38800")> Public Property StrukturBeNr As String
	''' <summary>
	''' Nullable, so either date can be left without a value.
	''' </summary>
	<FieldID("38801")> Public Property ValidFrom As DateTime?
	<FieldID("38802")> Public Property ValidUntil As DateTime?

End Class
