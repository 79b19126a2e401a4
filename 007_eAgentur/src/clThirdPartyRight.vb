''' <summary>
''' Holds one row of the table tagged 2E as typed auto-properties, each tagged with a FieldID
''' attribute that starts with the same 2E prefix. The three constructors only forward to
''' clRowObjectsBase: with nothing, with a data block, or with a data block and a row. This class
''' has no loading logic of its own.
''' </summary>
<TableID("2E")> Public Class clThirdPartyRight
	Inherits clRowObjectsBase

	Public Sub New()
		MyBase.New
	End Sub

	Public Sub New(oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	<FieldID("2E620")> Public Property VertragsNr() As String
	<FieldID("2E680")> Public Property BetNr() As String
	<FieldID("2E810")> Public Property AddressID() As String

	<FieldID("2E3B0")> Public Property AddressIDAuschuettung() As String
	<FieldID("2E6B0")> Public Property AddressIDErloes() As String
	<FieldID("2E3B2")> Public Property KontoAuschuettung() As String
	<FieldID("2E6B2")> Public Property KontoErloes() As String

	<FieldID("2E724")> Public Property Vertrieb() As String

	<FieldID("2E800")> Public Property Art() As String
	''' <summary>
	''' These DateTime properties are not nullable, so an unset date reads as DateTime.MinValue, not
	''' as an empty value.
	''' </summary>
	<FieldID("2E801")> Public Property ValidFrom() As DateTime
	<FieldID("2E802")> Public Property ValidUntil() As DateTime
	<FieldID("2E803")> Public Property Mitteilung() As DateTime
	<FieldID("2E804")> Public Property GeplantesEnde() As DateTime
	<FieldID("2E805")> Public Property DepotUebertragung() As Boolean
	<FieldID("2E807")> Public Property Betrag() As Decimal
	<FieldID("2E808")> Public Property Vorgang() As String
	<FieldID("2E809")> Public Property Bearbeiter() As String
	''' <summary>
	''' Field 2E806 is declared after 2E807 to 2E809, so property order does not follow field ID
	''' order.
	''' </summary>
	<FieldID("2E806")> Public Property Bemerkung() As String

	''' <summary>
	''' These four independent flags default to False, and any combination of them can be set.
	''' </summary>
	<FieldID("2E811")> Public Property AbtretungAusschuettung() As Boolean
	<FieldID("2E812")> Public Property AbtretungVeraeusserung() As Boolean
	<FieldID("2E813")> Public Property AbtretungVermoegenswerte() As Boolean
	<FieldID("2E814")> Public Property AbtretungSteuerlicheWerte() As Boolean

End Class
