' Models a case record and moves it through a workflow process. AfterFill finds or starts the
' case's process, caches its current step and, for "SPVG_UV" and "SPVG_CM" types, creates or loads
' a dependent transfer or complaint record as the case's Target. ExecuteAction copies case data
' into the step state through SaveState, runs a process transition and checks verification rules.
' SetStatus then stamps the assignment, completion and verification fields, archives files on
' completion and saves. The class also attaches files and events, opens the "Case_Allgemein" edit
' dialog under a lock, decides whether the case may be deleted and tidies event references. Two
' nested classes present change-log entries and case relations as grid rows.
Imports System.ComponentModel
Imports System.Windows
Imports eAgentur.Net.Tools
Imports mimevel.common.Exceptions

#Disable Warning BC42105 ' Funktionspfade gelangen nicht an alle Codepfade oder verursachen eine unendliche Rekursion
#Disable Warning BC42106 ' Werden nicht alle Codepfade vom Funktionspfad eingeschlossen oder verursachen eine unendliche Rekursion
''' <summary>
''' Case row object bound to table "7R". Status, Target and the process step together define where
''' the case stands. The Type setter and the special-target helpers keep the transfer or complaint
''' record pointed to by Target in step with the case type.
''' </summary>
<TableID("7R")>
Public Class clCase
    Inherits clRowObjectsBase
    ''' <summary>
    ''' Handlers receive the case itself, so they can read the new Status and Processstep directly.
    ''' </summary>
    Public Delegate Sub CaseStatusChangedEventHandler(sender As clCase)
    ''' <summary>
    ''' Raised by ExecuteAction after a transition when bRaiseStatusChanged is True, and by
    ''' ShowSpecialTarget when it moves an open transfer case straight to the assigned status.
    ''' </summary>
    Public Event CaseStatusChanged As CaseStatusChangedEventHandler

    ''' <summary>
    ''' Action names are compared with clProcessAction.Name. CASE_REOPEN is also used as a lookup
    ''' value on field "A2814" to find the reopen action's ID. CheckCaseManagementProcess requires
    ''' action rows named CASE_PROCESS, CASE_BACKTOWORK and CASE_APPROVE.
    ''' </summary>
    Public Const ACTION_CASESTARTED As String = "CASE_START"
    Public Const ACTION_CASEPROCESS As String = "CASE_PROCESS"
    Public Const ACTION_CASEPROVE As String = "CASE_APPROVE"
    Public Const ACTION_CHANGEASSIGNED As String = "CASE_CHANGEASSIGNED"
    Public Const ACTION_BACKTOWORK As String = "CASE_BACKTOWORK"
    Public Const ACTION_BACKTOSTART As String = "CASE_BACKTOSTART"
    Public Const ACTION_CASEFINALIZEWITHOUTPROOVE As String = "CASE_FINALIZEWITHOUTPROOVE"
    Public Const ACTION_CASEREOPEN As String = "CASE_REOPEN"

    Public Const DUMMY_ACTION_COMMUNICATION As String = "DUMMY_ACTION_COMMUNICATION"
    Public Const DUMMY_ACTION_OPEN_SPECIAL_CASE_TARGET As String = "DUMMY_ACTION_OPEN_SPECIAL_CASE_TARGET"
    Public Const DUMMY_ACTION_PRINT_PREVIEW As String = "DUMMY_ACTION_PRINT_PREVIEW"

    ''' <summary>
    ''' Attribute name that ExecuteAction adds to or removes from the step states during a
    ''' CASE_PROCESS transition, depending on NeedsVerification.
    ''' </summary>
    Public Const PROPERTY_NOVERIFICATIONNEEDED As String = "NoVerificationNeeded"
    ' Gibt es die bereits?
    Enum enCaseStatus
        ''' <summary>
        ''' The numeric order of these values matters: SetStatus, CanDelete and GetOpenCaseForTarget
        ''' compare with &lt; and &gt;=, so every level implies the ones below it. StatusNameToEnum
        ''' maps process step names back to members through these Description texts.
        ''' </summary>
        <Description("Offen")>
        enOpen = 0
        <Description("Bearbeitung")>
        enAssigned = 1
        <Description("Prüfung")>
        enVerificationNeeded = 2
        <Description("Abgeschlossen")>
        enCompleted = 3
    End Enum

    ''' <summary>
    ''' True only while ExecuteAction applies the ChangedData XML on completion. It is reset in a
    ''' Finally block, so an exception cannot leave it set. ChangedDataApplying exposes it.
    ''' </summary>
    Private mbChangedDataApplying As Boolean = False
    ''' <summary>
    ''' Set by AfterFill, either from an existing process or from one it starts. It stays Nothing
    ''' when the identifier is invalid or when HideLog stops a new process from starting.
    ''' </summary>
    Private mProcess As clProcess
    ''' <summary>
    ''' Current step of the process. SaveState does nothing while it is Nothing, while ExecuteAction
    ''' and ShowSpecialTarget call members on it directly. ExecuteAction replaces it with the step
    ''' reached by the finalized transition.
    ''' </summary>
    Private mProcessStep As clProcessStep
    ''' <summary>
    ''' Backing field of Type. The dialog close handler and both AskChange functions write it
    ''' directly, so the Type setter's prompts and target cleanup do not run a second time.
    ''' </summary>
    Private mstrType As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Wraps an existing row; AfterFill, reached through the base class, then sets up the process
    ''' state.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Loads the case with key strCaseID from the "CA" table before handing the row to the base
    ''' constructor.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strCaseID As String)
        MyBase.New(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(strCaseID, xtbl.CA.Table), False))
    End Sub
    ''' <summary>
    ''' Prepares a new unsaved case: marks the row for adding, takes the default key for "7R" and
    ''' the table's default owner, and starts as Open.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        Me.Row.Status = clRowData.enRowStatus.enPreparedForAdding
        ID = DataBlock.GetDefaultKey("7R")
        Owner = xtbl.CA.Table.DefaultOwner
        Status = enCaseStatus.enOpen
        ' Writes the properties just set into the row, so the row and the properties agree before
        ' any save or dialog reads the row.
        FillRowFromProperties()
    End Sub

    ''' <summary>
    ''' Runs after the row has been loaded into the properties. It defaults the priority, then finds
    ''' or starts the case management process. When a process exists, it caches the current step and
    ''' sets up the special target, which may create and save a transfer or complaint record as a
    ''' side effect of loading.
    ''' </summary>
    Public Overrides Sub AfterFill()
        MyBase.AfterFill()
        ' Zero or negative priorities become 30. With the default mapping in SaveState, 30 becomes
        ' a process priority of 6.
        If Priority < 1 Then Priority = 30
        Try
            mProcess = clProcess.GetProcess(DataBlock, Identifier)
            If mdTools.IsValidIdentifier(Identifier) Then
                If mProcess Is Nothing AndAlso Not HideLog Then
                    ' The process is targeted at the case's Target when one is set, otherwise at
                    ' the case itself. It is started from the process ID in the database settings
                    ' and takes Comment and Subject as its texts. HideLog stops only this
                    ' automatic start.
                    mProcess = clProcess.StartProcess(DataBlock, Settings.DBProps.CaseManagementProcessID.Value, mdTools.Coalesce(Target, Identifier), Nothing, Nothing, Nothing, Comment, Subject, Identifier.Key)
                End If
                If mProcess IsNot Nothing Then
                    mProcessStep = mProcess.CurrentStep
                    ' Runs only with a process present, because it reads Type and Target to create
                    ' or load the UebertragungsVorgang or Complaint object used later.
                    CheckSpecialCases()
                End If
            Else
                LogError("clCase.AfterFill", "invalid identifier for caseprocessstart")
            End If
        Catch ex As clCaseProcessAlreadyClosedException
            ' An already-closed process is expected when the change-notification worker thread
            ' refills cases, so the exception is logged only when it arises on any other thread.
            If Not ("clDataChangeEvent_Notification.Worker").Equals(System.Threading.Thread.CurrentThread.Name) Then
                LogException("clCase.AfterFill", ex)
            End If
        End Try
    End Sub

'    '    "7R000" 	CaseID	Character	(Primary) 
    <FieldID("7R000")>
    Property ID As String

    '    "7R67S" 	CaseType	Character	 
    <FieldID("7R67S")>
    Public Property Type As String
        Get
            Return mstrType
        End Get
        Set(value As String)
            ' Four mutually exclusive branches, tested in order. Leaving an open "SPVG_UV" case
            ' discards its transfer target after confirmation. Switching to "SPVG_UV" while a
            ' process exists needs AskChangeToTransferCase to agree. Leaving an open "SPVG_CM"
            ' case drops its complaint target. Switching to "SPVG_CM" needs
            ' AskChangeToComplaintCase to agree. For example, an open "SPVG_UV" case changed to
            ' "SPVG_CM" runs only the first branch, so no complaint prompt appears.
            If mdTypes.MakeText(mstrType).StartsWith("SPVG_UV") AndAlso Status = enCaseStatus.enOpen AndAlso value <> mstrType Then
                If Target IsNot Nothing Then
                    ' The code treats 1000 as the first of the two offered options. Only that
                    ' answer deletes the transfer rows, then the transfer itself, then clears
                    ' Target.
                    If ShowInfo(Nothing, _T(""), _T(""), Nothing, Nothing, {_T(""), _T("")}) = 1000 Then
                        If UebertragungsVorgang Is Nothing Then UebertragungsVorgang = New clUebertragungsVorgang(DataBlock, DataBlock.QueryRow(Target, False))
                        For Each oUTRow In UebertragungsVorgang.GetUTRows
                            oUTRow.Delete(DataBlock)
                        Next
                        UebertragungsVorgang.Delete()
                        Target = Nothing
                    Else
                        ' Declining leaves mstrType unchanged, so the case keeps its transfer type
                        ' and target.
                        Exit Property
                    End If
                End If
            ElseIf mProcess IsNot Nothing AndAlso mdTypes.MakeText(value).StartsWith("SPVG_UV") AndAlso value <> mstrType Then
                ' AskChangeToTransferCase may itself set mstrType and create a new transfer target
                ' before returning True.
                If Not AskChangeToTransferCase(mstrType, value) Then
                    ShowInfo(_T(""), _T(""))
                    Exit Property
                End If
            ElseIf mdTypes.MakeText(mstrType).StartsWith("SPVG_CM") AndAlso Status = enCaseStatus.enOpen AndAlso value <> mstrType Then
                If Target IsNot Nothing Then
                    If Complaint Is Nothing Then Complaint = New clComplaint(DataBlock, DataBlock.QueryRow(Target, False))
                    ' A complaint without its own target is deleted. A complaint that does have
                    ' one is kept, and the user is told which record it now belongs to.
                    If mdTools.IsEmpty(Complaint.TargetID) OrElse mdTools.IsEmpty(Complaint.TargetTable) Then
                        Complaint.Delete()
                    Else
                        ' TargetToString and AskChangeToComplaintCase also use "10" and "50" as
                        ' the two complaint target tables. Any other table is named through the
                        ' TableMap's friendly name.
                        If Complaint.TargetTable = "10" Then
                            ShowInfo(_T(""), _TF("Die Vorgangsart wird geändert. Die bisher zugehörige Beschwerde findet man beim Kunden {0}", Complaint.TargetID))
                        ElseIf Complaint.TargetTable = "50" Then
                            ShowInfo(_T(""), _TF("Die Vorgangsart wird geändert. Die bisher zugehörige Beschwerde findet man beim Vermittler {0}", Complaint.TargetID))
                        Else
                            ShowInfo(_T(""), _TF("Die Vorgangsart wird geändert. Die bisher zugehörige Beschwerde findet man beim {0} {1}", _T(mdGlobals.TableMap(Complaint.TargetTable).FriendlyName), Complaint.TargetID))
                        End If
                    End If
                    ' Target is cleared in both cases, so the case no longer points at the
                    ' complaint even when the complaint survives.
                    Target = Nothing
                End If
            ElseIf mProcess IsNot Nothing AndAlso mdTypes.MakeText(value).StartsWith("SPVG_CM") AndAlso value <> mstrType AndAlso Not AskChangeToComplaintCase(mstrType, value) Then
                ShowInfo(_T(""), _T(""))
                Exit Property
            End If
            ' Reached only when no branch exited early.
            mstrType = value
            ' Looks up the flag in field "7S801" for case type key value. A truthy result switches
            ' NeedsVerification on. A false result never switches it off, because the setter
            ' ignores changes once the flag is set.
            If mdTypes.MakeBool(DataBlock.GetDom("7S801", enDOMFunction.DOMFirst, "7S000," & value)) Then
                NeedsVerification = True
            End If
        End Set
    End Property
    '    "7R800" 	Subject	Character	 
    <FieldID("7R800")>
    Property Subject As String
    '    "7R808" 	TargetID	Character	 
    <FieldID("7R808")>
    Property TargetID As String
    '    "7R809" 	TargetOwner	Character	 
    <FieldID("7R809")>
    Property TargetOwner As String
    '    "7R807" 	TargetTable	Character	 
    <FieldID("7R807")>
    Property TargetTable As String
    '    "7R930" 	Search	Character	 
    <FieldID("7R930")>
    Property Search As String
    '    "7R801" 	Status	Numeric	 
    <FieldID("7R801")>
    Property Status As enCaseStatus
    '    "7R810" 	AlarmDate	Date	 
    <FieldID("7R810")>
    Property AlarmDate As Date?
    '    "7R802" 	Assigned	Date	 
    <FieldID("7R802")>
    Property Assigned As Date?
    '    "7R803" 	AssignedTo	Character	 
    <FieldID("7R803")>
    Property AssignedTo As String
    '    "7R806" 	Comment	Character	 
    <FieldID("7R806")>
    Property Comment As String
    '    "7R804" 	Completed	Date	 
    <FieldID("7R804")>
    Property Completed As Date?
    '    "7R805" 	CompletedBy	Character	 
    <FieldID("7R805")>
    Property CompletedBy As String
    '    "7R910" 	Verified	Date	 
    <FieldID("7R910")>
    Property Verified As Date?
    '    "7R911" 	VerifiedBy	Character	 
    <FieldID("7R911")>
    Property VerifiedBy As String
    '    "7R812" 	Priority	Numeric
    <FieldID("7R812")>
    Property Priority As Integer
    '    "7R913" 	HideLog	Boolean	 
    <FieldIDGetOnly("7R913")>
    Property HideLog As Boolean
    '    "7R817" 	ChangedData	Text	 
    <FieldID("7R817")>
    Property ChangedData As String
    '    "7R818" 	ExternalReference	Character	 
    <FieldID("7R818")>
    Property ExternalReference As String
    '    "7R903" 	Created	Timestamp	 
    <FieldID("7R903")>
    Property Created As Date?
    ''' <summary>
    ''' Formats the creation time with the current culture's short date pattern "d". Returns an
    ''' empty string when Created has no value.
    ''' </summary>
    Public ReadOnly Property CreatedAsDate As String
        Get
            If Created.HasValue Then
                Return Created.Value.ToString("d")
            Else
                Return ""
            End If
        End Get
    End Property
    '    "7R904" 	CreatedBy	Character	 
    <FieldID("7R904")>
    Property CreatedBy As String
    '    "7R811" 	NeedsVerification	Character	 
    <FieldID("7R811")>
    Public Property NeedsVerification As Boolean
        Get
            ' Reads the backing field, which the setter below only ever moves from False to True.
            Return mNeedsVerification
        End Get
        Set(value As Boolean)
            ' Once True, later assignments are ignored, including False written by the row
            ' loading. Only a fresh object starts at False again.
            If Not mNeedsVerification Then
                mNeedsVerification = value
            End If
        End Set
    End Property
    Dim mNeedsVerification As Boolean
    Public ReadOnly Property Process As clProcess
        Get
            Return mProcess
        End Get
    End Property
    Public ReadOnly Property Processstep As clProcessStep
        Get
            Return mProcessStep
        End Get
    End Property
    ''' <summary>
    ''' Starts or finds the case's process with no source reminder sequence and returns the ID of
    ''' the current step's state.
    ''' </summary>
    Public Function AddWork() As String
        Return AddWork(Nothing)
    End Function
    Public Function AddWork(strSourceReminderSequenceId As String) As String
        Return AddWork(strSourceReminderSequenceId, Nothing)
    End Function
    ''' <summary>
    ''' Uses the session data block when one is given, otherwise the case's own block. Unlike
    ''' AfterFill, this ignores HideLog and passes the case's ID as the last process argument. The
    ''' result is the state ID of the existing process's current step, or of the newly started one.
    ''' </summary>
    Friend Function AddWork(Optional strSourceReminderSequenceId As String = Nothing, Optional oSessionDataBlock As clDataBlock = Nothing) As String
        Dim oProcess As clProcess = clProcess.GetProcess(If(oSessionDataBlock, DataBlock), Identifier)
        If oProcess Is Nothing Then
            oProcess = clProcess.StartProcess(If(oSessionDataBlock, DataBlock), Settings.DBProps.CaseManagementProcessID.Value, mdTools.Coalesce(Target, Identifier), Nothing, Nothing, strSourceReminderSequenceId, Comment, Subject, ID)
        End If
        Return oProcess.CurrentStep.State.ID
    End Function

    ''' <summary>
    ''' Attaches a file to the case. When the file has no event yet, a new event referenced by the
    ''' case is created and the file is added to it. Otherwise the file's existing event gets a
    ''' reference to the case. Attaching a file to a completed case runs the reopen action, so the
    ''' case is always open again afterwards unless that action fails.
    ''' </summary>
    Public Function AddFile(oFile As clFile) As clRowIdentifier
        oFile.CaseID = Me.Key
        Dim oSettings = GetCaseType()?.TypeSettings

        ' The case type's DMS type is applied only when the file has none, so a type already set
        ' on the file wins.
        If oSettings IsNot Nothing AndAlso mdTools.IsNotEmpty(oSettings.DMSTyp) AndAlso mdTools.IsEmpty(oFile.DMSType) Then
            oFile.DMSType = oSettings.DMSTyp
        End If

        If IsEmpty(oFile.EventID) Then
            Dim oER = clEventReference.CreateNewEventReferenceWithEvent(DataBlock, Identifier)
            ' The subject is set from the file's designation first, so the case type's
            ' EventSubject below applies only when that designation is empty.
            oER.Event.Subject = oFile.Designation


            If oSettings IsNot Nothing AndAlso mdTools.IsNotEmpty(oSettings.EventType) AndAlso mdTools.IsEmpty(oER.Event.Event) Then oER.Event.Event = oSettings.EventType
            If oSettings IsNot Nothing AndAlso mdTools.IsNotEmpty(oSettings.EventSubject) AndAlso mdTools.IsEmpty(oER.Event.Subject) Then oER.Event.Subject = oSettings.EventSubject

            ' Events without a type from the case type settings fall back to "DMS".
            If IsEmpty(oER.Event.Event) Then oER.Event.Event = "DMS"
            oER.Event.DateBegin = Date.Now
            oER.Event.AddFile(oFile)
            oER.SaveAll(Nothing, Nothing)

            ' Only targets in one of the TableMap's case tables get a second event reference. For
            ' example, a case whose Target sits in another case table also lists the new event
            ' there.
            If Target IsNot Nothing AndAlso mdTools.IsValidIdentifier(Target) AndAlso Target.TableID.IsAnyOf(mdGlobals.TableMap.CaseTables) Then


                Dim oNewER As New clEventReference(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.ER.Table))
                oNewER.EreignisID = oER.Event.Key
                oNewER.Target = Target

                oNewER.Save(DataBlock)
            End If
        Else
            ' The file already belongs to an event, so only a reference from this case to that
            ' event is added and the file row is saved with its new CaseID.
            Dim oNewER As New clEventReference(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.ER.Table))
            oNewER.Target = Identifier
            oNewER.EreignisID = oFile.EventID
            oNewER.Save(DataBlock)
            oFile.Save(DataBlock)
        End If

        'Wenn an einen jetzt abgeschlossenen Vorgang ein Dokument gehängt wird, so muss dieser wieder geöffnet werden
        If Status = enCaseStatus.enCompleted Then
            Try
                ' Finds the action whose "A2814" field equals CASE_REOPEN and runs it with the
                ' status-changed event enabled. Errors are only shown, so the file stays attached
                ' even if reopening fails.
                ExecuteAction(mdTypes.MakeText(DataBlock.GetDom("A2000", enDOMFunction.DOMFirst, "A2814," & clCase.ACTION_CASEREOPEN)), True)
            Catch ex As Exception
                mdTools.ShowError(ex)
            End Try
        End If
        Return oFile.Identifier
    End Function

    ''' <summary>
    ''' Creates and saves a new "FI" file row with a subject, file name and this case's ID, then
    ''' hands it to AddFile(clFile), which creates or links the event. An empty strKey takes the
    ''' next counter value of the file table.
    ''' </summary>
    Public Function AddFile(strFileName As String, bCopyToArchive As Boolean, strSubject As String, Optional strKey As String = "") As clRowIdentifier
        Dim oRD As New clRowData(xtbl.FI.Table)
        oRD.Status = clRowData.enRowStatus.enPreparedForAdding
        If Not String.IsNullOrEmpty(strKey) Then
            oRD.Key = strKey
        Else
            oRD.Key = oRD.Table.GetCounterValue(DataBlock)
        End If
        oRD.Owner = oRD.Table.DefaultOwner

        ' Paths already beginning with "%ArchivePath%" are taken as archived and are never copied
        ' again.
        If bCopyToArchive AndAlso Not strFileName.StartsWith("%ArchivePath%") Then
            Dim oSpec = clArchiveStorage.GetStorageSpec(strFileName)
            ' A storage spec whose event row key equals strKey marks the file as archived for this
            ' key, and the copy is skipped. With no event row, or a different key, the file is
            ' copied and strFileName becomes the archive path.
            If oSpec.EventRowId Is Nothing OrElse oSpec.EventRowId.Key <> strKey Then
                Dim oVBAHelper As New clVBA(DataBlock, "clCase.AddFile")
                strFileName = oVBAHelper.CopyFileToArchive(strFileName, oRD, True)
            End If
        End If
        oRD.SetFieldData("7Q800", strSubject)
        oRD.SetFieldData("7Q801", strFileName)
        oRD.SetFieldData("7Q67R", ID)
        ' The hash is computed after the final file name is stored, so it describes the copied
        ' file whenever a copy took place.
        clArchiveManager.UpdateFileHash(oRD)
        oRD.Save(DataBlock)


        Return AddFile(New clFile(DataBlock, oRD))
    End Function

    ''' <summary>
    ''' Returns every file row whose field "7Q67R" holds this case's key. ExecuteAction uses it to
    ''' warn about files on a case without a target; ArchiveFiles uses it to decide what to archive.
    ''' </summary>
    Private Function GetFiles() As List(Of clRowData)
        Dim oSQLQuery As New clSQLQueryNew(xtbl.FI.Table)
        oSQLQuery.Where.AddSimplePart("7Q67R", Key)
        Return oSQLQuery.GetRowDataList(DataBlock)
    End Function

    ''' <summary>
    ''' Pushes the case's Subject, Comment, Target, alarm date, priority and recipient into the
    ''' current step's state. With bAdvanceWV, a clone of the state is saved, the old state is
    ''' marked done and the clone becomes the step's state. From then on the recipient goes to the
    ''' clone, the mapped priority only to the old state, and both states get the alarm date.
    ''' </summary>
    Public Sub SaveState(bAdvanceWV As Boolean)
        If mProcessStep IsNot Nothing Then
            Dim oState = mProcessStep.State
            oState.Reason = Subject
            oState.Description = Comment
            ' The state's target falls back to the case itself when the case has no valid Target.
            oState.Target = mdTools.Coalesce(Target, Identifier)
            If bAdvanceWV Then
                Dim oNewState = oState.Clone()
                oNewState.Save(DataBlock)
                oState.Done("")
                mProcessStep.State = oNewState
            End If
            ' An empty case AlarmDate becomes the current time. Without bAdvanceWV, the old state
            ' and the step's state are the same object.
            mProcessStep.State.AlarmDate = mdTools.Coalesce(AlarmDate, Date.Now)
            oState.AlarmDate = mProcessStep.State.AlarmDate
            ' The lookup list "CasePriorityProcessPriorityMapping" maps the case priority,
            ' compared as text, to a process priority in the entry's caption. Without the list or
            ' a matching entry, the fallback is Priority / 10 * 2 rounded by CInt, for example 30
            ' gives 6, 45 gives 9 and 13 gives 2.6, rounded to 3.
            Dim arrPriorityList = LookupList.GetList("CasePriorityProcessPriorityMapping")
            If arrPriorityList IsNot Nothing Then
                Dim oMatch As clLookupList.clLookupEntry = arrPriorityList.Find(Function(oEntry) mdTypes.MakeText(oEntry.Key).Equals(mdTypes.MakeText(Priority)))
                If oMatch Is Nothing Then
                    oState.Priority = CInt(Priority / 10 * 2)
                Else
                    oState.Priority = mdTypes.MakeInt(oMatch.Caption)
                End If
            Else
                oState.Priority = CInt(Priority / 10 * 2)
            End If

            Dim strRecipient = ""
            ' Open cases go to the case type's UserOnOpen, cases needing verification to its
            ' UserOnVerificationNeeded, assigned cases to AssignedTo, and completed cases to the
            ' current user. An empty result keeps the state's existing recipient.
            Select Case Status
                Case enCaseStatus.enOpen
                    strRecipient = (New clCaseType(DataBlock, Type)).UserOnOpen
                Case enCaseStatus.enVerificationNeeded
                    strRecipient = (New clCaseType(DataBlock, Type)).UserOnVerificationNeeded
                Case enCaseStatus.enAssigned
                    strRecipient = AssignedTo
                Case Else
                    strRecipient = User.UserID
            End Select
            If mdTools.IsNotEmpty(strRecipient) Then mProcessStep.State.Recipient = strRecipient

            ' The clone is saved only when it was created; the state captured at the start is
            ' always saved.
            If bAdvanceWV Then mProcessStep.State.Save(DataBlock)
            oState.Save(DataBlock)
        End If
    End Sub


    ''' <summary>
    ''' Composed from the TargetID, TargetOwner and TargetTable fields. The getter returns Nothing
    ''' when TargetTable is empty or the composed identifier is not valid, so callers never receive
    ''' a half-filled identifier.
    ''' </summary>
    Public Property Target As clRowIdentifier
        Get
            If String.IsNullOrEmpty(TargetTable) Then
                Return Nothing
            Else
                Dim oTarget As New clRowIdentifier(TargetID, TargetOwner, TargetTable)
                If mdTools.IsValidIdentifier(oTarget) Then
                    Return oTarget
                Else
                    Return Nothing
                End If
            End If
        End Get
        Set(value As clRowIdentifier)
            ' Setting Nothing blanks all three fields to empty strings, which the getter then
            ' reports as no target.
            If value Is Nothing Then
                TargetID = ""
                TargetOwner = ""
                TargetTable = ""
            Else
                TargetID = value.Key
                TargetOwner = value.Owner
                TargetTable = value.TableID
            End If
        End Set
    End Property
    ''' <summary>
    ''' Short label for the target, built from the table ID. Tables "20" and "80" include the owner
    ''' as in "{key}/{owner}", and unlisted tables give Nothing.
    ''' </summary>
    Public ReadOnly Property TargetToString As String
        Get
            Select Case TargetTable
                Case "21"
                    Return _TF("Produkt {0}", TargetID)
                Case "10"
                    Return _TF("Kunde {0}", TargetID)
                Case "20"
                    Return _TF("Vertrag {0}/{1}", TargetID, TargetOwner)
                Case "80"
                    Return _TF("Beteiligung {0}/{1}", TargetID, TargetOwner)
                Case "08"
                    Return _TF("Land {0}", TargetID)
                Case "6S"
                    Return _TF("Übertragungsvorgang {0}", TargetID)
                Case "7T"
                    Return _TF("Beschwerde {0}", TargetID)
                Case "B0"
                    Return _TF("Person {0}", TargetID)
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Opens the "Case_Allgemein" dialog on a cloned data block while holding a lock on the case's
    ''' key. Without the "fnEditCase" right, fOnClose is called with no form and Cancel is returned.
    ''' fOnClose also runs when another case's dialog blocks this one, but not when the lock fails
    ''' or when this case's dialog is already open.
    ''' </summary>
    Public Function ShowEditDialog(oParent As clFormWrapper, bModal As Boolean, fOnClose As Action(Of frmCustomFormDialog, clCase), Optional oLock As clSessionInfo.clLockAction = Nothing) As DialogResult
        If Not RightsManager.CheckRight("fnEditCase") Then
            ShowInfo(_T(""), _T(""))
            If fOnClose IsNot Nothing Then fOnClose(Nothing, Me)
            Return DialogResult.Cancel
        End If
        ' The dialog works on this clone. The close handler later reads the case row back from it.
        Dim oDB = DataBlock.Clone("clVBA: ShowCustomFormDialog", clDataBlock.enCloneFlags.UniqueIDs, False)

        ' Flushes pending property changes into the row before the row is handed to the dialog.
        FillRowFromProperties()
        ' Unless the debug flag "ALLOW_OPEN_MORE_THAN_ONE_CASE" is set, only one case dialog may
        ' exist at a time. A dialog already showing this case is restored or shown and its current
        ' DialogResult returned. A dialog showing another case makes this call return Cancel after
        ' the user is told which case to close.
        If Not IsDebugFlagTrue("ALLOW_OPEN_MORE_THAN_ONE_CASE") Then
            For Each oForm As frmCustomFormDialog In mdForm.FindForms(Of frmCustomFormDialog)(True, True)
                Try
                    If oForm.CustomForm = "Case_Allgemein" Then
                        If oForm.FillBase().Equals(Identifier) Then
                            If oForm.Visible Then
                                If oForm.WindowState = FormWindowState.Minimized Then
                                    oForm.WindowState = FormWindowState.Normal
                                End If
                                oForm.BringToFront()
                            Else
                                oForm.Show()
                            End If
                            Return oForm.DialogResult
                        Else
                            ShowInfo(GetRunningMainForm(), _T(""), _T(""), _TF("Bitte schließen Sie den Vorgang {0} um den ausgewählten Vorgang zu bearbeiten.", "#" & oForm.FillBase().Key & " " & mdTypes.MakeText(oForm.GetFieldData("txtSubject")) & " " & mdTypes.MakeText(oForm.GetFieldData("btnShowObject"))))
                            If fOnClose IsNot Nothing Then fOnClose(Nothing, Me)
                            oForm.BringToFront()
                            Return DialogResult.Cancel
                        End If
                    End If
                Catch ex As Exception
                    ' Errors while inspecting one form are ignored, so one broken form cannot stop
                    ' the search.
                    SilentlyIgnoreException(ex)
                End Try
            Next
        End If

        ' Makes this case's row the clone's "CA" row, so the dialog fills from the case being
        ' edited.
        oDB.Rows(xtbl.CA.Table) = Me.Row

        ' Adds or removes the related record rows in the clone to match the case's Target; see
        ' SetTargetInDataBlock.
        SetTargetInDataBlock(oDB, Target)

        Dim oCaseLevelTransactionBlock As clDataBlock = Nothing
        If oLock Is Nothing Then
            ' When a transaction is running on the data engine, the lock is created on the engine
            ' of a separately cloned block, which the close handler disposes after releasing the
            ' lock.
            If DataBlock.GetDataEngine().ExecLayer.TransactionRunning() Then
                oCaseLevelTransactionBlock = DataBlock.Clone("clCase.ShowEditDialog", clDataBlock.enCloneFlags.UniqueIDs, True)
                oLock = SessionInfo.CreateLockAction(oCaseLevelTransactionBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, xtbl.WV.Table.DefaultOwner, Key)
                oLock.LockAction(8)
                ' A failed lock shows the lock warning and returns Cancel. No dialog is opened and
                ' fOnClose is not called.
                If Not oLock.Success Then
                    oLock.ShowWarnMessage()
                    Return DialogResult.Cancel
                End If

            Else
                oLock = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, xtbl.WV.Table.DefaultOwner, Key)
                oLock.LockAction(8)
                If Not oLock.Success Then
                    oLock.ShowWarnMessage()
                    Return DialogResult.Cancel
                End If
            End If
        End If

        ' Shared close logic. OK always saves. Any other result saves only after the user
        ' confirms, and only when the settings do not discard silently, the form is dirty and
        ' saving "7R" is allowed. Afterwards the case re-reads its row from the clone and
        ' refreshes its properties, then calls fOnClose, releases the lock and disposes the
        ' transaction block.
        Dim fOnDialogClose = Sub(sender As Object, e As System.EventArgs)
                                 Dim oDialog As frmCustomFormDialog = CType(sender, frmCustomFormDialog)
                                 If oDialog.DialogResult = DialogResult.OK Then
                                     oDialog.Save(Nothing)
                                 ElseIf Not Settings.DBProps.DiscardWithoutQuestion.Value AndAlso oDialog.moCF.IsDirty AndAlso RightsManager.CheckRightSaveAllow("7R") AndAlso
                                         ShowInfo(oDialog, _T(""), _T(""), Nothing, Nothing, {_T(""), _T("")}) = 1000 Then
                                     oDialog.Save(Nothing)
                                 End If

                                 ' Re-reading the row from the clone makes the case object reflect
                                 ' what the dialog saved.
                                 Row = oDB.QueryRow(Row, False)
                                 ' Type is restored from field "7R67S" through the backing field,
                                 ' so the Type setter's prompts do not run again while the object
                                 ' is refreshed.
                                 mstrType = Row.FieldData("7R67S").ValueString
                                 FillObject()
                                 If CurrentCases.Contains(Me) Then CurrentCases.Remove(Me)

                                 If fOnClose IsNot Nothing Then fOnClose(oDialog, Me)
                                 oLock.ReleaseAction()
                                 If oCaseLevelTransactionBlock IsNot Nothing Then
                                     oCaseLevelTransactionBlock.Dispose()
                                 End If
                             End Sub

        ' The case is listed in CurrentCases while its dialog is open; the close handler removes
        ' it.
        CurrentCases.Add(Me)
        Dim oCustomForm = New frmCustomFormDialog(oDB, "Case_Allgemein", _T(""), "", True, True, xtbl.CA.Table.Icon, False, Not bModal)

        ' A non-modal dialog returns at once, so the close logic is attached to its Closing event.
        If Not bModal Then

            AddHandler oCustomForm.Closing, fOnDialogClose

        End If
        oCustomForm.ShowAndFill(Row, bModal, Nothing, If(oParent IsNot Nothing, oParent.Form, Nothing))
        If bModal Then
            ' A modal ShowAndFill returns only after the dialog has closed, so the close logic
            ' runs directly here with the form as sender.
            fOnDialogClose(oCustomForm, Nothing)
        End If
        Return oCustomForm.DialogResult
    End Function

    ''' <summary>
    ''' If not modal dialog (Case_Allgemein) opened, then refresh this UI with the case properties
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RefreshUI()
        ' Searches every open custom dialog and, for each "Case_Allgemein" dialog filled with this
        ' case, sends the current NeedsVerification and ChangedData through the form action
        ' "RefreshDataForDataChangeEvent". Errors are logged per form and the loop continues.
        For Each oForm As frmCustomFormDialog In mdForm.FindForms(Of frmCustomFormDialog)(True, True)
            Try
                If oForm.CustomForm = "Case_Allgemein" AndAlso oForm.FillBase().Equals(Identifier) Then
                    oForm.moCF.ExecuteAction("RefreshDataForDataChangeEvent", Me.NeedsVerification, Me.ChangedData)
                End If
            Catch ex As Exception
                LogException("clCase.RefreshUI", ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Adjusts which related rows the data block carries for a case target. Product- and
    ''' mandant-owned tables are removed unless the target itself belongs to one of them. Further
    ''' rows are dropped or re-keyed depending on the target's table. riTarget is ByVal, so
    ''' re-pointing it never changes the caller's identifier.
    ''' </summary>
    Public Shared Sub SetTargetInDataBlock(oDataBlock As clDataBlock, ByVal riTarget As clRowIdentifier)
        ' Without a target, all product and mandant tables and the KU, AD, BE and LD rows are
        ' removed.
        If riTarget Is Nothing Then
            ' Alle Produktdaten entfernen
            For Each oEntry In mdGlobals.TableMap.Values.Where(Function(oTableEntry) oTableEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt OrElse oTableEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant)
                oDataBlock.Rows.Remove(oEntry)
            Next
            oDataBlock.Rows.Remove(xtbl.KU.Table)
            oDataBlock.Rows.Remove(xtbl.AD.Table)
            oDataBlock.Rows.Remove(xtbl.BE.Table)
            oDataBlock.Rows.Remove(xtbl.LD.Table)
        Else
            oDataBlock.SetUniqueID(riTarget)
            If riTarget.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso riTarget.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandant Then
                ' Alle Produktdaten entfernen
                For Each oEntry In mdGlobals.TableMap.Values.Where(Function(oTableEntry) oTableEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt OrElse oTableEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant)
                    oDataBlock.Rows.Remove(oEntry)
                Next
            End If
            If riTarget.TableID = "21" Then
                oDataBlock.Rows.Remove(xtbl.VT.Table)
                oDataBlock.Rows.Remove(xtbl.BN.Table)
            End If
            If riTarget.TableID = "B0" Then
                oDataBlock.Rows.Remove(xtbl.KU.Table)
                oDataBlock.Rows.Remove(xtbl.BE.Table)
            End If
            If riTarget.TableID = "20" Then
                ' A target in table "20" is replaced by a BN identifier, keyed on field "20610" of
                ' the target row and keeping the owner, and that BN row becomes the block's
                ' current row.
                riTarget = New clRowIdentifier(oDataBlock.GetRow(riTarget, False, False).FieldData("20610").ValueString, riTarget.Owner, xtbl.BN.Table)
                oDataBlock.SetUniqueID(riTarget)
            Else
                oDataBlock.Rows.Remove(xtbl.VT.Table)
            End If
            ' Because riTarget may have been replaced in the "20" step, this test runs on the BN
            ' identifier for such targets. A target in "80" is re-keyed as a KU identifier with
            ' the same key.
            If riTarget.TableID = "80" Then
                riTarget = New clRowIdentifier(riTarget.Key, xtbl.KU.Table)
                oDataBlock.SetUniqueID(riTarget)
            Else
                oDataBlock.Rows.Remove(xtbl.BN.Table)
            End If
            ' For targets in "10" or "50", a non-empty field formed from the table ID plus "6B0"
            ' names an AD row, which becomes the block's current AD row.
            If riTarget.TableID.IsAnyOf("10", "50") Then
                If Not oDataBlock(riTarget.TableID & "6B0").Empty Then
                    oDataBlock.SetUniqueID(New clRowIdentifier(oDataBlock(riTarget.TableID & "6B0").ValueString, xtbl.AD.Table))
                End If
            End If
            If riTarget.TableID = "08" Then
                oDataBlock.Rows.Remove(xtbl.KU.Table)
                oDataBlock.Rows.Remove(xtbl.BE.Table)
                oDataBlock.Rows.Remove(xtbl.AD.Table)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs CanDelete first and throws with the collected reasons when the case may not be deleted.
    ''' It then deletes the case row, showing any engine error, and afterwards the dependent rows
    ''' from GetSubDataForDelete.
    ''' </summary>
    Public Overrides Sub Delete()
        Dim strReason As String = ""
        If Not CanDelete(strReason) Then Throw New MimevelException(strReason)
        DataBlock.DataEngine.DeleteRecordShowError(DataBlock, Row, Nothing, Nothing, Nothing, Nothing)
        For Each oSubRow In GetSubDataForDelete(DataBlock)
            oSubRow.Delete(DataBlock)
        Next
    End Sub

    ''' <summary>
    ''' Same sequence on the given data block. CanDelete still runs its queries through the case's
    ''' own DataBlock.
    ''' </summary>
    Public Overrides Sub Delete(oDataBlock As clDataBlock)
        Dim strReason As String = ""
        If Not CanDelete(strReason) Then Throw New MimevelException(strReason)
        oDataBlock.DataEngine.DeleteRecordShowError(oDataBlock, Row, Nothing, Nothing, Nothing, Nothing)
        For Each oSubRow In GetSubDataForDelete(oDataBlock)
            oSubRow.Delete(oDataBlock)
        Next
    End Sub

    ''' <summary>
    ''' Queues the case and its dependent rows in the bulk saver instead of deleting them at once.
    ''' Nothing is removed until the bulk saver is saved.
    ''' </summary>
    Public Overrides Sub DeleteBulk(oBulkSaver As clRowObjectsBulk)
        Dim strReason As String = ""
        If Not CanDelete(strReason) Then Throw New MimevelException(strReason)
        MyBase.DeleteBulk(oBulkSaver)

        For Each oSubRow In GetSubDataForDelete(DataBlock)
            oSubRow.DeleteBulk(oBulkSaver)
        Next
    End Sub

    ''' <summary>
    ''' Dependent rows exist only for a transfer case ("SPVG_UV") whose Target is in "6S". They are
    ''' the transfer rows for the target's key and owner whose "6T804" field is null, followed by
    ''' the target row itself. Every other case returns an empty list.
    ''' </summary>
    Protected Function GetSubDataForDelete(ByVal oDataBlock As clDataBlock) As List(Of clRowData)
        Dim arrSubRows As New List(Of clRowData)
        If TargetTable = "6S" AndAlso mdTypes.MakeText(Type).StartsWith("SPVG_UV") AndAlso Target IsNot Nothing AndAlso Not Target.IsEmpty Then
            Dim oSQLQuery As New clSQLQueryNew(xtbl.UT.Table)
            oSQLQuery.Where.AddSimplePart("6T66S", Target.Key)
            oSQLQuery.Where.AddSimplePart("6T724", Target.Owner)
            oSQLQuery.Where.AddSimplePart("6T804", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)
            arrSubRows.AddRange(oSQLQuery.GetRowDataList(oDataBlock))

            arrSubRows.Add(oDataBlock.QueryRow(Target, False))
        End If
        Return arrSubRows
    End Function

    ''' <summary>
    ''' Collects one reason line per failed check into strReason, appending to any text the caller
    ''' passed in. Without the "fnDeleteCase" right, no further checks run. Otherwise all checks run
    ''' even after one has failed: completed status, log entries, open transfer rows for transfer
    ''' cases, and links. A progress callback that the user terminated also refuses deletion.
    ''' </summary>
    Public Function CanDelete(ByRef strReason As String, Optional oProgress As clProgressCallback = Nothing) As Boolean
        Dim bCanDelete As Boolean = True

        If Not oProgress Is Nothing Then oProgress.Increment(1, _T("Berechtigung prüfen"))
        If Not (RightsManager.CheckRight("fnDeleteCase")) Then
            bCanDelete = False
            strReason = strReason & _T("") & vbNewLine
        Else
            If Status >= enCaseStatus.enCompleted Then
                bCanDelete = False
                strReason = strReason & _T("") & vbNewLine
            End If

            ' Subquery of the keys ("78000") of all "WV" rows whose "78810" field holds this
            ' case's key. The LO query counts log rows whose "9C678" field is in that set.
            Dim oSubSQLQuery As New clSQLQueryNew(xtbl.WV.Table)
            oSubSQLQuery.Fields.Add("78000")
            oSubSQLQuery.Where.AddSimplePart("78810", Key)
            Dim oSafeDomSQLQuery As New clSQLQueryNew(xtbl.LO.Table)
            oSafeDomSQLQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("9C000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
            oSafeDomSQLQuery.Where.AddSimpleInPart("9C678", oSubSQLQuery)

            Dim oSQLQuery As clSQLQueryNew
            ' For transfer cases targeting "6S", log rows with "9C001" equal to "6S" or "6T" are
            ' not counted, and open transfer rows, with "6T804" null, block deletion instead.
            If mdTypes.MakeText(Type).StartsWith("SPVG_UV") AndAlso mdTypes.MakeText(TargetTable) = "6S" Then
                oSafeDomSQLQuery.Where.AddSimplePart("9C001", "6S", mdPublicEnums.enClause_Operator.Clause_NotEqual)
                oSafeDomSQLQuery.Where.AddSimplePart("9C001", "6T", mdPublicEnums.enClause_Operator.Clause_NotEqual)
                If Not Target Is Nothing AndAlso Not Target.IsEmpty Then
                    oSQLQuery = New clSQLQueryNew(xtbl.UT.Table)
                    oSQLQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6T000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                    oSQLQuery.Where.AddSimplePart("6T66S", Target.Key)
                    oSQLQuery.Where.AddSimplePart("6T724", Target.Owner)
                    oSQLQuery.Where.AddSimplePart("6T804", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)

                    If oProgress IsNot Nothing Then oProgress.Increment(1, _T("Prüfe in Untervorgängen"))
                    If DataBlock.GetDataEngine().GetIntFromQuery(oSQLQuery) > 0 Then
                        bCanDelete = False
                        strReason = strReason & _T("") & vbNewLine
                    End If
                End If
            Else
                ' Keeps the number of progress steps the same when the transfer check is skipped.
                If oProgress IsNot Nothing Then oProgress.IncrementQuick(1)
            End If

            If oProgress IsNot Nothing Then oProgress.Increment(1, _T("Prüfe in LOG"))
            If DataBlock.GetDataEngine().GetIntFromQuery(oSafeDomSQLQuery) > 0 Then
                bCanDelete = False
                strReason = strReason & _T("") & vbNewLine
            End If

            If oProgress IsNot Nothing Then oProgress.Increment(1, _T("Prüfe in Verknüpfungen"))
            oSQLQuery = New clSQLQueryNew(xtbl.LK.Table)
            oSQLQuery.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
            ' The two row-identifier conditions are OR-combined, so a link with this case on
            ' either side blocks deletion.
            oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "C4805", "C4807", "C4806"))
            oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "C4800", "C4802", "C4801"))
            If DataBlock.GetDataEngine().GetIntFromQuery(oSQLQuery) > 0 Then
                bCanDelete = False
                strReason = strReason & _T("") & vbNewLine
            End If
        End If

        If Not oProgress Is Nothing AndAlso oProgress.UserTerminated Then
            strReason = strReason & _T("") & vbNewLine
            bCanDelete = False
        End If

        Return bCanDelete
    End Function

    ''' <summary>
    ''' Returns Nothing when Type is empty, otherwise a fresh clCaseType for it on every call.
    ''' </summary>
    Public Function GetCaseType() As clCaseType
        If IsEmpty(Type) Then Return Nothing
        Return New clCaseType(DataBlock, Type)
    End Function

    ''' <summary>
    ''' Runs one process action on the case. It resolves the next user, saves the case data into the
    ''' current state and starts the transition. A move to completion by the same user who completed
    ''' the work must pass the verification checks below. The transition is then executed and
    ''' finalized, the case status is set from the new step's name, and CaseStatusChanged is raised
    ''' when requested. Every early exit leaves the process step unchanged, but the state may
    ''' already have been updated by SaveState.
    ''' </summary>
    Public Sub ExecuteAction(strActionID As String, Optional bRaiseStatusChanged As Boolean = True)
        Dim oAction As New clProcessAction(DataBlock, DataBlock.QueryRow(New clRowIdentifier(strActionID, xtbl.PA.Table), False))
        If CanFire(oAction) Then
            ' Reads the recipient class from field "A2803" of the action, defaults empty text to
            ' "undefined", lower-cases it and parses it as an enRecipientClass member name.
            Dim eNecessary As clProcessAction.enRecipientClass = CType([Enum].Parse(GetType(clProcessAction.enRecipientClass), mdTypes.MakeText(mdTools.Coalesce(mdTypes.MakeText(DataBlock.GetDom("A2803", enDOMFunction.DOMFirst, "A2000," & strActionID)), "undefined")).ToLower), clProcessAction.enRecipientClass)
            Dim strNextUser As String = User.LogonUserID
            If eNecessary = clProcessAction.enRecipientClass.select Then
                ' With recipient class "select", the user picks the next user. Cancelling the
                ' selection returns Nothing and stops before anything is saved.
                strNextUser = frmComboBoxBox.AskUser(DataBlock, Nothing, User.LogonUserID)
                If strNextUser Is Nothing Then Exit Sub
            End If
            ' The state is updated without advancing, so the transition sees the current Subject,
            ' Comment, target, priority and recipient.
            SaveState(False)
            Dim oTransition As clProcessTransition = mProcessStep.InitTransition(strActionID)
            If oTransition.Action.CheckExternalConditions(mProcessStep.State) Then
                oTransition.Description = Me.Comment
                ' The step name is mapped through StatusNameToEnum, so only a step named like the
                ' enCompleted description triggers the verification checks.
                If oTransition.NextStep IsNot Nothing AndAlso StatusNameToEnum(oTransition.NextStep.Name) = enCaseStatus.enCompleted Then
                    Dim oCaseType As New clCaseType(DataBlock, Type)
                    ' CaseType benötigt Prüfung 
                    If oCaseType.NeedsVerification OrElse NeedsVerification Then
                        ' Check nur ausführen, wenn zugewiesener abgeschlossen (schließen Sie ab und eigentlicher ist anderer)
                        If CompletedBy = User.UserID Then
                            ' The check needs a source for the state: without SourceID the action
                            ' is refused. With one, the newest "WV" row for that source, sorted on
                            ' "78813", is loaded, and it must be in the Ready row status.
                            If mdTools.IsEmpty(mProcessStep.State.SourceID) Then
                                ShowInfo(_T(""), _T(""))
                                Exit Sub
                            Else
                                Dim oQuery As New clSQLQueryNew(xtbl.WV.Table)
                                oQuery.Where.AddSimplePart("78810", mProcessStep.State.SourceID)
                                oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("78813", False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
                                oQuery.MaxRecords = 1
                                Dim oState As New clProcessState(DataBlock, oQuery.GetFirstRowData(DataBlock))
                                If oState.Row.Status <> clRowData.enRowStatus.enReady Then
                                    ShowInfo(_T(""), _T(""))
                                    Exit Sub
                                End If
                                Try
                                    ' The state's ClosedUser, or its Creator when nobody closed
                                    ' it, and the case's CreatedBy must both end in "+45". The
                                    ' part after the last backslash of each must also deserialize
                                    ' to an identifier in table "45". If either fails, or parsing
                                    ' throws, the action is refused.
                                    If mdTools.IsNotEmpty(oState.ClosedUser) Then
                                        If Not (CreatedBy.EndsWith("+45") AndAlso oState.ClosedUser.EndsWith("+45") AndAlso (clRowIdentifier.DeSerializeWebFullID(CType(If(oState.ClosedUser.Contains("\"c), oState.ClosedUser.Substring(oState.ClosedUser.LastIndexOf("\"c) + 1), oState.ClosedUser), String)).TableID = "45") AndAlso (clRowIdentifier.DeSerializeWebFullID(CType(If(CreatedBy.Contains("\"), CreatedBy.Substring(CreatedBy.LastIndexOf("\"c) + 1), CreatedBy), String)).TableID = "45")) Then
                                            ShowInfo(_T(""), _T(""))
                                            Exit Sub
                                        End If
                                    Else
                                        If Not (CreatedBy.EndsWith("+45") AndAlso oState.Creator.EndsWith("+45") AndAlso (clRowIdentifier.DeSerializeWebFullID(CType(If(oState.Creator.Contains("\"c), oState.Creator.Substring(oState.Creator.LastIndexOf("\"c) + 1), oState.Creator), String)).TableID = "45") AndAlso (clRowIdentifier.DeSerializeWebFullID(CType(If(CreatedBy.Contains("\"c), CreatedBy.Substring(CreatedBy.LastIndexOf("\"c) + 1), CreatedBy), String)).TableID = "45")) Then
                                            ShowInfo(_T(""), _T(""))
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception
                                    ShowInfo(_T(""), _T(""))
                                    Exit Sub
                                End Try

                                ' When the case type names a verification group and itself needs
                                ' verification, the current user must belong to that group.
                                If mdTools.IsNotEmpty(oCaseType.UserOnVerificationNeeded) AndAlso Not User.IsInGroup(oCaseType.UserOnVerificationNeeded) AndAlso oCaseType.NeedsVerification Then
                                    ShowInfo(_T(""), _TF("Die Prüfung kann nur durch einen Benutzer aus der Gruppe {0} bestätigt werden.", oCaseType.UserOnVerificationNeeded))
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
                If oTransition.NextStep IsNot Nothing Then
                    ' The chosen user becomes the next state's recipient only when it differs from
                    ' the current user.
                    If Not strNextUser.Equals(User.UserID) Then oTransition.NextStep.State.Recipient = strNextUser
                    oTransition.NextStep.State.AlarmDate = mdTools.Coalesce(AlarmDate, Date.Now)
                    If oAction.Name.Equals(ACTION_CASEPROCESS) Then
                        ' A case with files but no target asks first. The code treats answer 2000
                        ' ("Nein") as a cancel and stops before the transition runs.
                        If GetFiles().Count > 0 AndAlso Target Is Nothing AndAlso ShowInfo(Nothing, _T(""), _T(""), _T(""), Nothing, {_Option("Ja", 1000), _Option("Nein", 2000)}) = 2000 Then
                            Exit Sub
                        End If
                        'This is a wanted workaround (nobody knows why at this moment)
                        If NeedsVerification Then
                            oTransition.NextStep.State.DeleteAttributes(PROPERTY_NOVERIFICATIONNEEDED)
                        Else
                            If oTransition.NextStep.State.Attributes Is Nothing OrElse Not oTransition.NextStep.State.Attributes.Contains(PROPERTY_NOVERIFICATIONNEEDED) Then
                                oTransition.CurrentStep.State.AddAttributes(PROPERTY_NOVERIFICATIONNEEDED)
                            End If
                        End If
                    End If
                End If
                Dim strOState As String
                Dim strAction As String = ""
                ' No next step counts as "Abgeschlossen", the description of enCompleted.
                ' Otherwise the next step's name becomes the status, and the action name is kept
                ' for the BACKTOWORK check.
                If oTransition.NextStep Is Nothing Then
                    strOState = "Abgeschlossen"
                Else
                    strAction = oTransition.Action.Name
                    strOState = oTransition.NextStep.Name
                End If
                oTransition.ExecuteAction()
                Dim oFinalTransition = oTransition.FinalizeTransition()
                ' On completion, the recorded ChangedData XML is applied to the data block before
                ' SetStatus stamps the verification fields, archives files and saves.
                If strOState.Equals("Abgeschlossen") Then
                    If IsNotEmpty(ChangedData) Then
                        mbChangedDataApplying = True
                        Try
                            clChangedData.CreateFromXML(ChangedData).ApplyChangedData(DataBlock, Me)
                        Finally
                            mbChangedDataApplying = False
                        End Try
                    End If
                    SetStatus(strOState)
                Else
                    If strAction.Equals(ACTION_BACKTOWORK) Then
                        ' Sending work back goes to the previous assignee instead of the user
                        ' chosen above. SetStatus then leaves AssignedTo unchanged and clears the
                        ' completion and verification fields.
                        strNextUser = AssignedTo
                    End If
                    SetStatus(strOState, strNextUser)
                End If
                mProcessStep = oFinalTransition.NextStep
                ' A terminating step forces Completed even if the step name mapped to another
                ' status, and the case is saved again.
                If mProcessStep.IsTerminate Then
                    Status = enCaseStatus.enCompleted
                    SetStatus("Abgeschlossen")
                    Save(DataBlock)
                End If

                If bRaiseStatusChanged Then RaiseEvent CaseStatusChanged(Me)
            Else
                mdTools.ShowError(_TF("Fehlerhafte Konfiguration bei Prozess {0}. Die Action {1} hat falsche Attribute für die direkte Ausführung.", mProcessStep.ProcessID, strActionID))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decides whether ExecuteAction may fire the action.
    ''' </summary>
    Private Function CanFire(ByVal oProcessAction As clProcessAction) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Sets Status from a step name and stamps or clears the per-level fields, then saves. An empty
    ''' user means the current user. Created and CreatedBy are filled only once. Each level stamps
    ''' its date and user only when empty, and every level above the new status is cleared. For
    ''' example, going back from enVerificationNeeded to enAssigned keeps AssignedTo but blanks
    ''' Completed, CompletedBy, Verified and VerifiedBy.
    ''' </summary>
    Private Sub SetStatus(ByVal strStatusName As String, Optional strUser As String = "")
        If IsEmpty(strUser) Then strUser = User.UserID
        Status = StatusNameToEnum(strStatusName)

        If IsEmpty(CreatedBy) Then
            Created = Date.Now
            CreatedBy = strUser
        End If

        If Status = enCaseStatus.enAssigned Then
            ' A first assignment sets both date and user. A different user later replaces
            ' AssignedTo but keeps the original Assigned date.
            If IsEmpty(AssignedTo) Then
                Assigned = Date.Now
                AssignedTo = strUser
            ElseIf Not AssignedTo.Equals(strUser) Then
                AssignedTo = strUser
            End If
        ElseIf Status < enCaseStatus.enAssigned Then
            Assigned = Nothing
            AssignedTo = ""
        End If

        If Status = enCaseStatus.enVerificationNeeded Then
            If IsEmpty(CompletedBy) Then
                Completed = Date.Now
                CompletedBy = strUser
            End If
        ElseIf Status < enCaseStatus.enVerificationNeeded Then
            Completed = Nothing
            CompletedBy = ""

        End If

        If Status = enCaseStatus.enCompleted Then
            If IsEmpty(VerifiedBy) Then
                Verified = Date.Now
                VerifiedBy = strUser
            End If
            ' Reaching enCompleted also archives the case's files to its target; see ArchiveFiles.
            ArchiveFiles()
        ElseIf Status < enCaseStatus.enCompleted Then
            Verified = Nothing
            VerifiedBy = ""
        End If
        Save(DataBlock)

    End Sub

    Private Sub ApplyChangedData()
        If IsNotEmpty(ChangedData) Then
            Try
                mbChangedDataApplying = True
                clChangedData.CreateFromXML(ChangedData).ApplyChangedData(DataBlock, Me)
            Catch ex As Exception
                Throw
            Finally
                mbChangedDataApplying = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reports True only while ExecuteAction is applying ChangedData on completion.
    ''' </summary>
    Friend ReadOnly Property ChangedDataApplying As Boolean
        Get
            Return mbChangedDataApplying
        End Get
    End Property

    ''' <summary>
    ''' Copies the case's files to the case's owner record when the case has a target. Files that
    ''' already belong to an event are skipped when central events are in use. Without central
    ''' events, each file becomes a classic event row, an updated old event or a new archive entry,
    ''' linked back to the file once. With central events, each file gets an "EE" event with "ER"
    ''' references, written through one bulk saver per file.
    ''' </summary>
    Private Sub ArchiveFiles()
        Dim oFIDS As List(Of clRowData) = GetFiles()
        If oFIDS IsNot Nothing AndAlso oFIDS.Count <> 0 AndAlso Target IsNot Nothing Then
            For Each oFI In oFIDS
                If oFI.FieldData("7Q67K").Empty OrElse Not Settings.DBProps.UseCentralEvents.Value Then
                    Dim strSubject As String = ""
                    Dim strDescription As String = ""
                    ' Subject and description come from the file's event, if it has one. Otherwise
                    ' they come from the case type's "7S800" text plus the case Subject and
                    ' Comment.
                    If Not oFI.FieldData("7Q67K").Empty Then
                        strSubject = DataBlock.GetRow(New clRowIdentifier(oFI.FieldData("7Q67K").ValueString, xtbl.EE.Table), False, False).FieldData("7K804").ValueString
                        strDescription = DataBlock.GetRow(New clRowIdentifier(oFI.FieldData("7Q67K").ValueString, xtbl.EE.Table), False, False).FieldData("7K805").ValueString
                    End If
                    If mdTools.IsEmpty(strSubject) Then
                        strSubject = DataBlock.GetRow(New clRowIdentifier(Type, xtbl.CY.Table), False, False).FieldData("7S800").ValueString & " " & Subject
                        strDescription = Comment
                    End If
                    Dim oOwner As clRowIdentifier
                    ' A "6S" target resolves to the transfer's customer and a "7T" target to the
                    ' complaint's own target. This needs UebertragungsVorgang or Complaint to have
                    ' been loaded by CheckSpecialCases or RequerySpecialTarget.
                    If Target.TableID = "6S" Then
                        oOwner = New clRowIdentifier(UebertragungsVorgang.MgNr, xtbl.KU.Table)
                    ElseIf Target.TableID = "7T" Then
                        oOwner = New clRowIdentifier(Complaint.TargetID, mdGlobals.TableMap(Complaint.TargetTable))
                    Else
                        oOwner = Target
                    End If
                    If Not Settings.DBProps.UseCentralEvents.Value Then
                        Dim oEventIdent As clRowIdentifier = Nothing
                        ' An old event linked to the file means the file was archived before.
                        ' bWasArchived then stops a second file link from being written.
                        Dim oEvent As clRowData = GetOldArchiveForFile(oFI)
                        Dim bWasArchived As Boolean = Not oEvent Is Nothing
                        ' Owners in table "21" get a classic "EV" row, new or reused, filled from
                        ' the file and the case. Otherwise an existing old event is updated
                        ' through clEvent, and a file never archived is archived through
                        ' clArchiveManager.
                        If Not Settings.DBProps.UseCentralEvents.Value AndAlso ("21").Equals(oOwner.TableID) Then
                            If oEvent Is Nothing Then
                                oEvent = New clRowData(xtbl.EV.Table)
                                oEvent.SetAutoCounterKey(xtbl.EV.Table, DataBlock)
                                oEvent.Owner = oOwner.Owner
                                oEvent.Status = clRowData.enRowStatus.enPreparedForAdding
                            End If
                            oEvent.SetFieldData("70007", oFI.FieldData("7Q801").ValueString)
                            oEvent.SetFieldData("70676", "DMS")
                            oEvent.SetFieldData("70005", strSubject)
                            oEvent.SetFieldData("70006", strDescription)
                            oEvent.SetFieldData("70002", Created)
                            oEvent.SetFieldData("70809", oFI.FieldData("7Q806").ValueString)
                            oEvent.SetFieldData("70804", oFI.FieldData("7Q808").ValueBoolean)
                            oEvent.SetFieldData("70805", oFI.FieldData("7Q814").ValueBoolean)
                            oEvent.SetFieldData("70807", Key)
                            oEvent.SetFieldData("70806", TableID)
                            oEvent.SetFieldData("70808", Owner)
                            oEvent.Save(DataBlock)
                            oEventIdent = oEvent.Identifier
                        ElseIf Not oEvent Is Nothing Then
                            Dim oO As New clEvent(DataBlock, oEvent)
                            oO.WebPublic = oFI.FieldData("7Q808").ValueBoolean
                            oO.Source = Identifier
                            oO.EventType = "DMS"
                            oO.Target = oOwner
                            oO.Subject = strSubject
                            oO.Description = strDescription
                            oO.StartDate = mdTools.Coalesce(Created, Date.Now).Value
                            oO.Save()
                        Else
                            Dim oAr As New clArchiveManager(DataBlock, oOwner.TableID, New clFile(DataBlock, oFI))
                            oAr.WebPublic = oFI.FieldData("7Q808").ValueBoolean
                            oAr.Source = Identifier
                            oAr.EventType = "DMS"
                            oAr.Target = oOwner
                            oAr.Subject = strSubject
                            oAr.Description = strDescription
                            oAr.StartDate = mdTools.Coalesce(Created, Date.Now).Value
                            oEventIdent = oAr.Archive()
                        End If
                        If oEventIdent IsNot Nothing AndAlso mdTools.IsValidIdentifier(oEventIdent) AndAlso Not bWasArchived Then
                            Dim oLink As New clLink(DataBlock)
                            oLink.TargetIdentifier = oFI.Identifier
                            oLink.ConcernIdentifier = oEventIdent
                            oLink.Typ = clLink.enLinktype.enLink_enOldEventToFileLink
                            oLink.Save()
                        End If
                    Else
                        ' The owner always gets a reference. The case itself is added only when a
                        ' new event is created for the file.
                        Dim oTargets As New List(Of clRowIdentifier)
                        oTargets.Add(oOwner)

                        Dim oBulksaver As New clRowObjectsBulk

                        Dim oEV As clRowData
                        If oFI.FieldData("7Q67K").Empty Then
                            oEV = DataBlock.GetNewRowWithAutocounter(xtbl.EE.Table)
                            oEV.SetFieldData("7K804", strSubject)
                            oEV.SetFieldData("7K802", Key)
                            oEV.SetFieldData("7K801", TableID)
                            oEV.SetFieldData("7K803", Owner)
                            oEV.SetFieldData("7K805", strDescription)
                            oEV.SaveBulk(oBulksaver)
                            oFI.SetFieldData("7Q67K", oEV.Key)
                            oFI.SaveBulk(oBulksaver)
                            oTargets.Add(Identifier)
                        Else
                            oEV = DataBlock.GetRow(New clRowIdentifier(oFI.FieldData("7Q67K").ValueString, xtbl.EE.Table), False, False)
                            ' An existing event's source fields are filled only when all three are
                            ' empty, so a partly set source is never overwritten.
                            If oEV.FieldData("7K802").Empty Then
                                If oEV.FieldData("7K801").Empty Then
                                    If oEV.FieldData("7K803").Empty Then
                                        oEV.SetFieldData("7K802", Key)
                                        oEV.SetFieldData("7K801", TableID)
                                        oEV.SetFieldData("7K803", Owner)
                                        oEV.SaveBulk(oBulksaver)
                                    End If
                                End If
                            End If
                        End If

                        For Each oItem In oTargets
                            Dim oER As clRowData = DataBlock.GetNewRowWithAutocounter(xtbl.ER.Table)
                            oER.SetFieldData("7L801", oItem.Key)
                            oER.SetFieldData("7L800", oItem.TableID)
                            oER.SetFieldData("7L802", oItem.Owner)
                            oER.SetFieldData("7L67K", oEV.Key)
                            oER.SaveBulk(oBulksaver)

                        Next
                        ' Writes the event, the updated file row and all references for this file
                        ' in one bulk save.
                        oBulksaver.Save(DataBlock)
                    End If
                End If
            Next
        End If
    End Sub



    ''' <summary>
    ''' Finds the first link with the file on the "C4800" side and the old-event-to-file link type.
    ''' It returns the linked event row, or Nothing when no such link exists. The link object is
    ''' disposed by Using.
    ''' </summary>
    Private Function GetOldArchiveForFile(ByVal oFileRow As clRowData) As clRowData
        Dim oSQL As New clSQLQueryNew(xtbl.LK.Table)
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oFileRow.Identifier, "C4800", "C4802", "C4801"))
        oSQL.Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enOldEventToFileLink)
        Dim oLinkRD As clRowData = oSQL.GetFirstRowData(DataBlock)
        If oLinkRD IsNot Nothing Then
            Using oLink As New clLink(DataBlock, oLinkRD)
                Return DataBlock.QueryRow(oLink.ConcernIdentifier, False)
            End Using
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps the event references of the case's files consistent. References pointing anywhere
    ''' outside the allowed identifiers are listed and, after confirmation, deleted. Missing
    ''' references to a case-table target are added. Finally, list-change notifications are sent for
    ''' the events' references outside "7R".
    ''' </summary>
    Public Sub CheckEventReferences(Optional arrAllowedIdentifiers As clRowIdentifier() = Nothing)
        Dim oAllowedIdentifiers As New List(Of clRowIdentifier)
        oAllowedIdentifiers.Add(Identifier)
        If Not Target Is Nothing AndAlso mdTools.IsValidIdentifier(Target) Then oAllowedIdentifiers.Add(Target)
        If Not arrAllowedIdentifiers Is Nothing Then oAllowedIdentifiers.AddRange(arrAllowedIdentifiers)

        ' For transfer cases, the transfer's customer and, per transfer row, its customers and
        ' contracts and the matching "80" identifiers are allowed as well.
        If mdTypes.MakeText(Type).StartsWith("SPVG_UV") AndAlso Not UebertragungsVorgang Is Nothing Then
            oAllowedIdentifiers.Add(New clRowIdentifier(UebertragungsVorgang.MgNr, xtbl.KU.Table))
            For Each oUT In UebertragungsVorgang.GetUTRows()
                If mdTools.IsNotEmpty(oUT.FieldData("6T610").ValueString) Then
                    oAllowedIdentifiers.Add(New clRowIdentifier(oUT.FieldData("6T610").ValueString, xtbl.KU.Table))
                End If
                If mdTools.IsNotEmpty(oUT.FieldData("6T620").ValueString) Then
                    oAllowedIdentifiers.Add(New clRowIdentifier(oUT.FieldData("6T620").ValueString, oUT.Owner, "20"))
                    oAllowedIdentifiers.Add(New clRowIdentifier(UebertragungsVorgang.MgNr, oUT.Owner, "80"))
                End If
                If mdTools.IsNotEmpty(oUT.FieldData("6T320").ValueString) Then
                    oAllowedIdentifiers.Add(New clRowIdentifier(oUT.FieldData("6T320").ValueString, oUT.Owner, "20"))
                    oAllowedIdentifiers.Add(New clRowIdentifier(oUT.FieldData("6T610").ValueString, oUT.Owner, "80"))
                End If
            Next
        ElseIf mdTypes.MakeText(Type).StartsWith("SPVG_CM") Then
            oAllowedIdentifiers.Add(New clRowIdentifier(Complaint.TargetID, mdGlobals.TableMap(Complaint.TargetTable)))
        End If

        Dim oQuery As New clSQLQueryNew(xtbl.ER.Table)
        oQuery.Fields.AddRange(xtbl.ER.Table.Fields)
        oQuery.From.AddTable(xtbl.EE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oQuery.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oQuery.Where.AddSimplePart("7Q67R", Key)
        For Each oIdentifier In oAllowedIdentifiers
            ' Each allowed identifier adds one NOT condition, so only references matching none of
            ' them are returned.
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clConditionRowIdentifier(oIdentifier, "7L801", "7L802", "7L800").GetSQL))
        Next
        Dim rowDatas = oQuery.GetRowDataList(DataBlock)
        If rowDatas.Count > 0 Then
            Dim msg = ""
            For Each Er In rowDatas
                msg &= (_TF("EreignisID: {0}, Ziel: {1} (Tabelle : {2})", Er.FieldData("7L67K").ValueString, Er.FieldData("7L801").ValueString, If(Not Er.FieldData("7L800").Empty, mdGlobals.TableMap(Er.FieldData("7L800").ValueString)?.FriendlyName, "")))
            Next
            ' The code treats 1000 as the first of the two offered options. Only that answer
            ' deletes all listed references in one bulk save.
            If ShowInfo(Nothing, _T(""), _T(""), msg, Nothing, {_T(""), _T("")}) = 1000 Then
                Dim oBulkSaver As New clRowObjectsBulk
                For Each er In rowDatas
                    er.DeleteBulk(oBulkSaver)
                Next
                oBulkSaver.Save(DataBlock)
            End If
        End If

        If Not Target Is Nothing AndAlso mdTools.IsValidIdentifier(Target) AndAlso mdTypes.MakeText(TargetTable).IsAnyOf(mdGlobals.TableMap.CaseTables) Then

            Dim oFiles As New clSQLQueryNew(xtbl.FI.Table)
            oFiles.Fields.Add("7Q67K")
            oFiles.Where.AddSimplePart("7Q999", Owner)
            oFiles.Where.AddSimplePart("7Q67R", Key)
            oFiles.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7Q67K"))
            oFiles.Distinct = True

            Dim oER As New clSQLQueryNew(xtbl.ER.Table)
            oER.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7L000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))

            ' Correlates the counting subquery with the outer file row by comparing the real
            ' column names of "7L67K" and "7Q67K".
            oER.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(" " & mdGlobals.FieldMap.Item("7L67K").RealFieldName & " = " & mdGlobals.FieldMap.Item("7Q67K").RealFieldName & " "))
            oER.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Target, "7L801", "7L802", "7L800"))

            ' Keeps only file events with no reference to the target, so each call adds exactly
            ' the missing references.
            oFiles.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("( " & oER.GetSQL & " )= 0"))
            Dim values As Object(,) = DataBlock.GetDataEngine().GetListFromQuery(oFiles)
            If values IsNot Nothing Then
                ' Each result row holds one distinct event ID in column 0.
                For i As Integer = 0 To values.GetUpperBound(0)
                    Dim oEventID = mdTypes.MakeText(values(i, 0))
                    Dim oER2 As New clEventReference(DataBlock, New clRowIdentifier(xtbl.ER.Table.GetCounterValue(DataBlock), xtbl.ER.Table))
                    oER2.EreignisID = oEventID
                    oER2.Target = Target
                    oER2.Save(Nothing, New clDataBlock.clSaveSession(Nothing, Me))
                Next
            End If
        End If


        Dim oFilesA As New clSQLQueryNew(xtbl.ER.Table)
        oFilesA.Fields.Add("7L67K")
        oFilesA.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "7L801", "7L802", "7L800"))
        Dim oEX As New clSQLQueryNew(xtbl.ER.Table)
        ' Selects references of the case's events that point to a table other than "7R". Each one
        ' triggers a "NewItem" list-change notification, using the central event channel when
        ' central events are enabled.
        oEX.Where.AddSimplePart("7L800", "7R", mdPublicEnums.enClause_Operator.Clause_NotEqual)
        oEX.Where.AddSimpleInPart("7L67K", oFilesA)

        For Each oArchive In oEX.GetRows(Of clArchiveManager)(DataBlock, Function(db As clDataBlock, rd As clRowData) New clArchiveManager(db, CType(rd, clRowIdentifier)))
            If Settings.DBProps.UseCentralEvents.Value Then
                clNotificationBroker.Notify(clEvent_New.cstrListChanged, "NewItem", oArchive, oArchive.Identifier.TableID, oArchive.ID)
            Else
                clNotificationBroker.Notify(clEvent.cstrListChanged, "NewItem", oArchive, oArchive.Identifier.TableID, oArchive.ID)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Matches the step name against the Description texts of enCaseStatus, so "Abgeschlossen"
    ''' gives enCompleted and "Bearbeitung" gives enAssigned.
    ''' </summary>
    Public Shared Function StatusNameToEnum(strStatusName As String) As enCaseStatus
        Return CType(mdTools.GetEnumFromDescription(GetType(enCaseStatus), strStatusName), enCaseStatus)
    End Function

    ''' <summary>
    ''' With the case management license, the process actions for Settings.UID must include
    ''' CASE_PROCESS, CASE_BACKTOWORK and CASE_APPROVE. Each count is converted to a Boolean and all
    ''' three must hold. Without that license, the check returns True.
    ''' </summary>
    Public Shared Function CheckCaseManagementProcess(oDataEngine As clDataEngine) As Boolean
        If LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) Then
            Dim oSQLQuery As New clSQLQueryNew(xtbl.PA.Table)
            oSQLQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("A2000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
            oSQLQuery.Where.AddSimplePart("A2999", Settings.UID)
            oSQLQuery.Where.AddSimplePart("A2814", ACTION_CASEPROCESS)
            Dim bCanProcess As Boolean = mdTypes.MakeBool(oDataEngine.GetValueFromQuery(oSQLQuery))
            ' The same query is reused. Only its conditions are cleared, and the count field stays
            ' in place.
            oSQLQuery.Where.Parts.Clear()
            oSQLQuery.Where.AddSimplePart("A2999", Settings.UID)
            oSQLQuery.Where.AddSimplePart("A2814", clCase.ACTION_BACKTOWORK)
            Dim bCanBacktowork = mdTypes.MakeBool(oDataEngine.GetValueFromQuery(oSQLQuery))
            oSQLQuery.Where.Parts.Clear()
            oSQLQuery.Where.AddSimplePart("A2999", Settings.UID)
            oSQLQuery.Where.AddSimplePart("A2814", ACTION_CASEPROVE)
            Dim bCanProove As Boolean = mdTypes.MakeBool(oDataEngine.GetValueFromQuery(oSQLQuery))
            Return bCanProcess AndAlso bCanBacktowork AndAlso bCanProove
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Skipped in console mode. "6S" and "7T" targets open their own dialogs through
    ''' ShowSpecialTarget; any other target is selected in the data explorer. A Target is required
    ''' here.
    ''' </summary>
    Public Sub ShowObject()
        If Not ConsoleOnly Then
            If Target.TableID.IsAnyOf("6S", "7T") Then
                ShowSpecialTarget()
            Else
                GetRunningMainForm().DataExplorer.SelectItem(Target, False)
            End If
        End If
    End Sub

    ' UV ---------------------------------------------------
    Private Property UebertragungsVorgang As clUebertragungsVorgang

    ' CM ---------------------------------------------------
    Private Property Complaint As clComplaint

    ' -------------------------------------------------------------'
    ' Specials key use ... etc etc.
    Private Sub CheckSpecialCases()
        If mdTypes.MakeText(Type).StartsWith("SPVG_UV") Then
            If Target Is Nothing Then
                UebertragungsVorgang = New clUebertragungsVorgang(DataBlock, New clRowData(New clRowIdentifier(xtbl.UV.Table.GetCounterValue(DataBlock), xtbl.UV.Table)))
                UebertragungsVorgang.Row.Status = clRowData.enRowStatus.enPreparedForAdding
                Target = UebertragungsVorgang.Identifier
                Save()
            ElseIf Target.TableID = "6S" Then
                RequerySpecialTarget()
            ElseIf Target.TableID <> "6S" Then
                ' Per Prozess geänderter Type
                If Target.TableID.IsAnyOf("10", "80", "20") Then
                    ' AskChangeToTransferCase clears Target and calls this method again, which
                    ' then takes the branch that creates a new transfer. That branch ends the
                    ' recursion.
                    AskChangeToTransferCase(Type, Type)
                Else
                    ShowError(_T("Übertragungsvorgangstyp hat falsches Target"))
                End If
            End If
        ElseIf mdTypes.MakeText(Type).StartsWith("SPVG_CM") Then
            If Target Is Nothing Then
                Complaint = New clComplaint(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.CM.Table))
                Target = Complaint.Identifier
                Complaint.Save()
            ElseIf Target.TableID = "7T" Then
                RequerySpecialTarget()
            ElseIf Target.TableID <> "7T" Then
                ShowError(_T("Beschwerdetyp hat falsches Target"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the transfer or complaint in a save session built from the Target and this case.
    ''' </summary>
    Private Sub SaveSpecialTarget()
        If Type.StartsWith("SPVG_UV") AndAlso UebertragungsVorgang IsNot Nothing Then
            UebertragungsVorgang.Save(Nothing, New clDataBlock.clSaveSession(Target, Me))
        ElseIf mdTypes.MakeText(Type).StartsWith("SPVG_CM") Then
            If Complaint IsNot Nothing Then Complaint.Save(Nothing, New clDataBlock.clSaveSession(Target, Me))
        End If
    End Sub

    ''' <summary>
    ''' Reloads the transfer or complaint object from the row named by Target.
    ''' </summary>
    Private Sub RequerySpecialTarget()
        If Type.StartsWith("SPVG_UV") Then
            UebertragungsVorgang = New clUebertragungsVorgang(DataBlock, DataBlock.QueryRow(Target, False))
        ElseIf mdTypes.MakeText(Type).StartsWith("SPVG_CM") Then
            Complaint = New clComplaint(DataBlock, DataBlock.QueryRow(Target, False))
        End If
    End Sub

    ''' <summary>
    ''' Opens the special target's dialog, collecting required data first. For a transfer, any new
    ''' or unloaded transfer is saved and reloaded. Unless the case is in verification or completed,
    ''' the user is then asked for customer, transfer type and contracts, and leaving any of them
    ''' empty stops here. An open case is moved into work before the transfer form opens. For a
    ''' complaint, a missing customer or carer is asked for first, then the complaint form opens
    ''' modally.
    ''' </summary>
    Private Sub ShowSpecialTarget()
        If Type.StartsWith("SPVG_UV") Then
            If UebertragungsVorgang Is Nothing OrElse UebertragungsVorgang.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
                SaveSpecialTarget()
                RequerySpecialTarget()
            End If


            Dim bDon2 = False

            If Status <> enCaseStatus.enVerificationNeeded AndAlso Status <> enCaseStatus.enCompleted Then
                If IsEmpty(UebertragungsVorgang.MgNr) Then
                    ' Repeats the customer question until the chosen customer has at least one
                    ' contract row whose "20622" value is below 8. An empty answer leaves the
                    ' method.
                    Do
                        UebertragungsVorgang.AskCustomer(Nothing, "")
                        If IsEmpty(UebertragungsVorgang.MgNr) Then Exit Sub
                        Dim oSQLQuery As New clSQLQueryNew(xtbl.VT.Table)
                        oSQLQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("20622", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                        oSQLQuery.Where.AddSimplePart("20610", UebertragungsVorgang.MgNr)
                        oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("20622", 8), mdPublicEnums.enClause_Operator.Clause_LessThan))
                        If (mdTypes.MakeInt(DataBlock.DataEngine.GetValueFromQuery(oSQLQuery.GetSQL))) = 0 Then
                            ShowInfo(_T(""), _T(""))
                            UebertragungsVorgang.MgNr = Nothing
                        Else
                            bDon2 = True
                        End If
                    Loop Until bDon2
                    SaveSpecialTarget()
                End If
                If IsEmpty(UebertragungsVorgang.Typ) Then
                    UebertragungsVorgang.AskType(Nothing, "Abbruch")
                    If IsEmpty(UebertragungsVorgang.Typ) Then Exit Sub
                    SaveSpecialTarget()
                End If
                ' Without any transfer rows for the target, the user is asked for contracts. When
                ' still none exist afterwards, the form is not opened.
                If mdTypes.MakeInt(DataBlock.GetDom("6T000", enDOMFunction.DOMCount, "6T66S," & Target.Key)) = 0 Then
                    If UebertragungsVorgang.AskContracts(Nothing, Me) Then
                        SaveSpecialTarget()
                    Else
                        ShowInfo(_T(""), _T(""))
                    End If
                End If
                If mdTypes.MakeInt(DataBlock.GetDom("6T000", enDOMFunction.DOMCount, "6T66S," & Target.Key)) = 0 Then Exit Sub
            End If

            If Status = enCaseStatus.enOpen Then
                ' An open case fires the CASE_START action when the current step offers it.
                ' Without it, a step offering both CASE_BACKTOSTART and CASE_PROCESS is set to the
                ' assigned status directly. Any other step shows the status mismatch and stops.
                Dim strTransitionID As String = mProcessStep.PossibleActions.Find(Function(oAction) oAction.Name = ACTION_CASESTARTED)?.ID
                If mdTools.IsEmpty(strTransitionID) Then
                    If mProcessStep.PossibleActions.Find(Function(oAction) oAction.Name = ACTION_BACKTOSTART) IsNot Nothing AndAlso mProcessStep.PossibleActions.Find(Function(oAction) oAction.Name = ACTION_CASEPROCESS) IsNot Nothing Then
                        ' GetEnumDescription returns the enAssigned description, which SetStatus
                        ' maps back; the empty user becomes the current user.
                        SetStatus(GetEnumDescription("clCase.enCaseStatus", enCaseStatus.enAssigned), "")
                        RaiseEvent CaseStatusChanged(Me)
                    Else
                        ShowInfo(CType(Nothing, clFormWrapper), _T(""), _TF("Der Status des Vorgangs enstpricht nicht dem Status des zugehörigen Vorgangsprozesses {0}", mProcessStep.Name), _T(""))
                        Exit Sub
                    End If
                Else
                    ExecuteAction(strTransitionID)
                End If
            End If

            Dim oUVForm = New frmCustomFormDialog(DataBlock, "Uebertragung_Vorgang", _T(""), "")
            oUVForm.moCF.ExecuteAction("SetCase", Me)

            If Not Target.IsEmpty Then
                oUVForm.ShowAndFill(Target, False, Nothing)
            End If
        ElseIf mdTypes.MakeText(Type).StartsWith("SPVG_CM") Then
            If Complaint Is Nothing Then
                SaveSpecialTarget()
                RequerySpecialTarget()
            End If

            If IsEmpty(Complaint.TargetID) OrElse IsEmpty(Complaint.TargetTable) Then
                ' The code reads 1000 as customer and 2000 as carer, storing tables "10" and "50".
                ' Any other answer, or an empty selection, stops before the complaint form opens.
                Dim iOption As Integer = ShowInfo(Nothing, _T(""), _T(""), Nothing, Nothing, {_T("") & "|1000", _T("") & "|2000", _T("") & "|3000"})
                If iOption = 1000 Then
                    Complaint.TargetID = frmComboBoxBox.AskCustomer(DataBlock, Nothing, "")
                    If mdTools.IsNotEmpty(Complaint.TargetID) Then
                        Complaint.TargetTable = "10"
                    End If
                ElseIf iOption = 2000 Then
                    Complaint.TargetID = frmComboBoxBox.AskCarer(DataBlock, Nothing, "")
                    If mdTools.IsNotEmpty(Complaint.TargetID) Then
                        Complaint.TargetTable = "50"
                    End If
                Else
                    Exit Sub
                End If
                If IsEmpty(Complaint.TargetID) OrElse IsEmpty(Complaint.TargetTable) Then Exit Sub
                SaveSpecialTarget()
            End If

            Dim oComplaintForm = New frmCustomFormDialog(DataBlock, "Kunde_Beschwerde", _T("Beschwerde"), "", True)
            Dim oFields = New Dictionary(Of String, Object)
            oFields.Add("CaseIsParent", True)
            ' The form is filled with "CaseIsParent" set and opened modally. Only OK saves the
            ' complaint, in a session tied to this case.
            If Not Target.IsEmpty AndAlso oComplaintForm.ShowAndFill(Target, True, oFields) = DialogResult.OK Then
                oComplaintForm.Save(New clDataBlock.clSaveSession(Nothing, Me))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True at once when the target is already a transfer. Otherwise it offers options by
    ''' target table: 2000 for "10", 3000 for "80", 4000 for "20", plus 1000 for a new transfer
    ''' without a source, and 10000 to cancel. Any answer but 10000 sets the new type, creates a
    ''' fresh transfer and seeds it with the derived source customer and, for contracts, the
    ''' contract.
    ''' </summary>
    Private Function AskChangeToTransferCase(strOldCaseType As String, strNewCaseType As String) As Boolean
        If Not Target Is Nothing AndAlso Target.TableID = "6S" Then
            ' Was tun wir, wenn wird ein Quellkunde hinzugefügt oder ein anderes Target 
            Return True
        End If
        Dim strQuestionMessage = _T("")
        Dim strCaseDecription = _T("")
        strCaseDecription &= vbNewLine & _T("")
        Dim lstPossibilities As New List(Of String)
        If Target Is Nothing Then
            lstPossibilities.Add(_Option(_T(""), 1000))
        Else
            If Target.TableID = "10" Then
                strCaseDecription &= vbNewLine & _T("")
                lstPossibilities.Add(_Option(_TF("Aktuellen Kunden als Quellkunden setzen", TargetID), 2000))
            ElseIf Target.TableID = "80" Then
                strCaseDecription &= vbNewLine & _T("")
                lstPossibilities.Add(_Option(_TF("Aktuellen Kunden als Quellkunden setzen", TargetID), 3000))
            ElseIf Target.TableID = "20" Then
                strCaseDecription &= vbNewLine & _T("")
                lstPossibilities.Add(_Option(_T(""), 4000))
            Else
                strCaseDecription &= vbNewLine & _T("")
            End If
            lstPossibilities.Add(_Option(_T(""), 1000))
        End If
        lstPossibilities.Add(_Option(_T(""), 10000))
        Dim iOption As Integer = ShowInfo(Nothing, strQuestionMessage, strCaseDecription, Nothing, Nothing, lstPossibilities.ToArray)
        If iOption = 10000 Then
            Return False
        Else
            Dim oSourceCustomerIdentifier As clRowIdentifier = Nothing
            Dim oContractIdentifier As clRowIdentifier = Nothing

            ' For example, a contract target with 4000 keeps the contract and takes its customer
            ' from field "20610". An "80" target with 3000 uses TargetID as a KU key.
            Select Case iOption
                Case 2000
                    oSourceCustomerIdentifier = Target.Clone
                Case 3000
                    oSourceCustomerIdentifier = New clRowIdentifier(TargetID, xtbl.KU.Table)
                Case 4000
                    oContractIdentifier = Target.Clone
                    oSourceCustomerIdentifier = New clRowIdentifier(mdTypes.MakeText(DataBlock.GetDom("20610", enDOMFunction.DOMFirst, oContractIdentifier, False)), xtbl.KU.Table)
            End Select

            ' The type is written to the backing field so that CheckSpecialCases sees the new
            ' type, and the Type setter is not entered again.
            mstrType = strNewCaseType
            Target = Nothing
            CheckSpecialCases()
            If oSourceCustomerIdentifier IsNot Nothing Then
                UebertragungsVorgang.MgNr = oSourceCustomerIdentifier.Key
                UebertragungsVorgang.Save()
            End If
            ' The contract is added only if the user sets a transfer type now; an empty answer
            ' leaves the transfer without it.
            If oContractIdentifier IsNot Nothing AndAlso mdTools.IsNotEmpty(UebertragungsVorgang.AskType(Nothing, "Übertragungsart später setzen (Vertrag wird nicht hinzugefügt)")) Then
                UebertragungsVorgang.AddContract(oContractIdentifier, Me)
            End If
            If oSourceCustomerIdentifier IsNot Nothing Then
                UebertragungsVorgang.Save(Nothing, New clDataBlock.clSaveSession(UebertragungsVorgang.Identifier, Me))
            End If
            Return True
        End If 'Wir sind im Prozess also müssen wir zuerst fragen, ob wir das Target wegwerfen
    End Function

    ''' <summary>
    ''' Same flow as AskChangeToTransferCase for complaints. 2000 for a "10" target and 4000 for a
    ''' "50" target reuse the target. 3000 for "80" uses TargetID as a KU key. The new complaint's
    ''' target fields are then taken from that identifier.
    ''' </summary>
    Private Function AskChangeToComplaintCase(strOldCaseType As String, strNewCaseType As String) As Boolean
        Dim strQuestionMessage = _T("")
        Dim strCaseDecription = _T("")
        strCaseDecription &= vbNewLine & _T("")
        Dim lstPossibilities As New List(Of String)
        If Target Is Nothing Then
            lstPossibilities.Add(_Option(_T(""), 1000))
        Else
            If Target.TableID = "10" Then
                strCaseDecription &= vbNewLine & _T("")
                lstPossibilities.Add(_Option(_TF("Aktuellen Kunden setzen", TargetID), 2000))
            ElseIf Target.TableID = "80" Then
                strCaseDecription &= vbNewLine & _T("")
                lstPossibilities.Add(_Option(_TF("Aktuellen Kunden setzen", TargetID), 3000))
                strCaseDecription &= vbNewLine & _T("")
            ElseIf Target.TableID = "50" Then
                strCaseDecription &= vbNewLine & _T("")
                lstPossibilities.Add(_Option(_TF("Aktuellen Vermittler setzen", TargetID), 4000))
            End If
            lstPossibilities.Add(_Option(_T(""), 1000))
        End If
        lstPossibilities.Add(_Option(_T(""), 10000))
        Dim iOption As Integer = ShowInfo(Nothing, strQuestionMessage, strCaseDecription, Nothing, Nothing, lstPossibilities.ToArray)
        If iOption = 10000 Then
            Return False
        Else
            Dim oSourceCustomerIdentifier As clRowIdentifier = Nothing
            Select Case iOption
                Case 2000, 4000
                    oSourceCustomerIdentifier = Target.Clone
                Case 3000
                    oSourceCustomerIdentifier = New clRowIdentifier(TargetID, xtbl.KU.Table)
            End Select

            mstrType = strNewCaseType
            Target = Nothing
            CheckSpecialCases()
            If oSourceCustomerIdentifier IsNot Nothing Then
                Complaint.TargetID = oSourceCustomerIdentifier.Key
                Complaint.TargetTable = oSourceCustomerIdentifier.TableID
                Complaint.Save()
            End If
            Return True
        End If 'Wir sind im Prozess also müssen wir zuerst fragen, ob wir das Target wegwerfen

    End Function

    ''' <summary>
    ''' Returns the first case of the given type that targets riTarget, has a status below
    ''' enVerificationNeeded, and has empty completion and verification fields, sorted on the case
    ''' ID field. Returns Nothing for a missing or invalid target, an empty type, or no match.
    ''' </summary>
    Public Shared Function GetOpenCaseForTarget(oDataBlock As clDataBlock, riTarget As clRowIdentifier, strCaseType As String) As clCase
        If riTarget Is Nothing OrElse Not mdTools.IsValidIdentifier(riTarget) OrElse mdTools.IsEmpty(strCaseType) Then Return Nothing
        Dim oSQLQuery As New clSQLQueryNew(xtbl.CA.Table)
        oSQLQuery.Where.AddSimplePart("7R67S", strCaseType)
        oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "7R808", "7R809", "7R807"))
        oSQLQuery.Where.AddSimplePart("7R801", mdTypes.MakeInt(enCaseStatus.enVerificationNeeded), mdPublicEnums.enClause_Operator.Clause_LessThan)
        oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7R805"))
        oSQLQuery.Where.AddSimplePart("7R804", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)
        oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7R911"))
        oSQLQuery.Where.AddSimplePart("7R910", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)
        oSQLQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("7R000", False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
        Dim oRow As clRowData = oSQLQuery.GetFirstRowData(oDataBlock)
        If oRow IsNot Nothing Then
            Return New clCase(oDataBlock, oRow)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Lets the user pick one of the tag tables, with "B0" added when missing, then search a record
    ''' in that table. A trailing extra option and anything out of range return Nothing.
    ''' </summary>
    Public Shared Function AskCaseObject(oParentForm As clFormWrapper, oDataBlock As clDataBlock) As clRowIdentifier
        Dim arrTables As String() = oDataBlock.TableMap.TagTables
        If Not arrTables.Contains("B0") Then
            ' Grows the array by one slot and puts "B0" last. For example, four tag tables become
            ' five entries with "B0" at index 4.
            ReDim Preserve arrTables(arrTables.Length)
            arrTables(arrTables.Length - 1) = "B0"
        End If
        Dim lstOptions As New List(Of String)
        For Each strTable In arrTables
            lstOptions.Add(oDataBlock.TableMap(strTable).FriendlyName)
        Next
        lstOptions.Add(_T(""))
        ' The answer is read as 1000 per option position, so 1000 selects index 0 and 3000 index
        ' 2. The trailing option maps to index arrTables.Length, which fails the range check.
        Dim iIndex As Integer = ShowInfo(oParentForm, _T(""), _T(""), Nothing, Nothing, lstOptions.ToArray) \ 1000 - 1
        If mdTools.Between(iIndex, 0, arrTables.GetUpperBound(0)) Then
            Return frmSearch.SearchItem(oParentForm, oDataBlock, {arrTables(iIndex)}, _T(""), True)
        End If
        Return Nothing
    End Function
    ' --------------------------------------------------------
    ' vba helper functions 
    <mdColumnStyle.OptInAttribute>
    Public Class clCaseHitItem
        ''' <summary>
        ''' Grid row for one logged change of a case, with every computed column read from
        ''' ChangedSet. The icon is that of the changed row's table, or the generic "form" icon when
        ''' no change set is attached.
        ''' </summary>
        <mdColumnStyle.ColumnStyleAttribute(" ", "", -1)> ReadOnly Property Icon As Image
            Get
                If LogTable Is Nothing Then
                    Return IconStore.GetImage("form", 16)
                Else
                    Return IconStore.GetImageSmall(LogTable)
                End If

            End Get
        End Property
        ''' <summary>
        ''' Key of the changed row; an empty text when no change set is attached.
        ''' </summary>
        <mdColumnStyle.ColumnStyleAttribute("Geänderte ID")> ReadOnly Property ChangedKey As String
            Get
                If mChangedSet IsNot Nothing Then
                    Return mChangedSet.GetChangedRowIdentifier.Key
                End If
                Return _T("")
            End Get
        End Property

        ''' <summary>
        ''' Number of changed fields followed by their friendly names. For example, two changes give
        ''' "2 (A, B)".
        ''' </summary>
        <mdColumnStyle.ColumnStyleAttribute("Geänderte Felder", , 120)> ReadOnly Property ChangedFields As String
            Get

                Dim strVal = If(mChangedSet Is Nothing, _T(""), mChangedSet.Count.ToString())
                If mChangedSet IsNot Nothing Then
                    Dim header As New List(Of String)
                    mChangedSet.Keys.ToList().ForEach(Sub(entry)
                                                          header.Add(entry.FriendlyName)
                                                      End Sub)

                    strVal = $"{strVal} ({String.Join(", ", header.ToArray())})"
                End If
                Return strVal
            End Get
        End Property

        ''' <summary>
        ''' Old values joined with ", " in dictionary order; "-" when no change set is attached.
        ''' </summary>
        <mdColumnStyle.ColumnStyleAttribute("Alte Daten")> ReadOnly Property OldData As String
            Get

                Dim strVal = If(mChangedSet Is Nothing, "-", "")

                If mChangedSet IsNot Nothing Then
                    mChangedSet.Values.ToList().ForEach(Sub(entry)
                                                            strVal &= If(strVal.Length > 0, ", ", "") & entry.AlterWert
                                                        End Sub)
                End If
                Return strVal
            End Get
        End Property

        ''' <summary>
        ''' New values, built the same way as OldData.
        ''' </summary>
        <mdColumnStyle.ColumnStyleAttribute("Neue Daten")> ReadOnly Property NewData As String
            Get

                Dim strVal = If(mChangedSet Is Nothing, "-", "")

                If mChangedSet IsNot Nothing Then
                    mChangedSet.Values.ToList().ForEach(Sub(entry)
                                                            strVal &= If(strVal.Length > 0, ", ", "") & entry.NeuerWert
                                                        End Sub)
                End If
                Return strVal
            End Get
        End Property

        <mdColumnStyle.ColumnStyleAttribute("Geändert")> Public Property Changed As Date
        <mdColumnStyle.ColumnStyleAttribute("Benutzer")> Public Property Changer As String
        <mdColumnStyle.ColumnStyleAttribute("Vorgangs Ziel ID")> Public Property AssignedKey As String
        <mdColumnStyle.ColumnStyleAttribute("Zeit")> Public Property Created As Date
        <mdColumnStyle.ColumnStyleAttribute("Ersteller")> Public Property Creator As String
        <mdColumnStyle.ColumnStyleAttribute("Zugeteilt")> Public Property AssignedTo As String
        <mdColumnStyle.ColumnStyleAttribute("Grund", , 200)> Public Property ZuName As String

        Public NewFields As New Dictionary(Of String, clRowData.clFieldData)
        Public OldFields As New Dictionary(Of String, clRowData.clFieldData)
        ''' <summary>
        ''' Table of the changed row, or Nothing without a change set; Icon uses it to pick the
        ''' image.
        ''' </summary>
        Public ReadOnly Property LogTable As mdFieldmap.TableMap.Entry
            Get
                If Not mChangedSet Is Nothing Then Return mChangedSet.GetChangedRowIdentifier.Table
                Return Nothing
            End Get
        End Property
        Private mChangedSet As clDbLogReader.clChangeSet = Nothing
        ''' <summary>
        ''' Holds the change set that every computed column reads.
        ''' </summary>
        Public Property ChangedSet As clDbLogReader.clChangeSet
            Get
                Return mChangedSet
            End Get
            Set(value As clDbLogReader.clChangeSet)
                mChangedSet = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Row of table "C4" that links two cases, seen from a main case. RelatedCase is whichever side
    ''' is not the main case, and that case is loaded in the constructor for its subject and search
    ''' text.
    ''' </summary>
    Public Class clCaseRelation
        Inherits clRowObjectsBase
        Sub New()
            MyBase.New()
        End Sub
        Sub New(oDataBlock As clDataBlock, oRow As clRowData, strMainCaseId As String)
            MyBase.New(oDataBlock, oRow)
            ' The main case ID must be stored before RelatedCase is read on the next line, because
            ' RelatedCase compares against it.
            mstrMainCase = strMainCaseId
            mRelatedCase = New clCase(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(Me.RelatedCase, xtbl.CA.Table), True))
        End Sub
        <mdColumnStyle.NoColumn>
        Public Overrides ReadOnly Property TableID As String
            Get
                Return "C4"
            End Get
        End Property
        Private mstrMainCase As String = ""
        Private mRelatedCase As clCase

        <mdColumnStyle.ColumnStyleAttribute("Vorgang", , 65)> ReadOnly Property RelatedCase As String
            Get
                ' For example, with main case "12", TargetCase "12" and ConcernCase "40", the
                ' related case is "40". In any other combination, TargetCase is returned.
                If mstrMainCase = TargetCase Then
                    Return ConcernCase
                Else
                    Return TargetCase
                End If
            End Get
        End Property
        <mdColumnStyle.ColumnStyleAttribute("Zuordnung", , 80)> ReadOnly Property Relation As String
            Get
                ' Label from "73802" in the "CaseRelation" lookup for the relation key. When the
                ' related case is the concern side and the key is "1", the entry for key "0" is
                ' used instead.
                If RelatedCase = ConcernCase AndAlso RelationKey = "1" Then
                    Return mdTypes.MakeText(DataBlock.GetDom("73802", enDOMFunction.DOMFirst, "73679,CaseRelation+73801,0"))

                Else
                    Return mdTypes.MakeText(DataBlock.GetDom("73802", enDOMFunction.DOMFirst, "73679,CaseRelation+73801," & Me.RelationKey))
                End If
            End Get
        End Property
        <mdColumnStyle.ColumnStyleAttribute("Betreff", , 120)> ReadOnly Property RelatedCaseSubject As String
            Get
                Return mRelatedCase.Subject
            End Get
        End Property
        <mdColumnStyle.ColumnStyleAttribute("Bezeichner", , 120)> ReadOnly Property RelatedCaseSearch As String
            Get
                Return mRelatedCase.Search
            End Get
        End Property
        <mdColumnStyle.NoColumn, FieldID("C4803")> Public Property RelationKey As String
        <mdColumnStyle.NoColumn, FieldID("C4800")> Public Property TargetCase As String
        <mdColumnStyle.NoColumn, FieldID("C4805")> Public Property ConcernCase As String

        ''' <summary>
        ''' Closes the first open dialog of the main case, then opens the related case non-modally.
        ''' Closing first matters because ShowEditDialog refuses a second case dialog unless the
        ''' debug flag allows it.
        ''' </summary>
        Public Sub EditRelatedCase()
            For Each frm As frmCustomFormDialog In mdForm.FindForms(Of frmCustomFormDialog)(True, True)
                Try
                    If frm.CustomForm = "Case_Allgemein" AndAlso mstrMainCase = frm.FillBase().Key Then
                        frm.Close()
                        Exit For
                    End If
                Catch ex As Exception
                    ShowError(ex)
                End Try
            Next

            mRelatedCase.ShowEditDialog(Nothing, False, Nothing)
        End Sub
    End Class

#Disable Warning BC42105 ' Funktionspfade gelangen nicht an alle Codepfade oder verursachen eine unendliche Rekursion
#Disable Warning BC42106 ' Werden nicht alle Codepfade vom Funktionspfad eingeschlossen oder verursachen eine unendliche Rekursion
End Class
