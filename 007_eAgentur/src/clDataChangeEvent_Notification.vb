' Turns row changes reported by the change-event manager into stored user notifications, processed
' on one shared background thread. Run builds the row as it looks after the change, waits while
' the changing block's transaction is still running, and then queues two actions. The first is
' NotifyChange, which dispatches by table ID to a per-table handler that fills message, type,
' targets and recipients into a clNotificationEventArgs. The second is NotifyChangedDataRecord,
' which serves the observer tables named in the settings. Both end in SaveNotifications, which
' raises extension events, bulk-saves one notification row per target and user, and pushes user
' keys to SocketPushEndpoint. All queued work goes through one cloned data block that Run creates
' the first time it finds none.
Option Strict On

Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.Concurrent
Imports eAgentur.xtbl

Public Class clDataChangeEvent_Notification : Inherits clDataChangeEventMgr.clMessage

    Friend Const NOTIFICATION_THREAD_NAME = "clDataChangeEvent_Notification.Worker"
    ''' <summary>
    ''' FIFO queue of pending notification actions. A default BlockingCollection is backed by a
    ''' ConcurrentQueue, so the single worker runs actions in the order they were pushed.
    ''' </summary>
    Private Shared NotificationStack As New BlockingCollection(Of System.Action)
    ''' <summary>
    ''' Started by the shared constructor. As a background thread it does not keep the process
    ''' alive, and StopBackgroundWorker sets it to Nothing.
    ''' </summary>
    Private Shared WithEvents WorkerThread As New Thread(AddressOf NotificationWorker) With {.Name = NOTIFICATION_THREAD_NAME, .IsBackground = True}
    ''' <summary>
    ''' Created lazily by Run from the default session's block and then handed to every queued
    ''' action, so handlers query and save through this one block on the worker thread.
    ''' </summary>
    Private Shared NotificationDataBlock As clDataBlock = Nothing
    ''' <summary>
    ''' Keyed by record WebFullID. An entry that is present makes NotifyChangedDataRecord skip that
    ''' record.
    ''' </summary>
    Private Shared NotifiedRecordsCache As New clCache()
    ''' <summary>
    ''' Checked by the worker loop before each Take. Clearing it alone does not wake a worker
    ''' blocked in Take, which is why StopBackgroundWorker also interrupts the thread.
    ''' </summary>
    Friend Shared WorkerThreadRun As Boolean = True

    ''' <summary>
    ''' Runs once, before the class is first used, so the worker is already waiting when Run queues
    ''' its first action.
    ''' </summary>
    Shared Sub New()
        WorkerThread.Start()
    End Sub

    ''' <summary>
    ''' Optional callback, invoked with each recipient user key after notification rows are saved;
    ''' when it is Nothing, no push happens.
    ''' </summary>
    Public Shared SocketPushEndpoint As Action(Of String)

    ''' <summary>
    ''' Called by the change-event manager for each row change. Returns Nothing in every case, and
    ''' any exception is logged, so a failing notification does not reach the caller. The row copy
    ''' and the session are captured by the queued lambdas, so the actions use them after Run has
    ''' returned.
    ''' </summary>
    Public Overrides Function Run(ByVal oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSession As clDataChangeEventMgr.clSession) As Object
        Try
            Dim oRowData As clRowData

            ' For inserts the new row is already complete. For other changes the old row is cloned
            ' and each field in DiffRow is written over it. For example, an old row with A=1 and
            ' B=x and a diff holding A=2 gives A=2, B=x.
            If (lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew) > 0 Then
                oRowData = oSession.RowNew.Clone
            Else
                oRowData = oSession.RowOld.Clone
                For Each oField As clRowData.clFieldData In oSession.DiffRow.ToFieldDataArray
                    oRowData.SetFieldData(oField)
                Next
            End If

            ' Cloned with its rows only once; every later call and every queued action reuses this
            ' block.
            If NotificationDataBlock Is Nothing Then
                NotificationDataBlock = DefaultSessionInfo.DataBlock.Clone(NameOf(clDataChangeEvent_Notification), clDataBlock.enCloneFlags.CloneRows, True)
            End If

            ' While the changing block's transaction is running, queuing is deferred. A pool task
            ' polls every 100 ms until the transaction ends or the block is disposed, and only
            ' then pushes the two actions.
            If oDataBlock.ExecLayer.TransactionRunning Then
                Task.Run(
                    Sub()
                        Do While oDataBlock.IsDisposed = False AndAlso oDataBlock.ExecLayer.TransactionRunning
                            Thread.Sleep(100)
                        Loop
                        ' Each action gets its own clNotificationEventArgs, so recipients, targets
                        ' and messages set by NotifyChange do not carry over into
                        ' NotifyChangedDataRecord.
                        NotificationStackPush(New System.Action(Sub() NotifyChange(NotificationDataBlock, New clNotificationEventArgs(oRowData, lType, oSession))))
                        NotificationStackPush(New System.Action(Sub() NotifyChangedDataRecord(NotificationDataBlock, New clNotificationEventArgs(oRowData, lType, oSession))))
                    End Sub)

            Else
                ' Same two actions as in the deferred path, queued at once. For one change,
                ' NotifyChange is queued before NotifyChangedDataRecord and therefore runs first.
                NotificationStackPush(New System.Action(Sub() NotifyChange(NotificationDataBlock, New clNotificationEventArgs(oRowData, lType, oSession))))
                NotificationStackPush(New System.Action(Sub() NotifyChangedDataRecord(NotificationDataBlock, New clNotificationEventArgs(oRowData, lType, oSession))))
            End If
        Catch oException As Exception
            LogFatal("clDataChangeEvent_Notifiction.Run", oException.Message, oException.StackTrace)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on the worker thread. The matching handler fills oArgs, and SaveNotifications then
    ''' decides from what was filled whether anything is written. Table IDs without a case here fall
    ''' through with untouched args.
    ''' </summary>
    Private Shared Sub NotifyChange(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        Select Case oArgs.NotificationRow.TableID
            Case "7U"
                NotifyRequestedDocument(NotificationDataBlock, oArgs)
            Case "7R"
                NotifyCase(NotificationDataBlock, oArgs)
            Case "7J"
                ' Inbox rows whose 7J810 value equals the notification recipient type leave before
                ' SaveNotifications, so they raise no events and create no rows.
                If oArgs.NotificationRow.FieldData("7J810", Nothing).ValueInteger = MakeInt(clInboxItem.enRecipientItemType.enNotification) Then Exit Sub
                NotifyInboxItem(NotificationDataBlock, oArgs)
            Case "7L"
                NotifyEventReference(NotificationDataBlock, oArgs)
            Case "7Q"
                NotifyFile(NotificationDataBlock, oArgs)
            Case "9T"
                NotifyTicket(NotificationDataBlock, oArgs)
            Case "Y1"
                NotifyWikiPage(NotificationDataBlock, oArgs)
        End Select

        SaveNotifications(oDataBlock, oArgs)
    End Sub

    ''' <summary>
    ''' Built-in tables joined with the two setting lists, each split on comma, space or semicolon.
    ''' For example, a setting of "AB; 7R" adds only "AB", because Union drops the duplicate 7R.
    ''' </summary>
    Public Shared ReadOnly Property NotificationTables As String()
        Get
            Return mgarrNotificationTables.Union(Settings.DBProps.NotificationSystemAdditionalNotificationTables.StringValue.Split({","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)).Union(Settings.DBProps.NotificationSystemObserverTables.StringValue.Split({","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)).Distinct.ToArray
        End Get
    End Property
    ''' <summary>
    ''' Tables with their own handler in NotifyChange. SaveNotifications also uses this list to
    ''' decide whether enNotifyTable is raised.
    ''' </summary>
    Private Shared ReadOnly mgarrNotificationTables As String() = {"7U",
        "7R",
        "7J",
        "7L",
        "7Q",
        "9T",
        "Y1"}

    ''' <summary>
    ''' Writes the notification rows. Extension events run first so they can supply or change
    ''' message, type and recipients before the checks that decide whether anything is saved.
    ''' </summary>
    Private Shared Sub SaveNotifications(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        ' Only for built-in tables whose handler left both the message empty and the type at -1
        ' (enNone) is enNotifyTable raised, which lets an extension supply them.
        If IsEmpty(oArgs.NotificationMessage) AndAlso oArgs.NotificationType = -1 AndAlso oArgs.NotificationRow.TableID.IsAnyOf(mgarrNotificationTables) Then
            DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enNotifyTable, oArgs)
        End If
        ' Raised on every call, even when nothing is saved afterwards.
        DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enAfterNotificationText, oArgs)
        ' Saving needs a type of 0 or more, a message, at least one target and approval from
        ' CheckNotification; failing any one of these writes nothing.
        If oArgs.NotificationType > -1 AndAlso IsNotEmpty(oArgs.NotificationMessage) AndAlso oArgs.Targets.Count > 0 AndAlso CheckNotification(oDataBlock, oArgs) Then
            ' Only types in these ranges raise enBeforeNotifyUser here. The built-in types 0, 101
            ' to 106 and 351 to 355 lie in none of them, and the case handlers already raise it in
            ' SetNotificationUsersOfCase.
            If Between(oArgs.NotificationType, 50, 100) OrElse
               Between(oArgs.NotificationType, 201, 250) OrElse
               Between(oArgs.NotificationType, 301, 350) OrElse
               Between(oArgs.NotificationType, 401, 450) Then
                DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enBeforeNotifyUser, oArgs)
            End If

            ' With no recipients nothing is saved and nothing is pushed, even when a message was
            ' built.
            If oArgs.DictUsers.Count > 0 Then

                Dim oBulk As New clRowObjectsBulk()

                ' One row per pair of target and user; for example, 2 targets and 3 users give 6
                ' notification rows, all saved together below.
                For Each oTarget In oArgs.Targets
                    For Each pair In oArgs.DictUsers
                        Dim oNotification As New clNotification(oDataBlock)

                        oNotification.Target = oTarget
                        ' The dictionary value is a table ID, resolved through TableMap to form
                        ' the user's row identifier.
                        oNotification.UserIdentifier = New clRowIdentifier(pair.Key, TableMap(pair.Value))

                        Dim strSubject = oArgs.NotificationMessage
                        ' The limit applies to the encoded length. Above 250, the excess plus 3 is
                        ' cut from the raw text and "..." is appended. For example, a
                        ' 260-character message with an encoded length of 260 keeps 247 characters
                        ' plus "...", 250 in all.
                        Dim intLength = Encode(strSubject).Length
                        If intLength > 250 Then
                            strSubject = String.Concat(oArgs.NotificationMessage.Substring(0, oArgs.NotificationMessage.Length - (intLength - 247)), "...")
                        End If
                        oNotification.Subject = strSubject
                        oNotification.NotificationType = oArgs.NotificationType
                        oNotification.Published = oArgs.Published
                        oNotification.SaveBulk(oBulk)
                    Next
                Next

                ' One bulk save for all rows built in the loops above.
                oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)

                ' The push happens after the save, once per user rather than once per target.
                If SocketPushEndpoint IsNot Nothing Then
                    For Each entry In oArgs.DictUsers
                        SocketPushEndpoint(entry.Key)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the users first, so recipients come only from the case or the assignee found here.
    ''' For the message, the document's target is preferred over the case, and the case over the
    ''' contact; with none of them set, the message is not touched.
    ''' </summary>
    Private Shared Sub NotifyRequestedDocument(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        Dim oRequestedDocument = New clRequestedDocument(oDataBlock, oArgs.NotificationRow)
        Dim oCase As clCase = Nothing

        oArgs.DictUsers.Clear()

        If IsNotEmpty(oRequestedDocument.CaseID) Then
            oCase = New clCase(oDataBlock, oRequestedDocument.CaseID)
        End If

        ' Message and type are set only for updates whose diff contains 7U67Q. In every other case
        ' only recipients and targets are set, and whether anything is saved then depends on what
        ' extensions add.
        If IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oArgs.Session.DiffRow.Fields.Contains(FieldMap("7U67Q")) Then
            ' An empty 7U67Q value in the diff selects the added type, and any other value the
            ' changed type. The message texts differ only in their last word.
            If oArgs.Session.DiffRow.FieldData("7U67Q", Nothing).Empty Then
                oArgs.NotificationType = enNotificationType.enRequestedDocumentFileAdded
                If oRequestedDocument.Target IsNot Nothing Then
                    oArgs.NotificationMessage = _TF("Es wurde für {0} ein angefordertes Dokument hinzugefügt.", oDataBlock.GetRecordCaption(oRequestedDocument.Target))
                    If oCase IsNot Nothing Then
                        oArgs.NotificationMessage &= _TF(" (Vorgang {0})", oCase.ID)
                    End If
                ElseIf oCase IsNot Nothing Then
                    oArgs.NotificationMessage = _TF("Es wurde für den Vorgang {0} ""{2}"" ({1}) ein angefordertes Dokument hinzugefügt.", oDataBlock.GetRecordCaption(oCase.Identifier), GetCaseTypeDesc(oDataBlock, oCase.Type), oCase.Subject)
                ElseIf IsNotEmpty(oRequestedDocument.ContactID) Then
                    oArgs.NotificationMessage = _TF("Es wurde ein von der Person {0} angefordertes Dokument hinzugefügt.", oDataBlock.GetRecordCaption(New clRowIdentifier(oRequestedDocument.ContactID, AD.Table)))
                End If
            Else
                oArgs.NotificationType = enNotificationType.enRequestedDocumentFileChanged
                If oRequestedDocument.Target IsNot Nothing Then
                    oArgs.NotificationMessage = _TF("Es wurde für {0} ein angefordertes Dokument geändert.", oDataBlock.GetRecordCaption(oRequestedDocument.Target))
                    If oCase IsNot Nothing Then
                        oArgs.NotificationMessage &= _TF(" (Vorgang {0})", oCase.ID)
                    End If
                ElseIf oCase IsNot Nothing Then
                    oArgs.NotificationMessage = _TF("Es wurde für den Vorgang {0} ""{2}"" ({1}) ein angefordertes Dokument geändert.", oDataBlock.GetRecordCaption(oCase.Identifier), GetCaseTypeDesc(oDataBlock, oCase.Type), oCase.Subject)
                ElseIf IsNotEmpty(oRequestedDocument.ContactID) Then
                    oArgs.NotificationMessage = _TF("Es wurde ein von der Person {0} angefordertes Dokument geändert.", oDataBlock.GetRecordCaption(New clRowIdentifier(oRequestedDocument.ContactID, AD.Table)))
                End If
            End If
        End If

        ' A case takes precedence: its users are notified and the case is the target. Without a
        ' case, only the assignee is notified, with the document's target or else the contact as
        ' target; with neither, no target is added.
        If oCase IsNot Nothing Then
            SetNotificationUsersOfCase(oDataBlock, oCase, oArgs.NotificationType, oArgs, GetCurrentModifier(oArgs))
            oArgs.Targets.Add(oCase.Identifier)
        ElseIf IsNotEmpty(oRequestedDocument.AssingnedTo) Then
            oArgs.AddNotificationUser(oRequestedDocument.AssingnedTo, "98")
            If oRequestedDocument.Target IsNot Nothing Then
                oArgs.Targets.Add(oRequestedDocument.Target)
            ElseIf IsNotEmpty(oRequestedDocument.ContactID) Then
                oArgs.Targets.Add(New clRowIdentifier(oRequestedDocument.ContactID, AD.Table))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts and deletes of cases produce nothing here. A status change in the diff wins over an
    ''' assignee change when both are present; with neither, no message is set, but target and
    ''' recipients still are.
    ''' </summary>
    Private Shared Sub NotifyCase(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        If IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.Update) Then
            Dim oCase As New clCase(oDataBlock, oArgs.NotificationRow)

            If oArgs.Session.DiffRow.ContainsField("7R801") Then
                oArgs.NotificationMessage = _TF("Der Status des Vorgangs ({4}) {0} ""{5}"" wurde von {1} von {2} auf {3} geändert.", oCase.Key, UserInformation.GetFullUserName(oArgs.NotificationRow.ModifiedBy), GetDescription(CType(oArgs.Session.RowOld.FieldData("7R801", Nothing).ValueInteger, clCase.enCaseStatus)), GetDescription(oCase.Status), GetCaseTypeDesc(oDataBlock, oCase.Type), oCase.Subject)
                oArgs.NotificationType = enNotificationType.enCaseStateChanged
            ElseIf oArgs.Session.DiffRow.ContainsField("7R803") Then
                oArgs.NotificationMessage = _TF("Der Bearbeiter des Vorgangs ({4}) {0} ""{5}"" wurde von {1} von {2} auf {3} geändert.", oCase.Key, UserInformation.GetFullUserName(oArgs.NotificationRow.ModifiedBy), oArgs.Session.RowOld.FieldData("7R803", Nothing).ValueString, oCase.AssignedTo, GetCaseTypeDesc(oDataBlock, oCase.Type), oCase.Subject)
                oArgs.NotificationType = enNotificationType.enCaseAssignedChanged
                ' The previous assignee is added unless they are the logged-on user.
                ' SetNotificationUsersOfCase below still removes them if they made the change.
                If oArgs.Session.RowOld.FieldData("7R803", Nothing).ValueString <> User.LogonUserID Then oArgs.AddNotificationUser(oArgs.Session.RowOld.FieldData("7R803", Nothing).ValueString, "98")
            End If
            oArgs.Targets.Add(oCase.Identifier)
            SetNotificationUsersOfCase(oDataBlock, oCase, oArgs.NotificationType, oArgs, GetCurrentModifier(oArgs))
        End If
    End Sub

    ''' <summary>
    ''' The debug flag switches off all inbox notifications. Message and type are set only for
    ''' inserts with a valid recipient identifier; updates add target and recipients but get no
    ''' text.
    ''' </summary>
    Private Shared Sub NotifyInboxItem(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        If Not IsDebugFlagTrue("NOTIFICATIONS_DISABLE_PORTALNOTIFICATIONS", False) Then
            Dim oInboxItem = New clInboxItem(oDataBlock, oArgs.NotificationRow)

            ' Items of the notification type are marked not to notify and lose the recipients
            ' collected so far, though the observers added at the end of this method are still
            ' added.
            If oInboxItem.Type = MakeInt(clInboxItem.enRecipientItemType.enNotification) Then
                oArgs.CanNotify = False
                oArgs.DictUsers.Clear()
            End If

            Dim oRIPortalTarget As New clRowIdentifier(oInboxItem.RecipientID, TableMap(oInboxItem.RecipientTable))

            If IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.AddNew) AndAlso IsValidIdentifier(oRIPortalTarget) Then
                oArgs.NotificationType = enNotificationType.enNewInboxItem
                oDataBlock.GetRow(oRIPortalTarget, False, False)
                oArgs.NotificationMessage = _TF("Neues Dokument für {0}", oDataBlock.GetRecordCaption(oRIPortalTarget))
            End If

            oArgs.Targets.Add(oInboxItem.Identifier)
            oArgs.Published = oInboxItem.Published

            ' Recipients are the watch-list observers of the portal recipient. See
            ' GetNotifictionUsersOfPortalTarget for which recipient tables yield any.
            For Each pair In GetNotifictionUsersOfPortalTarget(oDataBlock, oRIPortalTarget)
                oArgs.AddNotificationUser(pair.Key, pair.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Up to five attempts: after an exception it waits 5 seconds and tries again, and the first
    ''' pass that runs through leaves the loop. After five failures the args keep whatever the
    ''' failed passes had set.
    ''' </summary>
    Private Shared Sub NotifyFile(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        For intTry = 0 To 4
            Try
                Dim oFile As New clFile(oDataBlock, oArgs.NotificationRow)

                ' A file without a 7Q801 value produces no notification.
                If Not oArgs.NotificationRow.ContainsField("7Q801") Then Exit For
                If oArgs.NotificationRow.FieldData("7Q801", Nothing).Empty Then Exit For

                If IsNotEmpty(oFile.CaseID) Then
                    ' Only inserts, or updates that change 7Q801, count. The case must still
                    ' exist, otherwise the loop ends without a message.
                    If IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.AddNew) OrElse (IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oArgs.Session.DiffRow.Fields.Contains(FieldMap("7Q801"))) Then
                        Dim oCase As New clCase(oDataBlock, oFile.CaseID)
                        If Not oDataBlock.GetDataEngine.CheckIDExists(oCase.Identifier) Then Exit For

                        oArgs.NotificationMessage = _TF("Zum Vorgang ({2}) {0} ""{3}"" wurde von {1} eine Datei hinzugefügt.", oCase.Key, UserInformation.GetFullUserName(oArgs.Session.User), GetCaseTypeDesc(oDataBlock, oCase.Type), oCase.Subject)
                        oArgs.NotificationType = enNotificationType.enCaseAddedFile
                        oArgs.Targets.Add(oCase.Identifier)
                        SetNotificationUsersOfCase(oDataBlock, oCase, oArgs.NotificationType, oArgs, GetCurrentModifier(oArgs))
                    End If
                End If

                ' Files without a case are matched against requested documents whose 7U67Q equals
                ' the file's SequenceID.
                If IsEmpty(oFile.CaseID) Then
                    If IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.AddNew) OrElse (IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oArgs.Session.DiffRow.Fields.Contains(FieldMap("7Q801"))) Then
                        Dim oQuery = New clSQLQueryNew(RD.Table, enSqlFlags.None)
                        oQuery.Where.AddSimplePart("7U67Q", oFile.SequenceID)
                        For Each oRequestedDocument In oQuery.GetRows(Of clRequestedDocument)(oDataBlock, Function(oBlock As clDataBlock, oRow As clRowData) New clRequestedDocument(oBlock, oRow))
                            oArgs.NotificationType = enNotificationType.enRequestedDocumentFileAdded
                            If oRequestedDocument.Target IsNot Nothing Then
                                oArgs.Targets.Add(oRequestedDocument.Target)
                            End If

                            If IsNotEmpty(oRequestedDocument.AssingnedTo) Then
                                ' The assignee is told unless they made the change themselves, but
                                ' a diff containing 7Q805 notifies them anyway. With several
                                ' matching documents, the last one that passes sets the message.
                                If Not oRequestedDocument.AssingnedTo.Equals(oArgs.Session.User) OrElse oArgs.Session.DiffRow.ContainsField("7Q805") Then
                                    If IsNotEmpty(oRequestedDocument.AssingnedTo) Then oArgs.AddNotificationUser(oRequestedDocument.AssingnedTo, "98")
                                    oArgs.NotificationMessage = _TF("Es wurde für {0} ein angefordertes Dokument von {1} hinzugefügt.", oDataBlock.GetRecordCaption(oRequestedDocument.Target), UserInformation.GetFullUserName(oArgs.Session.User))
                                End If
                            End If
                        Next
                    End If
                End If
                Exit For
            Catch oException As Exception
                ' Pause before the next attempt; the exception is not logged.
                Thread.Sleep(5000)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Only ticket updates notify. The recipients are the ticket's creator and its last modifier,
    ''' minus the current session user.
    ''' </summary>
    Private Shared Sub NotifyTicket(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        Dim oTicket As New clTicket(oDataBlock, oArgs.NotificationRow)

        If IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.Update) Then
            oArgs.Targets.Add(oTicket.Identifier)
            If oArgs.Session.DiffRow.ContainsField("9T804") Then
                oArgs.NotificationMessage = _TF("Der Status des Tickets #{0} {1} wurde geändert", oTicket.Key, oTicket.Subject)
            Else
                oArgs.NotificationMessage = _TF("Änderung am Ticket #{0} {1}", oTicket.Key, oTicket.Subject)
            End If
            oArgs.NotificationType = enNotificationType.enTicketUpdate

            ' When the check passes and the creator value is a valid e-mail address, it is looked
            ' up in field 98805 of the user table. The first 98000 value found then replaces it;
            ' with no match, the raw creator value is kept.
            Dim oRowID = New clRowIdentifier(oTicket.CreatedBy, US.Table)
            If oDataBlock.GetDataEngine.CheckUniqueID(oRowID) AndAlso mdEMail.IsValidEMailAddress(oTicket.CreatedBy) Then
                Dim oSqlQuery = New clSQLQueryNew(US.Table, enSqlFlags.None)
                oSqlQuery.Fields.Add("98000")
                oSqlQuery.Where.AddSimplePart("98805", oRowID.Key)
                oSqlQuery.MaxRecords = 1
                Dim strMail = oDataBlock.GetDataEngine.GetStrFromQuery(oSqlQuery, False, Nothing)
                If IsNotEmpty(strMail) Then
                    oRowID = New clRowIdentifier(strMail, US.Table)
                End If
            End If
            oArgs.AddNotificationUser(oRowID.Key, "98")
            oArgs.AddNotificationUser(oArgs.NotificationRow.ModifiedBy, "98")

            ' The removal uses SessionInfo's user, not oArgs.Session.User as the other handlers
            ' do.
            oArgs.DictUsers.Remove(SessionInfo.User.UserID)
        End If
    End Sub

    ''' <summary>
    ''' Only updates notify, and only when a paragraph row with a non-empty Y16Y0 is found; the
    ''' first row returned is used.
    ''' </summary>
    Private Shared Sub NotifyWikiPage(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        If IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.Update) Then
            Dim oQueryParagraph = New clSQLQueryNew(YP.Table, enSqlFlags.None)
            oQueryParagraph.Fields.Add("Y1501")
            oQueryParagraph.Fields.Add("Y16Y0")
            oQueryParagraph.From.AddTable(YC.Table, JOIN_TYPE.INNER_JOIN)
            oQueryParagraph.Fields.Add("Y2800")
            oQueryParagraph.Where.AddSimplePart("Y1000", oArgs.NotificationRow.Key)
            oQueryParagraph.Where.AddSimplePart("Y1999", oArgs.NotificationRow.Owner)
            oQueryParagraph.Where.AddJoinPart(oArgs.NotificationRow.Identifier, YC.Table)
            ' Extra raw condition tying Y2804 to Y1801 through their real column names.
            oQueryParagraph.Where.Parts.Add(New clSQLQueryNew.clConditionComplex($"{FieldMap("Y2804").RealFieldName} = {FieldMap("Y1801").RealFieldName}"))
            oQueryParagraph.SqlFlags = enSqlFlags.WithNoLock
            Dim arrParagraphData = oQueryParagraph.GetRowDataList(oDataBlock)

            Dim oParagraphData As clRowData = If(arrParagraphData.Count > 0, arrParagraphData(0), Nothing)
            If oParagraphData IsNot Nothing AndAlso IsNotEmpty(oParagraphData.FieldData("Y16Y0", Nothing).ValueString) Then
                Dim strChapter = oParagraphData.FieldData("Y2800", Nothing).ValueString
                Dim strArea = oParagraphData.FieldData("Y1501", Nothing).ValueString
                Dim strUserName = UserInformation.GetFullUserName(oArgs.Session.User)

                oArgs.NotificationMessage = _TF("Die Wiki-Seite {0} im Bereich {1} wurde von {2} geändert.", strChapter, strArea, strUserName)
                oArgs.NotificationType = enNotificationType.enWikiPageUpdated
                oArgs.Targets.Add(oArgs.NotificationRow.Identifier)

                ' Observers are the change-observer links pointing at the page. Each link's C4800
                ' value becomes a recipient, and the editing user is removed afterwards.
                Dim oQuery = New clSQLQueryNew(LK.Table, enSqlFlags.None)
                oQuery.Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enChangeObserver)
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oArgs.NotificationRow.Identifier, "C4805", "C4807", "C4806"))
                oQuery.SqlFlags = enSqlFlags.WithNoLock

                For Each oLink In oQuery.GetRowDataList(oDataBlock)
                    oArgs.AddNotificationUser(oLink.FieldData("C4800", Nothing).ValueString, "98")
                Next
                oArgs.DictUsers.Remove(oArgs.Session.User)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The second action per change. It serves only the observer tables from the settings and skips
    ''' deletes. A cache entry per record means that while the entry exists, further changes to that
    ''' record produce no notification. It calls SaveNotifications itself, because NotifyChange is
    ''' not involved here. Exceptions are swallowed after a 5-second pause, with no retry.
    ''' </summary>
    Private Shared Sub NotifyChangedDataRecord(oDatablock As clDataBlock, oArgs As clNotificationEventArgs)
        Try
            If (oArgs.Type And clDataChangeEventMgr.enChangeEventMessageType.Delete) > 0 Then Exit Sub

            If Not Settings.DBProps.NotificationSystemObserverTables.StringValue.Split({","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries).Contains(oArgs.NotificationRow.TableID) Then
                Exit Sub
            End If

            Dim intKick = 0
            ' The cache entry is added before any query, so a failure further down still
            ' suppresses the record on the next change while the entry lasts.
            If NotifiedRecordsCache.GetCacheEntry(oArgs.NotificationRow.Identifier.WebFullID, intKick) IsNot Nothing Then Exit Sub
            NotifiedRecordsCache.AddCacheEntry(oArgs.NotificationRow.Identifier.WebFullID, New String() {oArgs.NotificationRow.Identifier.TableID}, oArgs.NotificationRow.Identifier, False, 60000)

            oArgs.NotificationType = enNotificationType.enDataChanged
            oArgs.Targets.Add(oArgs.NotificationRow.Identifier)
            Dim oQuery = New clSQLQueryNew(LK.Table, enSqlFlags.None)
            oQuery.Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enChangeObserver)
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oArgs.NotificationRow.Identifier, "C4805", "C4807", "C4806"))
            oQuery.SqlFlags = enSqlFlags.WithNoLock
            For Each oLink In oQuery.GetRowDataList(oDatablock)
                ' The message is built once, while handling the first link. Tables with a search
                ' column add that column's value, read by a separate query.
                If IsEmpty(oArgs.NotificationMessage) Then
                    If oArgs.NotificationRow.Table.ContainsSearchColumn Then
                        Dim oSqlQuery = New clSQLQueryNew(oArgs.NotificationRow.Table, enSqlFlags.None)
                        oSqlQuery.Fields.Add(oArgs.NotificationRow.Table.SearchField)
                        oSqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oArgs.NotificationRow.Identifier))
                        oArgs.NotificationMessage = _TF("Änderung am Datensatz {0} ({2}) der Tabelle {1}.", oArgs.NotificationRow.Key, _T(oArgs.NotificationRow.Table.FriendlyName, Nothing), oDatablock.GetDataEngine.GetStrFromQuery(oSqlQuery, False, Nothing))
                    Else
                        oArgs.NotificationMessage = _TF("Änderung am Datensatz {0} der Tabelle {1}.", oArgs.NotificationRow.Key, _T(oArgs.NotificationRow.Table.FriendlyName, Nothing))
                    End If
                End If
                oArgs.AddNotificationUser(oLink.FieldData("C4800", Nothing).ValueString, "98")
            Next

            ' The editor is removed last. With no links there is neither message nor recipient, so
            ' SaveNotifications saves nothing.
            oArgs.DictUsers.Remove(oArgs.Session.User)
            SaveNotifications(oDatablock, oArgs)
        Catch oException As Exception
            Thread.Sleep(5000)
        End Try
    End Sub

    ''' <summary>
    ''' Same five-attempt retry as NotifyFile. Only newly added event references pointing at a 7R
    ''' row with a target ID produce a message.
    ''' </summary>
    Private Shared Sub NotifyEventReference(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs)
        For intTry = 0 To 4
            Try
                Dim oEventReference As New clEventReference(oDataBlock, oArgs.NotificationRow)
                If oEventReference.TargetTable = "7R" AndAlso IsNotEmpty(oEventReference.TargetID) AndAlso IsFlagSet(oArgs.Type, clDataChangeEventMgr.enChangeEventMessageType.AddNew) Then
                    Dim oCase As New clCase(oDataBlock, oEventReference.TargetID)

                    oArgs.NotificationMessage = _TF("Zum Vorgang ({2}) {0} ""{3}"" wurde ein Ereignis von {1} hinzugefügt.", oCase.Key, UserInformation.GetFullUserName(GetCurrentModifier(oArgs)), GetCaseTypeDesc(oDataBlock, oCase.Type), oCase.Subject)
                    oArgs.NotificationType = enNotificationType.enCaseAddedEvent
                    oArgs.Targets.Add(oCase.Identifier)
                    SetNotificationUsersOfCase(oDataBlock, oCase, oArgs.NotificationType, oArgs, GetCurrentModifier(oArgs))
                End If
                Exit For
            Catch oException As Exception
                Thread.Sleep(5000)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Prefers the last modifier, then the creator, each only when the table has those columns and
    ''' the value is filled, and otherwise the session user. For example, a table without modified
    ''' columns whose creator is empty returns oArgs.Session.User.
    ''' </summary>
    Private Shared Function GetCurrentModifier(oArgs As clNotificationEventArgs) As String
        If oArgs.NotificationRow.Table.ContainsModifiedColumns AndAlso IsNotEmpty(oArgs.NotificationRow.ModifiedBy) Then
            Return oArgs.NotificationRow.ModifiedBy
        ElseIf oArgs.NotificationRow.Table.ContainsCreatedColumns AndAlso IsNotEmpty(oArgs.NotificationRow.CreatedBy) Then
            Return oArgs.NotificationRow.CreatedBy
        Else
            Return oArgs.Session.User
        End If
    End Function

    ''' <summary>
    ''' Recipients depend on the case status: open adds the creator; assigned adds assignee and
    ''' creator; verification needed adds completer and creator. Every status except completed also
    ''' adds the current process step's recipient and the creator. The current user is removed last,
    ''' so the list handed to enBeforeNotifyUser excludes them.
    ''' </summary>
    Private Shared Sub SetNotificationUsersOfCase(oDataBlock As clDataBlock, oCase As clCase, nNotification As Integer, oArgs As clNotificationEventArgs, Optional strCurrentUser As String = Nothing)
        If oCase.Status = clCase.enCaseStatus.enOpen Then
            oArgs.AddNotificationUser(oCase.CreatedBy, "98")
        ElseIf oCase.Status = clCase.enCaseStatus.enAssigned Then
            oArgs.AddNotificationUser(oCase.AssignedTo, "98")
            oArgs.AddNotificationUser(oCase.CreatedBy, "98")
        ElseIf oCase.Status = clCase.enCaseStatus.enVerificationNeeded Then
            oArgs.AddNotificationUser(oCase.CompletedBy, "98")
            oArgs.AddNotificationUser(oCase.CreatedBy, "98")
        End If
        ' A process that is already closed raises an exception that is swallowed; the creator is
        ' still added afterwards.
        If oCase.Status <> clCase.enCaseStatus.enCompleted Then
            Try
                Dim oProcess = clProcess.GetProcess(oDataBlock, oCase.Identifier)
                If oProcess IsNot Nothing Then
                    oArgs.AddNotificationUser(oProcess.CurrentStep.State.Recipient, "98")
                End If
            Catch ex As clCaseProcessAlreadyClosedException
                'Just ignore that
            End Try
            oArgs.AddNotificationUser(oCase.CreatedBy, "98")
        End If
        If IsNotEmpty(strCurrentUser) Then
            oArgs.DictUsers.Remove(strCurrentUser)
        End If
        DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enBeforeNotifyUser, oArgs)
    End Sub

    ''' <summary>
    ''' Returns the observers of a portal recipient, read from the watch-list table. Only five
    ''' recipient tables are handled; any other returns an empty dictionary. B0 expands to all BE
    ''' and KU rows whose 506B0 or 106B0 holds its key. 80 reuses its key as a KU key, 20 takes its
    ''' first 20610 value as a KU key, and 10 and 50 are used as they are.
    ''' </summary>
    Private Shared Function GetNotifictionUsersOfPortalTarget(oDataBlock As clDataBlock, riPortalTarget As clRowIdentifier) As Dictionary(Of String, String)
        Dim dicNotificationObsevers As New Dictionary(Of String, String)

        If Not riPortalTarget.TableID.IsAnyOf({"10", "B0", "50", "20", "80"}) Then
            Return dicNotificationObsevers
        End If

        Dim colPortalTargets As New List(Of clRowIdentifier)
        Select Case riPortalTarget.TableID
            Case "B0"
                Dim oQuery As New clSQLQueryNew(BE.Table, enSqlFlags.None)
                oQuery.Fields.Add("50000")
                oQuery.Fields.Add("50999")
                oQuery.Where.AddSimplePart("506B0", riPortalTarget.Key)
                colPortalTargets.AddRange(oQuery.GetRows(oDataBlock))

                oQuery = New clSQLQueryNew(KU.Table, enSqlFlags.None)
                oQuery.Fields.Add("10000")
                oQuery.Fields.Add("10999")
                oQuery.Where.AddSimplePart("106B0", riPortalTarget.Key)
                colPortalTargets.AddRange(oQuery.GetRows(oDataBlock))
            Case "80"
                colPortalTargets.Add(New clRowIdentifier(riPortalTarget.Key, KU.Table))
            Case "20"
                colPortalTargets.Add(New clRowIdentifier(MakeText(clDataEngine.GetDom(oDataBlock, "20610", enDOMFunction.DOMFirst, riPortalTarget, True)), KU.Table))
            Case "10"
                colPortalTargets.Add(riPortalTarget)
            Case "50"
                colPortalTargets.Add(riPortalTarget)
        End Select

        Dim oNotification As New clSQLQueryNew(WL.Table, enSqlFlags.None)
        oNotification.Fields.Add("45000")
        oNotification.Fields.Add("45999")
        ' An OR of one AND filter per portal target, matching 45807 to the target's key and 45803
        ' to its table ID. Each result row's key and table ID become one dictionary entry.
        oNotification.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
        For Each row In colPortalTargets
            Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
            oFilter.AddSimplePart("45807", row.Key)
            oFilter.AddSimplePart("45803", row.TableID)
            oNotification.Where.Parts.Add(oFilter)
        Next
        For Each row In oNotification.GetRowDataList(oDataBlock)
            dicNotificationObsevers.Add(row.Key, row.TableID)
        Next

        Return dicNotificationObsevers
    End Function

    ''' <summary>
    ''' CanNotify is reset to True before enBeforeNotify is raised, so only a False set by an
    ''' extension during that event blocks the save.
    ''' </summary>
    Public Shared Function CheckNotification(oDataBlock As clDataBlock, oArgs As clNotificationEventArgs) As Boolean
        oArgs.CanNotify = True
        DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enBeforeNotify, oArgs)
        Return oArgs.CanNotify
    End Function

    ''' <summary>
    ''' Reads 7S800 for the case type under the default owner of the CA table, and falls back to the
    ''' raw type code when the lookup yields nothing.
    ''' </summary>
    Private Shared Function GetCaseTypeDesc(oDataBlock As clDataBlock, strCaseType As String) As String
        Return Coalesce(MakeText(oDataBlock.GetDomFirst("7S800", {New String() {"7S000", strCaseType}, New String() {"7S999", CA.Table.DefaultOwner()}})), strCaseType)
    End Function

    ''' <summary>
    ''' An instance method that feeds the shared queue; the lambdas in Run call it on the message
    ''' instance. On the default unbounded collection, Add does not block.
    ''' </summary>
    Public Sub NotificationStackPush(oAction As System.Action)
        NotificationStack.Add(oAction)
    End Sub
    ''' <summary>
    ''' Body of the worker thread. Take blocks until an action is queued and then runs it. An
    ''' exception from an action is logged and the loop goes on; an interrupt ends it.
    ''' </summary>
    Private Shared Sub NotificationWorker()
        Do While WorkerThreadRun
            Try
                NotificationStack.Take.Invoke()
            Catch oException As ThreadInterruptedException
                WorkerThreadRun = False
                Exit Do
            Catch oException As Exception
                LogException(NameOf(clDataChangeEvent_Notification), oException)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Clears the run flag, then keeps interrupting every 100 ms while the worker is running or
    ''' blocked. The interrupt raises ThreadInterruptedException in Take, which the worker treats as
    ''' a stop. The reference is dropped afterwards.
    ''' </summary>
    Friend Shared Sub StopBackgroundWorker()
        If WorkerThread IsNot Nothing Then
            Try
                WorkerThreadRun = False
                Do While WorkerThread.ThreadState = Threading.ThreadState.Running OrElse WorkerThread.ThreadState = Threading.ThreadState.WaitSleepJoin
                    Thread.Sleep(100)
                    WorkerThread.Interrupt()
                Loop
                WorkerThread = Nothing
            Catch oException As Exception
                SilentlyIgnoreException(oException)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Type stored on each notification, with Description giving its display text. -1 means no
    ''' notification, since SaveNotifications requires 0 or more. The values also decide, by range,
    ''' whether SaveNotifications raises enBeforeNotifyUser.
    ''' </summary>
    Public Enum enNotificationType
        <Description("Keine Aktion")>
        enNone = -1
        <Description("Posteingang")>
        enNewInboxItem = 0
        <Description("Zustandsänderung Vorgang")>
        enCaseStateChanged = 100
        <Description("Vorgang Ereignis hinzugefügt")>
        enCaseAddedEvent = 101
        <Description("Vorgang Dokument hinzugefügt")>
        enCaseAddedFile = 102
        <Description("Vorgang Bearbeiter geändert")>
        enCaseAssignedChanged = 103
        <Description("Angefordertes Dokument Datei hinzugefügt")>
        enRequestedDocumentFileAdded = 104
        <Description("Angefordertes Dokument Datei geändert")>
        enRequestedDocumentFileChanged = 105
        <Description("Download der angeforderten Dokumente vom Transparenzregister")>
        enRequestedTransparencyRegisterDocumentDownloaded = 106
        <Description("Datei im Archiv nicht vorhanden")>
        enLocalFileNotFoundFromSync = 351
        <Description("Datensatzänderung")>
        enDataChanged = 352
        <Description("Ticketaktualisierung")>
        enTicketUpdate = 353
        <Description("Berichtsdruck im Frontdesk fehlgeschlagen")>
        enFrontdeskPrinjobFailed = 354
        <Description("Wiki-Seite aktualisiert")>
        enWikiPageUpdated = 355
    End Enum

End Class
