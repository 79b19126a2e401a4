' Maps a row of table "78" onto typed properties through FieldID attributes and adds derived views
' for a list display: closed state, icon, creator and assignee names, reason text and target.
' RefreshLock works out the session lock state. ChangeAssignedUser closes this row and saves a
' cloned successor, and can also move an assigned case to the new user.
Imports System.Data.Common
Imports eAgentur.xtbl

Public Class clWiedervorlage
  Inherits clRowObjectsBase
  Public Overrides ReadOnly Property TableID As String
    Get
      Return "78"
    End Get
  End Property

  Public Sub New()
  End Sub

  Public Sub New(oDataBlock As clDataBlock, oRow As clRowData, Optional strName As String = "")
    MyBase.New(oDataBlock, oRow)
    Name = strName
  End Sub

  Public Property Name As String
  ' ist gerade bearbeitet in aktueller Session
  Public Property Locked As Boolean = False

  <FieldID("78810")>
  Public Property Sequence As String
  <FieldID("78802")>
  Public Property TargetOwner As String
  <FieldID("78801")>
  Public Property TargetID As String
  <FieldID("78800")>
  Public Property TargetTable As String
  <FieldID("786A1")>
  Public Property ZUID As String
  <FieldID("78805")>
  Public Property ScheduleDate As DateTime
  <FieldID("78806")>
  Public Property AlarmDate As DateTime
  <FieldID("78807")>
  Public Property Reason As String
  <FieldID("78803")>
  Public Property Creator As String
  <FieldID("78804")>
  Public Property Assigned As String


  <FieldID("78811")>
  Public Property ClosedDate As Nullable(Of Date)
  <FieldID("78698")>
  Public Property ClosedUser As String
  <FieldID("78817")>
  Public Property ClosedAction As String


  <FieldID("78814")>
  Public Property Priority As Integer

  ''' <summary>
  ''' A ClosedDate holding Date.MinValue counts as open, the same as an empty one.
  ''' </summary>
  Public ReadOnly Property Closed As Boolean
    Get
      If (ClosedDate.HasValue) Then
        Return (ClosedDate.Value > Date.MinValue)
      End If
      Return False
    End Get
  End Property

  Public ReadOnly Property Icon As Image
    Get
      ' Locked takes precedence over Closed, so a closed row that is locked still shows the busy
      ' icon.
      If (Locked) Then
        Return IconStore.GetImageSmall(TargetTable, clIconStore.enIconState.BusyIcon)
      ElseIf (Closed) Then
        Return IconStore.GetImageSmall(TargetTable, clIconStore.enIconState.DisabledIcon)
      End If
      Return IconStore.GetImageSmall(TargetTable, clIconStore.enIconState.NormalIcon)
    End Get
  End Property

  ' friendly name of creator
  Public ReadOnly Property CreatorUser As String
    Get
      Return UserInformation.GetFullUserName(Creator)
    End Get
  End Property

  ' friendly name of assigned user
  Public ReadOnly Property AssignedUser As String
    Get
      Return UserInformation.GetFullUserName(Assigned)
    End Get
  End Property

  ' Zielobjekt -- Dieses Objekt für eine neue Wiedervorlage verwenden
  Public ReadOnly Property Target As clRowIdentifier
    Get
      ' Returns Nothing when TargetTable is not a known table, so callers must check before using
      ' the identifier.
      If Not TableMap.ContainsKey(TargetTable) Then Return Nothing
      Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
    End Get
  End Property


  Public ReadOnly Property ReasonForList As String
    Get
      ' An explicit Reason wins, and only an empty one falls back to the text looked up through
      ' ZUID.
      If IsNotEmpty(Reason) Then Return Reason
      Return GetReasonForList(DataBlock, ZUID)
    End Get
  End Property

  Public Shared Function GetReasonForList(Datablock As clDataBlock, strZuID As String) As String
    ' The cache is filled once per process from an inner join, shared by all instances, and never
    ' refreshed afterwards.
    Static cache As Dictionary(Of String, String)
    If (cache Is Nothing) Then
      Dim sql As New clSQLQueryNew
      sql.From.Table = PZ.Table
      sql.From.AddTable(ZU.Table, JOIN_TYPE.INNER_JOIN)
      sql.Fields.Add(ZU.ID)
      sql.Fields.Add(ZU.Description)
      sql.Fields.Add(PZ.Description)
      cache = New Dictionary(Of String, String)
      Using sr = Datablock.GetDataEngine.GetDataReaderFromQuery(sql)
        While sr.Read()
          Dim strID = sr.GetString(0)
          Dim strZUBemerkung = MakeText(mdDeEncode.Decode(sr.GetString(1)))
          Dim strPZBemerkung = MakeText(mdDeEncode.Decode(sr.GetString(2)))
          ' Equal descriptions are stored once, so "Call" and "Call" give "Call", while "Call" and
          ' "Offer" give "Call - Offer".
          If (strZUBemerkung = strPZBemerkung) Then
            cache(strID) = strZUBemerkung
          Else
            cache(strID) = strZUBemerkung & " - " & strPZBemerkung
          End If
        End While
      End Using
    End If
    Dim retStr As String = String.Empty
    ' For an unknown ZUID, TryGetValue sets retStr to Nothing, so the caller gets Nothing rather
    ' than an empty string.
    cache.TryGetValue(strZuID, retStr)
    Return retStr
  End Function

  ' Find out if WV is locked in my session or elsewhere
  Public Sub RefreshLock()
    Locked = SessionInfo.CheckLockActionQuick(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, Owner, Sequence)
    ' If a lock is seen, try to take it with LockAction(8) and release it at once; on success the
    ' lock was free to take. The second check then gives the final state.
    If (Locked) Then
      Try
        Dim LA = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, Owner, Sequence)
        If LA.LockAction(8) Then LA.ReleaseAction()
      Catch ex As Exception
        SilentlyIgnoreException(ex)
      End Try
      Locked = SessionInfo.CheckLockActionQuick(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, Owner, Sequence)
    End If
  End Sub

  Friend Function ChangeAssignedUser(strNewUser As String) As clWiedervorlage
    ' Write the current property values into Row first, so the clone below carries them into the
    ' successor.
    FillRowFromProperties()
    ' The clone gets a new counter value as its key, so the successor is a separate row from this
    ' one.
    Dim NewWV = New clWiedervorlage(DataBlock, Row.CloneForAddNew(WV.Table.GetCounterValue(DataBlock)), "")
    ' This row is closed and saved before the successor is saved, which leaves the original as a
    ' closed record.
    ClosedDate = Now
    ClosedUser = User.UserID
    ClosedAction = ""
    Save()
    NewWV.Assigned = strNewUser
    NewWV.Save(DataBlock)

    ' The case is found through the target when the process targets table "7R", otherwise through
    ' the configured case management process. Only a case in assigned status follows the
    ' reassignment.
    If LicenseCheckPositive(enLicenseTask.StartIxbeRenCaseManagement) Then
      Dim Proc As New clProcessState(DataBlock, Key)
      Dim TargetCase As clCase = Nothing
      If (Proc.TargetTableID = "7R") Then
        TargetCase = New clCase(DataBlock, DataBlock.QueryRow(Proc.Target, False))
      ElseIf (Proc.GetStep.ProcessID = Settings.DBProps.CaseManagementProcessID.Value) Then
        TargetCase = New clCase(DataBlock, Sequence)
      End If
      If (TargetCase IsNot Nothing AndAlso TargetCase.Status = clCase.enCaseStatus.enAssigned) Then
        TargetCase.AssignedTo = strNewUser
        TargetCase.Save()
      End If
    End If
    Return NewWV
  End Function

End Class
