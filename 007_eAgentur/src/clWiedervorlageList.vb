' Keeps a bindable list of clWiedervorlage entries that Requery reloads from the database. The SQL
' comes from the shared GetQuery, built from the filter flags, the per-table filters collected by
' AddFilterAndTable and the MaxRecords limit. Requery runs at most once at a time behind a monitor
' lock and does nothing while an edit form is open. BeginAsynchronousRequery folds repeated
' requests onto one worker thread, which calls Requery while the shared mbRequeryRequired flag is
' set. A Windows Forms timer marks entries as locked after each load, and the DialogClose handler
' of the single open edit form clears WiedervorlageForm, releases the lock action and usually
' starts another asynchronous requery.
Imports Microsoft.Data.SqlClient
Imports System.Data.Common
Imports System.Threading
Imports System.Windows.Forms.Control
Imports eAgentur.clProcess

Partial Public Class clWiedervorlageList
	Inherits clBindingListView(Of clWiedervorlage)
	Implements IDisposable

#Region "Globale Variablen"
	''' <summary>
	''' The values are powers of two so they can be combined. GetQuery tests enShowAll, enShowOpen,
	''' enShowDone and enShowDue in that order and applies only the first one set, so enShowOpen Or
	''' enShowDue gives just the open condition. enShowForEveryUser removes the user condition.
	''' </summary>
	<Flags>
	Public Enum enWVFilter
		enShowAll = 1
		enShowDone = 2 'Nur Erledigte anzeigen
		enShowOpen = 4 'Nur Offene anzeigen
		enShowDue = 8 'Nur Fällige anzeigen
		enShowForEveryUser = 16 'Keine Benutzerverknüpfung
		enShowJustMe = 32 'Meine Wiedervorlagen Anzeigen
	End Enum

	''' <summary>
	''' By default only due entries are shown. Because enShowForEveryUser is not set, the user
	''' condition on field 78804 applies.
	''' </summary>
	Private mnFilterParameters As enWVFilter = enWVFilter.enShowDue Or enWVFilter.enShowJustMe
	''' <summary>
	''' Used to build the query, to construct each entry and to reach the data engine for cache and
	''' lock checks. Requery reads through a pooled data block instead.
	''' </summary>
	Public Datablock As clDataBlock
	''' <summary>
	''' Maps a table ID to its static filter. Nothing means the whole table. GetQuery turns each
	''' pair into one OR branch on the target table.
	''' </summary>
	Public colTablesAndFilter As New Dictionary(Of String, String)
	''' <summary>
	''' Passed to GetQuery as lMaxRecords. Any value above zero adds TOP n to the outer SELECT, so
	''' 100 caps the list at 100 rows after all filters.
	''' </summary>
	Public MaxRecords As Integer = 100

	''' <summary>
	''' Always taken with Monitor.TryEnter, so a caller on another thread that finds it held returns
	''' at once instead of waiting. Monitor locks are reentrant for the thread that already holds
	''' them.
	''' </summary>
	Private moRequeryReentrancyLock As New Object
	''' <summary>
	''' Set by BeginAsynchronousRequery and cleared by the worker just before each Requery, so a
	''' request that arrives during a run makes the worker loop once more.
	''' </summary>
	Private mbRequeryRequired As Boolean = False
	''' <summary>
	''' Remembers whether any queued request asked to reselect the main form record. The worker
	''' passes the flag to Requery and resets it after each pass.
	''' </summary>
	Private mbRequeryMainFormRecord As Boolean = False
	''' <summary>
	''' The running worker thread, or Nothing when none is running. The worker sets it back to
	''' Nothing itself.
	''' </summary>
	Private moRequeryThread As Thread = Nothing
	''' <summary>
	''' Raised only for the duration of a CloseUi call without requery, so that the DialogClose
	''' handler skips its asynchronous reload.
	''' </summary>
	Private mbDisableRequeryOnFormClose As Boolean = False

	''' <summary>
	''' While this is not Nothing, Requery returns without work and the CurrentRecord setter raises
	''' no event.
	''' </summary>
	Public WithEvents WiedervorlageForm As IWiedervorlage
	Public Event CurrentRecordChanged()
	Public Event ActionDialogNeeded(sender As Control, oProcess As clProcess, oProcessState As clProcessState, oLock As clSessionInfo.clLockAction)
	Public Event ActionDialogClosed()
	Public Event RequeryFinished()

	''' <summary>
	''' Assigning a value runs a synchronous Requery on the calling thread.
	''' </summary>
	Public Property FilterParameters As enWVFilter
		Get
			Return mnFilterParameters
		End Get
		Set(value As enWVFilter)
			mnFilterParameters = value
			Requery(False)
		End Set
	End Property

	Private moCurrentRecord As clRowIdentifier
	''' <summary>
	''' The setter raises CurrentRecordChanged only when no edit form is open.
	''' BeginAsynchronousRequery writes moCurrentRecord directly and raises no event.
	''' </summary>
	Public Property CurrentRecord As clRowIdentifier
		Get
			Return moCurrentRecord
		End Get
		Set(value As clRowIdentifier)
			moCurrentRecord = value
			If WiedervorlageForm Is Nothing Then RaiseEvent CurrentRecordChanged()
		End Set
	End Property
#End Region

#Region "Filter und Suchfunktion"
	''' <summary>
	''' The timer gets its 5000 ms interval here but stays disabled until the first Requery enables
	''' it.
	''' </summary>
	Sub New(oDataBlock As clDataBlock)
		MyBase.New
		Datablock = oDataBlock
		moTimer.Interval = 5000
	End Sub

	''' <summary>
	''' Merges the static filter of a tab level into colTablesAndFilter. Example for table "10":
	''' adding "A=1" stores "A=1"; adding "B=2" gives "(A=1)|(B=2)"; adding "C=3" then gives
	''' "(A=1)|(B=2)|(C=3)". Adding an empty filter sets the entry to Nothing, which opens the whole
	''' table.
	''' </summary>
	Public Sub AddFilterAndTable(oTabLevel As ucDataExplorer.TabLevel)
		' Tab levels without a table contribute nothing.
		If oTabLevel.Table Is Nothing Then Exit Sub
		If Not colTablesAndFilter.ContainsKey(oTabLevel.Table) Then
			colTablesAndFilter.Add(oTabLevel.Table, oTabLevel.StaticFilter)
		ElseIf Not mdTypes.MakeText(colTablesAndFilter(oTabLevel.Table)).Equals(mdTypes.MakeText(oTabLevel.StaticFilter)) AndAlso Not mdTools.IsEmpty(colTablesAndFilter(oTabLevel.Table)) Then
			Dim strFilter As String = oTabLevel.StaticFilter
			If mdTools.IsEmpty(strFilter) Then
				' An unfiltered tab level widens the table to all its rows, replacing every block
				' collected so far.
				colTablesAndFilter(oTabLevel.Table) = Nothing
			Else
				' Each block is wrapped in parentheses so that its own operators stay grouped when
				' it is joined with "|".
				If Not strFilter.StartsWith("("c) OrElse Not strFilter.EndsWith(")"c) Then strFilter = "(" & strFilter & ")"
				'Der vorhandene Filter besteht bereits aus mehreren Blöcken
				If colTablesAndFilter(oTabLevel.Table).StartsWith("("c) AndAlso colTablesAndFilter(oTabLevel.Table).EndsWith(")"c) Then
					' The stored filter is already a parenthesized block, so the new block is only
					' appended.
					colTablesAndFilter(oTabLevel.Table) &= "|" & strFilter
				Else
					' A single unwrapped filter is wrapped first, so both sides have the same
					' "(...)|(...)" form.
					colTablesAndFilter(oTabLevel.Table) = "(" & colTablesAndFilter(oTabLevel.Table) & ")|" & strFilter
				End If
			End If
		End If

	End Sub

#Region "Ermitteln der anzuzeigenden Wiedervorlagen"
	''' <summary>
	''' Lets friend code hold the requery lock. A True result must be followed by ReleaseLock. While
	''' the lock is held, Requery and BeginAsynchronousRequery called from other threads return
	''' without work.
	''' </summary>
	Friend Function [Lock]() As Boolean
		Return Monitor.TryEnter(moRequeryReentrancyLock)
	End Function
	Friend Sub ReleaseLock()
		Monitor.Exit(moRequeryReentrancyLock)
	End Sub
	''' <summary>
	''' Reloads the whole list synchronously. Before reading, it registers a cache entry for the
	''' current record and can reselect the main form item. Afterwards it refreshes lock states,
	''' restarts the timer and raises RequeryFinished.
	''' </summary>
	Public Sub Requery(Optional bReselectMainFormRecord As Boolean = False)
		' No reload happens while an edit form is open, so the list under that form is not
		' replaced.
		If WiedervorlageForm IsNot Nothing Then Exit Sub
		' If another thread is already loading, this call is dropped. Repeated requests are queued
		' only by the asynchronous worker.
		If Not Monitor.TryEnter(moRequeryReentrancyLock) Then Exit Sub

		Try

			Dim lOldCacheEntry As Integer

			'Bevor die Liste aktualisiert wird, auf die Liste der zuerst angezeigten Prozesse setzen
			Try
				' A Static local keeps its value between calls for this instance. It holds the
				' cache entry number registered by the previous call.
				Static nVwCacheEntry As Integer = -1

				lOldCacheEntry = -1
				' The step is skipped when there is no current record, or when the cache yields an
				' entry for the record's FullID and lOldCacheEntry equals the number stored last
				' time.
				If CurrentRecord Is Nothing OrElse
					(Datablock.GetDataEngine.Cache.GetCacheEntry(CurrentRecord.FullID, lOldCacheEntry) IsNot Nothing AndAlso nVwCacheEntry = lOldCacheEntry) Then
					Exit Try
				End If

				' Registers the current record under its FullID with its table ID and remembers
				' the new entry number for the next comparison.
				nVwCacheEntry = Datablock.GetDataEngine.Cache.AddCacheEntry(CurrentRecord.FullID, {CurrentRecord.TableID}, CurrentRecord.FullID, False)

				' The main form item is reselected only when a new cache entry was added. An early
				' exit above skips it even if reselection was requested.
				If bReselectMainFormRecord Then
					Dim oMainForm As frmDataExplorerForm = mdForm.GetRunningMainForm
					oMainForm?.DataExplorer.ReselectItem()
				End If

			Catch ex As Exception
				' Errors in this preparatory step are swallowed so that the list reload still
				' runs.
				mdLogger.SilentlyIgnoreException(ex)
			End Try


			' The timer is paused so that RefreshLocks does not walk the list while it is being
			' replaced.
			moTimer.Enabled = False

			Dim colNewWiedervorlageList As New List(Of clWiedervorlage)
			Dim colRemovedWiedervorlageList As New List(Of clWiedervorlage)

			' A pooled data block supplies the connection for the read. The Using block hands it
			' back even when the read fails.
			Using oDataBlockPool = clDataBlockPool.Acquire("clWiedervorlageList.Requery")

				Dim oTrans As clExecLayer.clSqlTransaction = Nothing
				Try
					' The read runs inside a ReadUncommitted transaction. The Finally below
					' commits it whether or not reading succeeded, which ends it.
					oTrans = oDataBlockPool.DataBlock.ExecLayer.BeginTrans(IsolationLevel.ReadUncommitted)
					' The arguments request interactive lines only, no object restriction, hidden
					' web processes, the collected table filters and MaxRecords.
					' bUseToolbarPriority stays False, so the list priority limit applies.
					Using oDataReader As DbDataReader = oDataBlockPool.DataBlock.GetDataEngine.GetDataReaderFromQuery(
						GetQuery(Datablock, FilterParameters, True, Nothing, , , True, colTablesAndFilter, , MaxRecords), True)


						' Exit Try jumps to the Finally and leaves the new list empty.
						' LoadWithArray below then loads that empty list.
						If oDataReader Is Nothing Then Exit Try

						For Each oWiedervorlageRow As clRowData In clRowData.RowListFromDataReader(xtbl.WV.Table, oDataReader)

							' B0890 is the column computed by the CASE expression in GetQuery and
							' is passed to each entry as its third constructor argument.
							Dim oWV As New clWiedervorlage(Datablock, oWiedervorlageRow, oWiedervorlageRow.FieldData("B0890").ValueString)

							colNewWiedervorlageList.Add(oWV)

						Next
					End Using
				Finally
					If oTrans IsNot Nothing Then oDataBlockPool.DataBlock.ExecLayer.CommitTrans(oTrans)
				End Try
			End Using

			Try
				' Replaces the list contents. A failure is logged, and lock refresh and
				' RequeryFinished still follow.
				LoadWithArray(colNewWiedervorlageList)
			Catch ex As Exception
				mdLogger.LogException("clWiedervorlageList.Requery", ex)
			End Try

			RefreshLocks()

			moTimer.Enabled = True

			' The event is raised on whatever thread called Requery, which can be the asynchronous
			' worker thread.
			RaiseRequeryFinished()
		Finally
			' Released in Finally so that an exception never leaves later requeries blocked.
			Monitor.Exit(moRequeryReentrancyLock)
		End Try
	End Sub

	''' <summary>
	''' A record change only schedules a background reload.
	''' </summary>
	Public Sub OnCurrentRecordChanged(bRequeryMainFormRecord As Boolean, Optional e As clRowIdentifier = Nothing)
		BeginAsynchronousRequery(bRequeryMainFormRecord, e)
	End Sub

	''' <summary>
	''' Schedules a reload on a worker thread. Calls that arrive while the worker is still running
	''' only set mbRequeryRequired, so a burst of calls leads to few Requery runs.
	''' </summary>
	Public Sub BeginAsynchronousRequery(Optional bRequeryMainFormRecord As Boolean = False, Optional e As clRowIdentifier = Nothing)
		' With WiedervorlageEditAutoClose set, an open edit form is closed first. Requery does
		' nothing while WiedervorlageForm is set.
		If WiedervorlageForm IsNot Nothing Then If mdGlobals.Settings.DBProps.WiedervorlageEditAutoClose.Value Then WiedervorlageForm.RaiseDialogClose()

		' The record and the reselect flag are stored before the lock attempt, so they survive a
		' dropped request and apply to the next Requery.
		If e IsNot Nothing Then moCurrentRecord = e
		If bRequeryMainFormRecord Then mbRequeryMainFormRecord = True

		' If another thread holds the lock, the request is dropped without setting
		' mbRequeryRequired.
		If Not Monitor.TryEnter(moRequeryReentrancyLock) Then Exit Sub 'Async is ignored in reenterant situations

		Try
			mbRequeryRequired = True
			If moRequeryThread Is Nothing Then
				' Each pass sleeps 100 ms, which lets closely spaced requests merge. It then
				' clears the flag before calling Requery, so a request made during that Requery
				' sets it again and causes one more pass. The Finally resets the reselect flag and
				' moRequeryThread after every pass.
				moRequeryThread = New Thread(Sub()
												 Do While mbRequeryRequired
													 Try
														 Thread.Sleep(100)
														 mbRequeryRequired = False
														 Requery(mbRequeryMainFormRecord)
													 Catch ex As Exception
														 mdLogger.LogException("RequeryAsync at Me.Requery", ex)
													 Finally
														 mbRequeryMainFormRecord = False
														 SyncLock Me
															 moRequeryThread = Nothing
														 End SyncLock
													 End Try
												 Loop
											 End Sub)
				moRequeryThread.Start() 'Begin new thread
			Else
				' The existing worker sees the flag at its next loop test and runs Requery again.
				mbRequeryRequired = True 'Work in progress, so just scheduled another run of the task
			End If

		Finally
			Monitor.Exit(moRequeryReentrancyLock)
		End Try

	End Sub

	''' <summary>
	''' Acts only when an edit form is open and WiedervorlageEditAutoClose is set. With bWithRequery
	''' False, mbDisableRequeryOnFormClose is raised for the duration of RaiseDialogClose and then
	''' restored to its previous value rather than to False, so nested calls keep their state.
	''' </summary>
	Friend Sub CloseUi(bWithRequery As Boolean)
		If WiedervorlageForm IsNot Nothing Then
			If mdGlobals.Settings.DBProps.WiedervorlageEditAutoClose.Value Then
				Dim bOldDisableRequeryOnFormClose As Boolean = mbDisableRequeryOnFormClose
				If Not bWithRequery Then mbDisableRequeryOnFormClose = True
				WiedervorlageForm.RaiseDialogClose()
				mbDisableRequeryOnFormClose = bOldDisableRequeryOnFormClose
			End If
		End If
	End Sub

	''' <summary>
	''' Builds the SQL text. An inner derived table selects WV_ID, WV_Owner and a per-WV_Sequence
	''' row number, newest first by WV_Created and then WV_ID. WHERE parts are added for web
	''' processes, user, priority, case management, state, object, rights, process and table
	''' filters. The outer query joins back to [TID78], adds the computed B0890 column and orders
	''' the rows. The bracketed [FID…] and [TID…] placeholders are replaced only at the end by
	''' ReplaceFieldAndTableIDs.
	''' </summary>
	Public Shared Function GetQuery(DataBlock As clDataBlock, 'Aktuelle Datablock (muss für Dataengine mitgegeben werden) 
									nFilter As enWVFilter,
									bOnlyInteractiveLines As Boolean, 'Gibt an ob nur Linien > 5 angezeigt oder geholt werden soll
									oOnlyForThisObject As clRowIdentifier, 'Soll nur eine spezielle Tabelle geholt werden?
									Optional strOnlyForThisProcessStateID As String = "",
									Optional strOnlyForThisProcessID As String = "",
									Optional bHideWebProcesses As Boolean = True,
									Optional colTablesAndFilters As Dictionary(Of String, String) = Nothing,
									Optional bUseToolbarPriority As Boolean = False,
									Optional lMaxRecords As Integer = 0) As String

		' For each table ID in FID78800, the CASE takes the x930 field (FIDB0890 for "B0") of the
		' first row whose key and owner equal FID78801 and FID78802. Any other table ID yields
		' NULL. TOP, when used, applies to the outer SELECT after all inner filtering.
		Dim strSQL As String = "SELECT " & If(lMaxRecords > 0, "TOP " & lMaxRecords, "") & " *, " & mdGlobals.FieldMap("B0890").RealFieldName & " = CASE IsNull([FID78800], '') 
    WHEN '10' THEN (SELECT TOP 1 ([FID10930]) FROM [TID10] WHERE [FID10000] = [FID78801] AND [FID10999] = [FID78802]) 
    WHEN '13' THEN (SELECT TOP 1 ([FID13930]) FROM [TID13] WHERE [FID13000] = [FID78801] AND [FID13999] = [FID78802]) 
    WHEN '20' THEN (SELECT TOP 1 ([FID20930]) FROM [TID20] WHERE [FID20000] = [FID78801] AND [FID20999] = [FID78802]) 
    WHEN '50' THEN (SELECT TOP 1 ([FID50930]) FROM [TID50] WHERE [FID50000] = [FID78801] AND [FID50999] = [FID78802]) 
    WHEN '80' THEN (SELECT TOP 1 ([FID80930]) FROM [TID80] WHERE [FID80000] = [FID78801] AND [FID80999] = [FID78802]) 
    WHEN 'B0' THEN (SELECT TOP 1 ([FIDB0890]) FROM [TIDB0] WHERE [FIDB0000] = [FID78801] AND [FIDB0999] = [FID78802]) 
    END 
FROM (SELECT WV_ID, WV_Owner, ROW_NUMBER() OVER(PARTITION BY WV_Sequence ORDER BY WV_Created DESC, WV_ID DESC) AS SequenceRowNumber FROM [TID78]
INNER JOIN [TIDA1] ON [FIDA1000] = [FID786A1] AND [FIDA1999] = [FID78999] 
" & If(bHideWebProcesses, "INNER JOIN [TIDA0] ON [FIDA0000] = [FIDA16A0] AND [FIDA0999] = [FIDA1999]  " & vbCrLf, "")

		' The LEFT JOIN aliased WV_VT exists only for objects of table "10", "80" or "B0". The
		' linked-data branches for those same three IDs test WV_VT.VT_VertragsNr IS NOT NULL and
		' depend on it. Each join matches only rows whose FID78800 condition is built with "20".
		If oOnlyForThisObject IsNot Nothing Then
			Select Case oOnlyForThisObject.TableID
				Case "10"
					strSQL &= vbCrLf & " LEFT JOIN Agentur_VT_Vertraege AS WV_VT WITH (NOLOCK) " &
							  " ON " & clDataEngine.GetSQLPart("78800", "20") & " AND [FID78801] = WV_VT.VT_VertragsNr " &
							  "AND crm_WV_Wiedervorlage.WV_TargetOwner = WV_VT.VT_Owner " &
							  "AND WV_VT.VT_MgNr = " & clDataEngine.GetSQLPart("10000", oOnlyForThisObject.Key, True) & " " &
							  "AND WV_VT.VT_t20t10owner = " & clDataEngine.GetSQLPart("20710", oOnlyForThisObject.Owner, True)
				Case "80"
					strSQL &= vbCrLf & " LEFT JOIN Agentur_VT_Vertraege AS WV_VT WITH (NOLOCK) " &
							  " ON " & clDataEngine.GetSQLPart("78800", "20") & " AND [FID78801] = WV_VT.VT_VertragsNr " &
							  "AND crm_WV_Wiedervorlage.WV_TargetOwner = WV_VT.VT_Owner " &
							  "AND WV_VT.VT_MgNr = " & clDataEngine.GetSQLPart("80000", oOnlyForThisObject.Key, True) & " " &
							  "AND WV_VT.VT_Owner = " & clDataEngine.GetSQLPart("20999", oOnlyForThisObject.Owner, True)
				' Here WV_VT is a derived table that joins [TID20] through [TID10] to [TIDB0], so
				' each row carries FIDB0000 and can be matched to the object's key through AD_ID.
				Case "B0"
					'20220124 Doppelte Verknüpfung von Adressen verhindern
					strSQL &= vbCrLf & " LEFT JOIN (select [TID20].*, [FIDB0000] FROM [TID20] 
											INNER JOIN [TID10]  ON ([FID20610]=[FID10000] AND [FID20710]=[FID10999]) 
											INNER JOIN [TIDB0] ON ([FID106B0]=[FIDB0000] AND [FID10999]=[FIDB0999])) AS WV_VT ON " & clDataEngine.GetSQLPart("78800", "20") & " AND [FID78801] = WV_VT.VT_VertragsNr " &
							  "AND crm_WV_Wiedervorlage.WV_TargetOwner = WV_VT.VT_Owner " &
							  "AND WV_VT.AD_ID = " & clDataEngine.GetSQLPart("B0000", oOnlyForThisObject.Key, True) & " " &
							  "AND WV_VT.VT_t20t10owner = " & clDataEngine.GetSQLPart("20710", oOnlyForThisObject.Owner, True)
			End Select

		End If

		' The two rights conditions are fetched once. If either exists, [TID7R] and [TID7S] are
		' joined so that the parsed conditions added later can refer to their fields.
		Dim strUserFilterCondition As String
		Dim strRightFilterCondition As String
		strUserFilterCondition = mdGlobals.RightsManager.GetFilterCondition("7S")
		strRightFilterCondition = mdGlobals.RightsManager.GetFilterCondition("7R")

		If mdTools.IsNotEmpty(strUserFilterCondition) OrElse mdTools.IsNotEmpty(strRightFilterCondition) Then
			strSQL &= vbCrLf & " LEFT JOIN [TID7R] ON ([FID78810]=[FID7R000] AND [FID78999]=[FID7R999]) "
			strSQL &= vbCrLf & " LEFT JOIN [TID7S] ON ([FID7R67S]=[FID7S000] AND [FID7R999]=[FID7S999])"
		End If

		' With bHideWebProcesses, only rows whose PZ_Processor is Everywhere or Web pass, and NULL
		' counts as Everywhere. Without enShowForEveryUser, FID78804 must be the logon user, one
		' of the user's groups, NULL or empty. A user without groups gets an IN list of one empty
		' string so the IN clause is never empty. FID78814, with NULL read as enInteractive, must
		' be below the list limit or, with bUseToolbarPriority, the toolbar limit. No priority
		' limit applies when bOnlyInteractiveLines is False.
		strSQL &= "WHERE " & vbCrLf &
			If(bHideWebProcesses, "COALESCE(PZ_Processor," & clProcess.enProcessor.Everywhere & ") IN (" & clProcess.enProcessor.Everywhere & "," & clProcess.enProcessor.Web & ") AND " & vbCrLf, "") &
			IIf(mdTools.CheckBit(nFilter, enWVFilter.enShowForEveryUser), " 1 = 1 ",
			"  ( " & clDataEngine.GetSQLPart("78804", mdGlobals.User.LogonUserID) & vbCrLf &
			"    OR " & clDataEngine.GetSQLPart("78804", If(mdGlobals.User.Groups.Length > 0, mdGlobals.User.Groups, New String() {""}), False, mdPublicEnums.enClause_Operator.Clause_IN) & vbCrLf &
			"    OR " & clDataEngine.GetSQLPart("78804", Nothing, False, mdPublicEnums.enClause_Operator.Clause_IS) & vbCrLf &
			"    OR " & clDataEngine.GetSQLPart("78804", "") & ") ") & vbCrLf &
			IIf(bOnlyInteractiveLines AndAlso Not bUseToolbarPriority, " AND IsNull([FID78814], " & enActionOrigin.enInteractive & ") < " & mdGlobals.Settings.DBProps.WiedervorlageMaxDisplayPriorityList.StringValue & " " & vbCrLf, Nothing) &
			IIf(bUseToolbarPriority AndAlso bOnlyInteractiveLines, " AND IsNull([FID78814], " & enActionOrigin.enInteractive & ") < " & mdGlobals.Settings.DBProps.WiedervorlageMaxDisplayPriorityToolbar.StringValue & " " & vbCrLf, Nothing)

		' A licensed installation hides the case-management process from users who lack the
		' fnEditCase right.
		If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) AndAlso Not mdGlobals.RightsManager.CheckRight("fnEditCase", "") Then
			strSQL &= " AND ([FIDA16A0] != '" & mdGlobals.Settings.DBProps.CaseManagementProcessID.Value & "')"
		End If

		' Only the first matching flag applies, and enShowAll adds nothing. Open means FID78811 is
		' NULL and A1807 is false. Done means A1807 is true or no row with the same FID78810 still
		' has a NULL FID78811. Due adds a cutoff on FID78806 to the open test; the cutoff is now
		' plus ReminderDueLeadTime in OA days, so 0.5 at 08:00 gives 20:00. With none of the four
		' flags set, no state condition is added.
		Select Case True
			Case mdTools.CheckBit(nFilter, enWVFilter.enShowAll)
			Case mdTools.CheckBit(nFilter, enWVFilter.enShowOpen)
				strSQL &= " AND (" & clDataEngine.GetSQLPart("78811", Nothing, False, mdPublicEnums.enClause_Operator.Clause_IS) & " AND " & clDataEngine.GetSQLPart("A1807", False) & " )"
			Case mdTools.CheckBit(nFilter, enWVFilter.enShowDone)
				strSQL &= " AND (" & clDataEngine.GetSQLPart("A1807", True) & " OR (SELECT COUNT(*) FROM " & xtbl.WV.Table.SQLTableName & " WV WHERE WV." & mdGlobals.FieldMap("78810").RealFieldName & " = [FID78810] AND WV." & mdGlobals.FieldMap("78811").RealFieldName & " IS NULL) = 0 )"
			Case mdTools.CheckBit(nFilter, enWVFilter.enShowDue)
				strSQL &= " AND (" & clDataEngine.GetSQLPart("78811", Nothing, False, mdPublicEnums.enClause_Operator.Clause_IS) & " AND " & clDataEngine.GetSQLPart("A1807", False) & " ) AND " & clDataEngine.GetSQLPart("78806", DateTime.FromOADate(Now.ToOADate + mdGlobals.Settings.DBProps.ReminderDueLeadTime.Value), False, mdPublicEnums.enClause_Operator.Clause_EqualorLessorNull)
		End Select

		' The base object condition matches target table, key and owner exactly. With
		' WiedervorlageShowProzessesFromLinkedData set, OR branches for related targets are
		' appended depending on the object's table ID. Other table IDs keep only the base
		' condition.
		If oOnlyForThisObject IsNot Nothing Then
			'20170407 ObjRecID wegen Performance-Problemen (Caching) wieder rausgenommen
			Dim strActObjFilter As String = "(" & clDataEngine.GetSQLPart("78800", oOnlyForThisObject.Table.TableID) _
								   & " AND " & clDataEngine.GetSQLPart("78801", oOnlyForThisObject.Key) _
								   & " AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & ")"

			If mdGlobals.Settings.DBProps.WiedervorlageShowProzessesFromLinkedData.Value Then
				Select Case oOnlyForThisObject.TableID
					' For table "10", the branches add these targets: "6S" from the UV and UT
					' subqueries on this key, "7T" from CM rows pointing at this object, the "B0"
					' row held in the object's FID106B0, and "80" rows with the same key (the "80"
					' branch has no owner condition). Any row matched by the WV_VT join is also
					' included.
					Case "10"
						Dim sqlQueryUvSubTable As New clSQLQueryNew(xtbl.UV.Table, enSqlFlags.WithNoLock)
						sqlQueryUvSubTable.Fields.Add("6S000")
						sqlQueryUvSubTable.Where.AddSimplePart("6S610", oOnlyForThisObject.Key)
						sqlQueryUvSubTable.Where.AddSimplePart("6S999", oOnlyForThisObject.Owner)
						sqlQueryUvSubTable.Distinct = True

						Dim SqlQueryUtFvSubTable As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.WithNoLock)
						SqlQueryUtFvSubTable.Fields.Add("6T66S")
						SqlQueryUtFvSubTable.Where.AddSimplePart("6T610", oOnlyForThisObject.Key)
						SqlQueryUtFvSubTable.Where.AddSimplePart("6T724", oOnlyForThisObject.Owner)
						SqlQueryUtFvSubTable.Distinct = True

						Dim SqlQueryCmBaSubTable As New clSQLQueryNew(xtbl.CM.Table, enSqlFlags.WithNoLock)
						SqlQueryCmBaSubTable.Fields.Add("7T000")
						SqlQueryCmBaSubTable.Where.AddSimplePart("7T805", oOnlyForThisObject.Key)
						SqlQueryCmBaSubTable.Where.AddSimplePart("7T806", oOnlyForThisObject.TableID)
						SqlQueryCmBaSubTable.Where.AddSimplePart("7T999", oOnlyForThisObject.Owner)
						SqlQueryCmBaSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "6S") _
										& " AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & vbCrLf _
										& " AND (" & (New clSQLQueryNew.clConditionIn("78801", sqlQueryUvSubTable)).GetSQL & " OR " & (New clSQLQueryNew.clConditionIn("78801", SqlQueryUtFvSubTable)).GetSQL & "))"
						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "7T") _
										& " AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & vbCrLf _
										& " AND (" & (New clSQLQueryNew.clConditionIn("78801", SqlQueryCmBaSubTable)).GetSQL & "))"

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "B0") _
										 & " AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & vbCrLf _
										 & " AND [FID78801] = (SELECT [FID106B0] FROM [TID10] WHERE " & clDataEngine.GetSQLPart("10000", oOnlyForThisObject.Key) _
										 & " AND " & clDataEngine.GetSQLPart("10999", oOnlyForThisObject.Owner) & "))"
						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "80") _
										& vbCrLf & " AND " & clDataEngine.GetSQLPart("78801", oOnlyForThisObject.Key) & ")"

						'20180307 Zusätzlich auch alle Prozesse anzeigen, die in Verträgen eingetragen sind
						'Aber nur für das Datum wenn man einen Vertrag hat (und deshalb auch davon ausgehen kann, dass man hier zugriff hat)
						strActObjFilter &= vbCrLf & " OR WV_VT.VT_VertragsNr IS NOT NULL"
					' For table "80", the "6S" branch uses UT rows whose 6T620 or 6T320 is among
					' the object's VT keys, with owner and 6T724 taken from Settings.UID. The "7T"
					' branch uses CM rows for table "10" with the same key. There is also a "B0"
					' branch through [TID10] and [TID80], a "10" branch under the KU default
					' owner, and the WV_VT match.
					Case "80"
						Dim sqlQueryVtSubTable As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.WithNoLock)
						sqlQueryVtSubTable.Fields.Add("20000")
						sqlQueryVtSubTable.Where.AddSimplePart("20999", oOnlyForThisObject.Owner)
						sqlQueryVtSubTable.Where.AddSimplePart("20610", oOnlyForThisObject.Key)

						Dim SqlQueryUtFvSubTable As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.WithNoLock)
						SqlQueryUtFvSubTable.Fields.Add("6T66S")
						SqlQueryUtFvSubTable.Where.AddSimplePart("6T999", oOnlyForThisObject.Owner)
						SqlQueryUtFvSubTable.Where.AddSimplePart("6T724", mdGlobals.Settings.UID)


						Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
						oFilter.AddSimpleInPart("6T620", sqlQueryVtSubTable)
						oFilter.AddSimpleInPart("6T320", sqlQueryVtSubTable)

						SqlQueryUtFvSubTable.Where.Parts.Add(oFilter)
						SqlQueryUtFvSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "6S") _
										& " AND " & clDataEngine.GetSQLPart("78802", mdGlobals.Settings.UID) & vbCrLf _
										& " AND " & (New clSQLQueryNew.clConditionIn("78801", SqlQueryUtFvSubTable)).GetSQL & ")"

						Dim sqlQueryKuSubTable As New clSQLQueryNew(xtbl.CM.Table, enSqlFlags.WithNoLock)
						sqlQueryKuSubTable.Fields.Add("7T000")
						sqlQueryKuSubTable.Where.AddSimplePart("7T805", oOnlyForThisObject.Key)
						sqlQueryKuSubTable.Where.AddSimplePart("7T806", "10")
						sqlQueryKuSubTable.Where.AddSimplePart("7T999", xtbl.CM.Table.DefaultOwner)
						sqlQueryKuSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "7T") _
										& " AND " & clDataEngine.GetSQLPart("78802", xtbl.CM.Table.DefaultOwner) & vbCrLf _
										& " AND (" & (New clSQLQueryNew.clConditionIn("78801", sqlQueryKuSubTable)).GetSQL & "))"
						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "B0") _
										& " AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & vbCrLf _
										& " AND [FID78801] = (SELECT [FID106B0] FROM [TID10] WHERE " & clDataEngine.GetSQLPart("10000", oOnlyForThisObject.Key) & " AND [FID10999] = (SELECT [FID80710] FROM [TID80] WHERE " & clDataEngine.GetSQLPart("80000", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("80999", oOnlyForThisObject.Owner) & ")))"
						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "10") _
										& vbCrLf & " AND " & clDataEngine.GetSQLPart("78801", oOnlyForThisObject.Key) _
										& " AND " & clDataEngine.GetSQLPart("78802", xtbl.KU.Table.DefaultOwner) & ")"
						strActObjFilter &= vbCrLf & " OR WV_VT.VT_VertragsNr IS NOT NULL"
					' For table "20", the "6S" branch uses UT rows with 6T620 or 6T320 equal to
					' the key. The "7T", "B0", "10" and "80" branches look up FID20610 and
					' FID20710 of this row by subquery. There is no WV_VT test, because that join
					' is not built for "20".
					Case "20"

						Dim SqlQueryUtFvSubTable As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.WithNoLock)
						SqlQueryUtFvSubTable.Fields.Add("6T66S")
						SqlQueryUtFvSubTable.Where.AddSimplePart("6T999", oOnlyForThisObject.Owner)
						'Ändern der Subquery damit eine automatische Index-Auswertung vom DB-Server

						Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
						oFilter.AddSimplePart("6T620", oOnlyForThisObject.Key)
						oFilter.AddSimplePart("6T320", oOnlyForThisObject.Key)
						SqlQueryUtFvSubTable.Where.Parts.Add(oFilter)
						SqlQueryUtFvSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "6S") _
										& " AND " & clDataEngine.GetSQLPart("78802", mdGlobals.Settings.UID) & vbCrLf _
										& " AND " & (New clSQLQueryNew.clConditionIn("78801", SqlQueryUtFvSubTable)).GetSQL & ")"

						'Wenn gekündigt, erzeugte Kundenprozess anzeigen
						Dim sqlQueryKuSubTable As New clSQLQueryNew(xtbl.CM.Table, enSqlFlags.WithNoLock)
						sqlQueryKuSubTable.Fields.Add("7T000")
						sqlQueryKuSubTable.Where.Parts.Add(New clSQLQueryNew.clSubQueryField("SELECT [FID20610] FROM [TID20] WHERE " & clDataEngine.GetSQLPart("20000", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("20999", oOnlyForThisObject.Owner),
																							 mdGlobals.FieldMap("7T805").GetSQL))
						sqlQueryKuSubTable.Where.AddSimplePart("7T806", "10")
						sqlQueryKuSubTable.Where.AddSimplePart("7T999", xtbl.CM.Table.DefaultOwner)
						sqlQueryKuSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "7T") _
										& " AND " & clDataEngine.GetSQLPart("78802", xtbl.CM.Table.DefaultOwner) & vbCrLf _
										& " AND (" & (New clSQLQueryNew.clConditionIn("78801", sqlQueryKuSubTable)).GetSQL & "))"
						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "B0") _
										& " AND [FID78801] = " _
										& "(SELECT [FID106B0] FROM [TID10] " _
										& "WHERE [FID10000] = " _
										& "(SELECT [FID20610] FROM [TID20] " _
										& "WHERE " & clDataEngine.GetSQLPart("20000", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("20999", oOnlyForThisObject.Owner) & ") " _
													& " AND [FID78802] = " _
										& "(SELECT [FID20710] FROM [TID20] " _
										& "WHERE " & clDataEngine.GetSQLPart("20000", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("20999", oOnlyForThisObject.Owner) & ")" _
										& "))"
						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "10") _
										& vbCrLf & " AND [FID78801] = " _
										& "(SELECT [FID20610] FROM [TID20] " _
										& "WHERE " & clDataEngine.GetSQLPart("20000", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("20999", oOnlyForThisObject.Owner) & ") AND [FID78802] = " _
										& "(SELECT [FID20710] FROM [TID20] " _
										& "WHERE " & clDataEngine.GetSQLPart("20000", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("20999", oOnlyForThisObject.Owner) & ")" _
										& ")"
						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "80") _
										& vbCrLf & " AND [FID78801] = " _
										& "(SELECT [FID20610] FROM [TID20] " _
										& "WHERE " & clDataEngine.GetSQLPart("20000", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("20999", oOnlyForThisObject.Owner) & ") AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) &
									   ")"
					' For table "50", the branches add the "B0" row held in the object's FID506B0
					' and "7T" rows from CM entries that point at this object.
					Case "50"
						strActObjFilter &= vbCrLf & " OR " & vbCrLf &
						"(" & clDataEngine.GetSQLPart("78800", "B0") &
						" AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & vbCrLf &
						" AND [FID78801] = (SELECT [FID506B0] FROM [TID50] WHERE " & clDataEngine.GetSQLPart("50000", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("50999", oOnlyForThisObject.Owner) & "))"


						Dim sqlQueryKuSubTable As New clSQLQueryNew(xtbl.CM.Table, enSqlFlags.WithNoLock)
						sqlQueryKuSubTable.Fields.Add("7T000")
						sqlQueryKuSubTable.Where.AddSimplePart("7T805", oOnlyForThisObject.Key)
						sqlQueryKuSubTable.Where.AddSimplePart("7T806", oOnlyForThisObject.TableID)
						sqlQueryKuSubTable.Where.AddSimplePart("7T999", oOnlyForThisObject.Owner)
						sqlQueryKuSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "7T") _
										& " AND " & clDataEngine.GetSQLPart("78802", xtbl.CM.Table.DefaultOwner) & vbCrLf _
										& " AND (" & (New clSQLQueryNew.clConditionIn("78801", sqlQueryKuSubTable)).GetSQL & "))"
					' For table "B0", the branches add "50" and "10" rows whose 6B0 field is this
					' key, "80" rows keyed like those "10" rows, and the WV_VT match. They also
					' add "6S" and "7T" targets reached through those "10" and "50" rows via the
					' nested KU and BE subqueries.
					Case "B0"
						'Links für Buchhalter
						'Prozesse und Wiedervorlagen mit einer Adresse als Ziel
						strActObjFilter &= vbCrLf & " OR " & vbCrLf &
						"(" & clDataEngine.GetSQLPart("78800", "50") &
						" AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & vbCrLf &
						" AND [FID78801] IN (SELECT [FID50000] FROM [TID50] WHERE " & clDataEngine.GetSQLPart("506B0", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("50999", oOnlyForThisObject.Owner) & "))"

						strActObjFilter &= vbCrLf & " OR " & vbCrLf &
						"(" & clDataEngine.GetSQLPart("78800", "10") &
						" AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & vbCrLf &
						" AND [FID78801] IN (SELECT [FID10000] FROM [TID10] WHERE " & clDataEngine.GetSQLPart("106B0", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("10999", oOnlyForThisObject.Owner) & "))"

						strActObjFilter &= vbCrLf & " OR " & vbCrLf &
						"(" & clDataEngine.GetSQLPart("78800", "80") &
						vbCrLf & " AND [FID78801] IN (SELECT [FID10000] FROM [TID10] WHERE " & clDataEngine.GetSQLPart("106B0", oOnlyForThisObject.Key) & " AND " & clDataEngine.GetSQLPart("10999", oOnlyForThisObject.Owner) & "))"

						strActObjFilter &= vbCrLf & " OR WV_VT.VT_VertragsNr IS NOT NULL"

						Dim sqlQueryKuSubTable As New clSQLQueryNew(xtbl.KU.Table, enSqlFlags.None)
						sqlQueryKuSubTable.Fields.Add("10000")
						sqlQueryKuSubTable.Where.AddSimplePart("10999", oOnlyForThisObject.Owner)
						sqlQueryKuSubTable.Where.AddSimplePart("106B0", oOnlyForThisObject.Key)

						Dim sqlQueryUvSubTable As New clSQLQueryNew(xtbl.UV.Table, enSqlFlags.WithNoLock)
						sqlQueryUvSubTable.Fields.Add("6S000")
						sqlQueryUvSubTable.Where.AddSimpleInPart("6S610", sqlQueryKuSubTable)
						sqlQueryUvSubTable.Where.AddSimplePart("6S999", oOnlyForThisObject.Owner)
						sqlQueryUvSubTable.Distinct = True

						Dim SqlQueryUtFvSubTable As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.WithNoLock)
						SqlQueryUtFvSubTable.Fields.Add("6T66S")
						SqlQueryUtFvSubTable.Where.AddSimpleInPart("6T610", sqlQueryKuSubTable)
						SqlQueryUtFvSubTable.Where.AddSimplePart("6T724", oOnlyForThisObject.Owner)
						SqlQueryUtFvSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "6S") _
										& " AND " & clDataEngine.GetSQLPart("78802", oOnlyForThisObject.Owner) & vbCrLf _
										& " AND (" & (New clSQLQueryNew.clConditionIn("78801", sqlQueryUvSubTable)).GetSQL & " OR " & (New clSQLQueryNew.clConditionIn("78801", SqlQueryUtFvSubTable)).GetSQL & "))"


						Dim sqlQueryCmSubTable As New clSQLQueryNew(xtbl.CM.Table, enSqlFlags.WithNoLock)
						sqlQueryCmSubTable.Fields.Add("7T000")
						sqlQueryCmSubTable.Where.AddSimpleInPart("7T805", sqlQueryKuSubTable)
						sqlQueryCmSubTable.Where.AddSimplePart("7T806", "10")
						sqlQueryCmSubTable.Where.AddSimplePart("7T999", oOnlyForThisObject.Owner)
						sqlQueryCmSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "7T") _
										& " AND " & clDataEngine.GetSQLPart("78802", xtbl.CM.Table.DefaultOwner) & vbCrLf _
										& " AND (" & (New clSQLQueryNew.clConditionIn("78801", sqlQueryCmSubTable)).GetSQL & "))"

						Dim sqlQueryBeSubTable As New clSQLQueryNew(xtbl.BE.Table, enSqlFlags.None)
						sqlQueryBeSubTable.Fields.Add("50000")
						sqlQueryBeSubTable.Where.AddSimplePart("50999", oOnlyForThisObject.Owner)
						sqlQueryBeSubTable.Where.AddSimplePart("506B0", oOnlyForThisObject.Key)

						Dim sqlQueryBmSubTable As New clSQLQueryNew(xtbl.CM.Table, enSqlFlags.WithNoLock)
						sqlQueryBmSubTable.Fields.Add("7T000")
						sqlQueryBmSubTable.Where.AddSimpleInPart("7T805", sqlQueryBeSubTable)
						sqlQueryBmSubTable.Where.AddSimplePart("7T806", "50")
						sqlQueryBmSubTable.Where.AddSimplePart("7T999", oOnlyForThisObject.Owner)
						sqlQueryBmSubTable.Distinct = True

						strActObjFilter &= vbCrLf & " OR " & vbCrLf & "(" & clDataEngine.GetSQLPart("78800", "7T") _
										& " AND " & clDataEngine.GetSQLPart("78802", xtbl.CM.Table.DefaultOwner) & vbCrLf _
										& " AND (" & (New clSQLQueryNew.clConditionIn("78801", sqlQueryBmSubTable)).GetSQL & "))"

				End Select
			End If

			' The combined object filter is wrapped in parentheses so that its OR branches stay
			' inside a single AND term.
			strSQL &= vbCrLf & " AND (" & strActObjFilter & ")"
		End If

		If mdTools.IsNotEmpty(strUserFilterCondition) Then strSQL &= vbCrLf & " AND " & clDataEngine.ParseWhereClause(DataBlock, strUserFilterCondition)
		If mdTools.IsNotEmpty(strRightFilterCondition) Then strSQL &= vbCrLf & " AND " & clDataEngine.ParseWhereClause(DataBlock, strRightFilterCondition)
		If mdTools.IsNotEmpty(strOnlyForThisProcessStateID) Then strSQL &= " AND " & clDataEngine.GetSQLPart("786A1", strOnlyForThisProcessStateID)
		If mdTools.IsNotEmpty(strOnlyForThisProcessID) Then strSQL &= " AND " & clDataEngine.GetSQLPart("A16A0", strOnlyForThisProcessID)

		' Each map entry becomes one OR branch. For example, keys "10" without a filter and "20"
		' with filter F give the "10" table condition OR the "20" table condition combined with
		' [FID78801] IN (SELECT [FID20000] FROM [TID20] WHERE parsed F).
		If colTablesAndFilters IsNot Nothing AndAlso colTablesAndFilters.Count > 0 Then
			strSQL &= vbCrLf & "AND (" & vbCrLf & vbTab
			Dim colTables As New List(Of String)
			For Each kvpTableAndFilter As KeyValuePair(Of String, String) In colTablesAndFilters
				If String.IsNullOrEmpty(kvpTableAndFilter.Value) Then
					colTables.Add(clDataEngine.GetSQLPart("78800", kvpTableAndFilter.Key))
				Else
					colTables.Add(
						 "(" & clDataEngine.GetSQLPart("78800", kvpTableAndFilter.Key) &
						 " AND" & vbCrLf & vbTab &
						 "( [FID78801] IN" & vbCrLf & vbTab &
						 "(SELECT [FID" & kvpTableAndFilter.Key & "000] FROM [TID" & kvpTableAndFilter.Key & "] " & vbCrLf & vbTab & "WHERE " &
						 clDataEngine.ParseWhereClause(DataBlock, kvpTableAndFilter.Value) &
						 vbCrLf & vbTab & ")))")
				End If
			Next

			strSQL &= String.Join(vbCrLf & vbTab & "OR ", colTables.ToArray)
			strSQL &= ")"
		End If

		' Closes the derived table and joins back to [TID78] by ID and owner, so the outer SELECT
		' returns every column of each selected row.
		strSQL &= vbCrLf & " ) AS WV INNER JOIN [TID78] ON [TID78].[FID78000] = WV.WV_ID AND [TID78].[FID78999] = WV.WV_Owner"
		' For Done or All, only the newest row per WV_Sequence among rows that passed the inner
		' filters is kept, so each sequence appears once. Open and Due keep every matching row.
		If mdTools.CheckBit(nFilter, enWVFilter.enShowDone) OrElse mdTools.CheckBit(nFilter, enWVFilter.enShowAll) Then
			strSQL &= " WHERE SequenceRowNumber=1 "
		End If

		' Rows are sorted by priority (NULL read as enInteractive), then by FID78806, then with
		' the user's own rows before group or unassigned rows, then by FID78801.
		strSQL &= vbCrLf & "ORDER BY IsNull([FID78814], " & enActionOrigin.enInteractive & "), [FID78806], " & vbCrLf &
		"    CASE WHEN " & clDataEngine.GetSQLPart("78804", mdGlobals.User.LogonUserID) & " THEN 0 ELSE 1 END, " & vbCrLf &
		"    [FID78801]"

		Return DataBlock.GetDataEngine.ReplaceFieldAndTableIDs(strSQL, enSqlFlags.WithNoLock)

	End Function

#End Region

#End Region

	''' <summary>
	''' Returns the entries for CurrentRecord. When the list and toolbar priority limits are equal
	''' and linked data is off, it filters the loaded Items in memory by target table, key and
	''' owner; that result holds only entries among the rows Requery loaded. Otherwise it runs a new
	''' query restricted to the record with the toolbar priority limit, reading through Datablock
	''' directly without a pool or transaction.
	''' </summary>
	Public Function GetListCurrentRecord() As clBindingListView(Of clWiedervorlage)

		Dim oNewList As New clBindingListView(Of clWiedervorlage)
		' Without a current record the result is an empty list.
		If CurrentRecord Is Nothing Then Return oNewList

		'Ich habe den alten Code mal drin gelassen, dann wird die Anzahl der Wiedervorlagen nochmals abgefragt
		'die Frage ist aber, was schneller geht. Bei den meisten Kunden sollte fast immer die gleiche Priorität
		'für Toolbar und Prozessliste anzeigen, hier kann dann komplett die Liste genutzt werden
		If mdGlobals.Settings.DBProps.WiedervorlageMaxDisplayPriorityList.Value = mdGlobals.Settings.DBProps.WiedervorlageMaxDisplayPriorityToolbar.Value AndAlso Not mdGlobals.Settings.DBProps.WiedervorlageShowProzessesFromLinkedData.Value Then
			For Each oWV As clWiedervorlage In Items
				If oWV.TargetTable = CurrentRecord.TableID AndAlso oWV.TargetID = CurrentRecord.Key AndAlso oWV.TargetOwner = CurrentRecord.Owner Then
					oNewList.Add(oWV)
				End If
			Next
		Else

			Using oDataReader As DbDataReader = Datablock.GetDataEngine.GetDataReaderFromQuery(
			GetQuery(Datablock, FilterParameters, True, CurrentRecord,
					  , , True, colTablesAndFilter, True, MaxRecords), True)


				' A missing reader also yields an empty list.
				If oDataReader Is Nothing Then Return oNewList

				For Each oWiedervorlageRow As clRowData In clRowData.RowListFromDataReader(xtbl.WV.Table, oDataReader)
					Dim oWV As New clWiedervorlage(Datablock, oWiedervorlageRow, oWiedervorlageRow.FieldData("B0890").ValueString)
					oNewList.Add(oWV)
				Next
			End Using

		End If

		Return oNewList
	End Function
#Region "Automatische Sperrung"
	''' <summary>
	''' A Windows Forms timer raises Tick on the UI thread's message loop.
	''' </summary>
	WithEvents moTimer As New System.Windows.Forms.Timer
	''' <summary>
	''' The timer is disabled while locks are refreshed, so the next tick comes a full interval
	''' after the refresh ends.
	''' </summary>
	Private Sub oTimer_Tick(sender As Object, e As EventArgs) Handles moTimer.Tick
		moTimer.Enabled = False
		RefreshLocks()
		moTimer.Enabled = True
	End Sub

	''' <summary>
	''' Walks the list by index and asks the session info about each entry that is neither closed
	''' nor already locked, using its owner and sequence. This method only ever sets Locked to True.
	''' </summary>
	Private Sub RefreshLocks()
		For nCount As Integer = 0 To Count - 1

			Dim oWV As clWiedervorlage = Item(nCount)

			If oWV.Closed Then Continue For
			If oWV.Locked Then Continue For

			If mdGlobals.SessionInfo.CheckLockActionQuick(Datablock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, oWV.Owner, oWV.Sequence) Then
				oWV.Locked = True
			End If
		Next
	End Sub
#End Region

	''' <summary>
	''' Stops the timer and closes an open edit form. Assigning Nothing to the WithEvents timer
	''' field also detaches the Tick handler.
	''' </summary>
	Protected Overridable Sub Dispose()
		moTimer.Enabled = False
		moTimer = Nothing

		If WiedervorlageForm IsNot Nothing Then WiedervorlageForm.RaiseDialogClose()

		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' The interface member only forwards to the overridable Dispose.
	''' </summary>
	Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
		Dispose()
	End Sub

	''' <summary>
	''' Closes any open edit form before asking the host, through the event, to show a new action
	''' dialog.
	''' </summary>
	Public Sub RaiseShowActionDialog(sender As Control, oProcess As clProcess, oProcessState As clProcessState, oLock As clSessionInfo.clLockAction)
		If WiedervorlageForm IsNot Nothing Then WiedervorlageForm.RaiseDialogClose()
		RaiseEvent ActionDialogNeeded(sender, oProcess, oProcessState, oLock)
	End Sub

	Public Sub RaiseRequeryFinished()

		RaiseEvent RequeryFinished()

	End Sub

	''' <summary>
	''' Builds a new data block for the process state and opens the edit UI that the current step's
	''' SpecialForm names. The field reads rely on the IDs set before them: for target "20", the
	''' "80" ID is set only when that row exists, and then the "10" ID from 20610 and 20710. Target
	''' "80" sets the "10" ID from 80000 and 80710. A non-empty 106B0 adds the "B0" ID, and the
	''' process state identifier is set last.
	''' </summary>
	Public Sub ShowWiederVorlageForm(oProcess As clProcess, oProcessState As clProcessState, oLock As clSessionInfo.clLockAction, panel As Panel)


		Dim oNewDataBlock As clDataBlock = Datablock.GetDataEngine.GetNewDataBlock("ucWiedervorlage:ShowState", False)
		Dim oTarget As clRowIdentifier = oProcessState.Target
		oNewDataBlock.SetUniqueID(oTarget)

		If mdTools.IsOneOf(oTarget.TableID, New String() {"20", "80", "10"}) Then
			If oTarget.TableID = "20" Then
				If oNewDataBlock.DataEngine.CheckIDExists(New clRowIdentifier(oNewDataBlock("20610").ValueString, oTarget.Owner, "80")) Then
					oNewDataBlock.SetUniqueID(oNewDataBlock("20610").ValueString, oTarget.Owner, "80")
				End If
			End If

			If oTarget.TableID = "20" Then
				oNewDataBlock.SetUniqueID(oNewDataBlock("20610").ValueString, oNewDataBlock("20710").ValueString, "10")
			End If

			If oTarget.TableID = "80" Then
				oNewDataBlock.SetUniqueID(oNewDataBlock("80000").ValueString, oNewDataBlock("80710").ValueString, "10")
			End If

			If Not oNewDataBlock("106B0").Empty Then
				oNewDataBlock.SetUniqueID(oNewDataBlock("106B0").ValueString, oNewDataBlock("10999").ValueString, "B0")
			End If

		End If

		oNewDataBlock.SetUniqueID(oProcessState.Identifier)



		' An empty SpecialForm or "frmWiedervorlageSimpleUI" selects the simple UI, the only
		' choice that clears the panel first. Any unknown name goes to frmWiedervorlageCustomUI
		' with that name.
		If mdTools.IsEmpty(oProcess.CurrentStep.SpecialForm) OrElse oProcess.CurrentStep.SpecialForm = "frmWiedervorlageSimpleUI" Then
			panel.Controls.Clear()
			WiedervorlageForm = New ucWiedervorlageSimpleUI(oNewDataBlock)
		ElseIf oProcess.CurrentStep.SpecialForm = "frmWiedervorlageCallCenterUI" Then
			WiedervorlageForm = New frmWiedervorlageCallCenterUI(oNewDataBlock)
		ElseIf oProcess.CurrentStep.SpecialForm = "frmWiedervorlageChangeRequest" Then
			WiedervorlageForm = New frmWiedervorlageChangeRequest(oNewDataBlock)
		Else
			WiedervorlageForm = New frmWiedervorlageCustomUI(oNewDataBlock, oProcess.CurrentStep.SpecialForm)
		End If

		' If showing the dialog fails, the error is displayed and the lock action is released.
		Try
			WiedervorlageForm.ShowActionDialog(panel, oProcess, oProcessState, oLock)

		Catch ex As Exception
			mdTools.ShowError(ex, mdGlobals._T("Fehler im Wiedervorlagedialog", Nothing), True)
			oLock.ReleaseAction()
		End Try

	End Sub

	''' <summary>
	''' Raises ActionDialogClosed, then clears WiedervorlageForm so Requery can run again. It
	''' removes the sender from its parent and disposes it; errors there are swallowed. The lock
	''' action is always released in the Finally. A reload that reselects the main form record
	''' follows unless CloseUi turned it off.
	''' </summary>
	Public Sub WiedervorlageForm_DialogClose(oSender As IWiedervorlage, oLock As clSessionInfo.clLockAction) Handles WiedervorlageForm.DialogClose
		Try
			RaiseEvent ActionDialogClosed()
			WiedervorlageForm = Nothing

			If TypeOf oSender Is Control AndAlso DirectCast(oSender, Control).Parent IsNot Nothing Then
				DirectCast(oSender, Control).Parent.Controls.Clear()
			End If
			If TypeOf oSender Is IDisposable Then DirectCast(oSender, IDisposable).Dispose()
		Catch ex As Exception
			mdLogger.SilentlyIgnoreException(ex)
		Finally
			oLock.ReleaseAction()

		End Try

		If Not mbDisableRequeryOnFormClose Then
			BeginAsynchronousRequery(True)
		End If

	End Sub

End Class
