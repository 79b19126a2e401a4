' Collects the values of one commission transaction in public fields and writes them as a single
' new row of table "32". Callers set the fields, optionally register extra field values with
' AddField, then call Save2Temp. Save2Temp takes the row key from the counter on field "34000",
' maps each fixed field to its field ID, applies the extra fields last and hands the row to
' AddNewData_Fast. PayValue is rounded when it is set, so the rounded figure is what gets written.
Imports eAgentur.clRowData
Imports mimevel.common
Imports mimevel.common.Exceptions

Public Class clProvTransaction
	Inherits clManagedClass

	'Properties which can be set from the outside

	Public MgNr As String
	Public QuellBetreuerNr As String
	Public VertragsNr As String

	Public Owner As String

	'Transaktion
	Public TransOwner As String

	Public BetreuerNr As Object
	Public PayDate As Object
	Public ZahlFirma As Object

	'Betrag
	Private mPayValue As Double

	Public PayUnit As Object

	Public CalcValue As Object
	Public CalcUnit As Object
	'Provision
	Public ProvType As Object
	Public ProvRate As Object
	Public ProvisionsID As Object
	Public AccordingTransaction As Object

	Public PayType As Object

	'Return Values

	Public go As Boolean

	''' <summary>
	''' Stays Nothing until the first AddField call creates it; Save2Temp skips it while it is
	''' Nothing.
	''' </summary>
	Private AdditionalFields As Dictionary(Of String, Object)
	Public Sub New(ByVal DataBlock As clDataBlock)
		MyBase.New(DataBlock)
		Call Initialize()
	End Sub

	Private Sub Initialize()
		' go starts True and is written unchanged to field "32801" unless a caller changes it
		' first.
		go = True
	End Sub

	Public Property PayValue As Double
		Get
			PayValue = mPayValue
		End Get
		Set(ByVal Value As Double)
			' Rounds on assignment to the configured number of decimal places, so reads and the
			' saved field both see the rounded value.
			mPayValue = RoundKfm(Value, Settings.DBProps.ProvTransactionDecimalPlaces.Value)
		End Set
	End Property


	Public Sub Save2Temp(ByVal DataBlock As clDataBlock)

		Dim oTable As mdFieldmap.TableMap.Entry
		Dim oField As mdFieldmap.FieldMap.Entry

		oTable = DataBlock.TableMap("32")
		oField = DataBlock.FieldMap("34000")

		Dim oRow As New clRowData(oTable)

		' An empty TransOwner is replaced by the table's default owner, and the field itself keeps
		' that value for later calls.
		If String.IsNullOrEmpty(TransOwner) Then TransOwner = oTable.DefaultOwner

		oRow.Status = enRowStatus.enPreparedForAdding
		' A new counter value is drawn on each call, so calling Save2Temp twice adds two separate
		' rows.
		oRow.Key = DataBlock.GetDataEngine().CounterValue(DataBlock, oField)
		oRow.Owner = TransOwner
		oRow.SetFieldData(DataBlock.FieldMap("32620"), VertragsNr)
		oRow.SetFieldData(DataBlock.FieldMap("32650"), BetreuerNr)
		oRow.SetFieldData(DataBlock.FieldMap("32003"), PayDate)
		oRow.SetFieldData(DataBlock.FieldMap("32800"), PayValue)
		oRow.SetFieldData(DataBlock.FieldMap("32005"), PayUnit)
		oRow.SetFieldData(DataBlock.FieldMap("32633"), ProvType)
		oRow.SetFieldData(DataBlock.FieldMap("32630"), ProvisionsID)
		oRow.SetFieldData(DataBlock.FieldMap("32631"), ProvRate)
		oRow.SetFieldData(DataBlock.FieldMap("32623"), ZahlFirma)
		oRow.SetFieldData(DataBlock.FieldMap("32801"), go)
		oRow.SetFieldData(DataBlock.FieldMap("32660"), AccordingTransaction)
		oRow.SetFieldData(DataBlock.FieldMap("32010"), PayType)

		oRow.SetFieldData(DataBlock.FieldMap("32802"), QuellBetreuerNr)
		oRow.SetFieldData(DataBlock.FieldMap("32610"), MgNr)

		oRow.SetFieldData(DataBlock.FieldMap("32011"), CalcValue)
		oRow.SetFieldData(DataBlock.FieldMap("32012"), CalcUnit)

		oRow.SetFieldData(DataBlock.FieldMap("32720"), Owner)

		' Keys are field IDs looked up in FieldMap and are applied after all the fixed fields.
		If AdditionalFields IsNot Nothing Then
			For Each KVP In AdditionalFields
				oRow.SetFieldData(DataBlock.FieldMap(KVP.Key), KVP.Value)
			Next
		End If

		clDataEngine.AddNewData_Fast(DataBlock, oRow)

	End Sub

	Public Sub AddField(strFieldID As String, vData As Object)
		If AdditionalFields Is Nothing Then
			AdditionalFields = New Dictionary(Of String, Object)
		End If

		' Dictionary.Add throws on a duplicate key, so each field ID can be registered only once
		' per instance.
		AdditionalFields.Add(strFieldID, vData)
	End Sub

End Class
