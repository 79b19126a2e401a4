' Stores one token-sale job as a spool row. Typed job details are kept as XML in AdditionalInfos,
' the fund key in ZusatzID, and a status-change log as XML in History. The property accessors read
' and write an in-memory TokenSaleSpoolDetails, which Save writes back to XML before appending
' history and calling the base save. Restart and Abort move the job between states by comparing
' status strings, whose three-digit prefixes keep their string order and numeric order the same.
Imports mimevel.crypto

Public Class clTokenSaleSpoolEntry
	Inherits clSpool
	Public Const c_strSpoolEntryTokenSale As String = "TokenSale"
	''' <summary>
	''' Working copy of the payload XML. The accessor properties dereference it, so it must be
	''' filled before any of them is used.
	''' </summary>
	Private JobDetails As TokenSaleSpoolDetails
	''' <summary>
	''' Shared by all entries because the history type never changes. The root element is named
	''' TokenSaleHistory.
	''' </summary>
	Private Shared mHistorySerializer As New Xml.Serialization.XmlSerializer(GetType(List(Of TokenSaleHistoryEntry)), New Xml.Serialization.XmlRootAttribute("TokenSaleHistory"))

	' ****************************************************
	' ***  Initialisation
	'
	Public Sub New()
		MyBase.New(Nothing)
		Init()
	End Sub
	Public Sub New(ByVal oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
		Init()
	End Sub
	''' <summary>
	''' This constructor and the two below skip Init, so JobDetails stays Nothing until
	''' FillJobDetails is called after loading.
	''' </summary>
	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strID As String)
		MyBase.New(oDataBlock, New clRowIdentifier(strID, xtbl.SP.Table))
	End Sub
	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oID As clRowIdentifier)
		MyBase.New(oDataBlock, oID)
	End Sub
	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	' ***************************************************
	' ********  Here is where we decide what data layout
	' ********  is valid for this spool entry type
	'
	Private Sub Init()
		Providertyp = c_strSpoolEntryTokenSale
		Startdatum = Now()
		' New jobs start in the lowest status, so CanAbort is true and CanRestart is false.
		JobStatus = "100 - Precheck"
		FillJobDetails()
	End Sub

	' *********************************************************************
	' ***  Accessors to load and modify job payload regadless of its XML representation

	Public Sub FillJobDetails()
		' Stored XML is parsed when present, and an exception from FromXml propagates. An empty
		' payload leaves JobDetails for the fallback below.
		If (IsNotEmpty(PayloadXML)) Then
			JobDetails = TokenSaleSpoolDetails.FromXml(PayloadXML)
		End If
		If JobDetails Is Nothing Then
			JobDetails = New TokenSaleSpoolDetails
		End If
	End Sub
	Public Property PayloadXML As String
		Get
			Return AdditionalInfos
		End Get
		Set(value As String)
			AdditionalInfos = value
			' Setting raw XML drops the parsed copy, so FillJobDetails must run again before any
			' accessor is used.
			JobDetails = Nothing
		End Set
	End Property
	Public Property Action As enTokenSaleActionType
		Get
			Return JobDetails.Action
		End Get
		Set(value As enTokenSaleActionType)
			JobDetails.Action = value
		End Set
	End Property
	Public Property FondsIdentifier As clRowIdentifier
		Get
			Dim strWebFullID = ZusatzID
			If String.IsNullOrEmpty(strWebFullID) Then Return Nothing
			' The fund key is kept in ZusatzID as a WebFullID string. An empty value reads back as
			' Nothing.
			Return clRowIdentifier.DeSerializeWebFullID(strWebFullID)
		End Get
		Set(value As clRowIdentifier)
			ZusatzID = value?.WebFullID
		End Set
	End Property
	Public Property Provider As String
		Get
			Return JobDetails.Provider
		End Get
		Set(value As String)
			JobDetails.Provider = value
		End Set
	End Property
	Public Property WalletAddress As String
		Get
			Return JobDetails.WalletAddress
		End Get
		Set(value As String)
			JobDetails.WalletAddress = value
		End Set
	End Property
	Public Property ChainName As String
		Get
			Return JobDetails.ChainName
		End Get
		Set(value As String)
			JobDetails.ChainName = value
		End Set
	End Property
	Public Property ContractAddress As String
		Get
			Return JobDetails.ContractAddress
		End Get
		Set(value As String)
			JobDetails.ContractAddress = value
		End Set
	End Property
	Public Property RequiresVerification As Boolean
		Get
			Return JobDetails.RequiresVerification
		End Get
		Set(value As Boolean)
			JobDetails.RequiresVerification = value
		End Set
	End Property
	Public Property RequiresSignature As Boolean
		Get
			Return JobDetails.RequiresSignature
		End Get
		Set(value As Boolean)
			JobDetails.RequiresSignature = value
		End Set
	End Property
	Public Property OrderData As String
		Get
			Return JobDetails.OrderData
		End Get
		Set(value As String)
			JobDetails.OrderData = value
		End Set
	End Property
	Public ReadOnly Property Payloads As List(Of clTokenSaleAction)
		Get
			' The live list is returned, so callers who add payloads change what the next Save
			' serializes.
			Return JobDetails.Payloads
		End Get
	End Property

	Public Overloads Function Save(Optional dataBlock As clDataBlock = Nothing) As String
		' The payload is serialized before the history append and the base save, so the stored row
		' always matches the in-memory details.
		If (JobDetails IsNot Nothing) Then PayloadXML = JobDetails.ToXml()
		AppendHistory()
		If (dataBlock Is Nothing) Then dataBlock = Me.DataBlock
		Return MyBase.Save(dataBlock)
	End Function
	Private Sub AppendHistory()
		Dim historyList = New List(Of TokenSaleHistoryEntry)
		' If stored history fails to parse, the list starts empty, and the saved history then
		' holds only the new entry.
		If (Not String.IsNullOrEmpty(History)) Then
			Try
				Using textReader As New System.IO.StringReader(History)
					historyList = CType(mHistorySerializer.Deserialize(textReader), List(Of TokenSaleHistoryEntry))
				End Using
			Catch ex As Exception
			End Try
		End If

		' we do not usually need this History entry if it has the same message as the previous one...
		If (historyList.Count > 0) Then
			' A repeat of the same status, message and job ID adds nothing. If the status moved
			' forward, for example from "100 - Precheck" to "110 - Waiting for Approval", with an
			' unchanged message, the entry's own Message is blanked before it is logged and saved.
			' Failed and Aborted keep their message.
			If (historyList.Last.NewState = JobStatus AndAlso historyList.Last.LastMessage = Message AndAlso historyList.Last.JobID = JobID) Then
				' Nothing has changed.
				Exit Sub
			ElseIf (historyList.Last.NewState < JobStatus AndAlso historyList.Last.LastMessage = Message AndAlso JobStatus <> "500 - Failed" AndAlso JobStatus <> "990 - Aborted") Then
				' If the message did not change and we moved forward, and it is not a crash or abort, to not spam history
				Message = ""
			End If
		End If

		Dim historyEntry = New TokenSaleHistoryEntry With {
			.Timestamp = Now,
			.NewState = JobStatus,
			.LastMessage = Message,
			.JobID = JobID
		}
		historyList.Add(historyEntry)
		' If serialization fails, History keeps its previous value.
		Try
			Using textWriter As New System.IO.StringWriter()
				mHistorySerializer.Serialize(textWriter, historyList)
				History = textWriter.ToString()
			End Using
		Catch ex As Exception
		End Try
	End Sub
	Public Function CanRestart() As Boolean
		' Only the failed and aborted states can be restarted. A completed job stays final.
		If (JobStatus = "500 - Failed" OrElse JobStatus = "990 - Aborted") Then Return True
		Return False
	End Function
	Public Function Restart() As Boolean
		If (Not CanRestart()) Then
			Return False
		End If

		' Status, message, job ID and verification are cleared, so a restarted job must be
		' verified again.
		JobStatus = "100 - Precheck"
		Message = Nothing
		JobID = Nothing
		Verified = Nothing
		VerifiedBy = Nothing
		If JobDetails IsNot Nothing AndAlso JobDetails.Payloads IsNot Nothing Then
			For Each payload In JobDetails.Payloads
				payload.JobID = Nothing
				payload.SignatureBlob = Nothing
				payload.UnsignedBlob = Nothing
				' Each payload gets a fresh GUID as its idempotency key, so a retry carries a
				' different key than the earlier attempt.
				payload.IdempotencyId = Guid.NewGuid.ToString
			Next
		End If
		Save(CType(Nothing, clDataBlock))
		Return True
	End Function
	Public Function CanAbort() As Boolean
		' This is a string comparison. "100 - Precheck" and "110 - Waiting for Approval" can be
		' aborted. "130 - Waiting for Broadcast", "500 - Failed", "900 - Completed" and "990 -
		' Aborted" cannot.
		If (JobStatus >= "130 - Waiting for Broadcast") Then
			Return False
		End If
		Return True
	End Function
	Public Function Abort() As Boolean
		If (Not CanAbort()) Then
			Return False
		End If
		JobStatus = "990 - Aborted"
		Message = "Aborted by user."
		' The abort is saved at once, and that save appends a history entry.
		Save(CType(Nothing, clDataBlock))
		Return True
	End Function
End Class

''' <summary>
''' One record in the History XML: the status reached, its message and job ID, and when it was
''' logged.
''' </summary>
Public Class TokenSaleHistoryEntry
	Public Property Timestamp As DateTime
	Public Property NewState As String
	Public Property LastMessage As String
	Public Property JobID As String
End Class

Public Class TokenSaleSpoolDetails
	Public Property Provider As String
	Public Property WalletAddress As String
	Public Property ChainName As String
	Public Property ContractAddress As String
	''' <summary>
	''' Because these defaults are true, XML that lacks either element deserializes with
	''' verification or signature required.
	''' </summary>
	Public Property RequiresVerification As Boolean = True
	Public Property RequiresSignature As Boolean = True
	Public Property OrderData As String
	Public Property Action As enTokenSaleActionType
	Public Property Payloads As New List(Of clTokenSaleAction)
	Public Function ToXml() As String
		Dim serializer As New Xml.Serialization.XmlSerializer(GetType(TokenSaleSpoolDetails))
		Using textWriter As New System.IO.StringWriter()
			serializer.Serialize(textWriter, Me)
			Return textWriter.ToString()
		End Using
	End Function
	Public Shared Function FromXml(xml As String) As TokenSaleSpoolDetails
		Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(TokenSaleSpoolDetails))
		Using textReader As New System.IO.StringReader(xml)
			Dim result = CType(serializer.Deserialize(textReader), TokenSaleSpoolDetails)
			Return result
		End Using
	End Function
End Class
