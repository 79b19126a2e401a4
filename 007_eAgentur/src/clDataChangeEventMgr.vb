' Connects the application to one compiled internal script module and runs table-level change
' handlers. Init gets the script, binds a module instance to this manager and calls its Register,
' which is expected to call RegisterMessage or RegisterMessage2. Those calls file each handler by
' table ID, flag mask and sequence number in m_MsgAbo. Notify walks the tables of a session, picks
' handlers whose mask fits the requested flags, and runs them in sequence order until one sets
' Cancel. eAgenturEvent separately forwards named application actions to the same script, with
' arguments passed positionally in oParams.
Imports System.Runtime.CompilerServices
Imports eAgentur.DMS
Imports eAgentur.clSyncSystem
Imports Microsoft.IdentityModel.Tokens
Imports mimevel.common.Exceptions

Public Class clDataChangeEventMgr

	''' <summary>
	''' Stays Nothing when GetScript throws in Init; eAgenturEvent then does nothing, and
	''' clMessageScript handlers created by RegisterMessage hold this Nothing value.
	''' </summary>
	Private m_ScriptEngine As mdScriptEngine.clScript
	''' <summary>
	''' Keyed by table ID, then by the flag mask exactly as registered (a key may combine several
	''' flags), then by sequence number. SortedList keeps handlers of one mask in ascending sequence
	''' order.
	''' </summary>
	Private m_MsgAbo As Dictionary(Of String, Dictionary(Of enChangeEventMessageType, SortedList(Of Integer, clMessage)))

	Public Sub New()
		m_MsgAbo = New Dictionary(Of String, Dictionary(Of enChangeEventMessageType, SortedList(Of Integer, clMessage)))
	End Sub

	Public Sub Init(ByVal oDataBlock As clDataBlock)

		' Code sicherstellen
		Try
			' A failure here is recorded and shown, but Init goes on; the next block then sees
			' m_ScriptEngine as Nothing and logs the compile failure.
			m_ScriptEngine = mdGlobals.ScriptManager.GetScript(oDataBlock, New clRowIdentifier("InternalCode", xtbl.PM.Table), Nothing)
		Catch ex As System.Exception
			Dim msg As String
			msg = _T("Das Modul Internalcode konnte nicht initialisiert werden.", Nothing)
			StartUpInfo.AddStartUpError("InitDataChangeEventManager", msg)
			mdTools.ShowError(ex, msg, True)
		End Try

		' Methoden des Events hinzufügen
		Try
			If Not m_ScriptEngine Is Nothing Then
				' Manager must be set before Register so the script can call RegisterMessage on
				' this instance during registration.
				Dim oModule As mdBaseScripts.BaseInternalCode = m_ScriptEngine.GetInstance("")
				oModule.vb = New clVBA(oDataBlock, "clDataChangeEventMgr:Init")
				oModule.Manager = Me
				oModule.Register()
			Else
				Dim msg As String
				msg = "Init failed because m_ScriptEngine is nothing (script could not be compiled)"
				StartUpInfo.AddStartUpError("InitDataChangeEventManager", msg)
				StartUpInfo.AddStartUpError("InitDataChangeEventManager", _T("Das Modul Internalcode konnte nicht initialisiert werden.", Nothing))
				LogError(NameOf(clDataChangeEventMgr), msg, Nothing)
			End If
		Catch ex As System.Exception
			mdTools.ShowError(ex, Nothing, True)
		End Try

	End Sub

	Public Sub eAgenturEvent(ByVal DataBlock As clDataBlock, ByVal lAction As enAction, ByVal ParamArray oParams() As Object)
		If m_ScriptEngine IsNot Nothing Then
			' Each action asks the script for an instance and binds it to the DataBlock of this
			' call, so handlers work on the caller's data.
			Dim oModule As mdBaseScripts.BaseInternalCode = m_ScriptEngine.GetInstance("")
			oModule.vb = New clVBA(DataBlock, "clDataChangeEventMgr:Init")
			oModule.Manager = Me

			Select Case lAction
				Case enAction.enBeforePreCalculation
					oModule.BeforePreCalculation()
				Case enAction.enBeforeProvCalculation
					oModule.BeforeProvCalculation()
				Case enAction.enAfterProvCalculation
					oModule.AfterProvCalculation()
				Case enAction.enCommandlineScript
					oModule.CommandLineScript()
				Case enAction.enStapelBuchungAfterExportFile
					' oParams is positional per action: a call with fewer items or other types
					' fails here with an index or cast exception, which this method does not
					' catch.
					oModule.StapelBuchungAfterExportFile(oParams(0).ToString, CType(oParams(1), mdBaseScripts.StapelBuchungAfterExportFileEventArgs))
				Case enAction.enBeforeSync
					oModule.BeforeSync(CType(oParams(0), clSyncSystem.SyncTask))
				Case enAction.enAfterSync
					oModule.AfterSync(CType(oParams(0), clSyncSystem.SyncTask), CType(oParams(1), clSyncSystem.clImportStats))
				Case enAction.enScanmanagerBarcodeScanned
					oModule.ScanmanagerBarcodeScanned(CType(oParams(0), clDMSTools.clScanQueue.clScanJob), CType(oParams(1), clBarCodeReader.clBarCodeResult()))
				Case enAction.enScanmanagerBarcodeFound
					oModule.ScanmanagerBarcodeFound(CType(oParams(0), clDMSTools.clScanQueue.clScanJob), CType(oParams(1), clBarCodeReader.clBarCodeResult))
				Case enAction.enRecordSelected
					oModule.RecordSelected(CType(oParams(0), clRowIdentifier))
				Case enAction.enStyleElement
					' A Static local in an instance method lives as long as this manager. The
					' first enStyleElement call probes the script with Nothing and caches the
					' answer; if it is False, every later call skips styling without calling the
					' script.
					Static styleElementActive As Boolean? = Nothing
					If Not styleElementActive.HasValue Then
						styleElementActive = mdTypes.MakeBool(oModule.StyleElement(Nothing))
					End If
					If styleElementActive.Value Then
						oModule.StyleElement(oParams(0))
					End If
				Case enAction.enReportGenerated
					oModule.ReportGenerated(CType(oParams(0), clPrintJob), DirectCast(oParams(1), mdReport.enExportFormat), DirectCast(oParams(2), String))
				Case enAction.enProcessRemoteInvokedCommand
					oModule.ProcessRemoteInvokedCommand(DirectCast(oParams(0), String), CType(oParams(1), mdBaseScripts.clRemoteCommandInvokedEventArgs))
				Case enAction.enGetWunschversandRoute
					oModule.GetWunschversandRoute(CType(oParams(0), clPrintJob), CType(oParams(1), mdBaseScripts.clGetWunschversandArgs))
				Case enAction.enOpenArchiveDocument
					' The runtime type of the first parameter selects the overload, so callers may
					' pass either an archive record or a file.
					If TypeOf oParams(0) Is clArchive Then
						oModule.OpenArchiveDocument(CType(oParams(0), clArchive), CType(oParams(1), mdBaseScripts.clOpenArchiveDocumentEventArgs))
					Else
						oModule.OpenArchiveDocument(CType(oParams(0), clFile), CType(oParams(1), mdBaseScripts.clOpenArchiveDocumentEventArgs))
					End If
				Case enAction.enMainFormLoaded
					oModule.OnMainFormLoaded(CType(oParams(0), IMainForm), EventArgs.Empty)
				Case enAction.enBeforeTransferOrFinalizeContract
					oModule.BeforeTransferOrFinalizeContract(CType(oParams(0), mdBaseScripts.clBeforeTransferOrFinalizeContractArgs))
				Case enAction.enAfterTransferOrFinalizeContract
					oModule.AfterTransferOrFinalizeContract(CType(oParams(0), mdBaseScripts.clAfterTransferOrFinalizeContractArgs))
				Case enAction.enBeforeRevokeTransferContract
					oModule.BeforeRevokeTransferContract(CType(oParams(0), mdBaseScripts.clBeforeRevokeTransferContractArgs))
				Case enAction.enAfterRevokeTransferContract
					oModule.AfterRevokeTransferContract(CType(oParams(0), mdBaseScripts.clAfterRevokeTransferContractArgs))
				Case enAction.enCustomTransferHint
					oModule.CreateCustomTransferHints(CType(oParams(0), mdBaseScripts.clCustomTransferHintArgs))
				Case enAction.enBeforeNotify
					oModule.BeforeNotify(CType(oParams(0), mdBaseScripts.clNotificationEventArgs))
				Case enAction.enBeforeNotifyUser
					oModule.BeforeNotifyUser(CType(oParams(0), mdBaseScripts.clNotificationEventArgs))
				Case enAction.enAfterNotificationText
					oModule.AfterNotificationText(CType(oParams(0), mdBaseScripts.clNotificationEventArgs))
				Case enAction.enNotifyTable
					oModule.NotifyTable(CType(oParams(0), mdBaseScripts.clNotificationEventArgs))
				Case enAction.enExchangeRateManagerGetRate
					oModule.GetExchangeRate(CType(oParams(0), mdBaseScripts.clExchangeRateArgs))
				Case enAction.enNewsletterHasOptIn
					oModule.HasNewsletterOptIn(CType(oParams(0), mdBaseScripts.clNewsletterHasOptInArgs))
				Case enAction.enCompareDefinition
					oModule.ManipulateCompareDefinition(CType(oParams(0), List(Of clDuplicate.CompareDefinition)))
				Case enAction.enManipulateSearchIndexContent
					oModule.ManipulateSearchIndexContent(CType(oParams(0), mdBaseScripts.clManipulateSearchIndexContent))
				Case enAction.enBeforeReportingValueRecalculation
					oModule.BeforeReportingValueRecalculation()
				Case enAction.enManipulateForeignInboxElementCreation
					oModule.ManipulateForeignInboxElementCreation(CType(oParams(0), mdBaseScripts.clManipulateForeignInboxItemEventArgs))
				Case enAction.enGetLedgerAccountsFromBKAFileName
					oModule.GetLedgerAccountsFromBKAFileName(CType(oParams(0), mdBaseScripts.clGetLedgerAccountsFromBKAFileNameEventArgs))
				Case enAction.enParseRegisterNumberForTransparencyRegisterService
					oModule.ParseRegisterNumberForTransparencyRegisterService(CType(oParams(0), mdBaseScripts.clParseRegisterNumberForTransparencyRegisterServiceArgs))
				Case enAction.enParseRegisterCourtForTransparencyRegisterService
					oModule.ParseRegisterCourtForTransparencyRegisterService(CType(oParams(0), mdBaseScripts.clParseRegisterCourtForTransparencyRegisterServiceArgs))
				Case enAction.enManipulatePaymentDueDate
					oModule.ManipulatePaymentDueDate(CType(oParams(0), mdBaseScripts.clManipulatePaymentDueDateArgs))
				Case enAction.enUpdateArchiveMetaData
					oModule.UpdateArchiveMetaData(CType(oParams(0), clDataChangeEvent_ArchiveMetaData.clArchiveMetaDataBaseData))
				Case Else
					' Any enAction value without a case here, including values outside the enum,
					' ends in YetToImplement.
					mdTools.YetToImplement()
			End Select
		End If
	End Sub

	Public Sub RegisterMessage(ByVal strTableID As String, lType As enChangeEventMessageType, strFunctionName As String)

		' Uses the script held at this moment, so names registered before Init gets a script will
		' refer to no script.
		RegisterMessage2(strTableID, lType, New clMessageScript(m_ScriptEngine, strFunctionName))

	End Sub

	''' <summary>
	''' Leaving lSequence at -1 takes the next automatic number. A given value that is already taken
	''' moves up to the next free number, so a registration is never rejected for a duplicate
	''' sequence.
	''' </summary>
	Public Sub RegisterMessage2(ByVal strTableID As String, lType As enChangeEventMessageType, oMessage As clMessage, Optional ByVal lSequence As Integer = -1)

		' Counter shared by all automatic registrations of this manager across every table and
		' type, so automatic numbers keep rising in call order.
		Static GlobalOrder As Integer

		Try

			' Systemauftrag geben, wenn keiner mitgegeben wurde
			If lSequence = -1 Then
				lSequence = mdTools.Inc(GlobalOrder, 1)
			End If

			Dim m_AboT As Dictionary(Of enChangeEventMessageType, SortedList(Of System.Int32, clMessage)) ' zweites Dictionary: Typen und Aufträge
			If m_MsgAbo.ContainsKey(strTableID) Then
				m_AboT = m_MsgAbo(strTableID)
			Else
				m_AboT = New Dictionary(Of enChangeEventMessageType, SortedList(Of Integer, clMessage))
				m_MsgAbo.Add(strTableID, m_AboT)
			End If

			If Not m_AboT.ContainsKey(lType) Then
				' wenn Liste noch nicht angelegt, tue dies:
				m_AboT(lType) = New SortedList(Of Integer, clMessage)
			End If

			' Collision bump: with 30 and 31 taken, a handler asking for 30 is stored under 32 and
			' runs after both.
			While m_AboT(lType).ContainsKey(lSequence)
				mdTools.Inc(lSequence, 1)
			End While

			m_AboT(lType).Add(lSequence, oMessage)

		Catch ex As System.Exception
			' Errors are shown and swallowed, so a failed registration leaves the manager without
			' that handler.
			mdTools.ShowError(ex, Nothing, True)
		End Try
	End Sub

	''' <summary>
	''' Returned by Notify; OK turns False only when a handler sets Cancel, and Results keeps the
	''' non-null handler returns in run order.
	''' </summary>
	Public Structure NotifyResult
		Public OK As Boolean
		Public Results() As Object

		''' <summary>
		''' Adds a result to the list of results but omits Null results
		''' </summary>
		''' <param name="oResult"></param>
		''' <remarks></remarks>
		Public Sub AddResult(oResult As Object)
			If Not oResult Is Nothing Then
				If Results Is Nothing Then
					Results = New Object() {oResult}
				Else
					' Grows the array by one: with length 2, ReDim to upper bound 2 gives length
					' 3, and the new result goes to index 2.
					ReDim Preserve Results(Results.Length)
					Results(Results.GetUpperBound(0)) = oResult
				End If
			End If
		End Sub

		''' <summary>
		''' Gibt zurück ob Rückgabewerte gesetzt wurden:
		''' </summary>
		''' <returns></returns>
		''' <remarks>Der Wert OK kann auch False sein und dennoch Results enthalten</remarks>
		Public Function HasResults() As Boolean
			If Results Is Nothing Then
				Return False
			Else
				Return Results.Length > 0
			End If
		End Function
	End Structure

	Public Class clSession
		Public Property SaveSession As clDataBlock.clSaveSession

		Public SQL As clSQLQuery
		Public DiffRow As clRowData
		Public RowNew As clRowData
		Public RowOld As clRowData

		Public User As String

		Public WVID As String

		Public ObjectId As clRowIdentifier

		''' <summary>
		''' Tables from the SQL query win; without a query, the table of the first row object that
		''' is set is used.
		''' </summary>
		Public Function GetTables() As String()
			If SQL IsNot Nothing Then
				Return SQL.Tables
			Else
				Return {Coalesce(RowNew, RowOld, DiffRow).TableID}
			End If
		End Function
	End Class

	Public Function Notify(oDataBlock As clDataBlock, lType As enChangeEventMessageType, oSession As clSession) As NotifyResult
		Dim result As New NotifyResult
		result.OK = True
		' Order is table by table, then mask by mask as the dictionary yields them, then by
		' sequence inside one mask. Sequence numbers therefore order handlers only within one
		' table and mask.
		For Each strTable As String In oSession.GetTables
			If m_MsgAbo.ContainsKey(strTable) Then

				For Each item As KeyValuePair(Of enChangeEventMessageType, SortedList(Of Integer, clMessage)) In m_MsgAbo(strTable)
					Dim messageType As enChangeEventMessageType = lType
					' Flags, welche die Abläufe bei DataObjectCore und DataObjectSync unterscheiden, entfernen, wenn nicht eingefordert (konsistent zu clMessage.AllFlags)
					If (item.Key And enChangeEventMessageType.Synchronizing) = 0 Then
						messageType = clMessage.CoreFlags(lType)
					End If

					' Every bit of the requested type must be in the key, so a broad key such as
					' AllFlags matches many requests.
					If (item.Key And messageType) = messageType Then
						' Nachricht auslösen
						For Each msg As clMessage In item.Value.Values
							' Cancel is cleared before each run so a flag left from an earlier
							' Notify cannot stop this one.
							msg.Cancel = False
							Dim r As Object
							Try
								r = msg.Run(oDataBlock, lType, oSession)
							Catch nginf As NoCaseSelectedException
								' Passed on unchanged so callers can handle it themselves instead
								' of receiving it wrapped.
								Throw
							Catch ex As System.Exception
								' Handlers invoked by reflection report their real error as
								' InnerException; unwrapping it gives the log and the message the
								' useful text.
								If TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then
									ex = ex.InnerException
								End If
								LogException(String.Format("clDataChangeEventMgr Run Error for table {0} message type {1}: {2}", strTable, item.Key, ex.Message), ex)
								' Any other handler failure aborts the remaining handlers and
								' surfaces as a MimevelException that names the handler.
								Throw New MimevelException(_TF("Fehler in Notify bei Funktion {0}: {1}", msg.ToString, ex.Message), ex)
							End Try
							result.AddResult(r)
							' Cancel ends Notify at once: later handlers, masks and tables are
							' skipped, and results gathered so far, including this handler's, are
							' returned with OK False.
							If msg.Cancel Then result.OK = False : Return result
						Next
					End If
				Next

			End If
		Next

		Return result
	End Function

	''' <summary>
	''' Überprüft ob ein Event registriert ist: Dies ist bei großen Datenmengen schneller als eine Notification auszulösen
	''' </summary>
	''' <param name="strTableID"></param>
	''' <param name="lType"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function IsEventRegistered(ByVal strTableID As String, lType As enChangeEventMessageType) As Boolean
		' Uses the same mask rule as Notify, so a True here means Notify with this table and type
		' would run at least one handler list.
		If m_MsgAbo.ContainsKey(strTableID) Then

			For Each item As KeyValuePair(Of enChangeEventMessageType, SortedList(Of Integer, clMessage)) In m_MsgAbo(strTableID)
				Dim messageType As enChangeEventMessageType = lType
				' Flags, welche die Abläufe bei DataObjectCore und DataObjectSync unterscheiden, entfernen, wenn nicht eingefordert (konsistent zu clMessage.AllFlags)
				If (item.Key And enChangeEventMessageType.Synchronizing) = 0 Then
					messageType = clMessage.CoreFlags(lType)
				End If

				If (item.Key And messageType) = messageType Then
					' Wir haben eine Funktion gefunden, damit sind wir eventgetrieben
					Return True
				End If

			Next

		End If

		Return False
	End Function

	''' <summary>
	''' Same test, but True only when a matching list also holds a handler of type T.
	''' </summary>
	Public Function IsEventRegistered(Of T)(ByVal strTableID As String, lType As enChangeEventMessageType) As Boolean
		If m_MsgAbo.ContainsKey(strTableID) Then

			For Each item As KeyValuePair(Of enChangeEventMessageType, SortedList(Of Integer, clMessage)) In m_MsgAbo(strTableID)
				Dim messageType As enChangeEventMessageType = lType
				' Flags, welche die Abläufe bei DataObjectCore und DataObjectSync unterscheiden, entfernen, wenn nicht eingefordert (konsistent zu clMessage.AllFlags)
				If (item.Key And enChangeEventMessageType.Synchronizing) = 0 Then
					messageType = clMessage.CoreFlags(lType)
				End If

				If (item.Key And messageType) = messageType Then
					' Wir haben die richtige Klasse gefunden?
					' Wir haben eine Funktion gefunden, damit sind wir eventgetrieben
					For Each c In item.Value
						If TypeOf c.Value Is T Then
							Return True
						End If
					Next
				End If

			Next

		End If

		Return False
	End Function

	''' <summary>
	''' Searches every table and mask regardless of message type and returns the first handler of
	''' type T found, or Nothing when none is registered.
	''' </summary>
	Friend Function GetDataChangeEvent(Of T)() As Object
		For Each Pair In m_MsgAbo
			For Each TypeLists In Pair.Value
				For Each Msg In TypeLists.Value
					If TypeOf Msg.Value Is T Then
						Return Msg.Value
					End If

				Next
			Next
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Subclasses override either Run overload: the session overload unpacks the session into the
	''' detailed one, whose default returns Nothing and so adds no result.
	''' </summary>
	Public MustInherit Class clMessage
		Public Cancel As Boolean

		Public Overridable Function Run(ByVal DataBlock As clDataBlock, ByVal lType As enChangeEventMessageType, ByVal oSession As clSession) As Object
			Return Run(DataBlock, lType, oSession.SQL, oSession.DiffRow, oSession.RowNew, oSession.RowOld, oSession.User)
		End Function

		Public Overridable Function Run(ByVal DataBlock As clDataBlock, ByVal lType As enChangeEventMessageType, ByVal oSQL As clSQLQuery, ByVal oDiffRow As clRowData, ByVal oRowNew As clRowData, ByVal oRowOld As clRowData, ByVal strUser As String) As Object
			Return Nothing
		End Function

		''' <summary>
		''' CoreFlags is 63, which keeps Before, After, Update, AddNew, Delete and ChangeID and
		''' drops every higher bit.
		''' </summary>
		Public Shared Function CoreFlags(ByVal lType As enChangeEventMessageType) As enChangeEventMessageType
			Return lType And enChangeEventMessageType.CoreFlags
		End Function

		''' <summary>
		''' True only when all bits of what are present in lType.
		''' </summary>
		Public Shared Function IsMessage(ByVal lType As enChangeEventMessageType, ByVal what As enChangeEventMessageType) As Boolean
			Return (lType And what) = what
		End Function

		''' <summary>
		''' Example: lType Before|Update = 5 and operation Update give 5 And 5 = 5, so IsBefore is
		''' True; IsAfter gives 6 And 5 = 4, False.
		''' </summary>
		Public Shared Function IsBefore(ByVal lType As enChangeEventMessageType, ByVal operation As enChangeEventMessageType) As Boolean
			Return IsMessage(lType, operation Or enChangeEventMessageType.Before)
		End Function

		Public Shared Function IsAfter(ByVal lType As enChangeEventMessageType, ByVal operation As enChangeEventMessageType) As Boolean
			Return IsMessage(lType, operation Or enChangeEventMessageType.After)
		End Function

		Public Shared Function IsSynchronizing(ByVal lType As enChangeEventMessageType, ByVal operation As enChangeEventMessageType) As Boolean
			Return (lType And enChangeEventMessageType.Synchronizing) > 0
		End Function
	End Class

	Public Class clMessageScript
		Inherits clMessage

		Private moScript As mdScriptEngine.clScript
		Private mstrFunction As String

		Public Sub New(ByVal oScript As mdScriptEngine.clScript, ByVal strFunction As String)
			moScript = oScript
			mstrFunction = strFunction
		End Sub

		''' <summary>
		''' Only the SQL query reaches the script function; the rows and user are not passed, and
		''' Nothing is returned, so these handlers add no Notify result.
		''' </summary>
		Public Overrides Function Run(ByVal DataBlock As clDataBlock, ByVal lType As enChangeEventMessageType, ByVal oSQL As clSQLQuery, ByVal oDiffRow As clRowData, ByVal oRowNew As clRowData, ByVal oRowOld As clRowData, ByVal strUser As String) As Object
			ExecuteCode(DataBlock, mstrFunction, oSQL)
			Return Nothing
		End Function

		Private Sub ExecuteCode(ByVal DataBlock As clDataBlock, ByVal strFunction As String, ByVal vParam As Object)
			Try
				Dim oModule As mdBaseScripts.BaseInternalCode = moScript.GetInstance("")
				oModule.vb = New clVBA(DataBlock, "clMessageScript")
				' The module receives the global manager, not the instance that created this
				' message.
				oModule.Manager = mdGlobals.DataChangeEventMgr
				oModule.RunMethod(DataBlock, strFunction, New Object() {vParam})
			Catch ex As mdScriptEngine.clScriptException
				mdTools.ShowError(ex, Nothing, True)
			End Try
		End Sub
	End Class

	''' <summary>
	''' Values used by eAgenturEvent to choose the script method; each case there fixes the count
	''' and types of oParams.
	''' </summary>
	Public Enum enAction As Integer
		enBeforePreCalculation = 0
		enBeforeProvCalculation = 1
		enAfterProvCalculation = 2
		enCommandlineScript = 3
		enStapelBuchungAfterExportFile = 4
		enBeforeSync = 5
		enAfterSync = 6
		enScanmanagerBarcodeScanned = 7
		enScanmanagerBarcodeFound = 8
		enRecordSelected = 9
		enStyleElement = 10
		enReportGenerated = 11
		enProcessRemoteInvokedCommand = 12
		enGetWunschversandRoute = 13
		enMainFormLoaded = 14
		enOpenArchiveDocument = 15
		enBeforeTransferOrFinalizeContract = 16
		enAfterTransferOrFinalizeContract = 17
		enBeforeRevokeTransferContract = 18
		enAfterRevokeTransferContract = 19
		enBeforeNotify = 20
		enBeforeNotifyUser = 21
		enAfterNotificationText = 22
		enNotifyTable = 23
		enExchangeRateManagerGetRate = 24
		enNewsletterHasOptIn = 25
		enCompareDefinition = 26
		enCustomTransferHint = 27
		enManipulateSearchIndexContent = 28
		enBeforeReportingValueRecalculation = 29
		enManipulateForeignInboxElementCreation = 30
		enGetLedgerAccountsFromBKAFileName = 31
		enParseRegisterNumberForTransparencyRegisterService = 32
		enParseRegisterCourtForTransparencyRegisterService = 33
		enManipulatePaymentDueDate = 34
		enUpdateArchiveMetaData = 35
	End Enum

	''' <summary>
	''' Reihenfolge der Handler einer Tabelle und eines Nachrichtentyps (lSequence von RegisterMessage2):
	''' kleinere Werte laufen zuerst. Die Werte folgen der Reihenfolge der Anmeldung in mdGlobals, in
	''' Zehnerschritten, damit die automatisch vergebenen Nummern dazwischen Platz finden.
	''' </summary>
	Public Enum enChangeEventHandlerPriority As Integer
		Compliance = 10
		ComplianceFrontdesk = 20
		AddressUpdate = 30
		BTRGOBS = 40
		BTRGOBSUnits = 50
		FondsTransaction = 60
		MLM = 70
		GenesisWorld = 80
		Datasanity = 90
		TransferAddress = 100
		DatasanityAddressFields = 110
		DatasanityAddressIDRules = 120
		ArchiveFiles = 130
		Events = 140
		ConfigFields = 150
		CaseGrid = 160
		Link = 170
		Newsletter = 180
		ChangeReport = 190
		Settings = 200
		Payment = 210
		SalesQuota = 220
		PropertyValue = 230
		CheckOwner = 240
		DelayedAdd = 250
		ProcessRules = 260
		Rights = 270
		Notification = 280
		ChangeMinder = 290
		ConfigHash = 300
		Logger = 310
		AutomaticToDo = 320
	End Enum

	''' <summary>
	''' Bit flags combined with Or for registration and Notify requests. CoreFlags 63 covers the six
	''' lowest bits; AllFlags 65535 covers all sixteen low bits.
	''' </summary>
	Public Enum enChangeEventMessageType As Integer
		Before = 1
		After = 2
		Update = 4
		AddNew = 8
		Delete = 16
		ChangeID = 32
		MergeConflict = 64
		MergeConflictAutoResolve = 128
		Report = 256
		Synchronizing = 512
		ChangeIDReferenceUpdate = 1024
		Viewed = 2048
		Anonymise = 4096
		ApplyConfig = 8192
		ChangedArchiveStorage = 16384
		CoreFlags = 63
		AllFlags = 65535
		NoFlags = 0
	End Enum

End Class
