' Represents a user or group row in the user table: it lazily loads the row's fields, resolves
' group membership, saves changes back and handles passwords, type texts and per-user settings.
' Most property getters call LoadData, which queries the row at most once until the lazy-loading
' flag is set again, so values come from the database on first access. Group names come from two
' sources that Groups merges: internal rows in the membership table, and external groups from the
' NT domain or from the LDAP directory. Save writes every mapped field, then adds or updates
' depending on whether the key is still unused. SetNewPassword relies on Save having created the
' row before it writes the encrypted password and reloads.
Option Explicit On
Option Strict On

Imports eAgentur.LdapDirectory
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.Logging
Imports mimevel.common
Imports System.Data.Common
Imports System.Security.Cryptography


Public Class clUser
  Inherits clManagedClass
  Implements System.IDisposable

  ''' <summary>
  ''' Lists user-type texts joined by "+", each part prefixed with the user-type field code and a
  ''' comma.
  ''' </summary>
  Public Const NoApiUserDomFilter As String = "98800,!mimevelOnlineAPI+98800,!API-Backoffice+98800,!API-Frontdesk+98800,!API-Backoffice"

    ''' <summary>
    ''' Set to True whenever the row must be (re)queried; LoadData clears it, even when no row is
    ''' found.
    ''' </summary>
    Private mbLazyLoadingNeeded As Boolean

    ''' <summary>
    ''' Texts stored in the user-type field; GetUserTypeFromEnum and GetEnumFromUserType translate
    ''' between them and enUserType.
    ''' </summary>
    Friend Const enUserTypeText_group As String = "group"
    Private Const enUserTypeText_webuser As String = "webuser"
    Private Const enUserTypeText_user As String = "user"
    Friend Const enUserTypeText_userSpecial As String = "UserSpecial"
  <Obsolete("use ApiFrontdesk and APIOpenData")>
  Private Const enUserTypeText_mimevelOnlineAPI As String = "mimevelOnlineAPI"
    Private Const enUserTypeText_unknown As String = "unknown"
    Private Const enUserTypeText_ApiBackoffice As String = "API-Backoffice"
    Private Const enUserTypeText_ApiFrontdesk As String = "API-Frontdesk"
    Private Const enUserTypeText_ApiOpenData As String = "API-OpenData"

    Public Enum enUserType
        enGroup = 0
        enUser = 1
        enWebUser = 2
        enUserSpecial = 3
    <Obsolete("use ApiFrontdesk and APIOpenData")>
    enMimevelOnlineAPI = 4
    enApiBackoffice = 5
    enApiFrontdesk = 6
    enApiOpenData = 7
    enUnknown = 8
  End Enum

  ''' <summary>
  ''' The lazy-loading flag is always set, so with bLazyLoading False the row is loaded right away,
  ''' and the loaded type text replaces nUserType if a row exists.
  ''' </summary>
  Public Sub New(oDataBlock As clDataBlock, strUserID As String, Optional nUserType As enUserType = enUserType.enUnknown, Optional bLazyLoading As Boolean = True)
    MyBase.New(oDataBlock)
    mlUserType = nUserType
    mstrUserID = strUserID
    mbLazyLoadingNeeded = True
    If Not bLazyLoading Then
      LoadData()
    End If
  End Sub

  Public ReadOnly Property UserType As enUserType
        Get
            LoadData()
            Return mlUserType
        End Get
    End Property
    Dim mlUserType As enUserType

    Public Property IsLocked As Boolean

    ''' <summary>
    ''' Caches filled on first access to GroupsExternal and GroupsInternal; Dispose clears them.
    ''' </summary>
    Dim mvGroupsExternal As List(Of String) = Nothing
    Dim mvGroupsInternal As List(Of String) = Nothing
    ''' <summary>
    ''' Filled once: for local or web users with domain membership enabled it returns the NT groups
    ''' and skips LDAP; otherwise it asks the LDAP directory, which also sets IsLocked. Names are
    ''' expanded with the domain in both cases.
    ''' </summary>
    ReadOnly Property GroupsExternal As String()
        Get
            If mvGroupsExternal Is Nothing Then
                mvGroupsExternal = New List(Of String)
                If mdActiveDirectory.IsDomainMembershipEnabled Then
                    If TypeOf Me Is clUserLocal OrElse TypeOf Me Is clUserWeb Then 'ist ein NT-User 
                        Dim arrTemp = mdActiveDirectory.GetNTUserGroupsOfUser(Me)
                        mvGroupsExternal.AddRange(arrTemp.Select(Function(g) mdActiveDirectory.MakeFullUserOrGroupNameWithDomain(g)))
                        Return mvGroupsExternal.ToArray()
                    End If
                End If
                If clLdapDirectory.DirectoryAvailable Then
                    Dim objLdapUser = clLdapDirectory.FetchUser(Me.UserID)
                    If objLdapUser IsNot Nothing Then
                        mvGroupsExternal.AddRange(objLdapUser.groups.Select(Function(g) mdActiveDirectory.MakeFullUserOrGroupNameWithDomain(g)))
                        Me.IsLocked = objLdapUser.IsLocked()
                    End If
                End If
            End If
            Return mvGroupsExternal.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Internal groups come first, then external ones; both getters run their lookups on first use.
    ''' </summary>
    ReadOnly Property Groups As String()
        Get
            Return mdTools.Append(Me.GroupsInternal, Me.GroupsExternal).ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Uses double-checked locking on Me, so only one thread runs the membership query. An empty or
    ''' missing result leaves an empty list, which is cached like any other result.
    ''' </summary>
    ReadOnly Property GroupsInternal As String()
        Get
            If mvGroupsInternal Is Nothing Then
                SyncLock Me

                    If mvGroupsInternal IsNot Nothing Then 'check again whether another thread loaded it already 
                        Return mvGroupsInternal.ToArray()
                    End If

                    'if we got here we actually do the loading 
                    mvGroupsInternal = New List(Of String)

                    ' Selects distinct group keys from membership rows whose member is this user,
                    ' joined to the user table so that only rows typed as group remain.
                    Dim Q As New clSQLQuery(DataBlock)
                    Q.AddField("9A698", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
                    Q.AddSimpleWhereClause("9A800", mstrUserID)
                    Q.AddSimpleWhereClause("98800", enUserTypeText_group) 'because the optimizer will test all parts in the where
                    Q.SetupJoin("98", "98000", "9A", "9A698")
                    Using RS As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(Q)
                        If RS Is Nothing OrElse Not RS.HasRows Then
                            mvGroupsInternal.Clear()
                        Else
                            While RS.Read()
                                mvGroupsInternal.Add(RS.GetString(0))
                            End While
                        End If
                        RS.Close()
                    End Using
                End SyncLock
            End If
            Return mvGroupsInternal.ToArray()
        End Get
    End Property

    Dim mbExisting As Boolean = False
    Public Overridable ReadOnly Property Existing As Boolean
        Get
            LoadData()
            Return mbExisting
        End Get
    End Property

    ''' <summary>
    ''' Raw logon ID; UserID appends the action suffix, LogonUserID does not.
    ''' </summary>
    Protected mstrUserID As String
    Public Overridable ReadOnly Property UserID As String
        Get
            ' With suffixes "a" and "b" the user "max" yields "max;a;b".
            Return mstrUserID & Me.mstrUserActionSuffix
        End Get
    End Property
    ''' <summary>
    ''' Setting this replaces the ID without resetting the lazy-loading flag, so already loaded data
    ''' is kept.
    ''' </summary>
    Public Property LogonUserID As String
        Get
            Return mstrUserID
        End Get
        Set(value As String)
            mstrUserID = value
        End Set
    End Property


    ''' <summary>
    ''' "DOM\max" or "DOM/max" yields "DOM"; a slash is checked before a backslash, and an ID
    ''' without either gives an empty string.
    ''' </summary>
    ReadOnly Property UserNtDomain As String
        Get
            If mstrUserID.Contains("/") Then
                Return mstrUserID.Split("/"c)(0)
            End If
            If mstrUserID.Contains("\") Then
                Return mstrUserID.Split("\"c)(0)
            End If
            Return String.Empty
        End Get
    End Property
    ReadOnly Property UserDomain As String
        Get 'did user enter user@somedomain ? 
            If mstrUserID.Contains("@"c) Then
                Return mstrUserID.Split("@"c)(1)
            End If
            Return UserNtDomain
        End Get
    End Property

    Protected mstrFullName As String
    Public Property FullName As String
        Get
            LoadData()
            Return mstrFullName
        End Get
        Set(value As String)
            mstrFullName = value
        End Set
    End Property

    Public Property ShortName As String

    Public Property TwoFactorAuthMethod As String

    Public Property TwoFactorAuthParameter As String

    Public Property Tel As String
    Public Property Fax As String


    Public Property TelMobile As String


  Public Property ApiKey As String

  Protected mstrEMail As String
  Public Property EMail As String
        Get
            LoadData()
            Return mstrEMail
        End Get
        Set(value As String)
            mstrEMail = value
        End Set
    End Property

    Public Property Signature As String
    Public Property SignatureImageBase64 As String

    Public Property Locale As String

    ''' <summary>
    ''' "de-DE" yields "de"; an empty or one-character locale yields an empty string.
    ''' </summary>
    ReadOnly Property Language As String 'as Two-Letter code 
        Get
            If Not mdTools.IsNotEmpty(Me.Locale) OrElse Me.Locale.Length < 2 Then
                Return String.Empty
            End If
            Return Me.Locale.Substring(0, 2).ToLower()
        End Get
    End Property

    Dim mstrPassword As String
    ReadOnly Property Password As String
        Get
            LoadData()
            Return mstrPassword
        End Get
    End Property

    ''' <summary>
    ''' Groups is read before the argument check, so even a call with an empty name triggers the
    ''' group lookups on first use.
    ''' </summary>
    Public Function IsInGroup(strGroup As String) As Boolean

    Dim arrGroups As String() = Me.Groups
    If String.IsNullOrEmpty(strGroup) Then Return False

    'check equality case-insensitively
        If LCase(Me.UserID) = LCase(strGroup) Then
            Return True
        End If

        Dim strFullNameWithDomain As String = mdActiveDirectory.MakeFullUserOrGroupNameWithDomain(strGroup)

    'first try with parameter without domain 
    If Me.UserID.Contains("\") Then 'e.g. user = "XP-SERVER\Server", strGroup = "Administratoren". 
      ' Strips "DOMAIN\" using the NT domain length, so "XP-SERVER\Server" also matches "Server".
      If LCase(Me.UserID.Substring(Me.UserNtDomain.Length + 1)) = LCase(strGroup) Then Return True
    ElseIf Me.UserID.Contains("@") Then
      If Me.UserID.Split("@", 2)(0).EqualsCI(strGroup) Then Return True
    End If

    If arrGroups Is Nothing Then Return False

    'check whether the full name and the name part match (case-insensitively) 
    For Each this As String In arrGroups
      If LCase(this) = LCase(strGroup) OrElse
         this.EqualsCI(strFullNameWithDomain) Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' True as soon as any name matches; every check reuses the cached group lists.
  ''' </summary>
  Public Function IsInGroup(arrGroups As String()) As Boolean
    For Each this As String In arrGroups
      If Me.IsInGroup(this) Then Return True
    Next
    Return False
  End Function

  ''' <summary>
  ''' True if a user-table row with the key strUser exists; it is used without creating an instance.
  ''' </summary>
  Public Shared Function CheckUser(DataBlock As clDataBlock, strUser As String) As Boolean
    Dim Q As New clSQLQuery(DataBlock)
    Q.AddFields(eAgentur.xtbl.US.Table.Fields)
    Q.AddSimpleWhereClause("98000", strUser)

    Return DataBlock.DataEngine.GetRowDataFromQuery(Q, Nothing) IsNot Nothing
  End Function

  ''' <summary>
  ''' Forces a reload under another ID by setting the flag before calling LoadData.
  ''' </summary>
  Protected Sub LoadData(strDifferentUser As String) 'used by clUserLocal.vb 
    mbLazyLoadingNeeded = True
    mstrUserID = strDifferentUser
    LoadData()
  End Sub

  Protected Overridable Sub LoadData()

    ' Runs only while the flag is set; a missing row leaves Existing False and the fields
    ' untouched.
    If mbLazyLoadingNeeded Then

            Dim DAT = New clSQLQueryNew(enSqlFlags.None)
            DAT.From.Table = eAgentur.xtbl.US.Table
            DAT.Where.AddSimplePart("98000", Me.mstrUserID)
            Dim RDA As clRowData = DataBlock.DataEngine.GetRowDataFromQuery(DAT, Nothing)
            If RDA IsNot Nothing Then
                mlUserType = GetEnumFromUserType(RDA.FieldData("98800").ValueString)
                ' Takes the key as stored in the row, which may differ in form from the ID passed
                ' in.
                mstrUserID = RDA.Key
        ' Full name and e-mail are only overwritten when non-empty, so values set before loading
        ' survive an empty column.
        If mdTools.IsNotEmpty(RDA.FieldData("98801").ValueString) Then
          mstrFullName = RDA.FieldData("98801").ValueString
        End If
        If mdTools.IsNotEmpty(RDA.FieldData("98805").ValueString) Then
          Me.mstrEMail = RDA.FieldData("98805").ValueString
        End If

        Me.ShortName = RDA.FieldData("98802").ValueString

        Me.Tel = RDA.FieldData("98803").ValueString
        Me.Fax = RDA.FieldData("98804").ValueString

        ' Optional columns are read only if the field map knows them, so older schemas still load.
        If mdGlobals.FieldMap.FieldLookup("98817") IsNot Nothing Then
          Me.TelMobile = RDA.FieldData("98817").ValueString
        End If

        Me.ApiKey = RDA.FieldData("98813").ValueString

        Me.Signature = RDA.FieldData("98806").ValueString
        ' The image column is binary and is kept as Base64; Save converts it back.
        If RDA.FieldData("98810").Value IsNot Nothing Then
          Me.SignatureImageBase64 = Convert.ToBase64String(CType(RDA.FieldData("98810").Value, Byte()))
        End If

        If mdGlobals.FieldMap.ContainsKey("98816") Then
          Me.Locale = RDA.FieldData("98816").ValueString
        Else
          Call mdTracer.Trace(LogLevel.Warning, "clUser.LoadData", "Die Fieldmap ist veraltet. Das Feld US_Locale (98816) fehlt in der Fieldmap-Tabelle. Mit /testdb starten!")
        End If

        If mdGlobals.FieldMap.FieldLookup("98818") IsNot Nothing Then
          Me.TwoFactorAuthMethod = RDA.FieldData("98818").ValueString
        End If
        If mdGlobals.FieldMap.FieldLookup("98819") IsNot Nothing Then
          Me.TwoFactorAuthParameter = RDA.FieldData("98819").ValueString
        End If
        Me.mstrPassword = RDA.FieldData("98809").ValueString

                mbExisting = True
            End If


            mbLazyLoadingNeeded = False
        End If
    End Sub


    ''' <summary>
    ''' Returns the members whose group key is this ID. With bHideGroups, members typed as group are
    ''' dropped through a join on the user table, and LDAP is asked to hide groups too.
    ''' </summary>
    Public Function GetGroupUsers(ByVal bHideGroups As Boolean) As String()
        Dim Q As New clSQLQuery(DataBlock)
        Dim arrTempList As New List(Of String)
        Q.AddField("9A800", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
        Q.AddSimpleWhereClause("9A698", mstrUserID)

    If bHideGroups Then
      Q.AddSimpleWhereClause("98800", enUserTypeText_group, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                             mdPublicEnums.enClause_Operator.Clause_NotEqual, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
      Q.SetupJoin("98", "98000", "9A", "9A800")
    End If

    Using RS As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(Q)
      While RS.Read()
        arrTempList.Add(mdTypes.MakeText(RS(0)))
      End While
      RS.Close()
    End Using

    ' LDAP members are added only for IDs with a backslash while the directory is reachable;
    ' entries may repeat those from the database.
    If mstrUserID.Contains("\"c) AndAlso clLdapDirectory.DirectoryAvailable() Then
      Dim LdapGroupUsers = clLdapDirectory.FetchGroupMembers(mstrUserID, bHideGroups)
      If LdapGroupUsers IsNot Nothing Then
        arrTempList.AddRange(LdapGroupUsers.Select(Function(g) g.userName))
      End If
    End If

    Return arrTempList.ToArray()
  End Function

  ''' <summary>
  ''' LoadData runs first so that fields not changed on this instance keep their stored values when
  ''' all columns are rewritten.
  ''' </summary>
  Public Sub Save()
    LoadData()
    
        Dim FM = Me.DataBlock.FieldMap

        Dim oTableMapEntry As mdFieldmap.TableMap.Entry = Me.DataBlock.TableMap("98")
        Dim RDA As New clRowData(oTableMapEntry)
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98000"), Me.mstrUserID))
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98800"), GetUserTypeFromEnum(Me.mlUserType)))
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98801"), Me.mstrFullName))
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98809"), Me.mstrPassword))
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98805"), Me.mstrEMail))
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98803"), Me.Tel))
        If mdGlobals.FieldMap.FieldLookup("98817") IsNot Nothing Then
          RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98817"), Me.TelMobile))
        End If
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98804"), Me.Fax))
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98813"), Me.ApiKey))
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98806"), Me.Signature))
        ' An empty Base64 string clears the image column instead of keeping the old image.
        If mdTools.IsNotEmpty(Me.SignatureImageBase64) Then
          RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98810"), Convert.FromBase64String(Me.SignatureImageBase64)))
        Else
          RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98810"), Nothing))
        End If
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98802"), Me.ShortName))
        ' An empty locale is filled from the current culture's language, e.g. "fr" becomes "fr-FR"
        ' and "it" falls back to "de-DE"; the value is also kept on the instance.
        If mdTools.IsEmpty(Me.Locale) Then
          Select Case System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            Case "en"
              Me.Locale = "en-US"
            Case "fr"
              Me.Locale = "fr-FR"
            Case "es"
              Me.Locale = "es-ES"
            Case Else
              Me.Locale = "de-DE"
          End Select
        End If
        RDA.SetFieldData(New clRowData.clFieldData(FM.Item("98816"), Me.Locale))
        RDA.Owner = oTableMapEntry.DefaultOwner()
        
    ' An unused key means the row is new and must be added; otherwise the existing row is updated.
    If DataBlock.GetDataEngine.CheckUniqueID(Me.mstrUserID, "98") Then
      RDA.Status = clRowData.enRowStatus.enPreparedForAdding
      clDataEngine.AddNewData(DataBlock, RDA)
    Else
      RDA.Status = clRowData.enRowStatus.enReady
      clDataEngine.UpdateData(DataBlock, RDA)
    End If
    
  End Sub

    ''' <summary>
    ''' Values outside the enum fall through and return Nothing.
    ''' </summary>
    Public Shared Function GetUserTypeFromEnum(lType As enUserType) As String

        Select Case lType
            Case enUserType.enGroup
                Return enUserTypeText_group
            Case enUserType.enUser
                Return enUserTypeText_user
            Case enUserType.enWebUser
                Return enUserTypeText_webuser
            Case enUserType.enUserSpecial
                Return enUserTypeText_userSpecial
            Case enUserType.enMimevelOnlineAPI
                Return enUserTypeText_mimevelOnlineAPI
            Case enUserType.enApiBackoffice
                Return enUserTypeText_ApiBackoffice
            Case enUserType.enApiFrontdesk
                Return enUserTypeText_ApiFrontdesk
            Case enUserType.enApiOpenData
                Return enUserTypeText_ApiOpenData
            Case enUserType.enUnknown
                Return enUserTypeText_unknown
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Any text not listed, including Nothing, maps to enGroup.
    ''' </summary>
    Public Shared Function GetEnumFromUserType(strType As String) As enUserType
        Select Case strType
            Case enUserTypeText_user
                Return enUserType.enUser
            Case enUserTypeText_webuser
                Return enUserType.enWebUser
            Case enUserTypeText_group
                Return enUserType.enGroup
            Case enUserTypeText_userSpecial
                Return enUserType.enUserSpecial
            Case enUserTypeText_mimevelOnlineAPI
                Return enUserType.enMimevelOnlineAPI
            Case enUserTypeText_ApiBackoffice
                Return enUserType.enApiBackoffice
            Case enUserTypeText_ApiFrontdesk
                Return enUserType.enApiFrontdesk
            Case enUserTypeText_ApiOpenData
                Return enUserType.enApiOpenData
            Case enUserTypeText_unknown
                Return enUserType.enUnknown
            Case Else
                Return enUserType.enGroup
        End Select
    End Function

    ''' <summary>
    ''' Shows a password dialog for this user. On a failed or cancelled entry it logs the attempt
    ''' under the current global user and, by default, ends the application.
    ''' </summary>
    Public Function CheckPWD(Optional bEndIfWrongPwd As Boolean = True) As Boolean
        Dim F As New frmEnterPassword(mdGlobals._TF("Bitte geben Sie das Passwort für den Benutzer ""{0}"" ein:", mstrUserID))
    If F.ShowDialog() = DialogResult.OK Then
      If CheckPassword(F.GetPassword()) OrElse F.GetPassword = mdGlobals.Settings.DBProps.PWD.Value Then
        Return True
      End If
    End If

    mdLogger.LogError("clUser", "User """ & mdActiveDirectory.GetUserNameWithDomain() & """ entered the wrong user password for """ & mdGlobals.User.UserID & """.", Nothing)
    If bEndIfWrongPwd Then mdGlobals.ExitApplication()

    Return False
  End Function

    ''' <summary>
    ''' Empty input is rejected before the stored password is loaded and compared by
    ''' mdTools.CheckPassword.
    ''' </summary>
    Public Function CheckPassword(strPass As String) As Boolean

        If String.IsNullOrEmpty(strPass) Then Return False
        Return mdTools.CheckPassword(strPass, Me.Password)

    End Function

    ''' <summary>
    ''' When a global user exists, changing another user's password needs the admin right or the
    ''' admin password check to pass.
    ''' </summary>
    Public Sub SetNewPassword(Optional strPassword As String = "")
        If mdGlobals.User IsNot Nothing Then
            If Not Me.UserID = mdGlobals.User.LogonUserID AndAlso Not mdGlobals.RightsManager.CheckRight("RightAdmin", "") AndAlso Not clRightsManagement.CheckAdminPWD(False) Then
                mdTools.ShowError(mdGlobals._T("NoAdminRightsToChangePW", Nothing))
                Return
            End If
        End If

        ' Without an argument the user is asked; a cancelled dialog leaves the password empty and
        ' nothing is saved.
        If String.IsNullOrEmpty(strPassword) Then
            Dim F As New frmEnterPassword(mdGlobals._T("EnterNewPWForUser_1", Nothing))
            If F.ShowDialog = DialogResult.OK Then
                strPassword = F.GetPassword
            End If
        End If

        If mdTools.IsNotEmpty(strPassword) Then
            ' Save makes sure the row exists before it is queried and the encrypted password is
            ' written to it.
            Me.Save()
            Dim RD = Me.DataBlock.QueryRow(New clRowIdentifier(Me.UserID, xtbl.US.Table), False)
            RD.SetFieldData("98809", mdTools.EncryptPassword(strPassword), False)
            RD.Save(Me.DataBlock)

            ' Reloads so that Password returns the newly stored value.
            mbLazyLoadingNeeded = True
            LoadData()
        End If
    End Sub
    ''' <summary>
    ''' Grants "RightAdmin" as allowed at customer level for UserID, which includes any action
    ''' suffix.
    ''' </summary>
    Friend Sub AddAdminRight()
        Dim oRight = New clRightElement
        oRight.Name = "RightAdmin"
        oRight.Username = Me.UserID
        oRight.Level = clRightsManagement.enFuncAdmin.enCustomer
        oRight.Value = clRightsManagement.enRightsState.enAllow
        oRight.Save(Me.DataBlock)


    End Sub
    ''' <summary>
    ''' Reads and writes through the global settings as user settings; only the key is passed, not
    ''' this instance's ID.
    ''' </summary>
    Default Public Property Setting(strKey As String) As String
        Set(value As String)
            mdGlobals.Settings.SaveDBSetting(strKey, value, False, True, clSettings.enSettingType.enUserSetting, Nothing)
        End Set
        Get
            Return mdGlobals.Settings.LoadDBSetting(strKey, Nothing, False, clSettings.enSettingType.enUserSetting)
        End Get
    End Property

    ''' <summary>
    ''' Ordered list without duplicates; its joined form is copied into mstrUserActionSuffix on
    ''' every change, which UserID uses.
    ''' </summary>
    Dim mcolUserActionSuffixes As New List(Of String)
    Friend ReadOnly Property UserActionSuffix As String
        Get
            If mcolUserActionSuffixes.Count = 0 Then
                Return String.Empty
            End If
            Return ";" & String.Join(";", mcolUserActionSuffixes.ToArray())
        End Get
    End Property

    Friend Sub AddUserActionSuffix(strSuffix As String)
        If mdTools.IsEmpty(strSuffix) Then Exit Sub
        ' Leading semicolons are stripped so that ";a" and "a" count as the same suffix.
        strSuffix = strSuffix.TrimStart(";"c)
        If Not mcolUserActionSuffixes.Contains(strSuffix) Then
            mcolUserActionSuffixes.Add(strSuffix)
        End If
        mstrUserActionSuffix = Me.UserActionSuffix
    End Sub
    Friend Sub RemoveUserActionSuffix(strSuffix As String)
        If mdTools.IsEmpty(strSuffix) Then Exit Sub
        strSuffix = strSuffix.TrimStart(";"c)
        mcolUserActionSuffixes.Remove(strSuffix)
        mstrUserActionSuffix = Me.UserActionSuffix
    End Sub
    Protected mstrUserActionSuffix As String

    ''' <summary>
    ''' The data block is released unless it is the default session's shared one, and the group
    ''' caches are dropped.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
        If DataBlock IsNot Nothing AndAlso DataBlock IsNot mdGlobals.DefaultSessionInfo.DataBlock Then
          DataBlock = Nothing
        End If

        mvGroupsExternal = Nothing
        mvGroupsInternal = Nothing
      End If
            Me.disposedValue = True
        End If
  End Sub
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  Private disposedValue As Boolean

  ''' <summary>
  ''' Parses the ACL text and checks the requested access for this user.
  ''' </summary>
  Friend Function CheckAcl(acl As String, right As clACL.enAccess) As Boolean
    Dim oAcl = New clACL(acl)
    Return oAcl.CheckRight(Me, right)
  End Function

  Public Function GetChallenge() As Byte()
    Return GetChallenge(LogonUserID)
  End Function
  ''' <summary>
  ''' Hashes the user ID and the installation UID with SHA-256, uses them as password and salt for
  ''' PBKDF2 with SHA-512 and 1024 iterations, and returns 128 bytes, so the same ID and UID always
  ''' give the same bytes.
  ''' </summary>
  Public Shared Function GetChallenge(userId As String) As Byte()
    Dim PwdHash As Byte() = clBLOB.FromHex(mdCrypto.CreateHashSHA256(userId))
    Dim Salt As Byte() = clBLOB.FromHex(mdCrypto.CreateHashSHA256(mdGlobals.Settings.UID))

    Using rfc As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(PwdHash, Salt, iterations:=1024, hashAlgorithm:=HashAlgorithmName.SHA512)
      Return rfc.GetBytes(128)
    End Using
  End Function

  ''' <summary>
  ''' User, group and UserSpecial are always offered; each API type is added only if its license
  ''' check passes, and the obsolete type is never listed.
  ''' </summary>
  Public Shared Function AvailableUserTypes() As String()

    Dim ReturnValue As New List(Of String) From {enUserTypeText_user, enUserTypeText_group, enUserTypeText_userSpecial}

    If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartMimevelLive) Then
      ReturnValue.Add(enUserTypeText_ApiBackoffice)
    End If
    If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartMimevelOnline) Then
      ReturnValue.Add(enUserTypeText_ApiFrontdesk)
    End If
    If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartOpenDataImport) Then
      ReturnValue.Add(enUserTypeText_ApiOpenData)
    End If

    Return ReturnValue.ToArray
  End Function

  ''' <summary>
  ''' Returns true if the given user type supports being assigned with an API key which can be used to login with in xOnline, frontdesk or third party applications
  ''' @since 15.3.24
  ''' </summary>
  ''' <param name="strUserType"></param>
  ''' <returns></returns>
  Public Shared Function CanHaveAPIKey(strUserType As String) As Boolean
    ' Only the plain user type and API-Backoffice qualify.
    Return strUserType.IsAnyOf(enUserTypeText_user, enUserTypeText_ApiBackoffice)
  End Function

End Class
