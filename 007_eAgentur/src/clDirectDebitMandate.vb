' Models a stored direct-debit mandate and relates it to the mandate used earlier for the same
' contract. FindFormerMandate finds the most recent earlier charged transaction that carries a
' mandate key and loads that mandate. With that result held in FormerMandate, GetMandateInfo
' derives the SEPA sequence type and amendment details from field differences. SaveIfNeccessary
' writes a new row only when something changed. When FormerMandate is Nothing, both treat the
' mandate as new.
Imports eAgentur.Net.BankTools.mdBankToolGlobal

Public Class clDirectDebitMandate
  Inherits eAgentur.clRowObjectsBase

  Public Overrides ReadOnly Property TableID As String
    Get
      Return "6G"
    End Get
  End Property

  Public Sub New()
  End Sub

  Public Sub New(DataBlock As clDataBlock)
    MyBase.New(DataBlock)
  End Sub

  Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
    MyBase.New(DataBlock, oRow)
  End Sub

  <fieldid("6G800")> Public Property DebitType As String
  <fieldid("6G801")> Public Property CreditorName As String
  <fieldid("6G802")> Public Property CreditorID As String
  <fieldid("6G803")> Public Property CreditorIBAN As String
  <fieldid("6G804")> Public Property CreditorBIC As String
  <fieldid("6G805")> Public Property DebitorName As String
  <fieldid("6G806")> Public Property DebitorIBAN As String
  <fieldid("6G807")> Public Property DebitorBIC As String
  <fieldid("6G808")> Public Property MandateReference As String
  <fieldid("6G809")> Public Property MandateSigned As Date
  <fieldjoin("6G619", "6G724", "19")> Public Property BankAccountUsageID As clRowIdentifier
  Public Property FormerMandate As clDirectDebitMandate

  ''' <summary>
  ''' The branches are tested in order and the first match wins. For example, suppose the debit
  ''' type, signing date and debitor name match but the IBAN differs. The result is then RCUR with
  ''' AmendmentIndicator True and OriginalDebitorIBAN set to the former IBAN.
  ''' </summary>
  Public Function GetMandateInfo() As structMandateInfo
    Dim oMandateInfo As structMandateInfo

    oMandateInfo = New structMandateInfo

    oMandateInfo.MandateReference = MandateReference
    oMandateInfo.MandateSigned = MandateSigned
    oMandateInfo.CreditorID = CreditorID
    If FormerMandate Is Nothing Then
      oMandateInfo.Sequence = enSEPASequence.FRST
      oMandateInfo.AmendmentIndicator = False
    ElseIf Compare(DebitType, FormerMandate.DebitType) Then
      ' A changed debit type starts a new sequence, so FRST is used even though a former mandate
      ' exists.
      oMandateInfo.Sequence = enSEPASequence.FRST
      oMandateInfo.AmendmentIndicator = False
    ElseIf Compare(MandateSigned.ToString, FormerMandate.MandateSigned.ToString) OrElse
           cmpTrim(DebitorName, FormerMandate.DebitorName) Then
      ' A different signing date, compared as text, or a debitor name that differs after trimming
      ' counts as a separate mandate.
      oMandateInfo.Sequence = enSEPASequence.FRST
      oMandateInfo.AmendmentIndicator = False
    ElseIf Compare(CreditorID, FormerMandate.CreditorID) OrElse
          Compare(CreditorName, FormerMandate.CreditorName) OrElse
          Compare(DebitorIBAN, FormerMandate.DebitorIBAN) OrElse
          Compare(MandateReference, FormerMandate.MandateReference) Then
      ' Creditor IBAN, creditor BIC and debitor BIC are not checked in this branch. Only the
      ' former values of the fields that actually differ are copied into AmendmentDetails.
      oMandateInfo.AmendmentIndicator = True
      oMandateInfo.Sequence = enSEPASequence.RCUR
      If Compare(CreditorID, FormerMandate.CreditorID) Then
        oMandateInfo.AmendmentDetails.OriginalCreditorId = FormerMandate.CreditorID
      End If
      If Compare(CreditorName, FormerMandate.CreditorName) Then
        oMandateInfo.AmendmentDetails.OriginalCreditorName = FormerMandate.CreditorName
      End If
      If Compare(DebitorIBAN, FormerMandate.DebitorIBAN) Then
        oMandateInfo.AmendmentDetails.OriginalDebitorIBAN = FormerMandate.DebitorIBAN
      End If
      If Compare(MandateReference, FormerMandate.MandateReference) Then
        oMandateInfo.AmendmentDetails.OriginalMandateReference = FormerMandate.MandateReference
      End If
    Else
      ' All fields checked above match, so the mandate continues unchanged as a recurring
      ' collection.
      oMandateInfo.Sequence = enSEPASequence.RCUR
      oMandateInfo.AmendmentIndicator = False
    End If

    Return oMandateInfo
  End Function

  ''' <summary>
  ''' Returns True when the strings differ. Two Nothing values count as equal, while Nothing against
  ''' any string, including an empty one, counts as different.
  ''' </summary>
  Private Function Compare(t1 As String, t2 As String) As Boolean
    If t1 Is Nothing AndAlso t2 Is Nothing Then
      Return False
    ElseIf t1 Is Nothing OrElse t2 Is Nothing Then
      Return True
    Else
      Return Not (t1 = t2)
    End If
  End Function

  ''' <summary>
  ''' Same rules as Compare, but leading and trailing whitespace is ignored when both values are
  ''' present.
  ''' </summary>
  Private Function cmpTrim(t1 As String, t2 As String) As Boolean
    If t1 Is Nothing AndAlso t2 Is Nothing Then
      Return False
    ElseIf t1 Is Nothing OrElse t2 Is Nothing Then
      Return True
    Else
      Return Not (t1.Trim = t2.Trim)
    End If
  End Function

  ''' <summary>
  ''' Restricts the search to the same participation and owner, and to the contract number only when
  ''' one is set. It considers transactions at least Charged, due before this transaction, with a
  ''' non-empty mandate key. The result is sorted on due date and limited to one record.
  ''' </summary>
  Public Shared Function FindFormerMandate(DataBlock As clDataBlock, oSB As clSollTransaction) As clDirectDebitMandate
    Dim oSql As clSQLQueryNew
    Dim oKey As String
    Dim oRow As clRowData
    Dim oBA As clDirectDebitMandate

    oSql = New clSQLQueryNew(enSqlFlags.None)
    oSql.From.Table = xtbl.SB.Table
    oSql.MaxRecords = 1
    oSql.Fields.Add("6566G")
    If IsNotEmpty(oSB.VertragsNr) Then
      oSql.Where.AddSimplePart("65620", oSB.VertragsNr)
    End If
    oSql.Where.AddSimplePart("65680", oSB.BeteiligungsNr)
    oSql.Where.AddSimplePart("65999", oSB.Owner)
    oSql.Where.AddSimplePart("65667", clSollTransaction.enSollTransactionState.Charged, enClause_Operator.Clause_EqualorGreater)
    oSql.Where.AddSimplePart("65002", oSB.TransactionDueDate, enClause_Operator.Clause_LessThan)
    oSql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6566G"))
    oSql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("65002", False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

    oKey = DataBlock.DataEngine.GetStrFromQuery(oSql, False, Nothing)
    ' An empty result means no earlier mandate, so Nothing is returned and GetMandateInfo will
    ' choose FRST.
    If IsNotEmpty(oKey) Then
      ' The key refers to the mandate table and is resolved under the transaction's owner.
      oRow = DataBlock.QueryRow(New clRowIdentifier(oKey, oSB.Owner, xtbl.LM.Table), False)
      oBA = New clDirectDebitMandate(DataBlock, oRow)

      Return oBA
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Compares every mapped field except BankAccountUsageID. The returned key is either the newly
  ''' saved row's or the reused former row's.
  ''' </summary>
  Public Function SaveIfNeccessary() As String
    If FormerMandate Is Nothing Then
      Me.Save()
      Return Me.Key
    ElseIf Compare(DebitType, FormerMandate.DebitType) OrElse
       Compare(CreditorName, FormerMandate.CreditorName) OrElse
       Compare(CreditorID, FormerMandate.CreditorID) OrElse
       Compare(CreditorIBAN, FormerMandate.CreditorIBAN) OrElse
       Compare(CreditorBIC, FormerMandate.CreditorBIC) OrElse
       Compare(DebitorName, FormerMandate.DebitorName) OrElse
       Compare(DebitorIBAN, FormerMandate.DebitorIBAN) OrElse
       Compare(DebitorBIC, FormerMandate.DebitorBIC) OrElse
       Compare(MandateReference, FormerMandate.MandateReference) OrElse
       Compare(MandateSigned.ToString, FormerMandate.MandateSigned.ToString) Then
      Me.Save()
      Return Me.Key
    Else
      ' Nothing differs, so no duplicate row is written and the former mandate's key is reused.
      Return FormerMandate.Key
    End If
  End Function

End Class
