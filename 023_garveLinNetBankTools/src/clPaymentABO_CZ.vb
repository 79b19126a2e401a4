' Writes Czech ABO payment files from the payment data held by the base class. CreateContent
' checks the client account and fills a file header and a group header. It turns each transaction
' that passes CheckTransaction into an order line, then writes the header lines, the order lines,
' the group end '3 +' and the file end '5 +'. Problems are collected in Errors rather than thrown:
' with client-level errors no order lines are written, but the headers are still produced. Reading
' only recognises the 'UHL1' first line, while LoadContent and CheckContent just return True.
Imports System.IO
Imports System.Text
Imports mimevel.common.Exceptions
Imports garveLin.Net.Tools
Imports mimevel.common.csharp

Public Class clPaymentABO_CZ : Inherits clPaymentReaderWriter

    Public Property oFileHeader As clFileHeader = New clFileHeader
    Public Property oGroupHeader As clGroupHeader = New clGroupHeader

    ''' <summary>
    ''' XML literal holding sample ABO text with the same record prefixes that ToAbo and ToEnd
    ''' produce.
    ''' </summary>
    Private Testdat As XElement = <test1>UHL1040601TESTCLIENT 1201509797100120
1 1501 100068 8100
2 00000005201 070102
1107160287 500005-2267100237 5201 1 0181000558
3 +
2 00000005201 070102
500005-2267120297 1107160287 5201 1 0981000558 2 AV:Payment for electricity for the month of January.|Invoice - 89aj456
3 +
5 + 
</test1>

    ''' <summary>
    ''' Zahlungsart True selects the transfer type; the constructor taking data maps False to the
    ''' direct-debit type.
    ''' </summary>
    Public Sub New()
        Data.Zahlungsart = True
        Data.PaymentType = enZahlungsverkehrsart.ABO_CZ_UEBERWEISUNG
    End Sub

    Public Sub New(oData As clPaymentFile)

        MyBase.new(oData)
        If (Data.Zahlungsart) Then
            Data.PaymentType = enZahlungsverkehrsart.ABO_CZ_UEBERWEISUNG
        Else
            Data.PaymentType = enZahlungsverkehrsart.ABO_CZ_LASTSCHRIFT
        End If
    End Sub

    Public Overrides Function IsFileOfType(oStream As Stream) As Boolean
        ' Reads only the first line, as ASCII. Disposing the reader also disposes the stream that
        ' was passed in.
        Using oReader As StreamReader = New StreamReader(oStream, System.Text.Encoding.ASCII)
            Dim strContent As String = oReader.ReadLine()
            Return strContent IsNot Nothing AndAlso strContent.StartsWith("UHL1")
        End Using
    End Function

    Public Overrides Function CreateContent(bIsTest As Boolean) As String
        ' Each missing or malformed client field adds its own error instead of stopping, so one
        ' call reports every problem it finds.
        If (Data.BankAccount.HolderAddress.HasNot("Address-1")) Then
            Errors.SetError(New MimevelError("BT-10076", "Initialisierungsfehler: Auftraggebername (data.BankAccount.Holder) fehlt!", "Initializationerror: Clientname is missing (data.BankAccount.Holder)!"))
        End If
        If (Data.BankAccount.BankCode.IsEmpty()) Then
            Errors.SetError(New MimevelError("BT-10077", "Initialisierungsfehler: Bankleitzahl des Auftraggebers (data.BankAccount.BankCode) fehlt!", "Initializationerror: Client bankcode is missing (data.BankAccount.BankCode)!"))
        End If
        If (Data.BankAccount.AccountNo.IsEmpty()) Then
            Errors.SetError(New MimevelError("BT-10078", "Initialisierungsfehler: Kontonummer des Auftraggebers (data.BankAccount.AccountNo) fehlt!", "Initializationerror: Client accountnumber is missing (data.BankAccount.AccountNo)!"))
        End If

        ' The client bank code must be exactly four characters and the account number at most 17.
        If Not (Data.BankAccount.BankCode.IsEmpty()) AndAlso (Data.BankAccount.BankCode.Value.Length <> 4) Then
            Errors.SetError(New MimevelError("BT-10079", "Initialisierungsfehler: Bankleitzahl des Auftraggebers ist nicht 4-stellig!", "Initializationerror: Bankccode of the client has is not four-digit!!"))
        End If
        If Not (Data.BankAccount.AccountNo.IsEmpty()) AndAlso (Data.BankAccount.AccountNo.Value.Length > 17) Then
            Errors.SetError(New MimevelError("BT-10080", "Initialisierungsfehler: Kontonummer des Auftraggebers is länger als 17 Stellen!", "Initializationerror: Accountnumber of the client must the longer then 17-digit!"))
        End If

        ' Name parts are joined with spaces and cut to 20 characters; ToAbo then right-aligns the
        ' result in a 20-character field.
        oFileHeader.ClientName = Left(Data.BankAccount.HolderAddress.Name & " " & Data.BankAccount.HolderAddress.Name1 & " " & Data.BankAccount.HolderAddress.Name2, 20)
        oFileHeader.ClientNumber = ""
        oFileHeader.BankCode = Data.BankAccount.BankCode.Value.PadLeft(4, "0")
        oFileHeader.RecordDate = Today
        ' '1501' and '1502' match the PAYMENT and INKASO constants of clFileHeader.
        oFileHeader.FileType = IIf(Data.Zahlungsart, "1501", "1502")

        oGroupHeader.AccountNo = PatchAccountNo(Data.BankAccount.AccountNo.Value)
        oGroupHeader.ExecutionDate = Me.Data.ExecutionDate

        Dim sbGroup As New StringBuilder
        Dim lTransaction As Integer = 0
        Dim oPaymentOrder As clPaymentOrder

        ' An empty list is reported as an error, which also skips the order loop below.
        If Data.CheckedTransactions.Count = 0 Then
            Errors.SetError(New MimevelError("BT-10081", "Initialisierungsfehler: Es sind keine Transaktionen (modata.Transactions) vorhanden!", "Initializationerror: There ar no transactions (modata.Transactions)!"))
        End If

        If Not Errors.IsError() Then
            For Each oTransAction As clPaymentTransaction In Data.CheckedTransactions
                ' Checked is tested first, so CheckTransaction runs only for transactions still
                ' marked. A failing transaction is unmarked by CheckTransaction and left out.
                If (oTransAction.Checked AndAlso CheckTransaction(oTransAction, lTransaction)) Then
                    oPaymentOrder = New clPaymentOrder(oTransAction)
                    sbGroup.AppendLine(oPaymentOrder.ToAbo())

                    ' The total sums the rounded order values, so it agrees with the amounts
                    ' printed on the order lines.
                    oGroupHeader.TotalValue += oPaymentOrder.Value
                End If
            Next
        End If

        ' Record order is file header (two lines), group header, orders, group end and file end.
        ' Each order line already ends with its own line break.
        Dim sb As New StringBuilder
        sb.AppendLine(oFileHeader.ToAbo())
        sb.AppendLine(oGroupHeader.ToAbo())

        sb.Append(sbGroup.ToString())

        sb.AppendLine(oGroupHeader.ToEnd())
        sb.AppendLine(oFileHeader.ToEnd())

        CreateContent = sb.ToString()
    End Function

    Public Overrides Function LoadContent(strContent As String) As Boolean
        LoadContent = True

    End Function

    Public Overrides Function CheckContent(strInFileName As String) As Boolean
        Return True
    End Function

    Public Overrides Function CheckTransaction(oPaymentTransaction As BankTools.clPaymentTransaction, lID As Integer) As Boolean

        Dim lIsOK As Boolean = True

        ' Every rule is checked even after an earlier failure, so all problems of the transaction
        ' are reported under lID.
        If Not (String.Equals(oPaymentTransaction.moAccount.BankAddress.CountryCode, "CZ")) Then
            Errors.SetErrorTrans("Initialisierungsfehler (" & lID.ToString() & ".Buchung): Überweisung ist nur innerhalb Tschechiens möglich!", lID)
            lIsOK = False
        End If

        If (String.IsNullOrEmpty(oPaymentTransaction.moAccount.HolderAddress.Name1 & oPaymentTransaction.moAccount.HolderAddress.Name2)) Then
            Errors.SetErrorTrans("Initialisierungsfehler (" & lID.ToString() & ".Buchung): Name des Begünstigten bzw. Zahlungspflichtigen fehlt!", lID)
            lIsOK = False
        End If

        If (oPaymentTransaction.moAccount.BankCode.IsEmpty()) Then
            Errors.SetErrorTrans("Initialisierungsfehler (" & lID.ToString() & ".Buchung): Bankleitzahl des Begünstigten bzw. Zahlungspflichtigen fehlt!", lID)
            lIsOK = False
        End If

        ' Accepts bank codes of 2, 3 or 4 characters: a length of 5 gives |5-3| = 2, which exceeds
        ' 1.
        If Not (oPaymentTransaction.moAccount.BankCode.IsEmpty()) AndAlso (System.Math.Abs(oPaymentTransaction.moAccount.BankCode.Value.Length - 3) > 1) Then
            Errors.SetErrorTrans("Initialisierungsfehler (" & lID.ToString() & ".Buchung): Bankleitzahl des Begünstigten ist nicht 3/4-stellig!", lID)
            lIsOK = False
        End If
        If (oPaymentTransaction.moAccount.AccountNo.IsEmpty()) Then
            Errors.SetErrorTrans("Initialisierungsfehler (" & lID.ToString() & ".Buchung): Kontonummer des Begünstigten bzw. Zahlungspflichtigen fehlt!", lID)
            lIsOK = False
        End If
        If Not (oPaymentTransaction.moAccount.AccountNo.IsEmpty()) AndAlso (oPaymentTransaction.moAccount.AccountNo.Value.Length > 10) Then
            Errors.SetErrorTrans("Initialisierungsfehler (" & lID.ToString() & ".Buchung): Kontonummer des Begünstigten is länger als 10 Stellen!", lID)
            lIsOK = False
        End If
        ' Both comparisons test for zero, so negative amounts pass.
        If (oPaymentTransaction.Value = 0D OrElse oPaymentTransaction.Value = Decimal.Zero) Then
            Errors.SetErrorTrans("Initialisierungsfehler (" & lID.ToString() & ".Buchung): Betrag der Transaktion fehlt!", lID)
            lIsOK = False
        End If
        ' Only 'CZK' is accepted; an empty currency also fails.
        If (oPaymentTransaction.Currency = vbNullString OrElse oPaymentTransaction.Currency <> "CZK") Then
            Errors.SetErrorTrans("Initialisierungsfehler (" & lID.ToString() & ".Buchung): Währung " & oPaymentTransaction.Currency & " ist nicht zugelassen!", lID)
            lIsOK = False
        End If
        If (lIsOK = False) Then
            oPaymentTransaction.Checked = False
            Return False
        End If
        Return True
    End Function

#Region "Hilfsfunktionen"

    ''' <summary>
    ''' Keeps only digits, left-pads them with zeros to 16 and inserts a hyphen after the sixth
    ''' character. For example, '19-2000145399' becomes '192000145399', then '0000192000145399',
    ''' then '000019-2000145399'. Null or empty input gives an empty string, and more than 16 digits
    ''' are not shortened.
    ''' </summary>
    Shared Function PatchAccountNo(ByVal strStringToParse As String) As String
        Try
            If String.IsNullOrEmpty(strStringToParse) Then
                Return String.Empty
            End If
            Dim strTemp As String = ""
            ' Iterating a string yields Char values, which are converted to String for the
            ' Contains test.
            For Each chr As String In strStringToParse.ToUpper()
                If ("0123456789".Contains(chr)) Then
                    strTemp += chr
                End If
            Next
            Return strTemp.Trim().PadLeft(16, "0").Insert(6, "-")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the Central European Windows code page for the written text.
    ''' </summary>
    Public Overrides Function GetDefaultEncoding() As String
        Return "windows-1250"
    End Function

#End Region ' Hilfsfunktionen

#Region "clFileHeader"
    ''' <summary>
    ''' Produces the two opening lines and the closing line of an ABO file.
    ''' </summary>
    Public Class clFileHeader
        Public RecordDate As DateTime
        Public ClientName As String
        Public ClientNumber As String
        Public BankCode As String
        Public FileNoStart As Integer = 1
        Public FileNoStop As Integer = 999
        Public Const PAYMENT As String = "1501"
        Public Const INKASO As String = "1502"
        Public FileType As String = PAYMENT
        Private mFileNumber As Integer
        Private mFileNumberUpper As Integer = 0
        Private mFileNumberLower As Integer = 1

        ''' <summary>
        ''' Setting the number recomputes the two three-digit parts written on the second header
        ''' line; with the defaults they print as '001000'.
        ''' </summary>
        Public Property file_number As Integer
            Get
                Return mFileNumber
            End Get
            Set(value As Integer)
                mFileNumber = value
                ' The upper part is the thousands count, e.g. 12345 gives 12.
                mFileNumberUpper = value \ 1000
                mFileNumberLower = value - ((value \ 1000000))
            End Set
        End Property

        Public Function ToAbo() As String
            ' The first line is 'UHL1', the date as ddMMyy, the client name right-aligned in 20
            ' characters, the client number zero-padded to 10, and FileNoStart and FileNoStop as
            ' three digits each. The second line is '1', the file type, the lower then upper
            ' number parts, and the bank code. ClientName and ClientNumber must be set before this
            ' is called.
            Return String.Format("UHL1{0:ddMMyy}{1}{2}{3:000}{4:000}", RecordDate, ClientName.PadLeft(20), ClientNumber.PadLeft(10, "0"), FileNoStart, FileNoStop) & vbNewLine &
                   String.Format("1 {0} {1:000}{2:000} {3}", FileType, mFileNumberLower, mFileNumberUpper, BankCode)
        End Function

        Public Function ToEnd() As String
            Return "5 +"
        End Function ' ToEnd

    End Class ' clFileHeader 
#End Region ' clFileHeader

#Region "clGroupHeader"
    ''' <summary>
    ''' Opening and closing records of the single payment group.
    ''' </summary>
    Public Class clGroupHeader

        Public Property AccountNo As String
        Public Property TotalValue As Decimal
        Public Property ExecutionDate As DateTime

        Public Function ToAbo() As String

            ' The ':0' format writes the total as a whole number, e.g. 1500.40 becomes '1500'.
            Return String.Format("2 {0} {1:0} {2:ddMMyy}", AccountNo, TotalValue, ExecutionDate)
        End Function

        Public Function ToEnd() As String
            Return "3 +"
        End Function

    End Class ' clGroupHeader

#End Region '  clGroupHeader

#Region "clPaymentOrder"
    Public Class clPaymentOrder

        Public AccountNo As String
        Public BankCode As String
        Public Value As Decimal
        Public Text As String
        Public VariableID As Integer = 0
        Public ConstantID As Integer = 0
        Public SpecificID As Integer = 0

        Public Sub New(oTransaction As clPaymentTransaction)
            ' Math.Round on Decimal uses banker's rounding here, so 2.5 becomes 2 and 3.5 becomes
            ' 4.
            Value = Math.Round(oTransaction.Value, 0)
            AccountNo = PatchAccountNo(oTransaction.AccountNo.Value)
            BankCode = oTransaction.Bankcode.Value.PadLeft(4, "0")
            ' Padding to 105 characters lets the three 35-character Substring calls succeed;
            ' purpose text beyond 105 characters is dropped. Pipes in the purpose become spaces,
            ' so the only pipes in Text are the separators added here.
            Dim strTemp As String = oTransaction.PurposeComplete.PadRight(35 * 3)
            strTemp = strTemp.Replace("|", " ")
            Text = strTemp.Substring(0, 35) & "|" & strTemp.Substring(35, 35) & "|" & strTemp.Substring(70, 35) & "|" & "EREF:" & oTransaction.EndToEndID
            ' Debug.Print only produces output in debug builds.
            Debug.Print(Text)
        End Sub

        Public Function ToAbo() As String
            ' ConstantID is written as four digits followed directly by the bank code with no
            ' space: ConstantID 308 with bank code '0100' gives '03080100'.
            Return String.Format("{0} {1:0} {2:0} {3:0000}{4} {5:0} AV:{6}", AccountNo, Value, VariableID, ConstantID, BankCode, SpecificID, Text)
        End Function
    End Class
#End Region ' clPaymentOrder

End Class ' clPaymentABO_CZ
