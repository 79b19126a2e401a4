''' <summary>
''' Maps rows of table "34" onto typed properties, each bound to one field through its FieldID
''' attribute, and defines an interaction task that feeds a list of clOposTransaction entries into
''' clSollTransactionSet.CreateSollTrans_Core for one due date. The task is built either from ready
''' transactions or from JSON strings carrying Key and Owner, which it resolves into checked rows of
''' the OP table. When it runs, WorkAsync first lets the user confirm the due date and then passes
''' the list and the optional settings fields on unchanged.
''' </summary>
Public Class clComTransaction
	Inherits clCheckableNotifyRowObjectsBase

	Public Sub New()
	End Sub

	Public Sub New(ByVal DataBlock As clDataBlock)
		MyBase.New(DataBlock)
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
		MyBase.New(oDataBlock, oRI)
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	Public Overrides ReadOnly Property TableID() As String
		Get
			Return "34"
		End Get
	End Property

	<FieldID("34650")> Public Property BeNr As String

	<FieldID("34500")> Public Property SearchAgent As String

	<FieldID("34620")> Public Property VertragsNr As String

	<FieldID("34502")> Public Property SearchCustomer As String

	<FieldID("34501")> Public Property Tarif As String

	<FieldID("34720")> Public Property Produkt As String

	''' <summary>
	''' Value-type fields are nullable so that a field with no value reads as Nothing instead of 0
	''' or a default date.
	''' </summary>
	<FieldID("34011")> Public Property CalcValue As Double?

	<FieldID("34012")> Public Property CalcUnit As String

	<FieldID("34800")> Public Property PayValue As Double?

	<FieldID("34005")> Public Property PayUnit As String

	<FieldID("34003")> Public Property PayDate As Date?

	<FieldID("34803")> Public Property Rating As Double?

	<FieldID("34631")> Public Property CalcRate As String

	<FieldID("34633")> Public Property ProvType As String

	<FieldID("3466A")> Public Property Transaction As Integer?

	<FieldID("34804")> Public Property Description As String

	<FieldID("34623")> Public Property Distributor As String

End Class


<TableID("24")>
Public Class clCreateSollTransactionInteraction
	Inherits clInteractionTask

	Public OposTrans As List(Of clOposTransaction)
	Public DueDate As Date?
	''' <summary>
	''' These optional settings default to Nothing and go to CreateSollTrans_Core exactly as set, so
	''' any value must be assigned before the task runs.
	''' </summary>
	Public BookkeepingMandatorAccounts As clDoubleKeyDictionary(Of String, String, Integer) = Nothing
	Public DefaultUsageBit As Integer? = Nothing
	Public DefaultCurrencySelector As clOpos.enCurrencySelector? = Nothing
	Public BankAccount As clBankAccountLight = Nothing
	Public TextPattern As String = Nothing

	Public Sub New(ByVal oProgress As clProgressCallback, ByVal ri As clRowIdentifier)
		MyBase.New(oProgress, ri)
	End Sub

	Public Sub New(ByVal oProgress As clProgressCallback, ByVal ri As clRowIdentifier, ByVal lstOposTrans As List(Of clOposTransaction), ByVal dDueDate As Date?)
		MyBase.New(oProgress, ri)

		OposTrans = lstOposTrans
		DueDate = dDueDate
	End Sub

	''' <summary>
	''' Each item must be a JSON string with Key and Owner. dDueDate is read as UTC, and
	''' ConvertTimeFromUtc throws if its Kind is Local.
	''' </summary>
	Public Sub New(ByVal oProgress As clProgressCallback, ByVal ri As clRowIdentifier, ByVal lstOposTrans As List(Of Object), ByVal dDueDate As Date)
		MyBase.New(oProgress, ri)

		Dim tz = TimeZoneInfo.Local
		Dim local = TimeZoneInfo.ConvertTimeFromUtc(dDueDate, tz)

		Dim oTrans As New List(Of clOposTransaction)
		For Each item In lstOposTrans
			Dim obt As OposTransListElement = clSerializer.DeserializeJson(Of OposTransListElement)(CStr(item).ToString())
			Dim oRow = New clRowIdentifier(obt.Key, obt.Owner, xtbl.OP.Table)
			Dim oPtrans As New clOposTransaction(DataBlock, oRow)
			' Every transaction resolved here is marked as selected.
			oPtrans.Checked = True
			oTrans.Add(oPtrans)
		Next
		OposTrans = oTrans
		' The time is dropped after conversion, so a UTC value late in the day can become the next
		' calendar day in a zone ahead of UTC.
		DueDate = local.Date
	End Sub

	''' <summary>
	''' Reserves two progress steps per transaction, so 5 transactions give a maximum of 10. Without
	''' a list the maximum is 1.
	''' </summary>
	Protected Overrides Function ProgressMax() As Integer
		If OposTrans IsNot Nothing Then
			Return OposTrans.Count * 2
		Else
			Return 1
		End If
	End Function

	Private Class OposTransListElement
		Public Property Key As String
		Public Property Owner As String
	End Class

	Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
		Dim oError As New clMassError(Of clOposTransaction)

		Dim oTask = Me
		' The current DueDate is offered as the default. If no date comes back, the next line ends
		' the task with False before anything is created.
		oTask.DueDate = Await clOpos.AskDueDateAsync(Progress, oTask.DueDate)

		If Not DueDate.HasValue Then Return False


		clSollTransactionSet.CreateSollTrans_Core(DataBlock, Progress, oError, DueDate.Value, OposTrans, BookkeepingMandatorAccounts, DefaultUsageBit, DefaultCurrencySelector, BankAccount, TextPattern, False, Nothing)
		' Errors are collected in oError rather than thrown, and any one of them makes the task
		' report failure.
		If oError.HasErrors Then Return False
		Return True
	End Function

End Class
