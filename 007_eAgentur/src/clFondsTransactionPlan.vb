' Maps a planned fund transaction onto a data row whose table is either "60" or "I3", and each
' property's attribute names its field for one or both tables. TableID decides which table applies
' and is checked by SetDefaults and Clone. Value is rounded with Precision, so Precision has to be
' set before Value is assigned. JournalTransaction and ApproveTransaction stamp date, user and
' index fields, refuse a second stamp by throwing, and then call Save.
Option Strict Off
Option Explicit On

Imports mimevel.common.Exceptions

''' <summary>
''' Represents a Fondstransaktion Plan (CFB-Plan)
''' </summary>
Public Class clFondsTransactionPlan
	Inherits clRowObjectsBase

#Region "Constructors"

	Public Sub New()
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
		mstrTableID = oRow.TableID
	End Sub

	Sub New(ByVal oDatablock As clDataBlock)
		MyBase.New(oDatablock)
	End Sub

#End Region

	''' <summary>
	''' The table comes from the stored ID, or else from the row's table. It falls back to "60" when
	''' neither gives one. A stored "60" is replaced by "I3" when the row itself reports "I3".
	''' </summary>
	Public Overrides ReadOnly Property TableID As String
		Get
			If String.IsNullOrEmpty(mstrTableID) AndAlso Row IsNot Nothing Then
				mstrTableID = Row.Table.TableID
			End If

			If String.IsNullOrEmpty(mstrTableID) Then
				Return "60"
			Else
				If mstrTableID = "60" AndAlso Row.TableID = "I3" Then
					mstrTableID = "I3"
				End If
				Return mstrTableID
			End If
		End Get
	End Property

#Region "Properties"

	''' <summary>
	''' Used by the Value setter as the rounding precision. It stays 0 until SetDefaults sets it to
	''' 6.
	''' </summary>
	Public Precision As Integer

	''' <summary>
	''' Starts as "I3". The constructor that takes a row overwrites it with that row's TableID.
	''' </summary>
	Private mstrTableID As String = "I3"

	<FieldIDs("60816", "I3804")>
	Public Property Reason As String
	<FieldIDs("60800", "I3802")>
	Public Property DocumentDate As Date?
	<FieldIDs("60004", "I3801")>
	Public Property Value As Decimal?
		Get
			Return mValue
		End Get
		Set(value As Decimal?)

			' Inside the setter, Value means the incoming parameter, not the property.
			If Value Is Nothing Then
				mValue = Nothing
			Else
				mValue = RoundKfmDec(Value.Value, Precision)
			End If
		End Set
	End Property
	<FieldIDs("60003", "I3800")>
	Public Property Description As String
	<FieldIDs("60806", "I3806")>
	Public Property Comment As String
	<FieldIDs("60664", "I3803")>
	Public Property Currency As String
	<FieldIDs("60802", "I3808")>
	Public Property JournalUser As String
	<FieldIDs("60801", "I3807")>
	Public Property JournalDate As Date?
	<FieldIDs("60661", "I3805")>
	Public Property Account As Integer?
	<FieldID("I3809")>
	Public Property CategoryType As Integer?
	<FieldID("60008")>
	Public Property ContraAccount As Integer?
	<FieldID("60006")>
	Public Property Transaction As Integer?

	<FieldID("60006")>
	Public Property BelegNr As String
	<FieldID("60809")>
	Public Property Index As Integer?
	<FieldID("60808")>
	Public Property DocumentNo As String
	<FieldID("60005")>
	Public Property ValutaDate As Date?
	<FieldID("I3910")>
	Public Property Approved As Date?
	<FieldID("I3911")>
	Public Property ApprovedBy As String

	<FieldIDs("60907", "60907")>
	Public Property Modified As Date?
	<FieldIDs("60908", "I3908")>
	Public Property ModifiedBy As String

#End Region

	Private mValue As Decimal

	Public Overrides Sub Delete()
		MyBase.Delete()
	End Sub


	''' <summary>
	''' Precision is set first so that any later Value assignment is rounded to 6 places.
	''' </summary>
	Public Overrides Sub SetDefaults()

		' Default-Precision 6
		Precision = 6

		' TFS 1002
		If String.IsNullOrEmpty(Reason) Then
			Reason = Settings.DBProps.StandardBookingReason	'Einzahlung
		End If

		' Rows of the "I3" table get ContraAccount 0 as their default.
		If TableID = "I3" Then
			ContraAccount = 0
		End If

	End Sub

	Public Function Clone() As clFondsTransactionPlan

		' tabelle 61
		If TableID = "61" Then

			' Current property values are written to the row first, so the wrapping
			' clFondsTransaction_new starts from the latest state.
			Me.FillRowFromProperties()
			Dim t As clFondsTransaction_new = New clFondsTransaction_new(DataBlock, Row)
			Dim tClone As clFondsTransaction_new = New clFondsTransaction_new(DataBlock, Row)
			tClone.CloneSpecial(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForNormalAddNew)
			tClone.FillRowFromProperties()
			Clone = New clFondsTransactionPlan(DataBlock, tClone.Row)

		Else

			' Rows from any other table get a new row from xtbl.TD.Table, with the listed fields
			' copied one by one. Journal and approval fields are copied too, so a clone of a
			' journalized plan is also IsReadonly.
			Clone = New clFondsTransactionPlan(DataBlock, New clRowData(xtbl.TD.Table))
			With Clone
				.Reason = Me.Reason
				.DocumentDate = Me.DocumentDate
				.Value = Me.Value
				.Description = Me.Description
				.Comment = Me.Comment
				.Currency = Me.Currency
				.JournalUser = Me.JournalUser
				.JournalDate = Me.JournalDate
				.Approved = Me.Approved
				.ApprovedBy = Me.ApprovedBy
				.Account = Me.Account
			End With

		End If

	End Function


	''' <summary>
	''' Returns True if transaction is already journalized and can not be changed anymore.
	''' </summary>
	Public ReadOnly Property IsReadonly As Boolean
		Get
			Return JournalDate IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' Method journalizes transaction plan with the next transaction index.
	''' </summary>
	Public Sub JournalTransaction(ByVal oDatablock As clDataBlock)
		' Stamps today's date and the next transaction index, which clFondsTransactionSet works
		' out for this object's Owner.
		JournalTransaction(Today, clFondsTransactionSet.GetNextTransactionIndex(oDatablock, {Owner}))
	End Sub

	''' <summary>
	''' Method journalizes transaction plan.
	''' </summary>
	Public Sub JournalTransaction(dDate As Date, index As Integer)
		' Either a journal date or a journal user counts as already journalized, so the call
		' throws.
		If JournalDate IsNot Nothing OrElse Not String.IsNullOrEmpty(JournalUser) Then
			Throw New MimevelException("Die Buchung wurde schon festgeschrieben!")
		Else
			Me.Index = index
			JournalDate = dDate
			JournalUser = User.UserID
			Save()
		End If
	End Sub

	''' <summary>
	''' Method approves transaction plan.
	''' </summary>
	Public Sub ApproveTransaction(dDate As Date)
		' When the second-set-of-eyes setting is on, the user who last modified the plan cannot
		' approve it.
		If Settings.DBProps.SecondSetOfEyesTimeSeriesData.Value AndAlso User.UserID = ModifiedBy Then
			Throw New MimevelException(_TF("Das Vier-Augen-Prinzip ist aktiv. Ein anderer Nutzer muss die Transaktion {0} freigeben.", Key))
		Else
			' A plan with an approval date or an approver is treated as already approved, so it
			' cannot be approved twice.
			If Approved IsNot Nothing OrElse Not IsEmpty(ApprovedBy) Then
				Throw New MimevelException("Die Buchung wurde schon freigegeben")
			Else
				Approved = dDate
				ApprovedBy = User.UserID
				Save()
			End If
		End If
	End Sub

End Class
