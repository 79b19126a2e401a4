' Builds the payload text and the QR image for a credit transfer in the EPC069 layout named by the
' constants. Every CreateMoneyTransferQRCode overload ends in the Decimal one, which gets the
' payload from CreateQMoneyTransferQRCodeText and passes it to the barcode engine. The Double?
' overloads only convert the amount with MakeDecimalNullable. The text builder strips spaces from
' the reference and lets ValidatePaymentData throw one ArgumentException for all rejected fields.
' It then writes the twelve fields in fixed order, separated by CR LF.
Imports System.Drawing.Imaging.PixelFormat
Imports System.Text.RegularExpressions
Imports SkiaSharp
Imports System.Text
Imports eAgentur.Net.BankTools

Public Module mdPayment
    ''' <summary>
    ''' Tag, the two versions and the identification code are the only values accepted for fields 1,
    ''' 2 and 4. The two length constants only appear in error messages, while the checks count
    ''' characters by regex.
    ''' </summary>
    Private Const Epc069Tag = "BCD"
    Private Const Epc069Version1 = "001"
    Private Const Epc069Version2 = "002"
    Private Const Epc069StructuredCreditorReference = "SCT"
    Private Const Epc069MaxPurposeByteLength = 140
    Private Const Epc069MaxInformationBytelength = 70
    Public Function CreateMoneyTransferQRCode(strBIC As String, strName As String, strIBAN As String, strCurrency As String, nSum As Double?, strPurpose As String, strHint As String, Optional nWidth As Integer = 200, Optional nHeight As Integer = 200) As Bitmap
        Return CreateMoneyTransferQRCode(strBIC, strName, strIBAN, strCurrency, MakeDecimalNullable(nSum), strPurpose, strHint, nWidth, nHeight)
    End Function
    ''' <summary>
    ''' Shortcut for a plain transfer that fixes tag BCD, version 002, encoding 1 and identification
    ''' SCT. It leaves the SEPA purpose code and the structured reference empty, so only the
    ''' free-text purpose can be used.
    ''' </summary>
    Public Function CreateMoneyTransferQRCode(strBIC As String, strName As String, strIBAN As String, strCurrency As String, nSum As Decimal?, strPurpose As String, strHint As String, Optional nWidth As Integer = 200, Optional nHeight As Integer = 200) As Bitmap
        Return CreateMoneyTransferQRCode(Epc069Tag, Epc069Version2, 1, Epc069StructuredCreditorReference, strBIC, strName, strIBAN, strCurrency, nSum, Nothing, Nothing, strPurpose, strHint, nWidth, nHeight)
    End Function

    Public Function CreateMoneyTransferQRCode(strTag As String, strVersion As String, nCharacterEncoding As Integer, strId As String, strBIC As String, strName As String, strIBAN As String, strCurrency As String, nSum As Double?, strSepaPurpose As String, strRef As String, strPurpose As String, strHint As String, Optional nWidth As Integer = 200, Optional nHeight As Integer = 200) As Bitmap
        Return CreateMoneyTransferQRCode(strTag, strVersion, nCharacterEncoding, strId, strBIC, strName, strIBAN, strCurrency, MakeDecimalNullable(nSum), strSepaPurpose, strRef, strPurpose, strHint, nWidth, nHeight)
    End Function
    Public Function CreateMoneyTransferQRCode(strTag As String, strVersion As String, nCharacterEncoding As Integer, strId As String, strBIC As String, strName As String, strIBAN As String, strCurrency As String, nSum As Decimal?, strSepaPurpose As String, strRef As String, strPurpose As String, strHint As String, Optional nWidth As Integer = 200, Optional nHeight As Integer = 200) As Bitmap
        Dim strQRCodeText = CreateQMoneyTransferQRCodeText(strTag, strVersion, nCharacterEncoding, strId, strBIC, strName, strIBAN, strCurrency, nSum, strSepaPurpose, strRef, strPurpose, strHint)
        ' Invalid input never reaches this test, because validation throws inside the text
        ' builder.
        If String.IsNullOrEmpty(strQRCodeText) Then Return Nothing

        Return Dms.clBarCodeEngine.CreateQRCode(strQRCodeText, nWidth, nHeight)
    End Function
    Public Function CreateQMoneyTransferQRCodeText(strBIC As String, strName As String, strIBAN As String, strCurrency As String, nSum As Double?, strPurpose As String, strHint As String) As String
        Return CreateQMoneyTransferQRCodeText(Epc069Tag, Epc069Version2, 1, Epc069StructuredCreditorReference, strBIC, strName, strIBAN, strCurrency, nSum, Nothing, Nothing, strPurpose, strHint)
    End Function
    Public Function CreateQMoneyTransferQRCodeText(strTag As String, strVersion As String, nCharacterEncoding As Integer, strId As String, strBIC As String, strName As String, strIBAN As String, strCurrency As String, nSum As Double?, strSepaPurpose As String, strRef As String, strPurpose As String, strHint As String) As String
        Return CreateQMoneyTransferQRCodeText(strTag, strVersion, nCharacterEncoding, strId, strBIC, strName, strIBAN, strCurrency, MakeDecimalNullable(nSum), strSepaPurpose, strRef, strPurpose, strHint)
    End Function
    Public Function CreateQMoneyTransferQRCodeText(strTag As String, strVersion As String, nCharacterEncoding As Integer, strId As String, strBIC As String, strName As String, strIBAN As String, strCurrency As String, nSum As Decimal?, strSepaPurpose As String, strRef As String, strPurpose As String, strHint As String) As String
        ' For example, "RF18 5390 0754 7034" is checked and written as "RF18539007547034". Only
        ' the space character is removed.
        If IsNotEmpty(strRef) Then strRef = strRef.Replace(" ", "") ' whitespaces are not allowed in the creditor reference

        ' Throws before anything is written, so any returned string has passed every check.
        ValidatePaymentData(strTag, strVersion, nCharacterEncoding, strId, strBIC, strName, strIBAN, strCurrency, nSum, strSepaPurpose, strRef, strPurpose, strHint)

        ' Every field except the last ends with CR LF, so an empty optional field keeps its line
        ' and later fields stay in position.
        Dim sb As New System.Text.StringBuilder()

        '#1 Service Tag
        sb.Append(strTag)
        sb.Append(vbCrLf)

        '#2 Version
        sb.Append(strVersion)
        sb.Append(vbCrLf)

        '#3 Character Encoding
        sb.Append(nCharacterEncoding)
        sb.Append(vbCrLf)

        '#4 Identification
        sb.Append(strId)
        sb.Append(vbCrLf)

        '#5 BIC
        sb.Append(strBIC)
        sb.Append(vbCrLf)

        '#6 Name
        sb.Append(strName)
        sb.Append(vbCrLf)

        '#7 IBAN
        sb.Append(strIBAN)
        sb.Append(vbCrLf)

        '#8 Amount
        sb.Append(strCurrency)
        ' Currency and amount share one line with no separator, so 12.5 in EUR gives "EUR12.5" and
        ' no amount gives just "EUR". The invariant culture keeps the decimal point whatever the
        ' user's locale, and "#.##" rounds to two decimals.
        If nSum.HasValue Then
            sb.Append(nSum.Value.ToString("#.##", System.Globalization.CultureInfo.InvariantCulture))
        End If
        sb.Append(vbCrLf)

        '#9 SEPA Purpose
        sb.Append(strSepaPurpose)
        sb.Append(vbCrLf)

        '#10 Payment reference
        sb.Append(strRef)
        sb.Append(vbCrLf)

        '#11 Payment purpose
        sb.Append(strPurpose)
        sb.Append(vbCrLf)

        '#12 Information
        sb.Append(strHint)
        '#no vbcrlf on end

        Return sb.ToString()
    End Function
    Private Sub ValidatePaymentData(strTag As String, strVersion As String, nCharacterEncoding As Integer, strIdentification As String, strBIC As String, strName As String, strIBAN As String, strCurrency As String, nSum As Decimal?, strSepaPurpose As String, strRef As String, strPurpose As String, strHint As String)
        ' Keys are the field numbers from the #n comments of the text builder. Two numbers joined
        ' by a comma mark a rule that involves both fields.
        Dim oMessages As New Dictionary(Of String, String)

        If Epc069Tag <> strTag Then oMessages.Add("1", _TF("{0} ist ein ungültiges Tag.", strTag))
        ' The pattern expands to "^(001|002)$", so only exactly those two strings pass.
        If Not strVersion.Match("^(" & Epc069Version1 & "|" & Epc069Version2 & ")$").Success Then oMessages.Add("2", _TF("{0} ist eine falsche Versionsnummer.", strVersion))
        If nCharacterEncoding < 1 OrElse nCharacterEncoding > 8 Then oMessages.Add("3", _T("Die Zeichenkodierung muss zwischen 1 und 8 liegen."))
        If Epc069StructuredCreditorReference <> strIdentification Then oMessages.Add("4", _TF("{0} ist kein gültiger Funktions/Identifikations-Code (Aktuell ist nur SCT gültig).", strIdentification))
        If Not clBanks.CheckBIC(strBIC) Then oMessages.Add("5", _T("Die BIC passt nicht."))
        ' Allows at most 70 characters. Because "." does not match a line break, a name containing
        ' one is also rejected, since it would shift the following fields.
        If Not strName.Match("^.{0,70}$").Success Then oMessages.Add("6", _T("Der Name ist länger als 70 Zeichen."))
        If Not clBanks.CheckIBAN(strIBAN) Then oMessages.Add("7", _T("Die IBAN passt nicht."))

        ' Besides the separate format checks, BIC and IBAN are checked as a pair, and the German
        ' message is reported under both field numbers.
        Dim oIbanBicError = clBankAccount.CheckIbanBicMimevelError(strIBAN, strBIC)
        If oIbanBicError IsNot Nothing Then oMessages.Add("5,7", oIbanBicError.errorMessages.Item("de"))

        If nSum.HasValue AndAlso IsEmpty(strCurrency) Then oMessages.Add("8", _T("Prüfe nSum und Currency"))
        If IsNotEmpty(strCurrency) AndAlso Not strCurrency.Match("^\w{3}$").Success Then oMessages.Add("8", _T("Prüfe nSum und Currency"))
        ' Bounds are inclusive: 0.01 and 999999999.99 pass, while 0 or 0.005 fail.
        If nSum.HasValue AndAlso (nSum < 0.01D OrElse nSum > 999999999.99D) Then oMessages.Add("8", _T("nSum min. 0.01, max 999999999.99."))
        ' A SEPA purpose code must be exactly four capital letters, such as "SALA". An empty code
        ' is allowed.
        If IsNotEmpty(strSepaPurpose) AndAlso Not strSepaPurpose.Match("^[A-Z]{4}$").Success Then oMessages.Add("9", _T("Ungültiger Purpose Code."))

        ' A structured reference and a free-text purpose exclude each other, so callers may fill
        ' at most one of fields 10 and 11.
        If IsNotEmpty(strRef) AndAlso IsNotEmpty(strPurpose) Then oMessages.Add("10,11", _T("Referenz und Purpose gleichzeitig führen zu keinem Ergebnis."))
        If IsNotEmpty(strRef) AndAlso Not CheckCreditorReference(strRef) Then oMessages.Add("10", _T("Die Referenz ist nicht gültig."))
        If IsNotEmpty(strPurpose) AndAlso Not strPurpose.Match("^.{0,140}$").Success Then oMessages.Add("11", _TF("Verwendungszweck ist länger als {0} Zeichen.", Epc069MaxPurposeByteLength))
        If IsNotEmpty(strHint) AndAlso Not strHint.Match("^.{0,70}$").Success Then oMessages.Add("12", _TF("Der Hinweis ist länger als {0} Zeichen.", Epc069MaxInformationBytelength))
        ' All failures are collected first and reported together in one exception, one line per
        ' key.
        If oMessages.Count > 0 Then
            Dim str = "Unerlaubte Eingabedaten in den Zeilen:"
            For Each oEntry In oMessages
                str += vbCrLf & "Zeile/n: " & oEntry.Key & " - " & oEntry.Value
            Next
            str += vbCrLf
            Throw New ArgumentException(str)
        End If

    End Sub
    ''' <summary>
    ''' calculates the checksum with the help of ISO 7064
    ''' Checks if the first two digits of strCreditorReference correspond to the following check digits:
    ''' <![CDATA[
    ''' <b> IF </b> (RF + 0 + 0) MOD 97 != 1 <b> THEN haveErrorChecksum )
    ''' ELSE ( Compute RF"00" - (98 - (Prüfsumme MOD 97 ) )
    ''' ]]>
    ''' </summary>
    ''' <param name="strCreditorReference">the creditor reference (e.g. RFxxcccccccc)</param>
    Public Function CheckCreditorReference(strCreditorReference As String) As Boolean
        ' Accepts only "RF" followed by 1 to 23 digits. It then moves the first four characters
        ' (RF plus check digits) to the end and requires clBanks.Modulo of the result by 97 to be
        ' 1; for example, "RF18539007547034" is tested as "539007547034RF18".
        Return strCreditorReference.Match("^RF(\d){1,23}$").Success AndAlso clBanks.Modulo(String.Concat(strCreditorReference.AsSpan(4), strCreditorReference.AsSpan(0, 4)), 97L) = 1
    End Function
End Module
