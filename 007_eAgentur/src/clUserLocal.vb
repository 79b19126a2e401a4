Imports eAgentur.Tools

''' <summary>
''' eAgentur User that represents a user as granted by pasively by this machine
''' </summary>
<DebuggerDisplay("clUserLocal {mstrFullName}")>
Public Class clUserLocal
  Inherits clUser
  ''' <summary>
  ''' MimevelSupportUser
  ''' </summary>
  Private mstrMimevelUserSuffix As String = Nothing

  ''' <summary>
  ''' Cosntructs a new clUser from current Windows user
  ''' </summary>
  Public Sub New(oDataBlock As clDataBlock)
    ' The display name is set after construction and replaces whatever the base constructor
    ' loaded.
    Me.New(oDataBlock, GetCurrentUserFullLoginName())
    mstrFullName = GetCurrentUserDisplayName()
  End Sub

  Friend Sub New(oDataBlock As clDataBlock, strDomainAndUsername As String)
    MyBase.New(oDataBlock, strDomainAndUsername, enUserType.enUser, True)
    ' Only the first switch found adds a suffix: script before batchjob before batchjobs.
    If CommandLine.SwitchUsed("script") Then
      AddUserActionSuffix(";script:" & CommandLine.Switches("script"))
    ElseIf CommandLine.SwitchUsed("batchjob") Then
      AddUserActionSuffix(";batchjob:" & CommandLine.Switches("batchjob"))
    ElseIf CommandLine.SwitchUsed("batchjobs") Then
      AddUserActionSuffix(";batchjobs")
    End If
  End Sub

  ''' <summary>
  ''' Read names from LDAP
  ''' </summary>
  Private Sub LoadDataLdap()
    Try
      ' Skipped in containers; any failure leaves EMail unchanged.
      If (RunningInContainer = False) Then
        EMail = GetCurrentUserEMailAddress()
      End If
    Catch ex As Exception
      'Word not installedn or Not connected with mailbox  
    End Try
  End Sub

  Protected Overrides Sub LoadData()
    MyBase.LoadData()
    ' The mailbox lookup only runs when the database gave no address.
    If (String.IsNullOrEmpty(mstrEMail)) Then
      LoadDataLdap()
    End If
  End Sub

  ''' <summary>
  ''' Legt den aktuellen, und alle übergeordneten Nutzer in der Mimevel-Datenbank ab
  ''' </summary>
  ''' <param name="DataBlock"></param>
  Public Shared Sub StoreUsers(DataBlock As clDataBlock)
    ' Aktueller Nutzer wird mit Nummer angelegt
    Dim User As New clUserLocal(DataBlock)
    ' The current user is saved first; its groups are then saved as group entries.
    User.Save()
    ' Alle Nutzergruppen bekommen keine Nummer
    For Each strGroup In GetNTUserGroupsOfUser(User)
      Dim grp As New clUser(DataBlock, MakeFullUserOrGroupNameWithDomain(strGroup), enUserType.enGroup, True)
      grp.Save()
    Next
  End Sub

  ''' <summary>
  ''' The name of the computer where we are running on right now.
  ''' </summary>
  Public Function Computer() As String
    Return Environ("COMPUTERNAME")
  End Function

  Public Overrides ReadOnly Property UserID As String
    Get
      ' With a support suffix the ID becomes the base ID plus " (name)", so it differs from the
      ' stored user ID.
      If String.IsNullOrEmpty(mstrMimevelUserSuffix) Then Return MyBase.UserID
      Return MyBase.UserID & mstrMimevelUserSuffix
    End Get
  End Property

  Friend Sub SetMimevelSupportUserSuffix(strMimevelUser As String)
    mstrMimevelUserSuffix = " (" & strMimevelUser & ")"
  End Sub

  Friend ReadOnly Property MimevelSupportUserSuffix As String
    Get
      Return MakeText(mstrMimevelUserSuffix)
    End Get
  End Property

End Class
