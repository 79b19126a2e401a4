''' <summary>
''' Builds a DTAUS bank exchange file. AddTransaction and AddTransactionData validate each
''' transaction and store it as a clone; WriteFile later checks the sender's account data, assembles
''' one A header record, one C record per stored transaction and one E trailer record, and writes
''' the text as ASCII bytes. The first transaction added to an empty list decides whether the file
''' is a debit file or a credit file, and transactions of the other kind are refused until WriteFile
''' empties the list. Text fields pass through FormatText, which reduces them to the upper-case
''' character set the records allow. Fixed-width fields make A and E 128 characters long and make
''' each C record fill whole 128-character blocks. Validation reports the first problem it finds as
''' an enDTAUSError value, which GetErrorDescription turns into a German message.
''' </summary>
Public Class clDTAUS
    Inherits clManagedClass

    ''' <summary>
    ''' Holds the validated clones in the order they were added, so the C records come out in that
    ''' order. WriteFile replaces it with an empty list once the records are built.
    ''' </summary>
    Private m_Transactions As List(Of clDTAAccountTransaction)

    ''' <summary>
    ''' Set from the first transaction whenever the list is empty, so it is decided again after each
    ''' WriteFile. If nothing was ever added it keeps its default False, and the A record is marked
    ''' as a credit file (GK).
    ''' </summary>
    Private m_bIsDebitFile As Boolean
    ''' <summary>
    ''' Only affects layout: it adds line breaks after A, around E and after each C. Those breaks
    ''' are not counted in the record length fields.
    ''' </summary>
    Private m_bInsertNewLine As Boolean

#Region "Hauptdatensatz -Konto-"

    Private m_strAccountNumber As String                            ' 11-20 | Hauptkontonummer (bei österreichischen Instituten evtl. linksbündig)
    Private m_strBankCode As String                                 ' 21-28 | Bankleitzahl der (führenden) Bank
    Private m_strClientName As String                               ' 29-55 | Kontobezeichnung bzw. Anschrift des Kontoinhabers
    Private m_nReferenceNumber As Integer                           ' 87-96 | Referenznummer
    Private m_strClientNameExtension As String                      ' Name 2 Zeilen + 1. Angabe im Datenträgeraustauschsatz C insgesamt auf 81 Stellen, nach Name1 +  jeweils Name 1 mit 27 und 2 mit 28 = 55 verbleiben noch 26
    Private m_nCreationDate As DateTime                             ' 97-102| Erstellungsdatum
    ''' <summary>
    ''' Kept as Object so that Nothing can mean "no execution date". In that case the A record gets
    ''' eight blanks and CheckData skips the date test. Only Initialize sets it back to Nothing,
    ''' because the Executiondate setter always stores a Date.
    ''' </summary>
    Private m_vExecutionDate As Object                              '112-115| Datum der Fälligkeit bei Lastschrift
    Private m_bCurrencyEuro As Boolean                              ' 128   | Währungskennzeichen

#End Region

#Region "Propertys"

    ''' <summary>
    ''' Wenn True, wird eine Leerzeile nach jedem Datensatz eingefügt
    ''' </summary>
    Public Property InsertNewLine() As Boolean
        Get
            Return m_bInsertNewLine
        End Get
        Set(ByVal Value As Boolean)
            m_bInsertNewLine = Value
        End Set
    End Property


    ''' <summary>
    ''' Referenznummer
    ''' </summary>
    Public Property ReferenceNumber() As Integer
        Get
            Return m_nReferenceNumber
        End Get
        Set(ByVal Value As Integer)
            m_nReferenceNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Erstellungsdatum
    ''' </summary>
    Public Property CreationDate() As Date
        Get
            Return m_nCreationDate
        End Get
        Set(ByVal Value As Date)
            m_nCreationDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Ausführungsdatum
    ''' </summary>
    Public Property Executiondate() As Date
        Get
            Return CDate(m_vExecutionDate)
        End Get
        Set(ByVal Value As Date)
            m_vExecutionDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Hauptkontonummer
    ''' </summary>
    Public Property AccountNumber() As String
        Get
            Return m_strAccountNumber
        End Get
        Set(ByVal Value As String)
            ' Spaces are removed on assignment, before CheckData later tests the stored value for
            ' length and IsNumeric.
            m_strAccountNumber = clStrUtil.StripSpaces(Value)
        End Set
    End Property

    ''' <summary>
    ''' Hauptbankleitzahl
    ''' </summary>
    Public Property BankCode() As String
        Get
            Return m_strBankCode
        End Get
        Set(ByVal Value As String)
            m_strBankCode = clStrUtil.StripSpaces(Value)
        End Set
    End Property

    ''' <summary>
    ''' Eigene Firma
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_strClientName
        End Get
        Set(ByVal Value As String)
            ' Stored unformatted; FormatText is applied when the value is checked against 27
            ' characters and when it is written into the A and C records.
            m_strClientName = Value
        End Set
    End Property

    ''' <summary>
    ''' Eigene Firma, zusätzliche Zeile, wird wiederholt bei ca. 26 Zeichen
    ''' </summary>
    Public Property NameExtension() As String
        Get
            Return m_strClientNameExtension
        End Get
        Set(ByVal Value As String)
            ' Unlike Name, this value is added unformatted to every C record's extension list with
            ' type prefix "03". FormatText is applied only when the extension slot is written.
            m_strClientNameExtension = Value
        End Set
    End Property

    ''' <summary>
    ''' Währungskennzeichen (Euro: True; Schilling: False)
    ''' </summary>
    Public Property CurrencyEuro() As Boolean
        Get
            Return m_bCurrencyEuro
        End Get
        Set(ByVal Value As Boolean)
            m_bCurrencyEuro = Value
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        ' Initialize must run after the base constructor so that every instance starts with an
        ' empty transaction list and the default dates and flags.
        Initialize()
    End Sub

    Private Sub Initialize()
        m_Transactions = New List(Of clDTAAccountTransaction)
        ' Now includes the time of day. CheckData compares the execution date against this full
        ' timestamp, not just the calendar day.
        m_nCreationDate = Now
        m_vExecutionDate = Nothing
        m_bInsertNewLine = False
        ' Euro is the default. It decides which of the two amount fields in C and E carries the
        ' value and which is filled with zeros.
        m_bCurrencyEuro = True
    End Sub

#End Region

    ''' <summary>
    ''' Adds a transaction only if it is of the same kind (debit or credit) as the file. The type
    ''' becomes the five-character code in Info, and the clone must pass CheckTransactionData before
    ''' it is stored. The caller's object is never stored or changed, only its clone.
    ''' </summary>
    Public Function AddTransaction(ByVal Transaction As clDTAAccountTransaction) As enDTAUSError

        ' With an empty list the incoming type sets the file kind. This also holds when an earlier
        ' first transaction was rejected, because a rejected one never raised the count.
        If (m_Transactions.Count = 0) Then
            m_bIsDebitFile = (Transaction.TransactionType < enZahlungsartKennzeichnung.enUeberweisungGutschrift)
        End If

        ' Types below enUeberweisungGutschrift (value 10) count as debits. For example, type 1
        ' (Einzug) sets a debit file, and a later type 11 then returns
        ' enTransactionDebitsAndCreditsMixed.
        If (m_bIsDebitFile = (Transaction.TransactionType < enZahlungsartKennzeichnung.enUeberweisungGutschrift)) Then


            ' The code is set on the clone, so the later Info check and the written record use the
            ' clone's value.
            Dim TransactionClone As clDTAAccountTransaction = Transaction.Clone
            Dim TransactionError As enDTAUSError = enDTAUSError.enOK

            Select Case Transaction.TransactionType
                Case enZahlungsartKennzeichnung.enLastschriftAbbuchung
                    TransactionClone.Info = "04000"
                Case enZahlungsartKennzeichnung.enLastschriftEinzug
                    TransactionClone.Info = "05000"
                Case enZahlungsartKennzeichnung.enLastschriftElectronicCash
                    TransactionClone.Info = "05005"
                Case enZahlungsartKennzeichnung.enLastschriftElectronicCashAusland
                    TransactionClone.Info = "05006"
                Case enZahlungsartKennzeichnung.enUeberweisungGutschrift
                    TransactionClone.Info = "51000"
                Case enZahlungsartKennzeichnung.enUeberweisungLohnGehaltRenten
                    TransactionClone.Info = "53000"
                Case enZahlungsartKennzeichnung.enVLohneSparzulage
                    TransactionClone.Info = "5400J"
                Case enZahlungsartKennzeichnung.enVLmitSparzulage
                    TransactionClone.Info = "54XXJ"
                ' Any enum value outside the eight listed, for example a plain integer cast to the
                ' enum, leaves Info unset and stops before validation.
                Case Else
                    TransactionError = enDTAUSError.enTransactionTypeInvalid
            End Select

            If TransactionError = enDTAUSError.enOK Then
                TransactionError = CheckTransactionData(TransactionClone)
                If TransactionError = enDTAUSError.enOK Then
                    m_Transactions.Add(TransactionClone)
                End If
            End If
            Return TransactionError

        Else
            Return enDTAUSError.enTransactionDebitsAndCreditsMixed
        End If

    End Function

    ''' <summary>
    ''' Convenience wrapper: builds a fresh transaction, passes each of the four purpose lines
    ''' through FormatText before adding it, and then uses the same AddTransaction path. As a result
    ''' it returns the same error codes.
    ''' </summary>
    Public Function AddTransactionData(
                ByVal nAmount As Decimal,
                ByVal nTransactionType As enZahlungsartKennzeichnung,
                ByVal strBankCode As String,
                ByVal strAccountNumber As String,
                ByVal strClientName As String,
                Optional ByVal strClientNameExtension As String = "",
                Optional ByVal strPurpose1 As String = "",
                Optional ByVal strPurpose2 As String = "",
                Optional ByVal strPurpose3 As String = "",
                Optional ByVal strPurpose4 As String = ""
        ) As enDTAUSError

        Dim Transaction As clDTAUS.clDTAAccountTransaction
        ' The "noProduct" argument becomes the base class's second constructor value; the DTA code
        ' does not read it again.
        Transaction = New clDTAAccountTransaction(DataBlock, "noProduct")

        Transaction.TransactionType = nTransactionType

        Transaction.Amount = nAmount
        Transaction.BankCode = strBankCode
        Transaction.AccountNumber = strAccountNumber
        Transaction.ClientName = strClientName
        Transaction.ClientNameExtension = strClientNameExtension

        ' Whether empty optional lines are kept depends on AddPurposeLine. CheckTransactionData
        ' rejects any empty entry it finds in GetPurpose.
        Transaction.AddPurposeLine(FormatText(strPurpose1))
        Transaction.AddPurposeLine(FormatText(strPurpose2))
        Transaction.AddPurposeLine(FormatText(strPurpose3))
        Transaction.AddPurposeLine(FormatText(strPurpose4))

        Return AddTransaction(Transaction)
    End Function

    ''' <summary>
    ''' Set by CheckData: -1 when no stored transaction failed, including when a header check failed
    ''' before the loop. Otherwise it holds the zero-based list index of the first failing
    ''' transaction.
    ''' </summary>
    Public CheckDataTransactionWithError As Integer

    ''' <summary>
    ''' Validates the sender's header fields in a fixed order and returns at the first failure. Only
    ''' then does it re-check every stored transaction. An empty transaction list passes as enOK.
    ''' </summary>
    Private Function CheckData() As enDTAUSError
        Dim lCount As Integer
        CheckDataTransactionWithError = -1

        ' Len returns 0 for a Nothing string, so unset fields fall into the NotInit branches
        ' instead of throwing.
        If Len(m_strAccountNumber) = 0 Then
            Return enDTAUSError.enAccountNumberNotInit
        End If

        If Len(m_strBankCode) = 0 Then
            Return enDTAUSError.enBankCodeNotInit
        End If

        If Len(m_strClientName) = 0 Then
            Return enDTAUSError.enClientNameNotInit
        End If

        ' The limit applies to the formatted text, so characters that FormatText drops do not
        ' count. An ä, however, can grow into two letters.
        If Len(FormatText(m_strClientName)) > 27 Then
            Return enDTAUSError.enClientNameInvalid
        End If

        If Len(FormatText(m_strClientNameExtension)) > 27 Then
            Return enDTAUSError.enClientNameInvalid
        End If

        If Len(m_strAccountNumber) > 10 OrElse Not IsNumeric(m_strAccountNumber) Then
            Return enDTAUSError.enAccountNumberInvalid
        End If

        ' A bank code must be exactly eight characters, because the A, C and E layouts reserve
        ' exactly eight positions for it without padding.
        If Len(m_strBankCode) <> 8 OrElse Not IsNumeric(m_strBankCode) Then
            Return enDTAUSError.enBankCodeInvalid
        End If

        If Not IsNothing(m_vExecutionDate) Then
            If Not IsDate(m_vExecutionDate) Then
                Return enDTAUSError.enExecutionDateInvalid
            Else
                ' The allowed window runs from the creation timestamp to exactly 15 days later.
                ' Going through OLE automation dates adds 15.0 days. For example, with a creation
                ' time of 10:00, an execution date at midnight of the same day is earlier and
                ' fails, while midnight of day 15 passes.
                If CDate(m_vExecutionDate) < m_nCreationDate OrElse CDate(m_vExecutionDate) > DateTime.FromOADate(m_nCreationDate.ToOADate() + 15) Then
                    Return enDTAUSError.enExecutionDateInvalid
                End If
            End If
        End If

        Dim lCheck As enDTAUSError = enDTAUSError.enOK
        ' Transactions were already checked when added, but they are checked again here because
        ' the header rules and the stored clones are what gets written.
        For lCount = 0 To m_Transactions.Count - 1
            lCheck = CheckTransactionData(m_Transactions.Item(lCount))
            If (lCheck <> enDTAUSError.enOK) Then
                CheckDataTransactionWithError = lCount
                Exit For
            End If
        Next
        Return lCheck

    End Function

    ''' <summary>
    ''' Checks one transaction in a fixed order, from missing fields to format limits to amount and
    ''' purpose lines, and returns the first failure. The Info test relies on AddTransaction having
    ''' set the five-character code.
    ''' </summary>
    Private Function CheckTransactionData(ByVal Transaction As clDTAAccountTransaction) As enDTAUSError
        If Len(Transaction.AccountNumber) = 0 Then
            Return enDTAUSError.enTransactionAccountNumberNotInit
        End If

        If Len(Transaction.BankCode) = 0 Then
            Return enDTAUSError.enTransactionBankCodeNotInit
        End If

        If Len(Transaction.ClientName) = 0 Then
            Return enDTAUSError.enTransactionClientNameNotInit
        End If

        ' CStr of an unset Info (Nothing) gives an empty string, so a transaction whose type was
        ' never mapped reports TypeNotInit.
        If Len(CStr(Transaction.Info)) = 0 Then
            Return enDTAUSError.enTransactionTypeNotInit
        End If

        If Len(Transaction.AccountNumber) > 10 OrElse Not IsNumeric(Transaction.AccountNumber) Then
            Return enDTAUSError.enTransactionAccountNumberInvalid
        End If

        If Len(Transaction.BankCode) <> 8 OrElse Not IsNumeric(Transaction.BankCode) Then
            Return enDTAUSError.enTransactionBankCodeInvalid
        End If

        If Len(FormatText(Transaction.ClientName)) > 27 Then
            Return enDTAUSError.enTransactionClientNameInvalid
        End If

        If Len(FormatText(Transaction.ClientNameExtension)) > 27 Then
            Return enDTAUSError.enTransactionClientNameInvalid
        End If

        If Len(CStr(Transaction.Info)) <> 5 Then
            Return enDTAUSError.enTransactionTypeInvalid
        End If

        ' The amount must fit the 11-digit cent field. CurrencyToString of 999999999.99 gives
        ' "99999999999", exactly 11 characters, while one euro more needs 12.
        If Transaction.Amount < 0 OrElse Len(CurrencyToString(Transaction.Amount)) > 11 Then
            Return enDTAUSError.enTransactionAmountInvalid
        End If

        Dim lCount As Integer
        Dim PurposeList As List(Of String) = Transaction.GetPurpose
        For lCount = 0 To PurposeList.Count - 1
            If String.IsNullOrEmpty(PurposeList.Item(lCount)) Then
                Return enDTAUSError.enTransactionPurposeInvalid
            Else
                Dim strPurpose As String = PurposeList.Item(lCount)
                ' Purpose lines are limited to the 27 characters of a C record slot and may not
                ' contain a line break. The break test runs on the raw text, because FormatText
                ' would have removed it.
                If Len(FormatText(strPurpose)) > 27 OrElse InStr(1, strPurpose, vbNewLine, CompareMethod.Binary) > 0 Then
                    Return enDTAUSError.enTransactionPurposeInvalid
                End If
            End If
        Next
        Return enDTAUSError.enOK

    End Function

    ''' <summary>
    ''' Nothing is written unless CheckData returns enOK. On success the transaction list is emptied
    ''' before the write, so a write that throws still discards the transactions and reports
    ''' enFileWriteError.
    ''' </summary>
    Public Function WriteFile(Optional ByVal strFileName As String = "DTAUS0.TXT") As enDTAUSError
        Try

            Dim lError As enDTAUSError = CheckData()

            Dim strData As Text.StringBuilder = New Text.StringBuilder

            If lError = enDTAUSError.enOK Then
                ' The order A, all C, then E is the file structure. GetDataRecordE totals the same
                ' list, so the list is only replaced after E is built.
                strData.Append(GetDataRecordA)
                For lCount As Integer = 0 To m_Transactions.Count - 1
                    strData.Append(GetDataRecordC(m_Transactions.Item(lCount)))
                Next
                strData.Append(GetDataRecordE)

                m_Transactions = New List(Of clDTAAccountTransaction)

                ' ASCII encoding turns any character outside ASCII into a question mark. The
                ' formatted fields hold only ASCII letters, digits and the punctuation
                ' ParseToDTAString allows.
                WriteBinaryFile(strFileName, Text.Encoding.ASCII.GetBytes(strData.ToString))
                lError = enDTAUSError.enOK
            End If

            Return lError
        Catch ex As Exception
            Return enDTAUSError.enFileWriteError
        End Try
    End Function

    ''' <summary>
    ''' Turns any value into record text via MakeText, then keeps only the DTAUS character set and
    ''' upper-cases the result. If an exception occurs it returns whatever text was reached so far
    ''' instead of throwing.
    ''' </summary>
    Public Shared Function FormatText(ByVal vPurposeLine As Object) As String
        Dim strText As String = ""
        Try
            strText = MakeText(vPurposeLine)
            strText = Replace(strText, "Ä", "Ae", StringComparison.InvariantCulture)
            strText = Replace(strText, "Ö", "Oe", StringComparison.InvariantCulture)
            strText = Replace(strText, "Ü", "Ue", StringComparison.InvariantCulture)
            strText = Replace(strText, "ä", "ae", StringComparison.InvariantCulture)
            strText = Replace(strText, "ö", "oe", StringComparison.InvariantCulture)
            strText = Replace(strText, "ü", "ue", StringComparison.InvariantCulture)
            strText = Replace(strText, "ß", "ss", StringComparison.InvariantCulture)

            ' ParseToDTAString returns Nothing if it fails. The check below keeps ToUpper from
            ' running on that Nothing.
            strText = ParseToDTAString(strText)

            If Not String.IsNullOrEmpty(strText) Then
                strText = strText.ToUpper()
            End If

        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        Return strText
    End Function

    ''' <summary>
    ''' Upper-cases the input, drops every character not in the allowed list, and trims the ends.
    ''' For example, "Konto-Nr: 12/3" becomes "KONTO-NR 12/3". A Nothing input makes ToUpper throw,
    ''' which is caught, so the function returns Nothing.
    ''' </summary>
    Public Shared Function ParseToDTAString(ByVal strStringToParse As String) As String
        Try

            Dim allowedCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÜß0123456789 .,&-/+*$%"

            Dim strText As String = ""
            Dim strToUpper As String = strStringToParse.ToUpper()

            For i As Integer = 0 To strToUpper.Length - 1
                ' Indexing gives a Char, which is widened to a one-character String so that
                ' Contains can search the allowed list.
                Dim c As String = strToUpper(i)
                If allowedCharacters.Contains(c) Then
                    strText += c
                End If
            Next

            Return strText.Trim()

        Catch ex As Exception
            SilentlyIgnoreException(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the 128-character header. The field widths add up to 4+1+2+8+8+27+6+4+10+10+15+8+24+1
    ''' = 128, provided the bank code has the eight characters that CheckData enforces.
    ''' </summary>
    Private Function GetDataRecordA() As String
        Dim strRecord As String
        strRecord = "0128"                                                                      '  1-4  | Länge des Datensatzes beim Versand zur Bank (inklusive CR, LF) = 0128
        strRecord = strRecord & "A"                                                             '  5    | Kennung für Datensatzart A = Anfang
        If m_bIsDebitFile = False Then
            strRecord = strRecord & "GK"                                                                                    '  6-7  | Dateityp DTAUS -Gutschriften-
        Else
            strRecord = strRecord & "LK"                                                                                    '  6-7  | Dateityp DTAUS -Lastschriften-
        End If
        strRecord = strRecord & m_strBankCode                                                   '  8-15 | Bankleitzahl der (führenden) Bank (bei österreichischen Instituten die zwei Buchstaben AT und drei 0)
        strRecord = strRecord & StrDup(8, "0")                                                  ' 16-23 | Zwänge 8 Nullen ein, wenn das Geldinstitut auf Bankleitzahl verzichtet
        strRecord = strRecord & clStrUtil.FixedLen(FormatText(m_strClientName), " ", 27, clStrUtil.enAlignment.enAlignLeft, True) ' 24-50 | Kontobezeichnung bzw. Anschrift des Kontoinhabers
        strRecord = strRecord & Format(m_nCreationDate, "ddMMyy", Nothing)                      ' 51-56 | Erstellungsdatum [ddmmyy]
        strRecord = strRecord & Space(4)                                                        ' 57-60 | Freilassen
        strRecord = strRecord & clStrUtil.FixedLen(m_strAccountNumber, "0", 10, clStrUtil.enAlignment.enAlignRight, True) ' 61-70 | Kontonummer des Auftraggebers
        ' A reference number of 42 becomes "0000000042". The number is converted with CStr, so it
        ' is padded like any digit string.
        strRecord = strRecord & clStrUtil.FixedLen(CStr(m_nReferenceNumber), "0", 10, clStrUtil.enAlignment.enAlignRight, True)  ' 71-80 | Referenznummer

        strRecord = strRecord & Space(15)                                                       ' 81-95 | Freilassen
        If IsNothing(m_vExecutionDate) Then
            strRecord = strRecord & Space(8)                                                    ' 96-103 | Ausführungsdatum
        Else
            ' Das so genannte Ausführungsdatum wird vom Auftraggeber frei gewählt. Im Feld Datenträgeraustauschdatum wird das Datum
            ' vorgegeben, an dem der Auftraggeber die Disketten oder Bänder übergibt bzw. der Datensatz erstellt wurde.
            '
            ' Das ausgewählte Ausführungsdatum muss mindestens einen Tag nach dem Erstellungsdatum liegen, es darf aber frühestens
            ' 15 Tage (Euro-Lastschrift-Verfahren: 8 Tage)  nach der Erzeugung bzw. der Abgabe des DTA-Datenträgers liegen.
            '
            strRecord = strRecord & Format(m_vExecutionDate, "ddMMyyyy", Nothing)
        End If

        strRecord = strRecord & Space(24)                                                       ' 104-127 | Freilassen

        If m_bCurrencyEuro Then
            strRecord = strRecord & "1"                                                         ' 128     | "1" (EURO), " " (ÖS)
        Else
            strRecord = strRecord & " "
        End If


        Dim strToReturn As String = strRecord

        ' A wrong length only raises a message box; the record is still returned and written.
        If Len(strToReturn) <> 128 Then
            MsgBox(_TF("Fehler: Datensatz A hat {0} Bytes (muss 128 sein)", Len(strToReturn)))
        End If
        ' Two line breaks follow the header, while each C record gets one, so the optional layout
        ' leaves a blank line after A.
        If m_bInsertNewLine Then
            strToReturn = strToReturn & vbNewLine & vbNewLine
        End If

        Return strToReturn

    End Function

    ''' <summary>
    ''' Turns an amount into a digit string in cents by cutting off at the decimal separator, which
    ''' may be a comma or a point depending on the culture CStr uses. For example, 12 gives "1200",
    ''' 12.5 gives "12" plus "50" = "1250", and 12.345 keeps only two decimals, giving "1234"
    ''' without rounding.
    ''' </summary>
    Private Function CurrencyToString(ByVal nValue As Double) As String
        Dim strText As String = CStr(nValue)
        Dim lPos As Integer = InStr(1, strText, ",")
        If lPos = 0 Then
            lPos = InStr(1, strText, ".")
        End If

        Dim strToReturn As String
        If lPos = 0 Then
            strToReturn = strText & "00"
        Else
            strToReturn = Left(strText, lPos - 1) & clStrUtil.FixedLen(Mid(strText, lPos + 1, 2), "0", 2, clStrUtil.enAlignment.enAlignLeft, True)
        End If

        Return strToReturn

    End Function

    ''' <summary>
    ''' Builds one payment record: a 187-character fixed part, then GetExtensionRecord1's 69
    ''' characters (256 so far), then 128 characters per GetExtensionRecord2 call. The length field,
    ''' by contrast, counts 187 plus 29 per extension slot. For example, six list entries give a
    ''' length field of 187+29*5 = 332, while one extension block makes the string 384 characters
    ''' long.
    ''' </summary>
    Private Function GetDataRecordC(ByVal Transaction As clDTAAccountTransaction) As String
        Dim strPurpose As List(Of String) = Transaction.GetPurpose

        ' Each entry is a two-digit type prefix ("01" recipient name extension, "02" purpose line,
        ' "03" sender name extension) followed by up to 27 characters of text, which together fill
        ' the 29-character slot.
        Dim Backlist As New List(Of String)
        If Transaction.ClientNameExtension <> "" Then
            Backlist.Add("01" & Transaction.ClientNameExtension)
        End If
        ' The cap at index 13 adds at most 14 purpose lines, whatever GetPurpose returns.
        For lCount As Integer = 0 To mdTools.Min(strPurpose.Count - 1, 13)
            Backlist.Add("02" & strPurpose.Item(lCount))
        Next
        If m_strClientNameExtension <> "" Then
            Backlist.Add("03" & m_strClientNameExtension)
        End If


        Dim strtReturn As String
        ' Entry 0 of the list is not counted as an extension slot, which is why Count - 1 is used
        ' both here and in the count at 186-187.
        strtReturn = Format((187 + (29 * (Backlist.Count - 1))), "0000", Nothing)              '  1-4  | Länge des Datensatzes beim Versand zur Bank (inklusive CR, LF) = 0187 (bzw. 0216)
        strtReturn = strtReturn & "C"                                                           '  5    | Kennung für die Datensatzart C = Zahlungsteil
        strtReturn = strtReturn & m_strBankCode                                                 '  6-13 | Bankleitzahl der (führenden) Bank
        strtReturn = strtReturn & Transaction.BankCode                                          ' 14-21 | Bankleitzahl der beteiligten Bank des Kunden
        strtReturn = strtReturn & clStrUtil.FixedLen(Transaction.AccountNumber, "0", 10, clStrUtil.enAlignment.enAlignRight, True) ' 22-31 | Kontonummer des Kunden
        strtReturn = strtReturn & StrDup(13, "0")                                               ' 32-44 | reserviert, wir immer 13 Nullen eingetragen
        strtReturn = strtReturn & CStr(Transaction.Info)                                        ' 45-49 | Zahlungsartkennzeichnung
        strtReturn = strtReturn & " "                                                           ' 50    | reserviert, wir immer " " angegeben
        If m_bCurrencyEuro Then                                                                 ' Waehrungsunterscheidung
            ' In Euro files the old currency field is zero-filled and the amount goes into
            ' positions 80-90 instead. Other files use the opposite arrangement.
            strtReturn = strtReturn & StrDup(11, "0")                                           ' 51-61 | reserviert, wir immer 11 Nullen eingetragen
        Else
            strtReturn = strtReturn & clStrUtil.FixedLen(CurrencyToString(CDbl(Transaction.Amount)), "0", 11, clStrUtil.enAlignment.enAlignRight, True) ' 51-61 | Betrag in Pfennigen
        End If
        strtReturn = strtReturn & m_strBankCode                                                 ' 62-69 | Bankleitzahl der (führenden) Bank
        strtReturn = strtReturn & clStrUtil.FixedLen(m_strAccountNumber, "0", 10, clStrUtil.enAlignment.enAlignRight, True) ' 70-79 | Kontonummer des Auftraggebers

        If m_bCurrencyEuro Then                                                                 ' Waehrungsunterscheidung
            strtReturn = strtReturn & clStrUtil.FixedLen(CurrencyToString(CDbl(Transaction.Amount)), "0", 11, clStrUtil.enAlignment.enAlignRight, True) ' 80-90 | Betrag in EUROCent
        Else
            strtReturn = strtReturn & StrDup(11, "0")                                           ' 80-90 | reserviert, wir immer 11 Nullen eingetragen
        End If

        strtReturn = strtReturn & Space(3)                                                      ' 91-93 | Freilassen
        ' The recipient name is formatted here; CheckTransactionData has already limited the
        ' formatted name to 27 characters.
        strtReturn = strtReturn & clStrUtil.FixedLen(FormatText(Transaction.ClientName), " ", 27, clStrUtil.enAlignment.enAlignLeft, True) ' 94-120 | Kontobezeichnung Zahlungsempfänger/Kontoinhaber
        strtReturn = strtReturn & Space(8)                                                      ' 121-128 | Freilassen
        ' zweite Zeile
        strtReturn = strtReturn & clStrUtil.FixedLen(FormatText(m_strClientName), " ", 27, clStrUtil.enAlignment.enAlignLeft, True) ' 129-155 | Kontobezeichnung Einreicher
        ' dritte Zeile
        If strPurpose.Count > 0 Then
            strtReturn = strtReturn & clStrUtil.FixedLen(FormatText(strPurpose.Item(0)), " ", 27, clStrUtil.enAlignment.enAlignLeft, True) ' 156-182 | Verwendungszweck
        Else
            strtReturn = strtReturn & Space(27)
        End If

        If m_bCurrencyEuro Then                                                                 ' Waehrungsunterscheidung
            strtReturn = strtReturn & "1"                                                       ' 183     | "1" (EUR)
        Else
            strtReturn = strtReturn & " "                                                       ' 183     | " " (ATS)
        End If

        strtReturn = strtReturn & Space(2)                                                      ' 184-185 | Freilassen
        ' With three list entries this writes "02", the same Count - 1 used in the length field.
        strtReturn = strtReturn & clStrUtil.FixedLen(CStr(Backlist.Count - 1), "0", 2, clStrUtil.enAlignment.enAlignRight, True)   ' 186-187 |Anzahl der folgenden Stellen mit zusätzlichen Informationen zum Verwendungszweck, 00-13 möglich

        strtReturn = strtReturn & GetExtensionRecord1(Backlist)

        ' GetExtensionRecord1 already covers list indices 1 and 2, so further blocks start at
        ' index 3 and take four slots each. For example, eight entries call it for indices 3-6 and
        ' 7, and the last block is padded with blank slots.
        If Backlist.Count > 3 Then
            Dim lCount As Integer

            For lCount = 3 To Backlist.Count - 1 Step 4
                strtReturn = strtReturn & GetExtensionRecord2(Backlist, lCount)
            Next
        End If
        Dim strToReturn As String
        strToReturn = strtReturn
        If m_bInsertNewLine Then
            strToReturn = strToReturn & vbNewLine
        End If
        Return strToReturn

    End Function

    ''' <summary>
    ''' Completes the first 128-character block after the 187-character fixed part: two 29-character
    ''' slots from list indices 1 and 2, blanks where they are missing, and 11 spaces (187+29+29+11
    ''' = 256). FormatText keeps the two-digit type prefix because digits are allowed.
    ''' </summary>
    Private Function GetExtensionRecord1(ByVal AdditionalData As List(Of String)) As String
        Dim strtReturn As String = ""
        ' letzte 2 Zeile vom Verwendungszweck
        If AdditionalData.Count > 1 Then
            strtReturn = strtReturn & clStrUtil.FixedLen(FormatText(AdditionalData.Item(1)), " ", 29, clStrUtil.enAlignment.enAlignLeft, True)
            If AdditionalData.Count > 2 Then
                strtReturn = strtReturn & clStrUtil.FixedLen(FormatText(AdditionalData.Item(2)), " ", 29, clStrUtil.enAlignment.enAlignLeft, True)
            Else
                strtReturn = strtReturn & Space(29)
            End If
        Else
            strtReturn = strtReturn & Space(29)
            strtReturn = strtReturn & Space(29)
        End If
        strtReturn = strtReturn & Space(11)
        Return strtReturn

    End Function

    ''' <summary>
    ''' Returns exactly 128 characters: four 29-character slots starting at nBaseIndex, blank slots
    ''' past the end of the list, and 12 trailing spaces (4*29+12 = 128).
    ''' </summary>
    Private Function GetExtensionRecord2(ByVal AdditionalData As List(Of String), ByVal nBaseIndex As Integer) As String
        Dim strtReturn As String = ""

        For lCount As Integer = nBaseIndex To nBaseIndex + 3
            If AdditionalData.Count > lCount Then
                strtReturn = strtReturn & clStrUtil.FixedLen(FormatText(AdditionalData.Item(lCount)), " ", 29, clStrUtil.enAlignment.enAlignLeft, True)
            Else
                strtReturn = strtReturn & Space(29)
            End If
        Next
        strtReturn = strtReturn & Space(12)
        Return strtReturn
    End Function

    ''' <summary>
    ''' Builds the 128-character trailer from totals over all stored transactions: their count, the
    ''' amount sum, and control sums of account numbers and bank codes. For example, accounts 1234
    ''' and 5678 give 6912, padded with zeros to 17 digits.
    ''' </summary>
    Private Function GetDataRecordE() As String
        Dim strtReturn As String
        Dim lCount As Integer
        Dim Transaction As clDTAAccountTransaction
        Dim nAmount As Decimal = 0D
        Dim dbBaseAccountNumber As Decimal = 0D
        Dim dbBaseBankCode As Decimal = 0D


        For lCount = 0 To m_Transactions.Count - 1
            Transaction = m_Transactions.Item(lCount)
            nAmount = nAmount + Transaction.Amount
            ' CDec succeeds here because CheckData has just confirmed that every account number
            ' and bank code passes IsNumeric.
            dbBaseAccountNumber = dbBaseAccountNumber + CDec(Transaction.AccountNumber)
            dbBaseBankCode = dbBaseBankCode + CDec(Transaction.BankCode)
        Next

        strtReturn = "0128"                                                                     '  1-4  | Länge des Datensatzes beim Versand zur Bank (inklusive CR, LF) = 0128
        strtReturn = strtReturn & "E"                                                           '  5    | Kennung für Datensatzart E = Ende
        strtReturn = strtReturn & Space(5)                                                      '  6-10 | Freilassen
        strtReturn = strtReturn & clStrUtil.FixedLen(CStr(m_Transactions.Count), "0", 7, clStrUtil.enAlignment.enAlignRight, True) ' 11-17 | Anzahl der C-Sätze innerhalb der DTA-Datei

        If m_bCurrencyEuro Then                                                                 ' Waehrungsunterscheidung
            strtReturn = strtReturn & StrDup(13, "0")                                           ' 18-30 | reserviert, wir immer 13 Nullen eingetragen
        Else
            strtReturn = strtReturn & clStrUtil.FixedLen(CurrencyToString(CDbl(nAmount)), "0", 13, clStrUtil.enAlignment.enAlignRight, True) '  18-30 | Summe aller Transaktionsbeträge (in Pfennigen)
        End If

        strtReturn = strtReturn & clStrUtil.FixedLen(CStr(dbBaseAccountNumber), "0", 17, clStrUtil.enAlignment.enAlignRight, True) '  31-47 | Summe aller Kontonummern der beteiligten Kunden
        strtReturn = strtReturn & clStrUtil.FixedLen(CStr(dbBaseBankCode), "0", 17, clStrUtil.enAlignment.enAlignRight, True) ' 48-64 | Summe aller Bankleitzahlen der beteiligten Kunden

        If m_bCurrencyEuro Then                                                                 ' Waehrungsunterscheidung
            ' The summed Decimal goes through Double and CurrencyToString, so a total of 15.5
            ' becomes "1550", padded to 13 digits.
            strtReturn = strtReturn & clStrUtil.FixedLen(CurrencyToString(CDbl(nAmount)), "0", 13, clStrUtil.enAlignment.enAlignRight, True) ' 65-77 | Summe aller Transaktionsbeträge (in Euro-Cent)
        Else
            strtReturn = strtReturn & StrDup(13, "0")                                           ' 65-77 | reserviert, wir immer 13 Nullen eingetragen
        End If

        strtReturn = strtReturn & Space(51)                                                     ' 78-128| Freilassen

        Dim strToReturn As String
        strToReturn = strtReturn
        ' As in the A record, a wrong length only shows a message; the field widths
        ' 4+1+5+7+13+17+17+13+51 add up to 128.
        If Len(strToReturn) <> 128 Then
            MsgBox(_TF("Fehler: Datensatz E hat {0} Bytes (muss 128 sein)", Len(strToReturn)))
        End If
        If m_bInsertNewLine Then
            strToReturn = vbNewLine & strToReturn & vbNewLine
        End If
        Return strToReturn
    End Function

    ''' <summary>
    ''' Maps each error code to a German message. enOK and any unlisted value return Nothing, so
    ''' callers must handle a Nothing result.
    ''' </summary>
    Public Function GetErrorDescription(ByVal lError As enDTAUSError) As String
        Dim strtReturn As String
        Select Case lError
            Case enDTAUSError.enAccountNumberNotInit
                strtReturn = "Es wurde keine Hauptkontonummer angegeben."
            Case enDTAUSError.enBankCodeNotInit
                strtReturn = "Es wurde keine Hauptbankleitzahl angegeben."
            Case enDTAUSError.enClientNameNotInit
                strtReturn = "Es wurde kein Hauptkontoinhaber angegeben."
            Case enDTAUSError.enAccountNumberInvalid
                strtReturn = "Die Hauptkontonummer ist falsch."
            Case enDTAUSError.enBankCodeInvalid
                strtReturn = "Die Hauptbankleitzahl ist falsch."
            Case enDTAUSError.enClientNameInvalid
                strtReturn = "Der Hauptkontoinhaber ist falsch."
            Case enDTAUSError.enExecutionDateInvalid
                strtReturn = "Das Ausführungsdatum ist falsch."
            Case enDTAUSError.enTransactionAccountNumberNotInit
                strtReturn = "Es wurde keine Kontonummer angegeben."
            Case enDTAUSError.enTransactionBankCodeNotInit
                strtReturn = "Es wurde keine Bankleitzahl angegeben."
            Case enDTAUSError.enTransactionClientNameNotInit
                strtReturn = "Es wurde kein Kontoinhaber angegeben."
            Case enDTAUSError.enTransactionTypeNotInit
                strtReturn = "Es wurde keine Transaktionstyp angegeben."
            Case enDTAUSError.enTransactionAccountNumberInvalid
                strtReturn = "Die Kontonummer ist fehlerhaft."
            Case enDTAUSError.enTransactionBankCodeInvalid
                strtReturn = "Die Bankleitzahl ist fehlerhaft."
            Case enDTAUSError.enTransactionClientNameInvalid
                strtReturn = "Der Kontoinhaber ist fehlerhaft."
            Case enDTAUSError.enTransactionTypeInvalid
                strtReturn = "Es wurde ein fehlerhafter Transaktionstyp angegeben."
            Case enDTAUSError.enTransactionAmountInvalid
                strtReturn = "Die Buchungssumme ist fehlerhaft."
            Case enDTAUSError.enTransactionPurposeInvalid
                strtReturn = "Der Verwendungszweck ist fehlerhaft."
            Case enDTAUSError.enTransactionDebitsAndCreditsMixed
                strtReturn = "Lastschriften und Überweisungen wurden gemischt."
            Case enDTAUSError.enFileWriteError
                strtReturn = "Beim Schreiben der DTAUS Datei ist ein Fehler aufgetreten."
            Case Else
                strtReturn = Nothing
        End Select
        Return strtReturn
    End Function

    ''' <summary>
    ''' The codes come in groups: 11-13 for missing sender fields, 21-25 for invalid sender fields,
    ''' 31-34 for missing transaction fields, 41-48 for invalid transactions, and 50 for write
    ''' failures.
    ''' </summary>
    Public Enum enDTAUSError As Integer
        enOK = 0
        enAccountNumberNotInit = 11 'Hauptkontonummer
        enBankCodeNotInit = 12 'Hauptbankleitzahl
        enClientNameNotInit = 13 'Hauptkontoinhaber
        enAccountNumberInvalid = 21
        enBankCodeInvalid = 22
        enClientNameInvalid = 23
        enExecutionDateInvalid = 25
        enTransactionAccountNumberNotInit = 31
        enTransactionBankCodeNotInit = 32
        enTransactionClientNameNotInit = 33
        enTransactionTypeNotInit = 34
        enTransactionAccountNumberInvalid = 41
        enTransactionBankCodeInvalid = 42
        enTransactionClientNameInvalid = 43
        enTransactionTypeInvalid = 44
        enTransactionAmountInvalid = 46
        enTransactionPurposeInvalid = 47
        enTransactionDebitsAndCreditsMixed = 48
        enFileWriteError = 50
    End Enum

    ''' <summary>
    ''' Zahlungsartkennzeichnung einer Transaktion. Werte unter 10 sind Lastschriften, ab 10 Gutschriften.
    ''' </summary>
    Public Enum enZahlungsartKennzeichnung As Integer
        enLastschriftAbbuchung = 0
        enLastschriftEinzug = 1
        enLastschriftElectronicCash = 2
        enLastschriftElectronicCashAusland = 3
        ''' <summary>
        ''' AddTransaction separates debits from credits by comparing against this value, so new
        ''' debit types must stay below 10 and new credit types must be 10 or higher.
        ''' </summary>
        enUeberweisungGutschrift = 10
        enUeberweisungLohnGehaltRenten = 11
        enVLohneSparzulage = 12
        enVLmitSparzulage = 13
    End Enum

    ''' <summary>
    ''' Transaction type used only for building the file. It adds the DTAUS type, its five-character
    ''' code and an optional link to a target transaction on top of the base account transaction.
    ''' </summary>
    Public Class clDTAAccountTransaction
        Inherits clAccountTransaction
        Public Sub New(ByVal Datablock As clDataBlock, ByVal strFonds As String)
            MyBase.New(Datablock, strFonds)
        End Sub

        ''' <summary>
        ''' Declared as Object but filled only by AddTransaction with a five-character code string.
        ''' Until then it is Nothing, which CheckTransactionData reports as TypeNotInit.
        ''' </summary>
        Public Property Info() As Object              ' 45-49 | Zahlungsartkennzeichnung
        Public Property TransactionType As enZahlungsartKennzeichnung
        Public Property BasedOnSollTransaction As clSollTransaction

        ''' <summary>
        ''' In manchen Fällen, z.B. Haftpflicht
        ''' werden Mehrzeilige Verwendungszwecke erwartet.
        ''' </summary>
        Public Function GetPurposeConcatenated() As String
            Dim strText As String = ""
            ' Lines are joined without any separator, so "ABC" and "DEF" become "ABCDEF".
            For Each strLine As String In GetPurpose
                strText = strText & strLine
            Next
            Return strText
        End Function

        ''' <summary>
        ''' Erstellt einen Klon des derzeitigen Objektes.
        ''' </summary>
        ''' <returns>Ein geklontes AccountTransaction-Objekt</returns>
        Public Function Clone() As clDTAAccountTransaction
            ' The base data is first written into Row and then loaded into the new object. The
            ' three DTA-specific properties are not part of that path, so they are copied one by
            ' one; BasedOnSollTransaction is copied as the same reference.
            FillRowFromProperties()
            Dim NewAccountTransaction As clDTAAccountTransaction = New clDTAAccountTransaction(DataBlock, Owner)
            NewAccountTransaction.FillObject(Row)
            NewAccountTransaction.Info = Info
            NewAccountTransaction.TransactionType = TransactionType
            NewAccountTransaction.BasedOnSollTransaction = BasedOnSollTransaction
            Return NewAccountTransaction
        End Function
        Public Overrides Function Save(Optional ByVal strUserName As String = Nothing) As String
            ' Always throws, so these transactions can never be saved through the base class.
            Throw New mimevel.common.Exceptions.MimevelException("clDTAAccountTransaction.Save: Speichern nicht erlaubt")
        End Function
    End Class

End Class
