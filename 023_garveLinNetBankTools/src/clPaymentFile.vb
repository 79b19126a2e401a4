Imports mimevel.common.csharp

''' <summary>
''' One payment file: the ordering account, the kind of payment and its transactions. The
''' matching clPaymentReaderWriter writes or reads it.
''' </summary>
Public Class clPaymentFile
    ''' <summary>
    ''' True for a credit transfer (Überweisung), False for a direct debit (Lastschrift).
    ''' </summary>
    Public Property Zahlungsart As Boolean
    Public Property PaymentType As enZahlungsverkehrsart
    Public Property BankAccount As clBankAccount
    Public Property Transactions As New List(Of clPaymentTransaction)
    Public Property ExecutionDate As Date = Date.Today
    Public Property MessageId As String
    Public Property FileNameIdentifier As String = ""
    Public Property BatchBooking As Boolean
    Public Property WithAddress As Boolean
    Public Property WithStructuredAddress As Boolean
    Public Property SepaFormat As clPaymentSEPA.enSepaFormat

    Public Sub New()
    End Sub

    Public Sub New(bZahlungsart As Boolean, nPaymentType As enZahlungsverkehrsart, oBankAccount As clBankAccount, lstTransactions As List(Of clPaymentTransaction), dExecutionDate As Date, strMessageId As String, bBatchBooking As Boolean)
        Zahlungsart = bZahlungsart
        PaymentType = nPaymentType
        BankAccount = oBankAccount
        Transactions = lstTransactions
        ExecutionDate = dExecutionDate
        MessageId = strMessageId
        BatchBooking = bBatchBooking
    End Sub

    ''' <summary>
    ''' Copies the header of another file; the transaction list is a new list with the same items.
    ''' </summary>
    Public Sub New(oPaymentFile As clPaymentFile)
        Me.New(oPaymentFile.Zahlungsart, oPaymentFile.PaymentType, oPaymentFile.BankAccount, New List(Of clPaymentTransaction)(oPaymentFile.Transactions), oPaymentFile.ExecutionDate, oPaymentFile.MessageId, oPaymentFile.BatchBooking)
        FileNameIdentifier = oPaymentFile.FileNameIdentifier
        WithAddress = oPaymentFile.WithAddress
        WithStructuredAddress = oPaymentFile.WithStructuredAddress
        SepaFormat = oPaymentFile.SepaFormat
    End Sub

    Public ReadOnly Property CheckedTransactions As List(Of clPaymentTransaction)
        Get
            Return Transactions.FindAll(Function(oTrans) oTrans.Checked)
        End Get
    End Property

    Public ReadOnly Property TotalValue As Decimal
        Get
            Return CheckedTransactions.Sum(Function(oTrans) oTrans.Value)
        End Get
    End Property

    ''' <summary>
    ''' The writer for PaymentType. Types without a writer in this library throw.
    ''' </summary>
    Public Function GetPaymentReaderWriter() As clPaymentReaderWriter
        Select Case PaymentType
            Case enZahlungsverkehrsart.SEPA_UEBERWEISUNG, enZahlungsverkehrsart.SEPA_EIL_UEBERWEISUNG, enZahlungsverkehrsart.SEPA_LASTSCHRIFT
                Return New clPaymentSEPA(Me)
            Case enZahlungsverkehrsart.CSV_UEBERWEISUNG, enZahlungsverkehrsart.CSV_LASTSCHRIFT
                Return New clPaymentCSV(Me)
            Case enZahlungsverkehrsart.ABO_CZ_UEBERWEISUNG, enZahlungsverkehrsart.ABO_CZ_LASTSCHRIFT
                Return New clPaymentABO_CZ(Me)
            Case enZahlungsverkehrsart.CSB_HU_LASTSCHRIFT
                Return New clPaymentCSB_HU(Me)
            Case Else
                Throw New mimevel.common.Exceptions.MimevelException("BT-10160", "Für die Zahlungsart " & PaymentType.ToString & " gibt es keine Ausgabe.", "There is no writer for payment type " & PaymentType.ToString & ".")
        End Select
    End Function

    ''' <summary>
    ''' Checks every ticked transaction with the writer of PaymentType and the errors of its bank
    ''' account. Failing transactions are unticked; the result lists them, one line each, or is
    ''' empty when all passed.
    ''' </summary>
    Public Function CheckTransactions() As String
        Dim oWriter = GetPaymentReaderWriter()
        Dim lstProblems As New List(Of String)
        For nID As Integer = 1 To Transactions.Count
            Dim oTrans = Transactions(nID - 1)
            If Not oTrans.Checked Then Continue For
            For Each oError In oTrans.moAccount.moError.MainErrors
                oWriter.Errors.SetErrorTrans(oError.getMessage(), nID)
            Next
            If Not oWriter.CheckTransaction(oTrans, nID) OrElse oWriter.Errors.TransErrors.ContainsKey(nID) Then
                oTrans.Checked = False
                lstProblems.Add(oTrans.Name.Value & ": " & oWriter.Errors.TransErrors(nID))
            End If
        Next
        Return String.Join(vbCrLf, lstProblems)
    End Function

    ''' <summary>
    ''' The kind of file for a booking: SEPA where both countries take part in SEPA and the
    ''' currency is EUR, the Czech and Hungarian formats for their domestic currency, DTAZV for
    ''' other credit transfers and CSV for what no format serves.
    ''' </summary>
    Public Shared Function GetFileType(strPrincipalCountry As String, strBankCountry As String, strCurrency As String, strPaymentState As String, bZahlungsart As Boolean, bRapidMoneyTransfer As Boolean, nSepaFormat As clPaymentSEPA.enSepaFormat) As enZahlungsverkehrsart
        If String.IsNullOrEmpty(strCurrency) Then strCurrency = "EUR"
        If clPaymentSEPA.IsSepaCountry(strPrincipalCountry) AndAlso clPaymentSEPA.IsSepaCountry(strBankCountry) AndAlso strCurrency = "EUR" Then
            If Not bZahlungsart Then Return enZahlungsverkehrsart.SEPA_LASTSCHRIFT
            Return If(bRapidMoneyTransfer, enZahlungsverkehrsart.SEPA_EIL_UEBERWEISUNG, enZahlungsverkehrsart.SEPA_UEBERWEISUNG)
        ElseIf strBankCountry = "CZ" AndAlso strCurrency = "CZK" Then
            Return If(bZahlungsart, enZahlungsverkehrsart.ABO_CZ_UEBERWEISUNG, enZahlungsverkehrsart.ABO_CZ_LASTSCHRIFT)
        ElseIf strBankCountry = "HU" AndAlso strCurrency = "HUF" AndAlso Not bZahlungsart Then
            Return enZahlungsverkehrsart.CSB_HU_LASTSCHRIFT
        ElseIf bZahlungsart Then
            Return enZahlungsverkehrsart.DTAZV_UEBERWEISUNG
        Else
            Return enZahlungsverkehrsart.CSV_LASTSCHRIFT
        End If
    End Function

    Public Shared Function GetFileNamePrefix(nPaymentType As enZahlungsverkehrsart) As String
        Select Case nPaymentType
            Case enZahlungsverkehrsart.SEPA_UEBERWEISUNG : Return "SEPA_UEB"
            Case enZahlungsverkehrsart.SEPA_EIL_UEBERWEISUNG : Return "SEPA_EIL"
            Case enZahlungsverkehrsart.SEPA_LASTSCHRIFT : Return "SEPA_LS"
            Case enZahlungsverkehrsart.DTAZV_UEBERWEISUNG : Return "DTAZV"
            Case enZahlungsverkehrsart.CSV_UEBERWEISUNG : Return "CSV_UEB"
            Case enZahlungsverkehrsart.CSV_LASTSCHRIFT : Return "CSV_LS"
            Case enZahlungsverkehrsart.ABO_CZ_UEBERWEISUNG : Return "ABO_UEB"
            Case enZahlungsverkehrsart.ABO_CZ_LASTSCHRIFT : Return "ABO_LS"
            Case enZahlungsverkehrsart.CSB_HU_LASTSCHRIFT : Return "CSB_LS"
            Case enZahlungsverkehrsart.AXZ_UEBERWEISUNG : Return "AXZ_UEB"
            Case enZahlungsverkehrsart.SECUPAY_PAYOUT : Return "SECUPAY_PAYOUT"
            Case enZahlungsverkehrsart.SECUPAY_PAYIN : Return "SECUPAY_PAYIN"
            Case Else : Return ""
        End Select
    End Function

    Public Function GetFileNamePrefix() As String
        Return GetFileNamePrefix(PaymentType)
    End Function

    Public Function GetFileNameSuffix() As String
        Select Case PaymentType
            Case enZahlungsverkehrsart.SEPA_UEBERWEISUNG, enZahlungsverkehrsart.SEPA_EIL_UEBERWEISUNG, enZahlungsverkehrsart.SEPA_LASTSCHRIFT
                Return "xml"
            Case enZahlungsverkehrsart.SECUPAY_PAYIN, enZahlungsverkehrsart.SECUPAY_PAYOUT
                Return "json"
            Case enZahlungsverkehrsart.CSV_UEBERWEISUNG, enZahlungsverkehrsart.CSV_LASTSCHRIFT
                Return "csv"
            Case Else
                Return "txt"
        End Select
    End Function
End Class
