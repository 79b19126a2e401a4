' Holds the state of one user session: its ID and type, data block, user and rights manager, MRU
' lists, favourite and observer link lists that load on first read, and a set of "current" working
' values. Locks between sessions are rows in Config_AS_ActionStatus. A clLockAction inserts a row
' for an action key and owner only when none exists, reads the row back to learn who holds it, and
' deletes it on release. CheckLockActionQuick answers from an in-memory list of all lock keys,
' reloaded when older than dMaxAge seconds. Each lock and release clears the list of
' mdGlobals.SessionInfo so its next check rereads the table.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Veldevik.Syntax
Imports eAgentur.Crypto
Imports eAgentur.Net.Tools
Imports mimevel.common

Public Class clSessionInfo
    Implements IDisposable

    ''' <summary>
    ''' Each Description is the prefix of the AS_Action value, and the caller's tag is appended to
    ''' it. enWiedervorlage with tag "123" gives "WV_123". Prefixes without an underscore, such as
    ''' "FondsCalc", are joined to the tag directly.
    ''' </summary>
    Public Enum enLockAction
        <DescriptionAttribute("FondsCalc")> enFondsCalc = 0
        <DescriptionAttribute("ProvCalc")> enProvCalc = 1
        <DescriptionAttribute("WV_")> enWiedervorlage = 2
        <DescriptionAttribute("Custom_")> enCustom = 3
        <DescriptionAttribute("BatchJob_")> enBatchJob = 4
        <DescriptionAttribute("Sync_")> enSync = 5
        <DescriptionAttribute("EBriefSpooler_")> enEBriefSpooler = 6
        <DescriptionAttribute("ImportAssign_")> enImportAssign = 7
        <DescriptionAttribute("Edit_")> enEditing = 8
        <DescriptionAttribute("Scanmanager")> enScanManager = 9
        <DescriptionAttribute("PaymentTransaction_")> enPaymenttransactions = 10
        <DescriptionAttribute("DataRecord_")> enDataRecord = 11
        <DescriptionAttribute("SetSettings")> enSetSettings = 12
        <DescriptionAttribute("Konfig-Management")> enConfigurationManagement = 13
        <DescriptionAttribute("Wizard_")> enWizard = 14
        <DescriptionAttribute("PaymentId_")> enPaymentId = 15
        <DescriptionAttribute("ProvBooking_")> enProvBooking = 16
        <DescriptionAttribute("ProvPayOut_")> enProvPayOut = 17
        <DescriptionAttribute("AssetForecast_")> enAssetForecast = 18
        <DescriptionAttribute("CalcSollTransactions_")> enCalcSollTransactions = 19
        <DescriptionAttribute("Unlock_")> enUnlock_finished = 20
        <DescriptionAttribute("UnlockSoft_")> enUnlock_soft = 21
    End Enum

    ''' <summary>
    ''' The name of the value without its "en" prefix becomes part of the session ID.
    ''' </summary>
    Public Enum enSessionType
        enFrontdesk = 0
        enBackoffice = 1
        enOpenData = 2
    End Enum

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '...' SQL literal, e.g. O'Neil becomes
    ''' O''Neil. Every value the lock SQL embeds goes through here.
    ''' </summary>
    Private Shared Function QuoteSQL(strValue As String) As String
        Return Replace(strValue, "'", "''")
    End Function

    ''' <summary>
    ''' One attempt at one named lock, identified by action prefix plus tag plus owner. The
    ''' mstrLockOwner fields mirror the table row as FillLockOwner last read it, and Success
    ''' compares them with this instance's own session ID.
    ''' </summary>
    Public Class clLockAction
        Implements IDisposable

        Private moDataEngine As clDataEngine
        Private mnAction As enLockAction
        Private mstrOwner As String
        ''' <summary>
        ''' The value written as AS_SessionID. CreateLockAction builds it from user ID and ticks, so
        ''' two lock objects of the same user compete like two different sessions.
        ''' </summary>
        Private mstrSessionID As String
        Private mstrTag As String
        ''' <summary>
        ''' Filled only by FillLockOwner; a read that finds no row leaves the previous values in
        ''' place.
        ''' </summary>
        Private mstrLockOwnerSessionID As String
        Private mdLockOwnerCreated As DateTime
        Private mstrLockOwnerCreatedBy As String
        Private mstrLockOwnerHostName As String
        Private mnLockOwnerProcessID As Integer

        Public Sub New(oDataEngine As clDataEngine, nAction As enLockAction, strOwner As String, strSessionID As String, strTag As String)
            moDataEngine = oDataEngine
            mnAction = nAction
            mstrOwner = strOwner
            mstrSessionID = strSessionID
            mstrTag = strTag
        End Sub

        Public ReadOnly Property Tag() As String
            Get
                Return mstrTag
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Return mstrSessionID = mstrLockOwnerSessionID
            End Get
        End Property

        Public ReadOnly Property LockOwnerCreatedBy() As String
            Get
                Return mstrLockOwnerCreatedBy
            End Get
        End Property

        ''' <summary>
        ''' The main part comes from _T and is followed by a space. The sub part names the locking
        ''' user, workstation, date and time, worded for a record, a folder or any other action.
        ''' Trim removes the leftover space when only one part is requested.
        ''' </summary>
        Public Function GetWarnMessage(Optional bMainMsg As Boolean = True, Optional bSubMsg As Boolean = True) As String
            If mnAction = enLockAction.enDataRecord Then
                Return Trim((If(bMainMsg, _T("", Nothing) & " ", "")) & (If(bSubMsg, _TF("Der Benutzer {0} (Arbeitsstation {1}) sperrt seit {2} {3} diesen Datensatz.", mstrLockOwnerCreatedBy, mstrLockOwnerHostName, mdLockOwnerCreated.ToShortDateString(), mdLockOwnerCreated.ToShortTimeString()), "")))
            ElseIf mnAction = enLockAction.enScanManager Then
                Return Trim((If(bMainMsg, _T("", Nothing) & " ", "")) & (If(bSubMsg, _TF("Der Benutzer {0} (Arbeitsstation {1}) sperrt seit {2} {3} diesen Ordner.", mstrLockOwnerCreatedBy, mstrLockOwnerHostName, mdLockOwnerCreated.ToShortDateString(), mdLockOwnerCreated.ToShortTimeString()), "")))
            Else
                Return Trim((If(bMainMsg, _T("", Nothing) & " ", "")) & (If(bSubMsg, _TF("Der Benutzer {0} (Arbeitsstation {1}) sperrt seit {2} {3} diese Aktion.", mstrLockOwnerCreatedBy, mstrLockOwnerHostName, mdLockOwnerCreated.ToShortDateString(), mdLockOwnerCreated.ToShortTimeString()), "")))
            End If
        End Function

        ''' <summary>
        ''' Shows the main part as heading and the sub part as text in a warning dialog with the
        ''' given options, and passes on ShowInfo's return value.
        ''' </summary>
        Public Function ShowWarnMessage(Optional arrOptions() As String = Nothing) As Integer
            Return ShowInfo(Nothing, _T("", Nothing), GetWarnMessage(True, False), GetWarnMessage(False, True), Nothing, arrOptions, TaskDialog.TaskDialogIcon.Warning, False, -1, -1)
        End Function

        ''' <summary>
        ''' A single INSERT ... SELECT ... WHERE 0 = COUNT(*) adds the row only when no row for the
        ''' same action key and owner exists; otherwise nothing is written. FillLockOwner then reads
        ''' whichever row is present, this session's or the earlier holder's. Host name and process
        ''' ID are stored so LockAction can later detect a holder whose process is gone.
        ''' </summary>
        Private Sub LockActionInternal()
            Dim strSQL As String
            Dim strAction As String

            strAction = GetDescription(mnAction) & mstrTag

            strSQL = "INSERT INTO Config_AS_ActionStatus (AS_Action, AS_Owner, AS_SessionID, AS_Changed, AS_Created, AS_CreatedBy, AS_HostName, AS_ProcessID)" _
                & " SELECT '" & QuoteSQL(strAction) & "', '" & QuoteSQL(mstrOwner) & "', '" & QuoteSQL(mstrSessionID) & "', -1, GetDate(), '" & QuoteSQL(mdGlobals.User.UserID) & "', '" & QuoteSQL(System.Net.Dns.GetHostName) & "', " & System.Diagnostics.Process.GetCurrentProcess.Id _
                & vbNewLine & "WHERE 0 = (SELECT COUNT(*) FROM Config_AS_ActionStatus WHERE AS_Action = '" & QuoteSQL(strAction) & "' AND AS_Owner = '" & QuoteSQL(mstrOwner) & "')"

            moDataEngine.ExecLayer.Execute(strSQL, True, -1, True)

            ' Success is decided by this read, not by whether the insert wrote a row.
            FillLockOwner()

            ' Lock state changed, so the quick-check list must be reloaded on its next use.
            mdGlobals.SessionInfo.ClearLockCache()
        End Sub

        ''' <summary>
        ''' Compares the ID against every process on this machine. Any exception counts as "not
        ''' running", which LockAction treats as a dead holder on the same host.
        ''' </summary>
        Public Shared Function ProcessExists(nProcessId As Integer) As Boolean
            Try
                Dim arr = Process.GetProcesses()

                For Each proc In arr
                    If proc.Id = nProcessId Then
                        Return True
                    End If
                Next

                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Tries to take the lock and returns Success. If another session holds it and the row is
        ''' older than lTTLHours, or was made on this host by a process that no longer exists, the
        ''' row is force-deleted and the lock is tried again. Example: a row created 10 hours ago
        ''' with the default TTL of 8 is stale and gets taken over.
        ''' </summary>
        Public Function LockAction(Optional lTTLHours As Double = 8) As Boolean
            LockActionInternal()

            If mstrSessionID <> mstrLockOwnerSessionID AndAlso (mdLockOwnerCreated.AddHours(lTTLHours) <= Now() OrElse (mstrLockOwnerHostName = System.Net.Dns.GetHostName AndAlso Not ProcessExists(mnLockOwnerProcessID))) Then
                'Dieser eine Thread darf versuchen die sessions zu überschreiben 
                ReleaseAction(True)
                Return LockAction()
            Else
                Return mstrSessionID = mstrLockOwnerSessionID
            End If
        End Function

        ''' <summary>
        ''' Unforced release: the row is deleted only if this instance is the current holder.
        ''' </summary>
        Public Sub ReleaseAction()
            ReleaseAction(False)
        End Sub

        ' The end of a Using block releases the action; a lock of another session stays.
        Public Sub Dispose() Implements IDisposable.Dispose
            ReleaseAction()
        End Sub

        ''' <summary>
        ''' The DELETE matches the holder session ID last read, not this instance's own, so a forced
        ''' release removes exactly the row FillLockOwner saw. If the lock changed hands since that
        ''' read, nothing is deleted. The holder is read again and the lock cache cleared in every
        ''' case.
        ''' </summary>
        Friend Sub ReleaseAction(bForce As Boolean)
            Dim strSQL As String
            Dim strAction As String

            strAction = GetDescription(mnAction) & mstrTag

            strSQL = "DELETE FROM Config_AS_ActionStatus WHERE" _
            & " AS_Action = '" & QuoteSQL(strAction) & "'" _
            & " AND AS_Owner = '" & QuoteSQL(mstrOwner) & "'" _
            & " AND AS_SessionID = '" & QuoteSQL(mstrLockOwnerSessionID) & "'"
            ' Without force, another session's lock is left untouched.
            If bForce OrElse mstrSessionID = mstrLockOwnerSessionID Then
                moDataEngine.ExecLayer.Execute(strSQL, True, -1, True)
            End If

            FillLockOwner()

            mdGlobals.SessionInfo.ClearLockCache()
        End Sub

        ''' <summary>
        ''' Reads the first row for this action key and owner. The conditional insert keeps it to
        ''' one row per key and owner.
        ''' </summary>
        Private Sub FillLockOwner()
            Dim dt As DbDataReader
            Dim strSQL As String
            Dim strAction As String

            strAction = GetDescription(mnAction) & mstrTag

            strSQL = "SELECT AS_SessionID, AS_Created, AS_CreatedBy, AS_HostName, AS_ProcessID FROM Config_AS_ActionStatus" _
            & " WHERE AS_Action = '" & QuoteSQL(strAction) & "'" _
            & " AND AS_Owner = '" & QuoteSQL(mstrOwner) & "'"

            ' SequentialAccess requires columns to be read in index order, which the GetValue(0)
            ' to GetValue(4) sequence below follows.
            dt = moDataEngine.ExecLayer.ExecuteDataReader(strSQL, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)

            If dt.HasRows Then
                If dt.Read Then
                    mstrLockOwnerSessionID = mdTypes.MakeText(dt.GetValue(0))
                    mdLockOwnerCreated = CType(dt.GetValue(1), Date)
                    mstrLockOwnerCreatedBy = mdTypes.MakeText(dt.GetValue(2))
                    mstrLockOwnerHostName = mdTypes.MakeText(dt.GetValue(3))
                    mnLockOwnerProcessID = mdTypes.MakeInt(dt.GetValue(4))
                End If
            End If

            dt.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Seconds a loaded lock list is reused by CheckLockActionQuick.
    ''' </summary>
    Const dMaxAge As Integer = 5

    ''' <summary>
    ''' Built in the constructor as optional "SYSTEM-", the cleaned user ID, a space, the type name,
    ''' "-" and the creation ticks.
    ''' </summary>
    Private mstrSessionID As String
    Private mlSessionType As enSessionType
    ''' <summary>
    ''' Holds AS_Action joined with AS_Owner for every lock row; Nothing forces a reload.
    ''' </summary>
    Private moLockCache As List(Of String)
    Public Property User As clUser
    Public Property RightsManager As clRightsManagement
    Private mcolMRULIsts As New Dictionary(Of String, clMRUList)
    ''' <summary>
    ''' An empty key, or the enIxbeRen software, maps to the shared key "MRUList". Each list is
    ''' created on first request and kept for the life of the session.
    ''' </summary>
    Default Public ReadOnly Property MRUList(strKey As String) As clMRUList
        Get
            If IsEmpty(strKey) OrElse Software = enSoftware.enIxbeRen Then
                strKey = "MRUList"
            End If

            If Not mcolMRULIsts.ContainsKey(strKey) Then
                mcolMRULIsts(strKey) = New clMRUList(strKey)
            End If

            Return mcolMRULIsts(strKey)
        End Get
    End Property

    Private mFAVListInternal As List(Of clLink) = Nothing
    Private mObserverListInternal As List(Of clLink) = Nothing
    ''' <summary>
    ''' Loaded from the database on the first read. Setting Nothing makes the next read reload it.
    ''' </summary>
    Public Property FAVList As List(Of clLink)
        Get
            If mFAVListInternal Is Nothing Then
                InitFavListInternal()
            End If
            Return mFAVListInternal
        End Get
        Set(value As List(Of clLink))
            mFAVListInternal = value
        End Set
    End Property

    Public Property ObserverList As List(Of clLink)
        Get
            If mObserverListInternal Is Nothing Then
                InitObserverListInternal()
            End If
            Return mObserverListInternal
        End Get
        Set(value As List(Of clLink))
            mObserverListInternal = value
        End Set
    End Property

    ''' <summary>
    ''' Set at the end of the constructor, so the DataBlock setter sees False while the constructor
    ''' runs.
    ''' </summary>
    Public IsDefaultSession As Boolean = False

    Private mDataBlock As clDataBlock = Nothing

    ''' <summary>
    ''' On the default session an existing data block may be replaced by another one, but setting
    ''' Nothing throws.
    ''' </summary>
    Public Property DataBlock As clDataBlock
        Set(value As clDataBlock)
            If IsDefaultSession AndAlso mDataBlock IsNot Nothing AndAlso value Is Nothing Then
                Throw New Exceptions.MimevelException("Datablock on Defaultsession kill is not allowed")
            End If

            mDataBlock = value
        End Set
        Get
            Return mDataBlock
        End Get
    End Property

    Public Property NotificationList As clNotificationlist = New clNotificationlist()

    Public Sub New(oDataBlock As clDataBlock, oUser As clUser, Optional bDefaultSession As Boolean = False)
        Me.New(oDataBlock, oUser, enSessionType.enBackoffice, bDefaultSession)
    End Sub

    Private Shared gmoSessionTypeNameCache As New Concurrent.ConcurrentDictionary(Of enSessionType, String)
    ''' <summary>
    ''' Example: enBackoffice becomes "Backoffice". Results are cached in a shared concurrent
    ''' dictionary. TryAdd ignores a second thread's duplicate, which holds the same string.
    ''' </summary>
    Private Shared Function GetSessionTypeName(nSessionType As enSessionType) As String
        Dim oResult As String = Nothing

        If gmoSessionTypeNameCache.TryGetValue(nSessionType, oResult) Then
            Return oResult
        End If

        oResult = nSessionType.ToString()

        If oResult.StartsWith("en") Then
            oResult = oResult.Substring(2)
        End If

        gmoSessionTypeNameCache.TryAdd(nSessionType, oResult)

        Return oResult
    End Function

    ''' <summary>
    ''' Frontdesk sessions get the rights of a special built-in user; all other types use the
    ''' session's own user. It needs mlSessionType, User and DataBlock set first.
    ''' </summary>
    Private Sub InitUserRights()
        If mlSessionType = enSessionType.enFrontdesk Then
            RightsManager = New clRightsManagement(DataBlock, New clUser(SessionInfo.DataBlock, "Frontdesk-Api-Default-User", clUser.enUserType.enUserSpecial, True))
        Else
            RightsManager = New clRightsManagement(DataBlock, User)
        End If
    End Sub

    ''' <summary>
    ''' Builds a separate non-default session for another user, with a new data block from this
    ''' session's data engine named after that user's ID.
    ''' </summary>
    Friend Function GetSessionInfo(oUser As clUser, enSessionType As enSessionType) As clSessionInfo
        Dim oResult As New clSessionInfo(DataBlock.GetDataEngine.GetNewDataBlock("GetSessioninfo_" & oUser.UserID, True), oUser, enSessionType)
        Return oResult
    End Function

    ''' <summary>
    ''' Order matters: DataBlock and the session type come first, because the session ID and
    ''' InitUserRights read them.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oUser As clUser, enSessionType As enSessionType, Optional bDefaultSession As Boolean = False)
        Me.DataBlock = oDataBlock
        mlSessionType = enSessionType

        Dim strSessionType As String = GetSessionTypeName(mlSessionType)

        ' The regex turns backslash, slash and colon in the user ID into underscores, e.g. a\b as
        ' a default backoffice session gives "SYSTEM-a_b Backoffice-" followed by the ticks.
        mstrSessionID = If(bDefaultSession, "SYSTEM-", "") & Regex.Replace(oUser.UserID, "[\\/:]", "_") & " " & strSessionType & "-" & DateAndTime.Now.Ticks.ToString
        Me.User = oUser
        InitUserRights()
        AccessTimestamp = DateAndTime.Now
        IsDefaultSession = bDefaultSession

        ' While DB settings are not ready, CurrentArchiveReport keeps its default of False.
        If Settings.DBSettingsReady Then
            CurrentArchiveReport = Settings.DBProps.ForceArchiveReports.Value
        End If
    End Sub

    Public ReadOnly Property SessionID() As String
        Get
            Return mstrSessionID
        End Get
    End Property

    Public ReadOnly Property SessionType() As enSessionType
        Get
            Return mlSessionType
        End Get
    End Property

    ''' <summary>
    ''' An existing list object is cleared and refilled rather than replaced, so holders of the
    ''' reference see the new content. Favourite links aimed at this user are loaded, ordered by
    ''' Seqnb.
    ''' </summary>
    Private Sub InitFavListInternal()
        If mFAVListInternal Is Nothing Then
            mFAVListInternal = New List(Of clLink)
        Else
            mFAVListInternal.Clear()
        End If

        With New clSQLQueryNew(xtbl.LK.Table, Nothing)
            .Where.AddSimplePart(xtbl.LK.Type, clLink.enLinktype.enLink_enFavorite)
            .Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(Me.User.UserID, xtbl.US.Table), xtbl.LK.TargetID, xtbl.LK.TargetOwner, xtbl.LK.TargetTable))
            .Where.AddSimplePart(xtbl.LK.ConcernTable, "90", enClause_Operator.Modifier_NOT)
            .Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.LK.Seqnb, False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
            mFAVListInternal.AddRange(.GetRows(Of clLink)(DataBlock, Function(d As clDataBlock, r As clRowData) New clLink(d, r)))
        End With

        ' Moves entries from the "FAVList" MRU list into favourite links. An entry whose
        ' identifier is not yet a link becomes a new link, queued in one bulk save. Every entry is
        ' removed from the MRU list either way.
        Dim oMRUList As New clMRUList("FAVList")
        Dim oBulk = New clRowObjectsBulk

        For Each oEntry In oMRUList.GetList(DataBlock)
            If mFAVListInternal.Find(Function(oLink) oLink.ConcernIdentifier.Equals(oEntry.Identifier)) Is Nothing Then
                Dim oItem As New clLink(DataBlock)

                oItem.TargetIdentifier = New clRowIdentifier(User.UserID, xtbl.US.Table)
                oItem.ConcernIdentifier = oEntry.Identifier
                oItem.Typ = clLink.enLinktype.enLink_enFavorite
                oItem.SaveBulk(oBulk)
                mFAVListInternal.Add(oItem)
            End If

            oMRUList.Remove(oEntry)
        Next

        oBulk.Save(DataBlock, Nothing, Nothing, True, Nothing)
    End Sub

    Public Sub UpdateFavList()
        InitFavListInternal()
    End Sub


    ''' <summary>
    ''' Loads change-observer links aimed at this user, with a software-specific set of values
    ''' excluded. An existing list is not cleared here, so rows are added to what it already holds.
    ''' </summary>
    Private Sub InitObserverListInternal()
        If mObserverListInternal Is Nothing Then
            mObserverListInternal = New List(Of clLink)
        End If

        With New clSQLQueryNew(xtbl.LK.Table, Nothing)
            .Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enChangeObserver)
            .Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(Me.User.UserID, xtbl.US.Table), "C4800", "C4802", "C4801"))

            If Software = enSoftware.enIxbeRen Then
                .Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clConditionIn("C4806", New String() {"H0", "I0", "P2", "Q0", "Q2", "Q3", "R0", "R2", "R7", "S0", "S3"}).GetSQL))
            ElseIf Software = enSoftware.enDalmeRia Then
                .Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clConditionIn("C4806", New String() {"10", "20", "50", "80", "7C"}).GetSQL))
            End If

            .Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("C4000", False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
            mObserverListInternal.AddRange(.GetRows(Of clLink)(DataBlock, Function(d As clDataBlock, r As clRowData) New clLink(d, r)))
        End With

    End Sub

    Public Sub UpdateObserverList()
        InitObserverListInternal()
    End Sub

    Public Property CurrentTransaction As Integer
    Public Property CurrentSollTransaction As Integer
    Public Property CurrentToDos As String()
    Public Property CurrentCalcTerm As New clCalcTerms
    Public Property CurrentDate As Date
    Public Property CurrentPrinter As String
    Public Property CurrentArchiveReport As Boolean
    Public Property CurrentCases As New clCaseList
    ''' <summary>
    ''' Milliseconds since midnight at the time the session object was created.
    ''' </summary>
    Public Property StartTimestamp As Double = DateAndTime.Now.TimeOfDay.TotalMilliseconds
    Public Property AccessTimestamp As Date
    Public Property Cache As New clCache

    Public Property Apps As IEnumerable(Of Object)
    Public Property EntityToApp As Dictionary(Of String, Object)

    Public Property SecurityKey As String
    Public Property Secrets As List(Of clSecretHelper) = New List(Of clSecretHelper)

    ''' <summary>
    ''' Loads the user and, when it is a group, collects the group's members through
    ''' GetAllGroupUsersRecursive, which also fills that group's cache entry.
    ''' </summary>
    Public Shared Sub ReloadUserRights(oDataBlock As clDataBlock, strUser As String)
        Dim allGrps As New List(Of String)

        Dim oCachedUser = New clUserWeb(oDataBlock, strUser, "")

        allGrps.Add(strUser)

        If oCachedUser.UserType = clUser.enUserType.enGroup Then
            allGrps.AddRange(GetAllGroupUsersRecursive(oDataBlock, strUser))
        End If
    End Sub

    ''' <summary>
    ''' Cached in the default session's data block cache under recursive_users_from_group_ plus the
    ''' group name, so the query runs only when no entry exists. The recursive CTE starts with the
    ''' direct members, then adds members of any member that is itself a group. Example: G contains
    ''' H and H contains u1, giving H and u1. A null list from the query yields an empty array.
    ''' </summary>
    Private Shared Function GetAllGroupUsersRecursive(oDataBlock As clDataBlock, strUserGroup As String) As String()
        Return DefaultSessionInfo.DataBlock.Cache.GetCacheEntryOrCreate(Of String())($"recursive_users_from_group_{strUserGroup}",
                                                                                     {"9A"},
                                                                                     Function()
                                                                                         Dim allGrpUsers As New List(Of String)

                                                                                         Dim oEngine = oDataBlock.GetDataEngine()
                                                                                         Dim coCallOnRowAdd As Boolean = False

                                                                                         Dim strSQLUserList As String = $"WITH RecursiveUserHierarchy AS (
									SELECT UG_ContainedUser, UG_Group
									FROM Config_UG_GroupUsers
									WHERE UG_Group = '{QuoteSQL(strUserGroup)}'

									UNION ALL

									SELECT u.UG_ContainedUser, u.UG_Group
									FROM Config_UG_GroupUsers u
									JOIN RecursiveUserHierarchy uh ON uH.UG_ContainedUser = u.UG_Group
							)

							SELECT UG_ContainedUser FROM RecursiveUserHierarchy"

                                                                                         Dim arrSecrets = oEngine.GetListFromQuery(strSQLUserList, coCallOnRowAdd, False, Nothing, True, -1)

                                                                                         If Not arrSecrets Is Nothing Then
                                                                                             For Each strUserName In arrSecrets
                                                                                                 allGrpUsers.Add(strUserName)
                                                                                             Next
                                                                                         End If

                                                                                         Return allGrpUsers.ToArray
                                                                                     End Function)
    End Function


    ''' <summary>
    ''' The lock's session ID is user ID plus "-" plus ticks, separate from this session's
    ''' SessionID, so every lock object is its own holder.
    ''' </summary>
    Public Function CreateLockAction(oDataEngine As clDataEngine, nAction As enLockAction, strOwner As String, Optional Tag As String = "") As clLockAction
        Return New clLockAction(oDataEngine, nAction, strOwner, User.UserID & "-" & DateAndTime.Now.Ticks.ToString, Tag)
    End Function

    ''' <summary>
    ''' The key searched is description plus tag plus owner, which matches the AS_Action and
    ''' AS_Owner columns joined, because AS_Action holds description plus tag. Example: enEditing,
    ''' tag "7", owner "X" looks for "Edit_7X". dLoadTime is a Static local, kept for this instance
    ''' between calls.
    ''' </summary>
    Public Function CheckLockActionQuick(oDataEngine As clDataEngine, nAction As enLockAction, strOwner As String, Optional Tag As String = "") As Boolean
        Static dLoadTime As Long = 0

        Dim oLockCache As List(Of String) = moLockCache

        ' Reloads when the list was cleared or was loaded more than dMaxAge (5) seconds ago.
        If oLockCache Is Nothing OrElse dLoadTime < DateAndTime.Now.AddSeconds(-dMaxAge).Ticks Then
            oLockCache = New List(Of String)
            moLockCache = oLockCache

            Try
                ' NOLOCK reads the table without waiting on writers. The timeout is three times
                ' the configured command timeout.
                Dim oReader = DataBlock.ExecLayer.ExecuteDataReader("SELECT AS_Action " & DBLayer.SQL_CONCAT_STRING & " AS_Owner FROM Config_AS_ActionStatus WITH(NOLOCK)", Nothing, Nothing, True, False, Settings.DBProps.CommandTimeOut.Value * 3, CommandBehavior.SequentialAccess)
                If oReader IsNot Nothing Then
                    If oReader.HasRows Then
                        Do While oReader.Read
                            oLockCache.Add(MakeText(oReader.GetValue(0)))
                        Loop
                    End If

                    oReader.Close()

                    dLoadTime = Now.Ticks
                End If
            Catch ex As Exception
                ' After a failed read the empty list stays in use, so the check returns False.
                ' dLoadTime is not advanced, so the next call tries again.
                SilentlyIgnoreException(ex)
            End Try
        End If

        Return oLockCache.Contains(GetDescription(nAction) & Tag & strOwner)
    End Function


    ''' <summary>
    ''' Reloads the user through the default session's data block. RightsManager is not rebuilt
    ''' here.
    ''' </summary>
    Public Sub RefreshUser()
        User = New clUserWeb(DefaultSessionInfo.DataBlock, User.UserID, "")
    End Sub

    Public Sub ClearLockCache()
        moLockCache = Nothing
    End Sub

    ''' <summary>
    ''' Every step runs in one Try, so an exception stops the remaining steps and is swallowed.
    ''' SuppressFinalize runs in every case.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            DataBlock.Dispose()

            User.Dispose()
            Cache.Dispose()
            Apps = Nothing
            FAVList = Nothing
            RightsManager.Dispose()

            If Cache IsNot Nothing Then
                Cache.Dispose()
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Adding and lookups lock on this list; GetInteractions returns the stored list object itself.
    ''' </summary>
    Dim mInteractions As New List(Of clUserInteraction)
    Public Sub AddInteraction(ui As clUserInteraction)
        SyncLock mInteractions
            mInteractions.Add(ui)
        End SyncLock
    End Sub
    Public Sub RemoveInteraction(ui As clUserInteraction)
        mInteractions.Remove(ui)
    End Sub

    Public Function GetInteraction(id As String) As clUserInteraction
        Dim oResult As clUserInteraction

        SyncLock mInteractions
            oResult = mInteractions.FirstOrDefault(Function(i) i.Id = id)
        End SyncLock

        Return oResult
    End Function

    Public Function GetInteractions() As IEnumerable(Of clUserInteraction)
        Dim oResult As IEnumerable(Of clUserInteraction)

        SyncLock mInteractions
            oResult = mInteractions
        End SyncLock

        Return oResult
    End Function

End Class
