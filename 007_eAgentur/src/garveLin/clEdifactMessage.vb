' Builds a direct-debit EDIFACT interchange as one text string and writes it to a file as ASCII
' bytes. Callers set the bank, account and company properties, call AddTransaction once per debit,
' then call WriteFile. Each accepted transaction appends four segments and updates a running count
' and total. WriteFile then appends the trailer and prepends the header, both built from those
' totals. Date and time stamps come from CreationDate, which the constructor sets to the current
' time along with two random reference numbers.
Imports eAgentur
Imports eAgentur.clDTAUS

Namespace Global.garveLin
Public Class clEdifactMessage
  ''' <summary>
  ''' Holds only transaction segments until Finalize_Renamed adds the trailer and prepends the
  ''' header.
  ''' </summary>
  Dim msg As String
  ''' <summary>
  ''' Count of accepted transactions, used as the SEQ number and in the CNT+39 and UNT counts.
  ''' </summary>
  Dim nMsg As Integer
  Dim ShortDate As String
  Dim LongDate As String
  Dim ShortTime As String
  Dim LongTime As String
  Dim DateWithoutYear As String

  Dim RandomNumber1 As Integer
  Dim UniqueNum As Integer

  Dim sTotalAmountOfMoney As String
  Dim TotalAmountOfMoney As Double

  Dim sBankCode As String
  Dim sPaymentOrderNumber As String
  Dim sAccountNumber As String
  Dim sCompanyName As String
  Dim sCompanyAddress As String

  Dim m_creationDate As Date


  Public Property ReferenceNumber As Integer
    Get
      Return UniqueNum
    End Get
    Set(value As Integer)
      UniqueNum = value
    End Set
  End Property


  Public Property CreationDate As Date
    Get
      Return m_creationDate
    End Get
    Set(value As Date)
      m_creationDate = value
      ' The setter caches the formatted stamps that Finalize_Renamed reads, so changing
      ' CreationDate before WriteFile changes every stamp; e.g. a time of 14:05:09 gives ShortTime
      ' "1405" and LongTime "140509".
      ShortDate = Format(value, "yyMMdd")
      LongDate = Format(value, "yyyyMMdd")
      ShortTime = Format(value, "HHmm")
      LongTime = Format(value, "HHmmss")
      DateWithoutYear = Format(value, "MMdd")
    End Set
  End Property

  Public ReadOnly Property Message As String
    Get
      Return msg
    End Get
  End Property

  Public Property BankCode As String
    Get
      Return sBankCode
    End Get
    Set(value As String)
      sBankCode = value
    End Set
  End Property

  Public Property PaymentOrderNumber As String
    Get
      Return sPaymentOrderNumber
    End Get
    Set(value As String)
      sPaymentOrderNumber = value
    End Set
  End Property

  Public Property AccountNumber As String
    Get
      Return sAccountNumber
    End Get
    Set(value As String)
      sAccountNumber = value
    End Set
  End Property

  Public Property CompanyName As String
    Get
      Return sCompanyName
    End Get
    Set(value As String)
      sCompanyName = value
    End Set
  End Property

  Public Property CompanyAddress As String
    Get
      Return sCompanyAddress
    End Get
    Set(value As String)
      sCompanyAddress = value
    End Set
  End Property


  Public Function AddTransaction(oTrans As clDTAUS.clDTAAccountTransaction) As clDTAUS.enDTAUSError
    Dim Ret As clDTAUS.enDTAUSError = enDTAUSError.enOK

    ' Both checks always run, and if both fail the account-number error overwrites the bank-code
    ' one; a rejected transaction leaves the message unchanged.
    If Len(oTrans.BankCode) <> 5 Then
      Ret = enDTAUSError.enBankCodeInvalid
    End If

    If Len(oTrans.AccountNumber) > 11 Then
      Ret = enDTAUSError.enAccountNumberInvalid
    End If

    If Ret = enDTAUSError.enOK Then
      ' The purpose text is cut to its first 28 characters, and ClientNameExtension fills the
      ' address position of the FII segment.
      NewTransaction(oTrans.ClientName, Left(oTrans.GetPurposeConcatenated, 28), oTrans.AccountNumber, oTrans.BankCode, oTrans.ClientNameExtension, oTrans.Amount)
    End If

    Return Ret
  End Function


  Private Sub NewTransaction(aPersonName As String, aTransactionText As String, aAccountNumber As String, aBankCode As String, aPersonAddress As String, aAmount As Double)
    nMsg = nMsg + 1
    TotalAmountOfMoney += aAmount
    ' Each call adds four segments (SEQ, MOA, RFF, FII), which is the factor 4 in the UNT count.
    msg = msg + "SEQ++" & nMsg & ":82:EBA:137'MOA+9:" & aAmount & ":EUR'RFF+PQ:" & aTransactionText & "'FII+PH+"
    msg = msg & aAccountNumber & ":" & aPersonName & ":" & aPersonAddress & "+" & aBankCode & "'"
  End Sub

  Private Sub Finalize_Renamed()
    msg = msg & "CNT+1:" & TotalAmountOfMoney & "'"
    msg = msg & "CNT+2:1'"
    msg = msg & "CNT+39:" & nMsg & "'"
    ' Counts 10 header segments from UNH through FII+OR, four per transaction, and four trailing
    ' segments (three CNT plus UNT); e.g. three transactions give 3 * 4 + 14 = 26.
    msg = msg & "UNT+" & nMsg * 4 + 14 & "+" & ShortDate & ShortTime & UniqueNum & "'"
    msg = msg & "UNZ+1+" & DateWithoutYear & ShortTime & RandomNumber1 & "'"

    ' The header is built last because it needs TotalAmountOfMoney, which is known only after all
    ' transactions; its reference repeats the one written into UNZ.
    Dim s As String = "UNB+STUB:3+ELDBE01K6V031491:KBR:ELBA5220R00003+ELDBE01:RKN+"
    s = s & ShortDate & ":" & ShortTime & "+" & DateWithoutYear & ShortTime & RandomNumber1 & "'"
    ' UNH and BGM reuse the ShortDate, ShortTime and UniqueNum reference that UNT closes with.
    s = s & "UNH+" & ShortDate & ShortTime & UniqueNum & "+DIRDEB:D:96A:UN:MSSV31'"
    s = s & "BGM+452+" & ShortDate & ShortTime & UniqueNum & "0904944851'"
    s = s & "DTM+137:" & LongDate & LongTime & ":204'"
    s = s & "FII+MR++" & BankCode & "'"
    s = s & "LIN+1'"
    s = s & "DTM+203:" & LongDate & ":102'"
    s = s & "RFF+AEK:" & sPaymentOrderNumber & "'"
    s = s & "BUS++DO'"
    s = s & "MOA+9:" & TotalAmountOfMoney & ":EUR'FII+OR+" & sAccountNumber & ":"
    s = s & sCompanyName & ":" & sCompanyAddress & ":EUR+" & sBankCode & "'"

    msg = s & msg
  End Sub

  Public Sub WriteFile(strFileName As String)
    ' Must run before encoding, since until then msg lacks the header and trailer.
    Call Finalize_Renamed()

    WriteBinaryFile(strFileName, System.Text.Encoding.ASCII.GetBytes(msg))
  End Sub


  Public Sub New()
    Randomize(DateAndTime.Timer)
    ' Rnd is in [0,1), so RandomNumber1 falls in 100000..109999 (0.5 gives 105000) and UniqueNum
    ' in 1000..1099; the formatted strings are converted back to Integer.
    RandomNumber1 = Format(Int(Rnd() * 10000) + 100000, "000000")
    UniqueNum = Format(Int(Rnd() * 100) + 1000, "0000")
    ' Assigning through the property, not the field, fills the cached date strings.
    CreationDate = Now()
  End Sub

End Class

End Namespace
