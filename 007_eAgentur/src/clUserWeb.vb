''' <summary>
''' Represents a user identified by an ID or mail address supplied by the caller. After the base
''' constructor runs, any user that does not yet exist is looked up by a first-match DOM query on
''' the mail, then on an ID containing "@". If still unknown, it gets its ID and mail seeded for a
''' later save. CreateApiKey and FromApiKey work as a pair: the key "xpkey-&lt;8
''' chars&gt;-&lt;password&gt;" carries the 8 characters after the 14-character "$BCRYPT$2a$10$"
''' prefix of the stored value. FromApiKey uses them to narrow rows by prefix, and CheckPassword
''' then verifies the password part. IsIncomplete flags users missing a mail or name, or whose logon
''' ID equals the mail.
''' </summary>
Public Class clUserWeb
  Inherits clUser

  Public Sub New(oDataBlock As clDataBlock, strUserID As String, Optional strUserMail As String = "")
    MyBase.New(oDataBlock, strUserID, enUserType.enUser, False)
    If (Not Existing AndAlso IsNotEmpty(strUserMail)) Then
      Dim UID = MakeText(oDataBlock.GetDom("98000", enDOMFunction.DOMFirst, String.Format("{0},{1}", "98805", strUserMail), Nothing, Nothing, False))
      LoadData(UID)
    End If
    If (Not Existing AndAlso IsNotEmpty(strUserID) AndAlso strUserID.Contains("@"c)) Then
      Dim UID = MakeText(oDataBlock.GetDom("98000", enDOMFunction.DOMFirst, String.Format("{0},{1}", "98805", strUserID), Nothing, Nothing, False))
      LoadData(UID)
    End If
    If (Not Existing) Then
      ' An unknown user keeps strUserID only with the "mimevel\" prefix; otherwise the mail
      ' address becomes its ID.
      If (String.IsNullOrEmpty(UserID)) Then
        If (strUserID.StartsWith("mimevel\")) Then
          mstrUserID = strUserID
        Else
          mstrUserID = strUserMail
        End If
      End If
      EMail = strUserMail
    End If
  End Sub

  Public Function CreateApiKey() As String
    Dim strPW = mdEService.GenerateRandomPassword(10, 10, 10, 4, Nothing)
    ApiKey = EncryptPassword(strPW)
    Save()
    Dim strId = ApiKey.Substring(14, 8)
    Return $"xpkey-{strId}-{strPW}"
  End Function

  Public Shared Function FromApiKey(oDataBlock As clDataBlock, strKey As String) As clUser
    If (oDataBlock Is Nothing) Then Return Nothing
    Try
      Dim sql As New clSQLQueryNew(xtbl.US.Table, enSqlFlags.None)
      sql.Fields.Add("98000")
      sql.Fields.Add("98813")
      Dim oWhere As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
      oWhere.AddSimplePart("98814", Nothing)
      oWhere.AddSimplePart("98814", Date.Now, enClause_Operator.Clause_GreaterThan)
      sql.Where.Parts.Add(oWhere)
      If strKey.StartsWith("xpkey-") Then
        Dim strId = strKey.Substring(6, 8)
        strKey = strKey.Substring(15)
        sql.Where.AddSimplePart("98813", "$BCRYPT$2a$10$" & strId, enClause_Operator.Clause_StartsWith)
      Else
        sql.Where.AddSimplePart("98813", strKey)
      End If
      Dim UserRD = sql.GetFirstRowData(oDataBlock)
      If (UserRD Is Nothing) Then Return Nothing
      If mdTools.CheckPassword(strKey, UserRD.FieldData("98813", Nothing).ValueString) Then
        Return New clUser(oDataBlock, UserRD.Key, enUserType.enUser, False)
      End If
    Catch ex As Exception
      SilentlyIgnoreException(ex)
    End Try
    Return Nothing
  End Function

  Public ReadOnly Property IsIncomplete As Boolean
    Get
      Return (String.IsNullOrEmpty(EMail) OrElse String.IsNullOrEmpty(FullName) OrElse MakeText(LogonUserID) = MakeText(EMail))
    End Get
  End Property

End Class
